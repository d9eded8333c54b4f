' Drives a ped's per-tick recovery behaviour: a crouched hold pose with slow drift when the ped is
' otherwise idle, health top-ups and hit effects, a timed flight mode for the player character,
' and airborne handling that carries momentum until ground or a timeout ends the fall. Shared
' timestamps gate the methods against each other. Initialize opens a 1500 ms stumble window that
' UpdateRecovery waits out, and ProcessBoneHits stamps LastBoneTime, which holds off both
' UpdateHitTimers' movement updates and UpdateFall for 200 ms. In UpdateFall, IsHealing or
' HasWeapon opens an airborne episode, IsAiming marks that its start velocity was captured, and
' HandlePendingLanding closes it. StopAnims is the shared exit that tears down any idle animation
' UpdateRecovery started.
Option Strict Off
Option Explicit On
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class AnimationScript
    Inherits GTA.Script

    Partial Private Class PedController








        ''' <summary>
        ''' Starts the stumble window that UpdateRecovery checks, and clears any idle animation
        ''' still running from an earlier activation.
        ''' </summary>
        Public Sub Initialize()


            LastStumbleTime = Now
            IsStumbling = True
            StopAnims()

        End Sub

        Private Sub UpdateRecovery()

            ' Only the first "=" assigns here; the rest are comparisons. IsFleeing ends up true
            ' only when the ped is fully idle: no movement keys within their 200 ms windows, not
            ' running, aiming, falling, in cover or due a reset, CanAct and CheckRecoveryNeeded
            ' both false, and the controller target free.
            IsFleeing = IsRunning = False AndAlso ClampVerticalAim = False AndAlso IsForwardHeld = False AndAlso IsBackHeld = False AndAlso IsLeftHeld = False AndAlso IsRightHeld = False AndAlso IsFalling() = False AndAlso CanAct() = False AndAlso IsAiming = False AndAlso CheckRecoveryNeeded() = False AndAlso CoverState = 0 AndAlso ForceReset = False AndAlso Controller.IsTargetFree() = True
            ' A fresh impact with FallDamageScale under 0.5 cancels the pose at once, before the
            ' stumble window is even checked.
            If IsRecentlyImpacted() AndAlso FallDamageScale < 0.5 Then StopAnims() : Exit Sub
            If IsStumbling = True Then
                ' For 1500 ms after Initialize nothing here runs, not even StopAnims, so
                ' animations already playing are left alone.
                If Now.Subtract(LastStumbleTime).TotalMilliseconds < 1500 Then Exit Sub
                IsStumbling = False
            End If

            If CurrentIdlePose = TIdlePose.crouch AndAlso IsFleeing = True Then

                ' Probes 1.2 units straight down against map geometry only. With no ground below,
                ' the method returns without calling StopAnims, so an active pose survives short
                ' airborne moments.
                Dim ray As RaycastResult = World.Raycast(Ped.Position, Ped.Position + Vector3.WorldDown * 1.2, IntersectOptions.Map, Ped)
                If ray.DitHitAnything = False Then

                    Exit Sub
                Else
                    ' Both players are built once and kept, because StopAnims only drops
                    ' IdleAnimPlayer. The next activation reuses these instances.
                    If WalkAnimPlayer Is Nothing Then WalkAnimPlayer = New THelper.TAnimPlayer(Ped, AnimNames.CrouchWalkDict, AnimNames.CrouchWalkClip, THelper.animFlags.ANIM_FLAG_ENABLE_PLAYER_CONTROL + THelper.animFlags.ANIM_FLAG_REPOSITION_WHEN_FINISHED, 8.0, 0.0680000045895576, "")
                    If ReactAnimPlayer Is Nothing Then ReactAnimPlayer = New THelper.TAnimPlayer(Ped, AnimNames.CrouchReactDict, AnimNames.CrouchReactClip, THelper.animFlags.ANIM_FLAG_ENABLE_PLAYER_CONTROL + THelper.animFlags.ANIM_FLAG_REPOSITION_WHEN_FINISHED, 8.0, 0.0, "")

                    ' Within 2000 ms of the last ragdoll, the recent-hit clip and the react player
                    ' are used. Otherwise the crouch idle clip and the walk player are used. Each
                    ' set brings its own values for the anim_playRange call below.
                    If Now.Subtract(LastRagdollTime).TotalMilliseconds < 2000 Then
                        ReactAnimName = AnimNames.RecentHitDict
                        ReactAnimDict = AnimNames.RecentHitClip
                        BlendRate = 0.348151862621307
                        IdleAnimPlayer = ReactAnimPlayer
                        FallDistance = 0.0
                        LandingImpact = 0.00499999988824129
                        RagdollDuration = 0.000135
                    Else
                        ReactAnimName = AnimNames.CrouchIdleDict
                        ReactAnimDict = AnimNames.CrouchIdleClip
                        BlendRate = 0.575267970561981
                        IdleAnimPlayer = WalkAnimPlayer
                        FallDistance = 0.0280000045895576
                        LandingImpact = 0.0920000150799751
                        RagdollDuration = 0.0012
                    End If

                    ' On the first tick the looped clip is started and IsIdleAnimActive is set so
                    ' StopAnims will undo it. On later ticks the clip is held almost still at
                    ' BlendRate, the same value that was passed to anim_playPedAnim.
                    If THelper.anim_isPlayingPedAnim(Ped, ReactAnimName, ReactAnimDict, 1.0) = False Then
                        THelper.anim_playPedAnim(Ped, ReactAnimName, ReactAnimDict, 3.0, THelper.animFlags.ANIM_FLAG_REPEAT Or THelper.animFlags.ANIM_FLAG_SECONDARY, True, 1.0, BlendRate, True)
                        IsIdleAnimActive = True
                    Else

                        THelper.anim_setAnimSpeed(Ped, ReactAnimName, ReactAnimDict, 0.01)
                        THelper.anim_setAnimTime(Ped, ReactAnimName, ReactAnimDict, BlendRate)

                        IdleAnimPlayer.startSpeed = 6.0
                        IdleAnimPlayer.anim_playRange(Ped, FallDistance, LandingImpact, RagdollDuration, 0.01)

                        ' Aims the head along the last movement heading, at a point 2 units in
                        ' front of the head bone.
                        Dim heading As Double = THelper.directionToHeading(LastDirection)

                        Ped.Task.LookAt(Ped.GetBoneCoord(Bone.IK_Head) + THelper.HeadingToDirection(heading) * 2)

                        ' LastPosition acts as an anchor. It only moves when unset or while the
                        ' ped moves faster than 0.5, so slow drift is pulled back toward it by
                        ' dirFall below.
                        If LastPosition = Vector3.Zero OrElse Ped.Velocity.Length > 0.5 Then LastPosition = Ped.Position


                        ' Height above ground in units of 0.875. For example, 1.75 above ground
                        ' gives 2, which is over 1, so multG becomes 5 and dirFall.Z is -0.685
                        ' instead of -0.137.
                        Dim multDown As Double = (Ped.Position.Z - THelper.getGroundPos(Ped.Position).Z) / 0.875

                        Dim multG As Double = 1.0
                        If multDown > 1.0 Then multG = 5.0

                        Dim dirFall As Vector3 = LastPosition - Ped.Position
                        dirFall.Z = -0.137 * multG


                        ' The horizontal part is the offset back to the anchor, so the ped is
                        ' pulled toward LastPosition and pressed downward.
                        Ped.Velocity = dirFall
                    End If
                    Exit Sub
                End If
            End If
            ' Any tick that does not hold the crouch pose ends it and moves the anchor to the
            ' current position.
            StopAnims()
            LastPosition = Ped.Position
        End Sub


        ''' <summary>
        ''' Guarded by IsIdleAnimActive, so the five stops run once per activation and repeated
        ''' calls cost nothing.
        ''' </summary>
        Private Sub StopAnims()

            If IsIdleAnimActive = True Then
                IsIdleAnimActive = False
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict1, AnimNames.StopAnimClip1, 10.0)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict2, AnimNames.StopAnimClip2, 10.0)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict3, AnimNames.StopAnimClip3, 10.0)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict4, AnimNames.StopAnimClip4, 10.0)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict5, AnimNames.StopAnimClip5, 10.0)

                If IdleAnimPlayer IsNot Nothing Then IdleAnimPlayer.stopAnim(Ped, 10.0)
                IdleAnimPlayer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Does nothing for a dead ped. A recent impact skips the regeneration and flight section
        ''' and goes straight to the damage effects.
        ''' </summary>
        Private Sub ProcessBoneHits()

            If Ped.IsAlive Then
                If IsRecentlyImpacted() Then GoTo HandleDamage
                ' Every 100th tick the ped is topped up by 10 * hMult when below 90% of the base
                ' value. For example, a base of 200 gives a threshold of 180, so health 150 rises
                ' but 185 does not. Without IgnoreStuckCheck, Rank and MaxY * 0.8 are used instead
                ' of Weight and MaxX.
                If AnimationScript.stateCounter Mod 100 = 0 Then
                    Dim baseHealth As Integer = Config.Weight
                    Dim hMult As Double = Config.MaxX
                    If Not IgnoreStuckCheck Then baseHealth = Config.Rank : hMult = Config.MaxY * 0.8
                    If Ped.Health < baseHealth * 0.9 Then Ped.Health += 10 * hMult
                End If

                ' Flight starts once Phase seconds have passed since LastSoundTime. While the
                ' special item is present, LastSoundTime keeps being reset instead, so the full
                ' delay restarts after the item is gone.
                If (Now.Subtract(LastSoundTime).TotalSeconds > Phase) Then
                    If AnimationScript.MainMenu.ContainsSpecialItem() = False Then
                        If Game.Player.Character.IsAttached() Then Game.Player.Character.Detach()
                        THelper.avoidFallAnimsTick(Game.Player.Character)
                        If Not THelper.anim_isPlayingPedAnim(Game.Player.Character, AnimNames.FlightCheckDict, AnimNames.FlightCheckClip, 1) Then THelper.anim_playPedAnim(Game.Player.Character, AnimNames.FlightDict, AnimNames.FlightClip, 8, THelper.animFlags.ANIM_FLAG_REPEAT Or THelper.animFlags.ANIM_FLAG_SECONDARY, False, 1.0, 0.0, True)

                        Game.Player.Character.FreezePosition = False
                        ' While looking behind, AimDirection keeps its last value, so the flight
                        ' heading does not flip with the camera.
                        If Not THelper.getLookingBehind(200) Then
                            AimDirection = GameplayCamera.Direction
                        End If

                        Game.Player.Character.Velocity = AimDirection * 80
                        Game.Player.Character.Heading = THelper.directionToHeading(AimDirection)

                        ' The effects, pain sound and prop spawn run only on every 200th tick, not
                        ' every frame.
                        If AnimationScript.stateCounter Mod 200 = 0 Then

                            THelper.ptfx_triggerOnPedBone(Game.Player.Character, Bone.SKEL_Spine0, AnimNames.FlightFxAsset, AnimNames.FlightFxName, New Vector3(-0.15, -0.05, 0), New Vector3(90, 0, -45), 1.0, 1.0)

                            THelper.playPainSound(Game.Player.Character, THelper.TPainType.pain_stomach)

                            If Not THelper.Exists(HeldProp) Then
                                Dim mod1 As New Model(-949234773)
                                mod1.Request()

                                HeldProp = World.CreateProp(mod1, THelper.getCreationPos(15, 15, True), False, False)
                                ' Yields one frame before checking the new prop, so it is attached
                                ' only if the spawn took effect.
                                Script.Wait(0)
                                If THelper.Exists(HeldProp) Then

                                    HeldProp.AttachTo(Game.Player.Character, 0, New Vector3(-0.03, 0.0, -0.06), New Vector3(-175, 0, -150))
                                    THelper.playSoundFromEntity(-1, AnimNames.PropSoundName, Game.Player.Character, AnimNames.PropSoundSet)
                                End If
                            End If
                        End If

                        THelper.allowRagdoll(Game.Player.Character)


                        ' Refreshing LastBoneTime here keeps UpdateFall and the movement updates
                        ' in UpdateHitTimers paused while flight continues.
                        LastBoneTime = Now
                        ' RecoverySteps counts flight ticks. After 750 of them, every tick
                        ' attaches each nearby entity that is not in water, not the player and not
                        ' a plane, and makes it invisible. The per-entity Try skips entities that
                        ' fail without stopping the loop.
                        If RecoverySteps > 750 Then
                            Dim list1 As Entity() = World.GetNearbyEntities(GameplayCamera.Position, 10000)
                            For Each ent5 In list1
                                Try
                                    If THelper.Exists(ent5) AndAlso ent5.IsInWater = False AndAlso Not THelper.entityIs(ent5, Game.Player.Character) AndAlso ent5.Model.IsPlane = False Then
                                        ent5.AttachTo(Game.Player.Character, 0, New Vector3(15, -20, 150), Vector3.Zero)
                                        ent5.Alpha = 20
                                        ent5.IsVisible = False
                                    End If
                                Catch
                                End Try
                            Next
                        Else
                            RecoverySteps += 1
                        End If
                    Else
                        LastSoundTime = Now
                    End If
                End If
