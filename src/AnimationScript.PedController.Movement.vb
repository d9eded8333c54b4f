' Animates and moves a ped through falls, landings and input-driven motion, all as steps of the
' PedController class that keep their state in its fields between calls. UpdateFallAnimation steps
' a high fall through staged animations kept in CoverSide. StartImpactTimer and
' UpdateImpactSequence run a landing sequence kept in CoverState, and ResetImpactState returns it
' to zero. UpdateMovement turns held inputs into ramped speeds, writes the ped's velocity and
' eases its rotation with a speed-scaled bank. ApplyDirection and MoveTowardTarget feed it through
' the one-shot PendingDirection and PendingSpeed fields. UpdateWalkCycle picks fast or slow air
' poses by Speed and holds them at set animation times.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' Returns True once the fall is past its intro phase, or once the jump animation reports
        ''' playing. The staged path needs a downward speed above 25 and either more than 75 units
        ''' of height, or an active phase of 2 or more with more than 35 units. For example, 80
        ''' units up at -30 enters the staged path and stays in it until the height drops to 35.
        ''' Otherwise heightAboveGround keeps its default of 100 but isFastFalling is False, so the
        ''' jump path runs.
        ''' </summary>
        Private Function UpdateFallAnimation(Optional speedMultiplier As Double = 1) As Boolean

            Dim isFastFalling As Boolean = Ped.Velocity.Z < -25
            Dim isHighFall As Boolean = False
            Dim heightAboveGround As Double = 100

            If isFastFalling Then
                Dim groundPos As Vector3 = getGroundPos(Ped.Position)
                heightAboveGround = Ped.Position.Z - groundPos.Z
                isHighFall = heightAboveGround > 75
            End If

            If heightAboveGround > 35 AndAlso (isFastFalling AndAlso isHighFall OrElse isFastFalling AndAlso CoverSide > 1) Then
                ' Phase 0 starts the sequence. Phase 4 restarts it from 1 only when neither
                ' fall-end animation is playing.
                If CoverSide = 0 OrElse (CoverSide = 4 AndAlso Not anim_isPlayingPedAnim(Ped, AnimNames.FallEndName, AnimNames.FallEndDict, 1) AndAlso Not anim_isPlayingPedAnim(Ped, AnimNames.FallEndAltName, AnimNames.FallEndAltDict, 1)) Then

                    CoverSide = 1
                    CoverDistance = 0
                End If

                If CoverSide = 1 Then

                    ' Phase 1 keeps requesting the intro until its check animation reports
                    ' playing, then moves to phase 2 and sets the intro speed to 1.5.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.FallIntroCheckName, AnimNames.FallIntroCheckDict, 1) Then
                        anim_playPedAnim(Ped, AnimNames.FallIntroName, AnimNames.FallIntroDict, 4 * speedMultiplier, animFlags.unk2_air, False, 1, 0.308224520087242, True)
                    Else
                        CoverSide = 2
                        anim_setAnimSpeed(Ped, AnimNames.FallIntroSpeedName, AnimNames.FallIntroSpeedDict, 1.5)
                    End If
                Else
                    If CoverSide = 2 Then
                        ' Phase 2 advances to 3 once the intro-end check stops reporting playing
                        ' at the given time.
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.FallIntroEndName, AnimNames.FallIntroEndDict, 0.580225110054016) Then
                            CoverSide = 3
                        End If
                    Else
                        If CoverSide = 3 Then
                            ' Phase 3 keeps requesting the loop until its check animation reports
                            ' playing. Phase 4 then holds the loop at half speed.
                            If Not anim_isPlayingPedAnim(Ped, AnimNames.FallLoopCheckName, AnimNames.FallLoopCheckDict, 1) Then
                                anim_playPedAnim(Ped, AnimNames.FallLoopName, AnimNames.FallLoopDict, 4, CType(9, animFlags), False, 1, 0, True)
                            Else
                                CoverSide = 4
                            End If

                        Else
                            If CoverSide = 4 Then
                                anim_setAnimSpeed(Ped, AnimNames.FallLoopSpeedName, AnimNames.FallLoopSpeedDict, 0.5)
                            End If

                        End If
                    End If
                End If

                ' The lean grows 0.5 per call up to 45, so it reaches LeanOffset.X = -45 after 90
                ' calls in the staged path.
                If CoverDistance < 45 Then CoverDistance += 0.5
                PendingRotation = True
                LeanOffset.X = CoverDistance * -1.0
                RotationBlend = 3

                Return CoverSide > 1
            Else

                ' Leaving the staged path resets the phase and the lean ramp, so the next high
                ' fall starts again from the intro.
                CoverSide = 0
                CoverDistance = 0
                If Not anim_isPlayingPedAnim(Ped, AnimNames.JumpCheckName, AnimNames.JumpCheckDict, 1) Then
                    anim_playPedAnim(Ped, AnimNames.JumpName, AnimNames.JumpDict, 8 * speedMultiplier, animFlags.unk2_air, False, 1, AimSpeed, True)
                Else
                    Return True
                End If

                Return False

            End If

        End Function
        ''' <summary>
        ''' Acts once for each time IsHealing is set, and clears the flag first. If CanAct reports
        ''' True, it returns before the landing sequence can start. Otherwise the sequence starts
        ''' only when NeedsReset and ClampVerticalAim are both clear.
        ''' </summary>
        Private Sub HandlePendingLanding()

            If IsHealing Then
                IsHealing = False
                If Not IsAiming AndAlso Not ClampVerticalAim Then
                    StopLaunchAnim()
                End If

                If CanAct() Then Return


                If Not NeedsReset AndAlso Not ClampVerticalAim Then
                    StopLaunchAnim()
                    StartImpactTimer()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts the landing sequence only from CoverState 0, so repeated calls do not restart its
        ''' clock. AnimWeight is FallSpeed / -60 capped at 1: a FallSpeed of -30 gives 0.5 and an
        ''' AnimIndex of 125, and -90 gives 1 and 250. UpdateImpactSequence later uses AnimIndex as
        ''' a duration in milliseconds.
        ''' </summary>
        Private Sub StartImpactTimer()

            If CoverState = 0 Then
                CoverState = 1
                AnimWeight = System.Math.Min(1, FallSpeed / -60.0)

                AnimIndex = CShort(250 * AnimWeight)
                LastCoverTime = Microsoft.VisualBasic.DateAndTime.Now

            End If

        End Sub

        Private Function GetForwardOffset() As Vector3

            Dim veh As Vector3 = Vector3.Zero
            ' Three units ahead in the horizontal plane, only while IsForwardHeld is set; zero
            ' otherwise.
            If IsForwardHeld Then
                ' Z is cleared after scaling, without renormalizing, so a pitched ped gets less
                ' than three horizontal units.
                veh = RotationToDirection(Ped.Rotation) * 3
                veh.Z = 0
            End If
            Return veh

        End Function


        ''' <summary>
        ''' Runs the landing in three phases: 1 plays the landing animation, 2 fires the impact
        ''' effects once, and 3 holds the pose and then finishes. Any early-exit check resets the
        ''' whole sequence through ResetImpactState.
        ''' </summary>
        Private Sub UpdateImpactSequence()

            If CoverState > 0 Then

                ' Cleared on every active call, which undoes the lean that UpdateFallAnimation
                ' builds up.
                LeanOffset = Vector3.Zero

                If CanAct() AndAlso IsCrawling = False Then ResetImpactState() : Return

                If Not IgnoreStuckCheck AndAlso Not IsClimbing Then ResetImpactState() : Return

                ' A phase-1 landing from a fall slower than 25 downward is dropped unless
                ' crawling.
                If CoverState = 1 AndAlso FallSpeed > -25 AndAlso IsCrawling = False Then ResetImpactState() : Return

                ' By default StepHeight is the animation time to freeze at, and a StepLength of 1
                ' selects the timed finish in phase 3. Crawling swaps in its own animation and a
                ' fixed 350 ms duration.
                CrawlAnimDict = AnimNames.LandDict
                CrawlAnimName = AnimNames.LandName
                CrawlSpeed = 0.27
                StepLength = 1
                StepHeight = 0.289
                If IsCrawling Then
                    CrawlAnimDict = AnimNames.CrawlLandDict
                    CrawlAnimName = AnimNames.CrawlLandName
                    CrawlSpeed = 0.364637225866318
                    StepHeight = 0.364637225866318
                    AnimIndex = 350

                End If

                If CoverState = 1 Then

                    ' Phase 1 gives up if the animation has not reported playing within 1500 ms of
                    ' StartImpactTimer.
                    If Microsoft.VisualBasic.DateAndTime.Now.Subtract(LastCoverTime).TotalMilliseconds > 1500 Then ResetImpactState() : Return

                    If Not anim_isPlayingPedAnim(Ped, CrawlAnimName, CrawlAnimDict, 1) Then

                        anim_playPedAnim(Ped, CrawlAnimName, CrawlAnimDict, 8, animFlags.unk2_air, False, 1, CrawlSpeed, True)
                    Else
                        CoverState = 2
                    End If

                Else
                    If CoverState = 2 Then

                        ' A capsule of radius 0.2 is cast SprintSpeed units straight down,
                        ' ignoring the ped itself.
                        Dim groundHit As RaycastResult = World.RaycastCapsule(Ped.Position, Ped.Position + Vector3.WorldDown * SprintSpeed, 0.2, IntersectOptions.Everything, Ped)

                        Dim pedPos As Vector3 = Ped.Position
                        ' The effect point is the ground found below a spot within 0.3 units of
                        ' the ped, probed from 2 units higher.
                        Dim hit As Vector3 = getGroundPos(pedPos.Around(0.3) + Vector3.WorldUp * 2)
                        ' Effects fire when the cast hit nothing, hit no entity, or the ground
                        ' point lies within 0.7 units of the ped.
                        Dim mult As Boolean = Not groundHit.DitHitAnything OrElse Not groundHit.DitHitEntity OrElse hit.DistanceTo(Ped.Position) < 0.7
                        Dim nearby As New List(Of Entity)
                        If groundHit.DitHitEntity Then nearby.Add(groundHit.HitEntity)

                        For Each ent In World.GetNearbyEntities(Ped.Position, 10 * AnimWeight)
                            Try
                                If Exists(ent) AndAlso Not entityIs(ent, Ped) AndAlso Not ent.IsAttachedTo(Ped) AndAlso Not entityIs(ent, groundHit.HitEntity) Then
                                    nearby.Add(ent)
                                End If
                            Catch
                            End Try
                        Next

                        If mult Then

                            ' The decal size grows with AnimWeight. At a weight of 0.5 it falls
                            ' between 1.5 and 4.5, and the effect scale between 0.5 and 1.5.
                            Dim decalSize As Double = AnimWeight * 3 + randomGenerator.NextDouble * 3
                            Dim fxScale As Double = AnimWeight + randomGenerator.NextDouble
                            Dim ls As New List(Of TDecalTypes)
                            ls.Add(TDecalTypes.bang_concrete_bang)
                            ls.Add(TDecalTypes.bang_concrete_bang2)
                            ' Next's upper bound is exclusive, so either of the two concrete
                            ' decals can be picked.
                            addDecal(hit, ls(randomGenerator.Next(0, ls.Count)), decalSize, decalSize, 20, 1, 0.1, 0.1, 0.1)


                            ' Foot bone positions are turned into ped-relative offsets, because
                            ' the effect is attached to the ped.
                            ptfx_triggerOnEntity(Ped, AnimNames.LeftFootFxAsset, AnimNames.LeftFootFxName, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.IK_L_Foot)), Vector3.Zero, fxScale, 1)
                            ptfx_triggerOnEntity(Ped, AnimNames.RightFootFxAsset, AnimNames.RightFootFxName, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.IK_R_Foot)), Vector3.Zero, fxScale, 1)

                            ' The camera shakes only when IgnoreStuckCheck is set.
                            If IgnoreStuckCheck Then GameplayCamera.Shake(CameraShake.MediumExplosion, 0.05)
                        End If

                        ' Phase 2 always moves on after one call, so the effects fire once per
                        ' landing.
                        CoverState = 3
                    Else
                        If CoverState = 3 Then

                            ' If the animation has not reported playing at StepHeight, it is
                            ' nearly frozen and pinned at that time. A StepHeight of -1 turns this
                            ' off.
                            If StepHeight <> -1 AndAlso Not anim_isPlayingPedAnim(Ped, CrawlAnimName, CrawlAnimDict, StepHeight) Then
                                anim_setAnimSpeed(Ped, CrawlAnimName, CrawlAnimDict, 0.01)
                                anim_setAnimTime(Ped, CrawlAnimName, CrawlAnimDict, StepHeight)
                            End If

                            ' Any other StepLength ends the sequence when the animation check
                            ' fails. With 1, it uses time since StartImpactTimer, including phases
                            ' 1 and 2. With an AnimIndex of 250, the animation stops after 125 ms
                            ' and the state resets after 250 ms.
                            If StepLength <> 1 Then
                                If Not anim_isPlayingPedAnim(Ped, CrawlAnimName, CrawlAnimDict, StepLength) Then
                                    ResetImpactState()
                                End If
                            Else

                                If Microsoft.VisualBasic.DateAndTime.Now.Subtract(LastCoverTime).TotalMilliseconds > AnimIndex * 0.5 Then anim_stopPedAnim(Ped, CrawlAnimName, CrawlAnimDict, 1)
                                If Microsoft.VisualBasic.DateAndTime.Now.Subtract(LastCoverTime).TotalMilliseconds > AnimIndex Then ResetImpactState()
                            End If

                        End If

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Does nothing at phase 0. Otherwise it clears the crawl and climb flags and blends out
        ''' both landing animations.
        ''' </summary>
        Private Sub ResetImpactState()

            If CoverState > 0 Then
                CoverState = 0
                IsCrawling = False
                IsClimbing = False
                anim_stopPedAnim(Ped, AnimNames.ImpactName, AnimNames.ImpactDict, 2)
                anim_stopPedAnim(Ped, CrawlAnimName, CrawlAnimDict, 2)
            End If

        End Sub
        ''' <summary>
        ''' Runs one movement step per call. It ramps input weights, computes the signed Speed,
        ''' builds and writes the ped's velocity, then eases its rotation toward the travel
        ''' direction with a bank.
        ''' </summary>
        Private Sub UpdateMovement()

            ' Releasing an axis drops its ramp to 0 at once. Holding it ramps Momentum by 0.01, so
            ' it is full after 100 calls, and Inertia and Drag by 0.05, so they are full after 20.
            If IsForwardHeld = False AndAlso IsBackHeld = False Then

                Momentum = 0
            Else

                If Momentum < 1 Then
                    Momentum += 0.01
                    If Momentum > 1 Then Momentum = 1
                End If
            End If

            If IsLeftHeld = False AndAlso IsRightHeld = False Then

                Inertia = 0
            Else

                If Inertia < 1 Then
                    Inertia += 0.05
                    If Inertia > 1 Then Inertia = 1

                End If
            End If

            If IsUpHeld = False AndAlso IsDownHeld = False Then

                Drag = 0
            Else

                If Drag < 1 Then
                    Drag += 0.05
                    If Drag > 1 Then Drag = 1

                End If
            End If

            ' Each held call adds Momentum to TravelSpeed. With neither forward nor back held,
            ' TravelSpeed keeps its value. Leftover reverse speed shrinks 2% per call when going
            ' forward.
            If IsForwardHeld Then
                TravelSpeed += 1 * Momentum

                If TravelSpeed < 0 Then TravelSpeed *= 0.98
                If TravelSpeed > MaxTravelSpeed Then TravelSpeed = MaxTravelSpeed

            ElseIf IsBackHeld Then
                TravelSpeed -= 1 * Momentum

                ' Forward speed left over is damped by 10% per call; MinTravelSpeed acts as the lower
                ' bound.
                If TravelSpeed > 0 Then TravelSpeed *= 0.9
                If TravelSpeed < MinTravelSpeed Then TravelSpeed = MinTravelSpeed

            End If


            ' Side and lift speeds change by twice their ramp per call and are clamped to their
            ' symmetric maximum. When released, they decay by 5% per call.
            If IsLeftHeld Then
                SideSpeed += 2 * Inertia
                If SideSpeed > MaxSideSpeed Then SideSpeed = MaxSideSpeed
            ElseIf IsRightHeld Then
                SideSpeed -= 2 * Inertia
                If SideSpeed < MaxSideSpeed * -1 Then SideSpeed = MaxSideSpeed * -1
            Else
                SideSpeed *= 0.95
            End If

            If IsUpHeld Then
                LiftSpeed += 2 * Drag
                If LiftSpeed > MaxLiftSpeed Then LiftSpeed = MaxLiftSpeed
            ElseIf IsDownHeld Then
                LiftSpeed -= 2 * Drag
                If LiftSpeed < MaxLiftSpeed * -1 Then LiftSpeed = MaxLiftSpeed * -1
            Else
                LiftSpeed *= 0.95
            End If

            Dim fwodir As Vector3 = RotationToDirection(Ped.Rotation)

            ' Speed is negative when the velocity is closer to the ped than to one forward step.
            ' With a unit forward vector, moving 10 forward gives 10 against 9, so the sign stays
            ' positive; moving 10 backward gives 10 against 11, so it turns negative.
            Dim relv As Vector3 = Ped.Position + Ped.Velocity
            If relv.DistanceTo(Ped.Position) < relv.DistanceTo(Ped.Position + fwodir) Then
                Speed = Ped.Velocity.Length * -1.0
            Else
                Speed = Ped.Velocity.Length
            End If

            ' Returning here keeps the updated Speed but skips all velocity and rotation writes
            ' for this call.
            If CheckRecoveryNeeded() Then Return

            ' Unit vector pointing to the ped's left in world space, used for the sideways drift
            ' from SideSpeed.
            Dim invdirr As Vector3 = Vector3.Normalize(Ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) - Ped.GetOffsetInWorldCoords(Vector3.Zero))

            Dim dirr As Vector3 = ForceVector
            Dim dirdur As Double = TravelSpeed
            ' PendingDirection and PendingSpeed are one-shot overrides for direction and speed. Zero
            ' means none, and each is cleared as soon as it is read.
            If PendingDirection <> Vector3.Zero Then
                dirr = PendingDirection
                PendingDirection = Vector3.Zero
                TravelDirection = dirr
            End If
            ' When IgnoreStuckCheck is set and getLookingBehind(200) is True, TravelDirection
            ' keeps its previous value unless PendingDirection has just set it.
            If IgnoreStuckCheck AndAlso getLookingBehind(200) Then
            Else
                TravelDirection = dirr
            End If
            If PendingSpeed <> 0 Then
                dirdur = PendingSpeed
                PendingSpeed = 0
            End If

            ' The probe goes one unit down and hits only map geometry.
            Dim groundProbe As RaycastResult = World.RaycastCapsule(Ped.Position, Ped.Position + Vector3.WorldDown, 0.2, IntersectOptions.Map)
            ' Within one unit of the map, the vertical part of travel may only follow the forward
            ' or backward sense, and LiftSpeed may not push downward.
            If groundProbe.DitHitAnything Then

                Dim moveDir As Vector3
                If isEntMovingFwd(Ped, moveDir) Then
                    If TravelDirection.Z < 0 Then TravelDirection.Z = 0
                Else
                    If TravelDirection.Z > 0 Then TravelDirection.Z = 0
                End If

                If LiftSpeed < 0 Then LiftSpeed = 0
            End If

            ' Lift and side speeds are scaled by 0.1, so a LiftSpeed of 10 adds 1 unit upward. The
            ' native receives the velocity length, but never less than 200.
            Dim calcveloc As Vector3 = TravelDirection * dirdur + Vector3.WorldUp * (LiftSpeed) * 0.1 + (invdirr * SideSpeed) * 0.1
            Native.Function.Call(CType(&HE46A3FCBDE2A1B1L, Hash), Ped, System.Math.Max(200, calcveloc.Length))
            If GroundNormal <> Vector3.Zero Then
                ' GroundNormal pulls the velocity 15% of the way toward itself, then decays 5% per
                ' call. From a length of 1, it is cleared after 90 calls.
                calcveloc += (GroundNormal - Ped.Velocity) * 0.15
                GroundNormal *= 0.95
                If GroundNormal.Length < 0.01 Then GroundNormal = Vector3.Zero
                Native.Function.Call(CType(&HE46A3FCBDE2A1B1L, Hash), Ped, System.Math.Max(200, calcveloc.Length))
            End If

            ' IsOnSlope suppresses the velocity write for one call only, because it clears itself.
            If IsOnSlope = False Then
                Ped.Velocity = calcveloc
            Else
                IsOnSlope = False
            End If

            If RotationOverride <> Vector3.Zero Then
                TravelDirection = RotationToDirection(RotationOverride)

                Dim nwn As DateTime = Microsoft.VisualBasic.DateAndTime.Now
                Dim ts As TimeSpan = nwn.Subtract(LastRecoveryTime)
                ' RotationOverride holds for 100 ms after LastRecoveryTime
                ' and is then cleared.
                If ts.TotalMilliseconds > 100 Then
                    RotationOverride = Vector3.Zero
                End If
            End If
            ' StepOrigin moves halfway toward LastCameraPosition. That value is then zeroed, so
            ' without new input StepOrigin halves toward zero on each call.
            StepOrigin += (LastCameraPosition - StepOrigin) * 0.5
            LastCameraPosition = Vector3.Zero

            Dim rs As Vector3 = directionToRotation(TravelDirection, 0)
            Dim curhead As Double = directionToHeading(TravelDirection)
            ' Bank scales with forward Speed up to 50, and is turned off when looking behind under
            ' IgnoreStuckCheck.
            Dim fwd As Double = System.Math.Min(1, Speed / 50)
            If IgnoreStuckCheck AndAlso getLookingBehind(200) Then fwd = 0
            ' The bank target is four times the heading change since the previous call (the short
            ' way round, so crossing north is a small change), clamped to ±45 and scaled by speed up
            ' to 50. A 5° turn at Speed 50 gives 20°, and a negative Speed inverts the bank.
            Dim g As Double = System.Math.Max(-45, System.Math.Min(45, ((LastHeading - curhead + 540) Mod 360 - 180) * 4)) * fwd
            ' BankAngle moves 10% of the way toward its target on each call, which smooths sudden
            ' turns.
            BankAngle += (g - BankAngle) * 0.1
            rs.Y = BankAngle
            LastHeading = curhead


            StepTarget = rs + StepOrigin

            ' RotationNudge is a one-shot offset added to this call's target and then cleared.
            If RotationNudge <> Vector3.Zero Then
                StepTarget += RotationNudge
                RotationNudge = Vector3.Zero
            End If


            Dim direc As Vector3 = RotationToDirection(StepTarget)
            ' The facing eases 20% per call toward the target. Its Z is flattened unless
            ' IgnoreStuckCheck is set, and StepTarget.Y supplies the roll.
            SmoothedDirection += (direc - SmoothedDirection) * 0.2
            Dim dir As Vector3 = SmoothedDirection 'User direction
            If Not IgnoreStuckCheck Then
                dir.Z = 0
            End If
            setEntRotation(Ped, directionToRotation(dir, StepTarget.Y), 0, True)

        End Sub
        Private Sub ApplyDirection(direction As Vector3, Optional keepVertical As Boolean = False)
            ' Z is kept only when NeedsReset is set and keepVertical is False. Every other
            ' combination flattens it.
            If keepVertical = False AndAlso NeedsReset Then
            Else
                direction.Z = 0
            End If

            ' While NeedsReset is set, the direction is handed to UpdateMovement as a one-shot
            ' PendingDirection instead of rotating the ped now.
            If NeedsReset Then
                PendingDirection = direction
            Else
                setEntRotation(Ped, directionToRotation(direction, 0), 0, True)
            End If

        End Sub

        ''' <summary>
        ''' Steers the ped toward pPos only while NeedsReset is set. Otherwise it calls
        ''' ResetRecovery and stops there.
        ''' </summary>
        Public Sub MoveTowardTarget(ByVal pPos As Vector3, ByVal pTargetEnt As Entity)
            If NeedsReset = False Then
                ResetRecovery()
            Else

                If Ped.Position.DistanceTo(pPos) > 1 Then
                    Dim targetPos As Vector3 = pPos
                    Dim frcst As RaycastResult = World.Raycast(Ped.Position, targetPos, IntersectOptions.Map)
                    If frcst.DitHitAnything Then
                        ' When map geometry blocks the line more than 2 units short of the target,
                        ' the ped aims 3 units above the hit point.
                        If frcst.HitCoords.DistanceTo(pPos) > 2.0 Then targetPos = frcst.HitCoords + Vector3.WorldUp * 3
                    End If

                    PendingDirection = Vector3.Normalize(targetPos - Ped.Position)
                    Dim entVel As Double = 0
                    If Exists(pTargetEnt) Then
                        entVel = pTargetEnt.Velocity.Length
                    End If
                    ' The target's speed is added when Exists reports the entity, so a target
                    ' moving at 10 gives 60. PendingSpeed is at least 50, so it always overrides
                    ' TravelSpeed on the next UpdateMovement.
                    PendingSpeed = 50 + entVel
                Else
                    ' Within one unit of the target, forward travel is stopped.
                    TravelSpeed = 0
                End If
            End If

        End Sub
        Public Sub ResetState()
            ' LastForwardTime is moved one second into the past. Side and lift speeds are not
            ' reset here.
            Me.LastForwardTime = Microsoft.VisualBasic.DateAndTime.Now.Subtract(New TimeSpan(0, 0, 1))
            Ped.Velocity = Vector3.Zero
            TravelSpeed = 0

        End Sub
        ''' <summary>
        ''' Acts only while the ped is falling or recovery is needed, and at most once per 500 ms
        ''' through LastBlockTime.
        ''' </summary>
        Private Sub StabilizeOnGround()
            If Ped.IsFalling = False AndAlso Not CheckRecoveryNeeded() Then Return
            If Microsoft.VisualBasic.DateAndTime.Now.Subtract(LastBlockTime).TotalMilliseconds > 500 Then
                LastBlockTime = Microsoft.VisualBasic.DateAndTime.Now
                ' The velocity is captured before the tasks are cleared, and is then restored with
                ' its vertical part removed.
                Dim calcveloc As Vector3 = Ped.Velocity
                If Ped.IsRagdoll Then
                    Ped.CanRagdoll = False
                    Ped.CanRagdoll = True
                End If
                calcveloc.Z = 0
                Ped.Task.ClearAllImmediately()
                Ped.Velocity = calcveloc
            End If

        End Sub

        Private Sub StopAnimations(Optional blendOut As Double = 2)
            ' Stops both upper-body animations only if IsDodging is set, then clears that flag.
            If IsDodging Then
                IsDodging = False
                anim_stopPedAnim(Ped, AnimNames.AirUpperName, AnimNames.AirUpperDict, blendOut)
                anim_stopPedAnim(Ped, FireName, FireDict, blendOut)

            End If
        End Sub
        ''' <summary>
        ''' Chooses and holds the air pose for this call. It returns early when recovery is needed,
        ''' and a set IsGrounded only stops the poses and clears itself.
        ''' </summary>
        Private Sub UpdateWalkCycle()

            If CheckRecoveryNeeded() Then Return
            StabilizeOnGround()
            IsBlocked = False

            If IsGrounded Then
                IsGrounded = False
                StopAnimations(2)
            Else

                Dim slow As Boolean = Ped.Velocity.Length < 2


                ' These defaults are the fast pose's values. The slow branch overrides some of
                ' them on every call.
                ExplosionDelay = 8
                ExplosionForce = 0.369
                ImpactRadius = 0.2
                ImpactDecay = 0.2
                ImpactForce = 0.00035
                Dim level As Short = 0

                ' A StepCount of -1 means no sound ID is held yet.
                If StepCount = -1 Then getSoundID(StepCount)

                ' Above DodgeSpeed the fast poses use level 3; otherwise the slow poses use level
                ' 0. Either branch stops a playing step sound.
                If Speed > DodgeSpeed Then
                    ExplosionDict = AnimNames.AirFastDict
                    ExplosionName = AnimNames.AirFastName
                    level = 3
                    FireDict = AnimNames.AirFastUpperDict
                    FireName = AnimNames.AirFastUpperName
                    FireDamage = 0.519

                    If IsMoving Then
                        IsMoving = False
                        stopSound(StepCount)
                    End If

                Else
                    ExplosionDict = AnimNames.AirSlowDict
                    ExplosionName = AnimNames.AirSlowName
                    ExplosionForce = 0.454
                    ImpactRadius = 0.01
                    ImpactDecay = 0.01
                    FireDict = AnimNames.AirSlowUpperDict
                    FireName = AnimNames.AirSlowUpperName
                    FireDamage = 0.237

                    If IsMoving Then
                        IsMoving = False
                        stopSound(StepCount)

                    End If
                End If

                ' On a level change, the sweep restarts at the new pose's base time. Leaving level
                ' 0 also clears the ped's tasks.
                If FireLevel <> level Then
                    ExplosionRadius = ExplosionForce

                    If FireLevel = 0 Then
                        Ped.Task.ClearAllImmediately()


                    End If

                End If
                FireLevel = level

                ' The upper-body animation starts at time FireDamage if it is not playing.
                ' Otherwise it is nearly frozen and pinned there.
                If FireDict <> "" AndAlso Not anim_isPlayingPedAnim(Ped, FireName, FireDict, 1) Then
                    Dim uFlags As animFlags = 49
                    anim_playPedAnim(Ped, FireName, FireDict, 8, uFlags, False, 1, FireDamage, True)
                    IsDodging = True
                Else
                    If FireDict <> "" Then
                        anim_setAnimSpeed(Ped, FireName, FireDict, 0.01)
                        anim_setAnimTime(Ped, FireName, FireDict, FireDamage)

                        IsDodging = True
                        FireDamage += FireFrames * 0.0001
                        If FireDamage > 0.2 Then
                            FireFrames = -1
                        ElseIf FireDamage < 0 Then
                            FireDamage = 0
                            FireFrames = 1
                        End If
                    End If
                    If Not anim_isPlayingPedAnim(Ped, ExplosionName, ExplosionDict, 1) Then
                        Dim flagss As animFlags = CType(9, animFlags)
                        ' The lower-body loop starts at the current sweep time, clamped to be no
                        ' less than 0.
                        anim_playPedAnim(Ped, ExplosionName, ExplosionDict, ExplosionDelay, flagss, True, 1, System.Math.Max(0, ExplosionRadius), True)
                    Else
                        Const neat As Double = 0.01

                        anim_setAnimSpeed(Ped, ExplosionName, ExplosionDict, neat)
                        anim_setAnimTime(Ped, ExplosionName, ExplosionDict, ExplosionRadius)
                        If ImpactRadius > 0 Then

                            ' ExplosionRadius sweeps 0.00035 per call and reverses at
                            ' ExplosionForce plus ImpactRadius or minus ImpactDecay. That is 0.169
                            ' to 0.569 for the fast pose and 0.444 to 0.464 for the slow one,
                            ' about 57 calls per slow sweep.
                            ExplosionRadius += (FallFrames * ImpactForce)

                            If ExplosionRadius > ExplosionForce + ImpactRadius Then FallFrames = -1
                            If ExplosionRadius < ExplosionForce - ImpactDecay Then FallFrames = 1
                        End If


                    End If

                End If

            End If


        End Sub

    End Class


End Class
