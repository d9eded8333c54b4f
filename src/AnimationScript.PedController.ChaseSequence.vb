' Runs a ped's close-range strike on AttackTarget as a per-tick stage machine (AttackStage 101 to
' 104) and a ground-following run toward a position. UpdateChaseSequence and
' UpdateChaseSequenceAlt steer the ped while the stage is below 103. They move between stages by
' checking animation phase, and on the hit they apply ragdoll, damage and knockback to a ped
' target or a vehicle target. StopChaseAnimations ends a sequence and calls ResetChase.
' TryMoveTowardTarget raycasts ahead to follow the ground and drives PlayRunAnimation. It shares
' IsDriving, IsResetRequested, LastSeatChange and SpeedMultiplier with ResetChase. SpawnDecoys
' creates hidden vehicles and props, and AttachDecoysToPed then fixes the two vehicles to the
' ped's hand bones.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Media
Imports System.Windows.Forms

Imports System.Drawing

Partial Public Class AnimationScript
    Inherits Script
    Partial Private Class PedController

        ''' <summary>
        ''' Per-tick strike sequence; Ped and AttackTarget must exist. Steering applies only before stage
        ''' 103, so the ped stops homing once the hit lands.
        ''' </summary>
        Private Sub UpdateChaseSequence()
            Dim mDirToTarget As Vector3 = Vector3.Normalize(AttackTarget.Position - Ped.Position)
            ' Only an upward component is removed, so the ped can still dive onto a lower target.
            ' The vector is not renormalized afterwards: (0.6, 0, 0.8) becomes (0.6, 0, 0), and
            ' the homing speed of 5 drops to 3.
            If ClampVerticalAim AndAlso mDirToTarget.Z > 0 Then mDirToTarget.Z = 0
            If AttackStage < 103 Then
                ' Beyond 1.5 units the ped homes in at 5 units per second while IsEngaged holds.
                If Not IsNearTarget(AttackTarget, 1.5) Then
                    If IsEngaged Then Ped.Velocity = mDirToTarget * 5
                Else 'Close now
                    If IsEngaged Then
                        ' Steering stops only once the ped is close and the target moves slower
                        ' than 5. The ped is then pushed downward, and a fast target keeps it
                        ' engaged so it can keep up.
                        If AttackTarget.Velocity.Length < 5 Then
                            IsEngaged = False
                            Ped.Velocity = Vector3.WorldDown * 5
                        End If
                    End If
                End If
                Dim targetOffset As Vector3
                ' The offset from the target to a point 0.5 ahead of and 0.5 above the ped is
                ' computed only for ped targets. Its height is dropped while the target is
                ' airborne.
                If isPed(AttackTarget) AndAlso CanUseOffset Then
                    targetOffset = Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.5! + Vector3.RelativeTop * 0.5!) - AttackTarget.Position
                    If isEntInAir(AttackTarget) Then targetOffset.Z = 0
                End If
            End If
            If IsEngaged Then
                ' The last homing direction is stored so that the ped knockback in stage 102
                ' follows it even after IsEngaged turns false.
                LastDirection = mDirToTarget
                ApplyDirection(mDirToTarget, True)
            End If
            If AttackStage = 101 Then
                ' The strike animation is (re)started at a fixed start phase when combat is
                ' flagged or the wind-up animation is not playing. LastHideTime marks that start
                ' for the 150 ms and 100 ms checks below.
                If IsCombatActive OrElse Not anim_isPlayingPedAnim(Ped, AnimNames.ᝩᙉ, AnimNames.ᝫᙉ, 1) Then
                    IsCombatActive = False
                    anim_playPedAnim(Ped, AnimNames.aws, AnimNames.ᝯᙉ, 8, animFlags.unk2_air, False, 1, 0.157719194889069, True)
                    LastHideTime = Now
                Else
                    ' The animation is held nearly frozen for 150 ms after the start, with the ped
                    ' matching the target's velocity. For a start at t=0, a tick at 100 ms returns
                    ' here and a tick at 200 ms goes on. A pending restart skips the hold.
                    If Now.Subtract(LastHideTime).TotalMilliseconds < 150 AndAlso Not IsRestartPending Then
                        anim_setAnimSpeed(Ped, AnimNames.awu, AnimNames.awv, 0.01)
                        Ped.Velocity = AttackTarget.Velocity
                        Exit Sub
                    End If
                    ' When the offset cannot be used and the target is still out of reach, the
                    ' animation crawls at 0.1 while the ped dashes at 25. Otherwise it plays at
                    ' 1.6 and the hit stage begins.
                    If Not CanUseOffset AndAlso Not IsNearTarget(AttackTarget, 1.5) Then
                        anim_setAnimSpeed(Ped, AnimNames.ឃᙉ, AnimNames.ចᙉ, 0.1)
                        Ped.Velocity = mDirToTarget * 25
                        Exit Sub
                    End If
                    anim_setAnimSpeed(Ped, AnimNames.ជᙉ, AnimNames.ញᙉ, 1.6)
                    AttackStage = 102
                End If
            ElseIf AttackStage = 102 Then
                ' The hit fires once the phase check with this value returns false. Animation
                ' speed is then set back to 1.
                If Not anim_isPlayingPedAnim(Ped, AnimNames.ឋᙉ, AnimNames.ឍᙉ, 0.205719113349915) Then
                    anim_setAnimSpeed(Ped, AnimNames.តᙉ, AnimNames.ទᙉ, 1)
                    ' A pending restart cuts knockback to a fifth. FallDamageScale only ever
                    ' raises it through Max(1, ...): with a scale of 3 the ped knockback is
                    ' 25*3=75, or 15 with a restart pending, and a scale of 0.5 still gives 25.
                    Dim knockbackScale As Double = 1
                    If IsRestartPending Then knockbackScale = 0.2
                    If isPed(AttackTarget) Then
                        ' Ped targets are ragdolled, play a long pain sound, take 200 damage and
                        ' get a particle effect at the neck. TKeepSpeed is built with the
                        ' knockback velocity, 300 and the root bone.
                        setPedToRagdoll(AttackTarget, 1000, 1000, 0, True, True, False)
                        THelper.playPainSound(AttackTarget, TPainType.pain_long)
                        ApplyDamage(AttackTarget, 200)
                        ptfx_triggerOnPedBone(AttackTarget, Bone.SKEL_Neck_1, AnimNames.នᙉ, AnimNames.ផᙉ, New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.5, 1)
                        Dim mTKeepSpeed As New TKeepSpeed(AttackTarget, LastDirection * 25 * knockbackScale * System.Math.Max(1, FallDamageScale), 300, Bone.SKEL_ROOT, "")
                    Else
                        ' Vehicle targets take visual damage. Helicopters are set out of control,
                        ' and boats have their anchor released so the push can move them.
                        damageVehicleVisual(AttackTarget, Ped.Position, 200, 200, 0, 1, 0.2)
                        If AttackTarget.Model.IsHelicopter Then
                            setVehOutOfControl(AttackTarget, False, True)
                        ElseIf AttackTarget.Model.IsBoat Then
                            Native.Function.Call(Hash.SET_BOAT_ANCHOR, AttackTarget, False)
                        End If
                        ' The horizontal heading comes from the ped's rotation with Z zeroed and
                        ' is not renormalized, so a pitched ped pushes less. At scale 1 the target
                        ' gets 2 up and 7 forward, or 0.4 and 1.4 with a restart pending.
                        Dim unitHor As Vector3 = RotationToDirection(Ped.Rotation)
                        unitHor.Z = 0
                        AttackTarget.Velocity = (Vector3.WorldUp * 2 + unitHor * 7 * System.Math.Max(1, FallDamageScale)) * knockbackScale
                        AttackTarget.ApplyForce(Vector3.WorldUp * 2 * knockbackScale)
                        ptfx_triggerOnEntity(Ped, AnimNames.ភᙉ, AnimNames.ឳᙉ, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.SKEL_R_Hand)), New Vector3(0, 0, 0), 2, 1)
                        playSoundFromEntity(-1, AnimNames.លᙉ, AttackTarget, "")
                        playSoundFromEntity(-1, AnimNames.ឝᙉ, AttackTarget, AnimNames.សᙉ)
                    End If
                    ' This sound plays for both ped and vehicle targets before the stage moves to
                    ' recovery.
                    playSoundFromEntity(-1, AnimNames.ឡᙉ, AttackTarget, AnimNames.ឣᙉ)
                    AttackStage = 103
                End If
            ElseIf AttackStage = 103 Then
                ' Once the recovery phase check fails, the animation is nearly frozen and stage
                ' 104 waits to end the sequence.
                If Not anim_isPlayingPedAnim(Ped, AnimNames.ឥᙉ, AnimNames.ឧᙉ, 0.257719069719315) Then
                    AttackStage = 104
                    anim_setAnimSpeed(Ped, AnimNames.ឩᙉ, AnimNames.ឫᙉ, 0.01)
                End If
            ElseIf AttackStage = 104 Then
                ' LastHideTime is set only when the strike animation starts, so this usually
                ' passes on the first tick in stage 104.
                If Now.Subtract(LastHideTime).TotalMilliseconds > 100 Then
                    StopChaseAnimations()
                End If
            End If
            'Finish animation when near end
            If IsRestartPending AndAlso anim_isPlayingPedAnim(Ped, AnimNames.ឭᙉ, AnimNames.ឯᙉ, 1) AndAlso Not anim_isPlayingPedAnim(Ped, AnimNames.ឱᙉ, AnimNames.awy, 0.229719087481499) Then
                StopChaseAnimations()
            End If
        End Sub

        ''' <summary>
        ''' Same stage flow, steering and hit effects as UpdateChaseSequence, but with its own
        ''' animation names and phase values (start 0.2638, hit 0.3118, recovery 0.3958, early
        ''' finish 0.3358).
        ''' </summary>
        Private Sub UpdateChaseSequenceAlt()
            Dim mDirToTarget As Vector3 = Vector3.Normalize(AttackTarget.Position - Ped.Position)
            If ClampVerticalAim AndAlso mDirToTarget.Z > 0 Then mDirToTarget.Z = 0
            If AttackStage < 103 Then
                If Not IsNearTarget(AttackTarget, 1.5) Then
                    If IsEngaged Then Ped.Velocity = mDirToTarget * 5
                Else 'Close now
                    If IsEngaged Then
                        If AttackTarget.Velocity.Length < 5 Then
                            IsEngaged = False
                            Ped.Velocity = Vector3.WorldDown * 5
                        End If
                    End If
                End If
                Dim targetOffset As Vector3
                If isPed(AttackTarget) AndAlso CanUseOffset Then
                    targetOffset = Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.5! + Vector3.RelativeTop * 0.5!) - AttackTarget.Position
                    If isEntInAir(AttackTarget) Then targetOffset.Z = 0
                End If
            End If
            If IsEngaged Then
                LastDirection = mDirToTarget
                ApplyDirection(mDirToTarget, True)
            End If
            If AttackStage = 101 Then
                If IsCombatActive OrElse Not anim_isPlayingPedAnim(Ped, AnimNames.axa, AnimNames.axc, 1) Then
                    IsCombatActive = False
                    anim_playPedAnim(Ped, AnimNames.axe, AnimNames.axg, 8, animFlags.unk2_air, False, 1, 0.263825327157974, True)
                    LastHideTime = Now
                Else
                    If Now.Subtract(LastHideTime).TotalMilliseconds < 150 AndAlso Not IsRestartPending Then
                        anim_setAnimSpeed(Ped, AnimNames.axi, AnimNames.axk, 0.01)
                        Ped.Velocity = AttackTarget.Velocity
                        Exit Sub
                    End If
                    If Not CanUseOffset AndAlso Not IsNearTarget(AttackTarget, 1.5) Then
                        anim_setAnimSpeed(Ped, AnimNames.axm, AnimNames.axo, 0.1)
                        Ped.Velocity = mDirToTarget * 25
                        Exit Sub
                    End If
                    anim_setAnimSpeed(Ped, AnimNames.axq, AnimNames.axs, 1.6)
                    AttackStage = 102
                End If
            ElseIf AttackStage = 102 Then
                If Not anim_isPlayingPedAnim(Ped, AnimNames.ៗᙉ, AnimNames.axv, 0.311825424432755) Then
                    anim_setAnimSpeed(Ped, AnimNames.axx, AnimNames.axz, 1)
                    Dim knockbackScale As Double = 1
                    If IsRestartPending Then knockbackScale = 0.2
                    If isPed(AttackTarget) Then
                        setPedToRagdoll(AttackTarget, 1000, 1000, 0, True, True, False)
                        THelper.playPainSound(AttackTarget, TPainType.pain_long)
                        ApplyDamage(AttackTarget, 200)
                        ptfx_triggerOnPedBone(AttackTarget, Bone.SKEL_Neck_1, AnimNames.ayb, AnimNames.ayd, New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.5, 1)
                        Dim mTKeepSpeed As New TKeepSpeed(AttackTarget, LastDirection * 25 * knockbackScale * System.Math.Max(1, FallDamageScale), 300, Bone.SKEL_ROOT, "")
                    Else
                        damageVehicleVisual(AttackTarget, Ped.Position, 200, 200, 0, 1, 0.2)
                        If AttackTarget.Model.IsHelicopter Then
                            setVehOutOfControl(AttackTarget, False, True)
                        ElseIf AttackTarget.Model.IsBoat Then
                            Native.Function.Call(Hash.SET_BOAT_ANCHOR, AttackTarget, False)
                        End If
                        Dim unitHor As Vector3 = RotationToDirection(Ped.Rotation)
                        unitHor.Z = 0
                        AttackTarget.Velocity = (Vector3.WorldUp * 2 + unitHor * 7 * System.Math.Max(1, FallDamageScale)) * knockbackScale
                        AttackTarget.ApplyForce(Vector3.WorldUp * 2 * knockbackScale)
                        ptfx_triggerOnEntity(Ped, AnimNames.ayf, AnimNames.ayh, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.SKEL_R_Hand)), New Vector3(0, 0, 0), 2, 1)
                        playSoundFromEntity(-1, AnimNames.ayj, AttackTarget, "")
                        playSoundFromEntity(-1, AnimNames.ayl, AttackTarget, AnimNames.ayn)
                    End If
                    playSoundFromEntity(-1, AnimNames.ayp, AttackTarget, AnimNames.ayr)
                    AttackStage = 103
                End If
            ElseIf AttackStage = 103 Then
                If Not anim_isPlayingPedAnim(Ped, AnimNames.ayt, AnimNames.ᠵᙉ, 0.39582559466362) Then
                    AttackStage = 104
                    anim_setAnimSpeed(Ped, AnimNames.ayw, AnimNames.ayy, 0.01)
                End If
            ElseIf AttackStage = 104 Then
                If Now.Subtract(LastHideTime).TotalMilliseconds > 100 Then
                    StopChaseAnimations()
                End If
            End If
            'Finish animation when near end
            If IsRestartPending AndAlso anim_isPlayingPedAnim(Ped, AnimNames.aza, AnimNames.azc, 1) AndAlso Not anim_isPlayingPedAnim(Ped, AnimNames.aze, AnimNames.azg, 0.335825473070145) Then
                StopChaseAnimations()
            End If
        End Sub

        Private Sub StopChaseAnimations()
            ' Acts only while a sequence is active, so a second call does nothing. All eleven
            ' animation pairs are stopped with blend 2 before ResetChase runs.
            If AttackStage > 0 Then
                AttackStage = 0
                anim_stopPedAnim(Ped, AnimNames.azh, AnimNames.azj, 2)
                anim_stopPedAnim(Ped, AnimNames.azl, AnimNames.azn, 2)
                anim_stopPedAnim(Ped, AnimNames.azp, AnimNames.ᠳᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.azs, AnimNames.azu, 2)
                anim_stopPedAnim(Ped, AnimNames.azv, AnimNames.ᠡᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᠣᙉ, AnimNames.ᠥᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᠧᙉ, AnimNames.ᠩᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᠫᙉ, AnimNames.ᠭᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᠯᙉ, AnimNames.ᠱᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᡵᙉ, AnimNames.ᡃᙉ, 2)
                anim_stopPedAnim(Ped, AnimNames.ᡅᙉ, AnimNames.ᡇᙉ, 2)
                ResetChase()
            End If
        End Sub

        Private Sub DrawDebugMarkers(drawLeft As Boolean, drawRight As Boolean)
            ' Cones are drawn at fixed offsets in hand-bone space. The flag named left uses
            ' IK_R_Hand and the one named right uses IK_L_Hand. Each direction is the normalized
            ' difference between two points in the same bone space.
            Dim offShoulder As New Vector3(0.359!, -0.024!, -0.133!)
            Dim forwardUnitLeft As Vector3, forwardUnitRight As Vector3
            Dim coordsShoulder As Vector3 = Ped.GetBoneCoord(Bone.IK_R_Hand, offShoulder)
            If drawLeft Then
                forwardUnitLeft = Vector3.Normalize(Ped.GetBoneCoord(Bone.IK_R_Hand, offShoulder + New Vector3(1, 0.04!, -0.57!)) - coordsShoulder)
                World.DrawMarker(MarkerType.UpsideDownCone, coordsShoulder, forwardUnitLeft, New Vector3(-90, 0, 0), New Vector3(0.11!, 0.12!, 0.55!), Color.Black)
            End If
            If drawRight Then
                Dim offArm As New Vector3(0.368!, -0.093!, 0.08!)
                Dim coordsArm As Vector3 = Ped.GetBoneCoord(Bone.IK_L_Hand, offArm)
                forwardUnitRight = Vector3.Normalize(Ped.GetBoneCoord(Bone.IK_L_Hand, offArm + New Vector3(3.299!, -0.074!, 2.627!)) - coordsArm)
                World.DrawMarker(MarkerType.UpsideDownCone, coordsArm, forwardUnitRight, New Vector3(-90, 0, 0), New Vector3(0.11!, 0.12!, 0.55!), Color.Black)
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when all four entities exist. Each missing one is created at
        ''' getCreationPos(100, 15, True), followed by a one-frame Script.Wait(0) before it is
        ''' checked.
        ''' </summary>
        Private Function SpawnDecoys() As Boolean
            If Not Exists(AltVehicle) Then
                Dim mdl As New Model(AnimNames.ᡉᙉ)
                mdl.Request()
                AltVehicle = World.CreateVehicle(mdl, getCreationPos(100, 15, True))
                Script.Wait(0)
            End If
            Dim hasAltVehicle As Boolean = Exists(AltVehicle)
            If hasAltVehicle Then
                ' Explode runs only on the call that first hides the vehicle, so later calls,
                ' which find it invisible, do not explode it again. Alpha 0 is set every time.
                If AltVehicle.IsVisible Then AltVehicle.IsVisible = False : AltVehicle.Explode()
                AltVehicle.Alpha = 0
            End If
            If Not Exists(DecoyVehicleB) Then
                Dim mdl As New Model(AnimNames.ᡋᙉ)
                mdl.Request()
                DecoyVehicleB = World.CreateVehicle(mdl, getCreationPos(100, 15, True))
                Script.Wait(0)
            End If
            Dim hasDecoyVehicleB As Boolean = Exists(DecoyVehicleB)
            If hasDecoyVehicleB Then
                If DecoyVehicleB.IsVisible Then DecoyVehicleB.IsVisible = False : DecoyVehicleB.Explode()
                DecoyVehicleB.Alpha = 0
            End If
            If Not Exists(AnchorProp) Then
                Dim mdl As New Model(AnimNames.ᡍᙉ)
                mdl.Request()
                AnchorProp = World.CreateProp(mdl, getCreationPos(100, 15, True), False, False)
                Script.Wait(0)
            End If
            Dim hasAnchorProp As Boolean = Exists(AnchorProp)
            If hasAnchorProp Then
                If AnchorProp.IsVisible Then AnchorProp.IsVisible = False
                AnchorProp.Alpha = 0
            End If
            If Not Exists(DecoyPropB) Then
                Dim mdl As New Model(AnimNames.ᡏᙉ)
                mdl.Request()
                DecoyPropB = World.CreateProp(mdl, getCreationPos(100, 15, True), False, False)
                Script.Wait(0)
            End If
            Dim hasDecoyPropB As Boolean = Exists(DecoyPropB)
            If hasDecoyPropB Then
                If DecoyPropB.IsVisible Then DecoyPropB.IsVisible = False
                DecoyPropB.Alpha = 0
            End If
            Return hasAltVehicle AndAlso hasDecoyVehicleB AndAlso hasAnchorProp AndAlso hasDecoyPropB
        End Function

        ''' <summary>
        ''' Dereferences both vehicles directly, so they must already exist, as SpawnDecoys reports.
        ''' They are attached to the right and left IK hand bones with zero offset and rotation,
        ''' then hidden again.
        ''' </summary>
        Private Sub AttachDecoysToPed()
            AltVehicle.AttachTo(Ped, Ped.GetBoneIndex(Bone.IK_R_Hand), New Vector3(0, 0, 0), Vector3.Zero)
            If AltVehicle.IsVisible Then AltVehicle.IsVisible = False
            AltVehicle.Alpha = 0

            DecoyVehicleB.AttachTo(Ped, Ped.GetBoneIndex(Bone.IK_L_Hand), New Vector3(0, 0, 0), Vector3.Zero)
            If DecoyVehicleB.IsVisible Then DecoyVehicleB.IsVisible = False
            DecoyVehicleB.Alpha = 0
        End Sub

        Private Sub PlayRunAnimation()
            ' IsDriving lets ResetChase know that the run animations need stopping. The looping
            ' animation is started once, and later calls only reset its speed to 1.
            IsDriving = True
            If Not anim_isPlayingPedAnim(Ped, VehicleAnimName, VehicleDict, 1) Then
                anim_playPedAnim(Ped, VehicleAnimName, VehicleDict, 8, animFlags.repeat, False, 1, 0, True)
            Else
                anim_setAnimSpeed(Ped, VehicleAnimName, VehicleDict, 1)
            End If
            ' DistanceToTarget is refreshed by TryMoveTowardTarget before this call. Within 25
            ' units an upper-body animation is layered on top.
            If DistanceToTarget < 25 Then
                If Not anim_isPlayingPedAnim(Ped, AnimNames.ᡑᙉ, AnimNames.ᡓᙉ, 1) Then
                    anim_playPedAnim(Ped, AnimNames.ᡕᙉ, AnimNames.ᡗᙉ, 8, animFlags.unk1_Controllable Or animFlags.unk5_Upperb, False, 1, 0, True)
                End If
            End If
        End Sub

        Public Sub ResetChase()
            ' The flag is consumed by TryMoveTowardTarget to restart its 2-second timer.
            ' Animations and speed are reset only when a run is in progress, and SpeedMultiplier
            ' goes back to its starting value of 15.
            IsResetRequested = True
            If IsDriving Then
                IsDriving = False
                StopRunAnimation()
                SpeedMultiplier = 15
            End If
        End Sub

        Private Sub StopRunAnimation()
            anim_stopPedAnim(Ped, VehicleAnimName, VehicleDict, 2)
            anim_stopPedAnim(Ped, AnimNames.ᡳᙉ, AnimNames.ᡛᙉ, 10)
        End Sub

        Public Function TryMoveTowardTarget(pTargetPos As Vector3) As Boolean
            ' Aiming or falling counts as a handled tick: it returns True with no movement. False
            ' is returned only by the 2-second timeout below.
            If IsAiming OrElse IsFalling() Then Return True
            ' LastStopTime stays current while the ped moves faster than 5, unless
            ' IgnoreStuckCheck is set.
            If Not IgnoreStuckCheck AndAlso Ped.Velocity.Length() > 5 Then
                LastStopTime = Now
            End If
            If IsResetRequested Then
                IsResetRequested = False
                LastSeatChange = Now
            End If
            ' LastSeatChange is refreshed only after a reset or a ground miss, so a continuous run
            ' is cut every 2 seconds. ResetChase sets the flag, and the next call restarts the
            ' timer and carries on.
            If Now.Subtract(LastSeatChange).TotalMilliseconds > 2000 Then
                ResetChase()
                Return False
            End If
            StopAnims()
            DistanceToTarget = Ped.Position.DistanceTo(pTargetPos)
            Dim mDirToTarget As Vector3 = Vector3.Normalize(pTargetPos - Ped.Position)
            ApplyDirection(mDirToTarget, False)
            Dim mDir As Vector3 = mDirToTarget
            ' Probe point 2 units ahead of and 1.5 units below the ped, tested against map
            ' geometry only.
            Dim expectedPos As Vector3 = Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 2) + Vector3.WorldDown * 1.5!

            Dim mRay As RaycastResult = World.Raycast(Ped.Position, expectedPos, IntersectOptions.Map)
            If mRay.DitHitAnything AndAlso Not CheckRecoveryNeeded() Then
                ' The vertical aim is set toward the ground hit 0.9 below the ped's position. With
                ' the ped at Z 10 and a hit at 8.6 this gives -0.5 and the ped descends; a hit at
                ' 9.5 gives +0.4 and it climbs. This is skipped when CheckRecoveryNeeded is true.
                mDir.Z = (Ped.Position.Z - 0.9 - mRay.HitCoords.Z) * -1
            End If
            If Not mRay.DitHitAnything Then
                ResetChase()
                LastSeatChange = Now
                ' With no ground ahead, RunTo and Initialize are issued only when stateCounter is
                ' a multiple of 200, not on every tick.
                If stateCounter Mod 200 = 0 Then
                    Ped.Task.RunTo(pTargetPos)
                    Initialize()
                End If
            Else
                PlayRunAnimation()
                ' Eases the vertical component by 10% per tick: from 0 toward -0.5 it goes to
                ' -0.05, then -0.095.
                smoothedZ += (mDir.Z - smoothedZ) * 0.1
                mDir.Z = smoothedZ

                Dim mSpeedMult As Double = SpeedMultiplier
                ' ForwardSpeed is a one-tick override that is cleared once used. Otherwise speed
                ' ramps by 1 per tick from 15 to 40, which takes 25 ticks. mDir is not
                ' renormalized after its Z changes.
                If ForwardSpeed <> 0 Then
                    mSpeedMult = ForwardSpeed
                    ForwardSpeed = 0
                End If
                Ped.Velocity = mDir * mSpeedMult
                If SpeedMultiplier < 40 Then SpeedMultiplier += 1
            End If
            Return True
        End Function

        Private Function GetChaseState() As RopeManager
            ' Created on first use, and the same stored instance is returned on every later call.
            If PhysicsForces Is Nothing Then
                PhysicsForces = New RopeManager
            End If
            Return PhysicsForces
        End Function

    End Class

End Class