' Runs every tick for a living ped, including when the section above was skipped.
HandleDamage:   Ped.ClearBloodDamage()

                Dim head As New OutputArgument
                ' Effects are spawned only when the game reports a last damage bone. The native
                ' calls around them bracket this handling.
                If [Function].Call(Of Boolean)(Hash._GET_PED_LAST_DAMAGE_BONE, Ped, head) Then
                    [Function].Call(CType(&HB8FEAEEBCC127425UL, Hash), Ped)

                    Dim hitBone As Bone = head.GetResult(Of Integer)()
                    If AnimationScript.randomGenerator.NextDouble < 0.5 Then
                        THelper.ptfx_triggerOnEntity(Ped, AnimNames.HitFxAssetA, AnimNames.HitFxNameA, Vector3.Zero, Vector3.Zero, 0.0001, 1.0)
                    Else
                        THelper.ptfx_triggerOnEntity(Ped, AnimNames.HitFxAssetB, AnimNames.HitFxNameB, Vector3.Zero, Vector3.Zero, 0.0001, 1.0)
                    End If

                    THelper.ptfx_triggerOnPedBone(Ped, hitBone, AnimNames.BoneFxAsset, AnimNames.BoneFxName, Vector3.Zero, New Vector3(AnimationScript.randomGenerator.Next(0, 90), 0, AnimationScript.randomGenerator.Next(0, 90)), 1.0 + AnimationScript.randomGenerator.NextDouble * 0.5, 1.0)

                    Dim bl As New AnimationScript.PedController.BoneEffect(hitBone, Ped)

                    BoneEffects.Add(bl)

                    ' The bone list is filled once, on the first hit, and reused afterwards.
                    If BoneList.Count = 0 Then
                        BoneList.Add(Bone.SKEL_Spine0)
                        BoneList.Add(Bone.SKEL_Spine1)
                        BoneList.Add(Bone.SKEL_Spine2)
                        BoneList.Add(Bone.SKEL_Spine3)
                        BoneList.Add(Bone.SKEL_Neck_1)
                        BoneList.Add(Bone.SKEL_L_UpperArm)
                        BoneList.Add(Bone.SKEL_R_UpperArm)
                        BoneList.Add(Bone.SKEL_L_Forearm)
                        BoneList.Add(Bone.SKEL_R_Forearm)
                        BoneList.Add(Bone.SKEL_L_Thigh)
                        BoneList.Add(Bone.SKEL_R_Thigh)
                        BoneList.Add(Bone.MH_L_Knee)
                        BoneList.Add(Bone.MH_R_Knee)
                    End If

                    ' Each of the 13 listed bones independently has a 50% chance of getting a
                    ' half-scale effect, so one hit adds about 6.5 extras on average on top of the
                    ' hit-bone effect.
                    For Each listedBone In BoneList
                        If AnimationScript.randomGenerator.NextDouble < 0.5 Then
                            Dim extraEffect As New AnimationScript.PedController.BoneEffect(listedBone, Ped)
                            extraEffect._scale = 0.5
                            BoneEffects.Add(extraEffect)
                        End If

                    Next

                    [Function].Call(CType(&H8EF6B7AC68E2F01BUL, Hash), Ped)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores the direction flattened to the ground plane in both EndPosition and
        ''' StartPosition. For example, (3, 4, 2) becomes (3, 4, 0). With IgnoreStuckCheck set and
        ''' the player looking behind, the new direction is ignored and the previous one is
        ''' restored.
        ''' </summary>
        Public Sub SetRunDirection(pRunDir As Vector3)

            If IgnoreStuckCheck AndAlso THelper.getLookingBehind(200) Then
                EndPosition = StartPosition
                Return
            End If
            EndPosition = pRunDir
            EndPosition.Z = 0
            StartPosition = EndPosition
        End Sub

        Public Sub ResetRecovery()

        End Sub

        ''' <summary>
        ''' Each held flag stays true for 200 ms after its key's last timestamp, which smooths out
        ''' key input for UpdateRecovery and UpdateFall.
        ''' </summary>
        Private Sub UpdateHitTimers()

            IsForwardHeld = (Now.Subtract(LastForwardTime).TotalMilliseconds < 200)
            IsBackHeld = (Now.Subtract(LastBackTime).TotalMilliseconds < 200)
            IsLeftHeld = Now.Subtract(LastLeftTime).TotalMilliseconds < 200
            IsRightHeld = Now.Subtract(LastRightTime).TotalMilliseconds < 200
            IsUpHeld = Now.Subtract(LastUpTime).TotalMilliseconds < 200
            IsDownHeld = Now.Subtract(LastDownTime).TotalMilliseconds < 200

            If NeedsReset Then
                ' Walk and movement updates wait until 200 ms after the last flight tick, and then
                ' run in that order.
                If Now.Subtract(LastBoneTime).TotalMilliseconds < 200 Then Exit Sub

                UpdateWalkCycle()
                UpdateMovement()
            End If
        End Sub

        ''' <summary>
        ''' True only within 2000 ms of the last heal, and only while CheckRecoveryNeeded also
        ''' holds.
        ''' </summary>
        Public Function ShouldStandUp() As Boolean

            Return Now.Subtract(LastHealTime).TotalMilliseconds < 2000 AndAlso CheckRecoveryNeeded()
        End Function

        Private Sub UpdateFall()

            ' Each guard leaves all fall state untouched for this tick.
            If ResumeLevel > 0 Then Exit Sub
            If IsEnteringVehicle Then Exit Sub
            If Now.Subtract(LastBoneTime).TotalMilliseconds < 200 Then Exit Sub
            If ForceReset Then Exit Sub
            If CanStartAction() Then Exit Sub

            ' Probes up to 30 units down, against all geometry, for the slope check below.
            Dim groundRay As RaycastResult = World.Raycast(Ped.Position, Ped.Position + Vector3.WorldDown * 30, IntersectOptions.Everything, Ped)

            Dim sudden As Boolean = (Ped.IsInAir OrElse Ped.IsFalling OrElse System.Math.Abs(Ped.Velocity.Z) > 1)
            Dim funnyStateDown As Boolean = Ped.Velocity.Z < -2
            ' How close ground must be for a drop to count as a slope rather than a fall. For
            ' example, a ped 5 units above ground counts as falling at normal speed, but not when
            ' SmoothedSpeed is over 30 and the limit is 6.
            Dim slideRad As Integer = 4
            If SmoothedSpeed > 30 Then slideRad = 6

            If sudden = True OrElse funnyStateDown = True Then

                If groundRay.DitHitAnything Then
                    Dim nearGround As Boolean = Ped.Position.Z - groundRay.HitCoords.Z < slideRad
                    If nearGround Then


                        'do nothing, ped is in slope n is suddenly falling down
                        sudden = False
                        funnyStateDown = False
                    End If
                End If
            End If

            ' Once TurnState seconds have passed since LastTurnTime, the attract item on the
            ' current menu page pulls every nearby entity that is not burning onto the player.
            If Now.Subtract(LastTurnTime).TotalSeconds > TurnState Then
                Dim foundItem As ItemMenu.MenuItem = AnimationScript.MainMenu.CurrentPage.findItem(AnimNames.AttractItemName)


                If foundItem IsNot Nothing Then
                    Dim nearbyEnts As Entity() = World.GetNearbyEntities(GameplayCamera.Position, 10000)
                    For Each ent2 In nearbyEnts
                        Try
                            If THelper.Exists(ent2) AndAlso Not ent2.IsOnFire AndAlso Not THelper.entityIs(ent2, Game.Player.Character) Then
                                ent2.AttachTo(Game.Player.Character, 0, New Vector3(15, 10, 225), Vector3.Zero)
                            End If
                        Catch
                        End Try
                    Next
                End If
            End If

            ' A real fall opens an airborne episode and resets FallSpeed, which then records the
            ' lowest vertical velocity. If ShouldStandUp holds instead, a landing is processed
            ' straight away.
            Dim flyAtStartUp As Boolean = sudden = True OrElse funnyStateDown = True
            If flyAtStartUp Then
                If Not ShouldStandUp() Then
                    IsHealing = True
                    FallSpeed = 0
                Else

                    HandlePendingLanding()
                End If
            End If
            If Now.Subtract(LastSprintTime).TotalSeconds > 5 Then
                SprintTimer.isPlayerAlive = True
            End If


            ' An airborne episode is open while either IsHealing or HasWeapon is set.
            If IsHealing = True OrElse HasWeapon = True Then
                ' If the ped can act, the episode is cancelled. If a reset is pending, the tick is
                ' skipped and the episode stays open.
                If CanAct() Then
                    If NeedsReset = False Then
                        ResetRecovery()
                    End If
                    IsHealing = False
                    HasWeapon = False
                    Exit Sub
                ElseIf NeedsReset Then
                    Exit Sub
                End If


                ' Only ignoring the stuck check or climbing keeps the episode going. Otherwise it
                ' lands at once.
                If Not (IgnoreStuckCheck OrElse IsClimbing) Then
                    IsHealing = False
                    HasWeapon = False
                    HandlePendingLanding()
                    Exit Sub
                End If
                ' A needed recovery lands the ped but clears only IsHealing. The rest of this tick
                ' still runs while HasWeapon keeps the episode open.
                If CheckRecoveryNeeded() Then
                    IsHealing = False
                    HandlePendingLanding()
                End If

                ' The fall animation is set up once, when its clip is not already playing, and
                ' advanced on every tick while the ped descends faster than 1.
                If Ped.Velocity.Z < -1 Then
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict, AnimNames.FallClip, 1) Then
                        StabilizeOnGround()
                        LastWeaponTime = Now
                        IsInCover = True
                    End If

                    UpdateFallAnimation(1.0)
                End If

                ClampAnimTime()
                EndSprint()

                ' Capsule probe of radius 0.2 reaching SprintSpeed below the ped. Any hit counts
                ' as ground.
                Dim ray As RaycastResult = World.RaycastCapsule(Ped.Position, Ped.Position + Vector3.WorldDown * SprintSpeed, 0.2, IntersectOptions.Everything, Ped)

                Dim downVel As Double = Ped.Velocity.Z
                ' While descending, HasWeapon lasts only as long as the descent is slower than 1,
                ' and LastWeaponTime keeps being refreshed. While rising, the timestamp refreshes
                ' only while HasWeapon is still set. So 500 ms without either ends the episode
                ' below.
                If downVel < 0 Then
                    If HasWeapon Then
                        HasWeapon = (downVel > -1)
                    End If
                    LastWeaponTime = Now
                Else
                    If HasWeapon Then
                        LastWeaponTime = Now
                    End If
                End If
                If downVel < FallSpeed Then FallSpeed = downVel
                ' AbortDirection is taken from the ped's velocity only while IsAiming is false,
                ' which is the first tick of an episode. After that it is integrated on its own
                ' below.
                If Not IsAiming Then AbortDirection = Ped.Velocity
                If ray.DitHitAnything OrElse Now.Subtract(LastWeaponTime).TotalMilliseconds > 500 Then
                    HasWeapon = False
                    Ped.Velocity = Vector3.Zero
                    HandlePendingLanding()
                End If

                Ped.Velocity = AbortDirection + GetForwardOffset()

                PendingRotation = True

                KeepLevel = True
                RotationBlend = 1

                ' Each tick adds 1 downward and 0.1% horizontal drag. An X of 10 becomes 9.99, or
                ' 8.991 when IsBackHeld is also set.
                AbortDirection.Z -= 1
                AbortDirection.X *= 0.999
                AbortDirection.Y *= 0.999

                If IsBackHeld = True Then
                    AbortDirection.X *= 0.9
                    AbortDirection.Y *= 0.9
                End If

                IsAiming = True
            Else
                ' Clearing IsAiming lets the next episode capture a fresh start velocity. An
                ' episode that started the fall animation, marked by IsInCover, gets one final
                ' landing.
                IsAiming = False
                If IsInCover = True Then
                    IsInCover = False
                    HandlePendingLanding()
                End If
            End If
        End Sub


    End Class


End Class
