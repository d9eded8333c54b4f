' Drives per-tick animation state machines for a ped: a drop sequence keyed on DropLevel, a pull
' keyed on ClimbLevel, and grab hold and fall sequences keyed on AnimationMode, along with the
' rope handling those sequences use. TryGrab arms a grab by setting AnimationMode to 1 and storing
' the target point, target entity and approach direction. After that, RunHoldPhase or RunFallPhase
' must be called once per tick to advance it. Most steps poll whether a clip is playing, request
' playback until it is, then move to the next level and stamp a time used for later timeouts.
' Ropes made through CreateRope are tracked in ActiveRopes, so ResetAnimation, StopHoldAnims and
' the drop sequence can delete them together. Level 101 in both the pull and grab machines is the
' shared exit that stops clips and zeroes the level.
Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript

    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' Clip name paired with PrimaryAnimDict; StopAllAnimPlayers stops this clip along with its
        ''' fixed list, so whatever is assigned here is also cleared on reset.
        ''' </summary>
        Private PrimaryAnimName As String

        ''' <summary>
        ''' Advances the drop sequence by at most one level per call, so it must run every tick
        ''' while DropLevel is between 1 and 6; level 0 or any other value does nothing. Levels 1, 4
        ''' and 5 wait on clip state, and level 3 only stamps LastDropTime. Level 6 holds a frozen
        ''' pose until a timeout or a fast fall ends the whole action through ResetAnimation.
        ''' </summary>
        Private Sub RunSequenceStep()

            If DropLevel = 1 Then
                ' Until the checked clip reports as playing, playback is requested again on each
                ' tick. Once it plays, the ropes are dropped and the level advances, so rope
                ' clearing happens only on that transition.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SeqDict1, AnimNames.SeqClip1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.SeqDict2, AnimNames.SeqClip2, 8, THelper.animFlags.unk2_air, False, 1, 0.204988047480583, True)
                Else
                    DropLevel = 2
                    ClearRopes()
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SeqDict3, AnimNames.SeqClip3, 1.2)
                End If

            ElseIf DropLevel = 2 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SeqDict4, AnimNames.SeqClip4, 0.7) Then
                    DropLevel = 3
                End If

            ElseIf DropLevel = 3 Then
                DropLevel = 4
                LastDropTime = Now

            ElseIf DropLevel = 4 Then

                ' With IgnoreStuckCheck off, the level 6 hold is capped at 500 ms; with it on,
                ' DelayMilliseconds keeps whatever value it already had.
                If Not IgnoreStuckCheck Then
                    DelayMilliseconds = 500
                End If

                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SeqDict5, AnimNames.SeqClip5, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.SeqDict6, AnimNames.SeqClip6, 3, THelper.animFlags.unk2_air, False, 1, 0.300606667995453, True)
                Else
                    DropLevel = 5
                    THelper.anim_stopPedAnim(Ped, AnimNames.SeqDict7, AnimNames.SeqClip7, 1)
                End If

            ElseIf DropLevel = 5 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SeqDict8, AnimNames.SeqClip8, 0.306606590747833) Then
                    DropLevel = 6
                    LastDropTime = Now
                End If

            ElseIf DropLevel = 6 Then

                ' Speed 0 freezes the clip so the pose holds while the timeout runs.
                THelper.anim_setAnimSpeed(Ped, AnimNames.SeqDict9, AnimNames.SeqClip9, 0)

                Dim limit As Double = DelayMilliseconds
                ' A recent impact shortens the wait to 500 ms regardless of DelayMilliseconds. For
                ' example, with DelayMilliseconds at 2000 and an impact, the hold ends after 500
                ' ms instead of 2000.
                If IsRecentlyImpacted() Then
                    limit = 500
                End If

                Dim elapsed As TimeSpan = Now.Subtract(LastDropTime)
                ' A downward speed beyond 15 ends the hold before the timeout, so a ped falling
                ' fast is not left frozen mid-air.
                If elapsed.TotalMilliseconds > limit OrElse Ped.Velocity.Z < -15 Then
                    ResetAnimation()
                    THelper.anim_stopPedAnim(Ped, AnimNames.SeqDict10, AnimNames.SeqClip10, 1)
                End If

            End If

        End Sub

        ''' <summary>
        ''' True when no action is active (ActionCode is 0), or when the drop sequence has sat at
        ''' level 6 for more than 500 ms. For example, ActionCode 3 at DropLevel 6 with 600 ms
        ''' elapsed gives True, while the same at 400 ms, or at DropLevel 5, gives False.
        ''' </summary>
        Private Function CheckSequenceTimeout() As Boolean

            Return Not (ActionCode <> 0 AndAlso (DropLevel <> 6 OrElse Now.Subtract(LastDropTime).TotalMilliseconds <= 500))

        End Function

        ''' <summary>
        ''' Does nothing unless ActionCode is positive, so it can be called defensively, as TryGrab
        ''' does. It halves AbortDirection and keeps 70% of the ped's velocity, so a ped moving at
        ''' 20 keeps moving at 14 rather than stopping dead. It then deletes ropes, stops every
        ''' known clip and drops LinkedEntity.
        ''' </summary>
        Public Sub ResetAnimation()

            If ActionCode > 0 Then
                ActionCode = 0
                DropLevel = 0
                AbortDirection *= 0.5F
                Ped.Velocity *= 0.7F
                ClearRopes()
                StopAllAnimPlayers()
                UpdateFallAnimation(0.5)
                LinkedEntity = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Each player is null-checked because any of them may not exist yet. The fixed clips, the
        ''' primary clip and the look clip are always stopped, all with the same blend value of 2.
        ''' </summary>
        Private Sub StopAllAnimPlayers()

            If FirstAnimPlayer IsNot Nothing Then
                FirstAnimPlayer.stopAnim(Ped, 2)
            End If
            If GrabAnimPlayer IsNot Nothing Then
                GrabAnimPlayer.stopAnim(Ped, 2)
            End If
            If ThirdAnimPlayer IsNot Nothing Then
                ThirdAnimPlayer.stopAnim(Ped, 2)
            End If

            THelper.anim_stopPedAnim(Ped, AnimNames.StopDict1, AnimNames.StopClip1, 2)
            THelper.anim_stopPedAnim(Ped, AnimNames.StopDict2, AnimNames.StopClip2, 2)
            THelper.anim_stopPedAnim(Ped, AnimNames.StopDict3, AnimNames.StopClip3, 2)
            THelper.anim_stopPedAnim(Ped, AnimNames.StopDict4, AnimNames.StopClip4, 2)
            THelper.anim_stopPedAnim(Ped, AnimNames.StopDict5, AnimNames.StopClip5, 2)
            THelper.anim_stopPedAnim(Ped, PrimaryAnimDict, PrimaryAnimName, 2)
            THelper.anim_stopPedAnim(Ped, LookAnimDict, LookAnimName, 2)

        End Sub

        ''' <summary>
        ''' Only the first call while no pull runs records the direction and starts the pull at
        ''' level 1. Later calls during a pull are ignored until StopPullAnim zeroes ClimbLevel.
        ''' </summary>
        Private Sub SetPullDirection(direction As Vector3)

            If ClimbLevel = 0 Then
                ClimbOrigin = direction
                ClimbLevel = 1
            End If

        End Sub

        Private Function IsPulling() As Boolean

            Return ClimbLevel > 0

        End Function

        ''' <summary>
        ''' Must be called once per tick while IsPulling is true. With ClampVerticalAim set, level 1
        ''' jumps straight to 101 and the pull ends with no clip and no push.
        ''' </summary>
        Private Sub RunPullPhase()

            If ClimbLevel = 1 Then
                If Not ClampVerticalAim Then
                    ClimbLevel = 2
                Else
                    ClimbLevel = 101
                End If
            ElseIf ClimbLevel = 2 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullDict1, AnimNames.PullClip1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.PullDict2, AnimNames.PullClip2, 8, THelper.animFlags.unk2_air, False, 1, 0.103667065501213, True)
                Else
                    ClimbLevel = 3
                End If
            ElseIf ClimbLevel = 3 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullDict3, AnimNames.PullClip3, 0.211999893188477) Then
                    ClimbLevel = 4
                End If
            ElseIf ClimbLevel = 4 Then
                ' Plays the clip at AimSpeed and, once it is playing, nearly freezes it and stamps
                ' LastClimbTime to start the timed push.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullDict4, AnimNames.PullClip4, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.PullDict5, AnimNames.PullClip5, 8, THelper.animFlags.unk2_air, False, 1, AimSpeed, True)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.PullDict6, AnimNames.PullClip6, 0.01)
                    LastClimbTime = Now
                    ClimbLevel = 5
                End If
            ElseIf ClimbLevel = 5 Then
                ' ClimbFrames is compared against elapsed milliseconds. Inside that window the
                ' ped's velocity is reset every tick to ClimbOrigin scaled by 35 and ClimbSpeed;
                ' for example, a unit upward direction with ClimbSpeed 2 gives an upward velocity
                ' of 70.
                Dim elapsed As TimeSpan = Now.Subtract(LastClimbTime)
                If elapsed.TotalMilliseconds > ClimbFrames Then
                    ClimbLevel = 101
                Else
                    Ped.Velocity = ClimbOrigin * 35.0F * CSng(ClimbSpeed)
                End If
            ElseIf ClimbLevel = 101 Then
                StopPullAnim()
            End If

        End Sub

        ''' <summary>
        ''' Guarded on ClimbLevel so it can be called when no pull is running without stopping the
        ''' clip again.
        ''' </summary>
        Private Sub StopPullAnim()

            If ClimbLevel > 0 Then
                ClimbLevel = 0
                THelper.anim_stopPedAnim(Ped, AnimNames.PullDict7, AnimNames.PullClip7, 2)
            End If

        End Sub

        ''' <summary>
        ''' Starts a grab toward pPos, or toward ent's position when ent exists. Any running action
        ''' is reset first. The call then gives up if the target is not free, if CanAct returns True
        ''' while pIgnoreAttackInProgress is not set, if decoys cannot be spawned, if the aux prop
        ''' check fails, or if pPos is the zero vector.
        ''' </summary>
        Public Sub TryGrab(pPos As Vector3, ent As Entity, Optional pIgnoreAttackInProgress As Boolean = False)

            If ActionCode > 0 Then
                ResetAnimation()
            End If

            If Not Controller.IsTargetFree() Then
                Return
            End If

            If ForceReset Then
                StopHugging(True)
            End If

            If Not pIgnoreAttackInProgress AndAlso CanAct() Then
                Return
            ElseIf Not SpawnDecoys() Then
                Return
            ElseIf Not THelper.checkPTFXPropAux() Then
                Return
            ElseIf pPos = Vector3.Zero Then
                Return
            End If

            ' These two calls run whenever the guards pass, even while a grab is under way and
            ' AnimationMode is nonzero.
            StopLoopAnims()
            AttachDecoysToPed()

            ' A new grab is armed only from mode 0; a call during a running grab keeps the
            ' existing target and direction.
            If AnimationMode = 0 Then

                AnimationMode = 1
                SwimOffset = pPos
                SwimTarget = ent
                If THelper.Exists(SwimTarget) Then
                    SwimOffset = SwimTarget.Position
                End If

                ApproachDirection = Vector3.Normalize(SwimOffset - Ped.Position)

                Dim pedPosition As Vector3 = Ped.Position
                Dim distance As Double = pedPosition.DistanceTo(SwimOffset)

                SwimDepth = 0
                BlendWeight = 1
                Buoyancy = 0
                DampingFactor = 1

                ' Attach mode 1 is chosen for a target below the ped and within 50 units. For
                ' example, a target 10 units directly below gives a direction Z of -1 and a
                ' distance of 10, so mode 1; the same target 60 units away gives mode 2.
                If ApproachDirection.Z < 0 AndAlso distance < 50 Then
                    AttachMode = 1
                Else
                    AttachMode = 2
                End If

                ' A pending mode overrides that choice for this grab only and is consumed, so the
                ' next grab goes back to the distance rule.
                If PendingAttachMode <> 0 Then
                    AttachMode = PendingAttachMode
                    PendingAttachMode = 0
                End If

                LengthScale = 1
                EndLaunch()

                LastSwimTime = Now
                AttachState = 1

            End If

        End Sub

        ''' <summary>
        ''' Grab hold sequence, called once per tick while AnimationMode is nonzero. Modes 1 to 6
        ''' step through wind-up, rope attachment and release poses, using 250, 1500 and 1000 ms
        ''' timers stamped in LastSwimTime. Mode 101 ends the grab.
        ''' </summary>
        Private Sub RunHoldPhase()

            If AnimationMode = 1 Then

                SwimDepth = 45
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict1, AnimNames.HoldClip1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.HoldDict2, AnimNames.HoldClip2, 8, THelper.animFlags.unk2_air, False, 1, AimSpeed, True)
                Else

                    THelper.anim_setAnimSpeed(Ped, AnimNames.HoldDict3, AnimNames.HoldClip3, 0)

                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict4, AnimNames.HoldClip4, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.HoldDict5, AnimNames.HoldClip5, 8, THelper.animFlags.upperBody Or THelper.animFlags.secondaryTask, False, 1, 0, True)
                    Else
                        ' Once both clips play, the cue sounds and two ropes are attached:
                        ' AnchorProp to DecoyVehicleB, and DecoyPropB to AltVehicle, both anchored
                        ' at the target.
                        AnimationMode = 2
                        PlayCueSound()
                        AttachSecondVehicle(SwimOffset, SwimTarget)
                        AttachFirstVehicle(SwimOffset, SwimTarget)
                        LastSwimTime = Now
                    End If

                End If

            ElseIf AnimationMode = 2 Then

                THelper.anim_setAnimSpeed(Ped, AnimNames.HoldDict6, AnimNames.HoldClip6, 1.5)

                Dim elapsed As TimeSpan = Now.Subtract(LastSwimTime)
                ' Mode 2 lasts at most 250 ms, or less if the checked clip stops reporting as
                ' playing.
                If elapsed.TotalMilliseconds > 250 OrElse Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict7, AnimNames.HoldClip7, 0.02) Then
                    AnimationMode = 3
                End If

            ElseIf AnimationMode = 3 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict8, AnimNames.HoldClip8, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.HoldDict9, AnimNames.HoldClip9, 8, THelper.animFlags.upperBody Or THelper.animFlags.secondaryTask, False, 1, 0.096, True)
                Else
                    AnimationMode = 4
                End If

            ElseIf AnimationMode = 4 Then

                ' While the check holds, the clip runs at speed 2. When it fails, the clip is
                ' nearly frozen, depth and weight drop, and the ropes are attached again with a
                ' fresh timer for the 1500 ms wait in mode 5.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict10, AnimNames.HoldClip10, 0.391169190406799) Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.HoldDict11, AnimNames.HoldClip11, 0.01)
                    SwimDepth = 25
                    BlendWeight = 0.25
                    AnimationMode = 5

                    AttachSecondVehicle(SwimOffset, SwimTarget)
                    AttachFirstVehicle(SwimOffset, SwimTarget)
                    LastSwimTime = Now
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.HoldDict12, AnimNames.HoldClip12, 2)
                End If

            ElseIf AnimationMode = 5 Then

                Dim elapsed As TimeSpan = Now.Subtract(LastSwimTime)
                If elapsed.TotalMilliseconds > 1500 Then
                    SwimDepth = 0
                    BlendWeight = 0.5

                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HoldDict13, AnimNames.HoldClip13, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.HoldDict14, AnimNames.HoldClip14, 2, THelper.animFlags.upperBody Or THelper.animFlags.secondaryTask, False, 1, 0.0120000001043081, True)
                    Else
                        AnimationMode = 6
                        LastSwimTime = Now
                    End If
                End If

            ElseIf AnimationMode = 6 Then

                ' Once the clip passes 0.15 of its time it is nearly frozen; after 1000 ms in this
                ' mode the grab ends.
                If THelper.anim_getAnimTime(Ped, AnimNames.HoldDict15, AnimNames.HoldClip15) > 0.15 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.HoldDict16, AnimNames.HoldClip16, 0.001)
                End If

                Dim elapsed As TimeSpan = Now.Subtract(LastSwimTime)
                If elapsed.TotalMilliseconds > 1000 Then
                    AnimationMode = 101
                End If

            ElseIf AnimationMode = 101 Then

                ' StopHoldAnims sets AnimationMode to 0, so this branch runs for a single tick and
                ' the push toward the target below is skipped on that tick.
                StopHoldAnims(10)

                If Not ClampVerticalAim Then
                    Ped.Velocity = Vector3.WorldDown
                    FallSpeed = -50
                    IsCrawling = True
                    StartImpactTimer()
                End If

            End If

            ' In modes 3 to 6 the ped is driven along ApproachDirection at 80 each tick, with its
            ' max speed raised to 200 so that velocity is not capped. Coming within 1.5 of the
            ' target, or touching the target entity, switches to 101, which is handled on the next
            ' call.
            If AnimationMode > 2 Then

                THelper.setEntMaxSpeed(Ped, 200)
                Ped.Velocity = ApproachDirection * 80.0F
                If Ped.Position.DistanceTo(SwimOffset) < 1.5 OrElse (THelper.Exists(SwimTarget) AndAlso SwimTarget.IsTouching(Ped)) Then
                    AnimationMode = 101
                End If

            End If

        End Sub

        ''' <summary>
        ''' Grab sequence that attaches only the DecoyPropB-to-AltVehicle rope, and drives SwimDepth
        ''' and Buoyancy negative while the ped travels.
        ''' </summary>
        Private Sub RunFallPhase()

            If AnimationMode = 1 Then

                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict1, AnimNames.FallClip1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.FallDict2, AnimNames.FallClip2, 8, THelper.animFlags.unk2_air, False, 1, AimSpeed, True)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.FallDict3, AnimNames.FallClip3, 0)

                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict4, AnimNames.FallClip4, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.FallDict5, AnimNames.FallClip5, 8, THelper.animFlags.upperBody Or THelper.animFlags.secondaryTask, False, 1, 0.143032878637314, True)
                    Else
                        AnimationMode = 2
                        PlayCueSound()
                        AttachFirstVehicle(SwimOffset, SwimTarget)
                        LastSwimTime = Now
                    End If
                End If

            ElseIf AnimationMode = 2 Then

                ' For the first 200 ms the clip is pinned at a fixed time with near-zero speed so
                ' the pose stays put; after that the mode jumps straight to 4.
                Dim elapsed As TimeSpan = Now.Subtract(LastSwimTime)
                If elapsed.TotalMilliseconds < 200 Then

                    THelper.anim_setAnimSpeed(Ped, AnimNames.FallDict6, AnimNames.FallClip6, 0.001)
                    THelper.anim_setAnimTime(Ped, AnimNames.FallDict7, AnimNames.FallClip7, 0.143032878637314)

                Else
                    AnimationMode = 4
                    SwimDepth = -5
                    BlendWeight = 0.5
                    Buoyancy = -25
                    DampingFactor = 1

                    THelper.anim_stopPedAnim(Ped, AnimNames.FallDict8, AnimNames.FallClip8, 2)

                    LastSwimTime = Now

                End If

            ElseIf AnimationMode = 3 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict9, AnimNames.FallClip9, 0.222032785415649) Then
                    AnimationMode = 4
                    THelper.anim_setAnimTime(Ped, AnimNames.FallDict10, AnimNames.FallClip10, 0.222032785415649)
                    THelper.anim_setAnimSpeed(Ped, AnimNames.FallDict11, AnimNames.FallClip11, 0.01)
                End If

            ElseIf AnimationMode = 4 Then

                ' Recomputed every tick: SwimDepth is -100 while the ped descends faster than 1
                ' and -80 otherwise. BlendWeight and Buoyancy override the values set on entry to
                ' this mode.
                If Ped.Velocity.Z < -1 Then
                    SwimDepth = -100
                Else
                    SwimDepth = -80
                End If

                BlendWeight = 1.5
                Buoyancy = -10

                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict12, AnimNames.FallClip12, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.FallDict13, AnimNames.FallClip13, 8, THelper.animFlags.unk2_air, False, 1, 0.0347190424799919, True)
                Else
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallDict14, AnimNames.FallClip14, 0.15080252289772) Then
                        THelper.anim_setAnimSpeed(Ped, AnimNames.FallDict15, AnimNames.FallClip15, 0.001)
                    Else
                        THelper.anim_setAnimSpeed(Ped, AnimNames.FallDict16, AnimNames.FallClip16, 0.5)
                    End If
                End If

            ElseIf AnimationMode = 101 Then
                ' Within 2 units of the target, the velocity is set downward before the clips
                ' stop; the same assignment follows below when ClampVerticalAim is off.
                If Ped.Position.DistanceTo(SwimOffset) < 2 Then
                    Ped.Velocity = Vector3.WorldDown
                End If

                StopHoldAnims(2)

                If Not ClampVerticalAim Then
                    Ped.Velocity = Vector3.WorldDown
                    FallSpeed = -50
                    IsCrawling = True
                    StartImpactTimer()
                End If
            End If

            If AnimationMode > 2 Then

                THelper.setEntMaxSpeed(Ped, 200)

                Ped.Velocity = ApproachDirection * 80.0F
                If Ped.Position.DistanceTo(SwimOffset) < 1.5 OrElse (THelper.Exists(SwimTarget) AndAlso SwimTarget.IsTouching(Ped)) Then
                    AnimationMode = 101
                End If

            End If

        End Sub

        ''' <summary>
        ''' Acts only while a grab is running, and resets AnimationMode and AttachState before
        ''' stopping clips, so a second call does nothing. blendOut is passed to every stop; the
        ''' hold sequence passes 10 and the fall sequence passes 2.
        ''' </summary>
        Private Sub StopHoldAnims(Optional blendOut As Double = 2)

            If AnimationMode > 0 Then
                AnimationMode = 0
                AttachState = 0

                ' The first three release clips are left running when ClampVerticalAim is set,
                ' unless an attack stage is active or ForceReset is set. The remaining four are
                ' always stopped.
                If Not ClampVerticalAim OrElse AttackStage > 0 OrElse ForceReset Then
                    THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict1, AnimNames.ReleaseClip1, blendOut)
                    THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict2, AnimNames.ReleaseClip2, blendOut)
                    THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict3, AnimNames.ReleaseClip3, blendOut)
                End If

                THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict4, AnimNames.ReleaseClip4, blendOut)
                THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict5, AnimNames.ReleaseClip5, blendOut)
                THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict6, AnimNames.ReleaseClip6, blendOut)
                THelper.anim_stopPedAnim(Ped, AnimNames.ReleaseDict7, AnimNames.ReleaseClip7, blendOut)

                ClearRopes()
            End If

        End Sub

        ''' <summary>
        ''' Anchors DecoyPropB on the target entity when it exists, otherwise on the shared aux prop
        ''' at an offset derived from position, then ropes it to the ped at GrabBoneName. If there
        ''' is no target and the aux prop check fails, nothing is attached and no rope is made.
        ''' </summary>
        Private Sub AttachGrabProp(position As Vector3, target As Entity)

            If THelper.Exists(target) Then
                DecoyPropB.AttachTo(target, 0)
            ElseIf Not THelper.checkPTFXPropAux() Then
                Return
            Else
                DecoyPropB.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(position), Vector3.Zero)
            End If

            CreateRope(DecoyPropB.Position, DecoyPropB, Ped.Position, Ped, Vector3.Zero, Vector3.Zero, Nothing, AnimNames.GrabBoneName)

        End Sub

        ''' <summary>
        ''' Same as AttachGrabProp, except that the ped end of the rope uses GrabAnimBoneName.
        ''' </summary>
        Private Sub AttachGrabPropWithAnim(position As Vector3, target As Entity)

            If THelper.Exists(target) Then
                DecoyPropB.AttachTo(target, 0)
            ElseIf Not THelper.checkPTFXPropAux() Then
                Return
            Else
                DecoyPropB.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(position), Vector3.Zero)
            End If

            CreateRope(DecoyPropB.Position, DecoyPropB, Ped.Position, Ped, Vector3.Zero, Vector3.Zero, Nothing, AnimNames.GrabAnimBoneName)

        End Sub

        ''' <summary>
        ''' Anchors DecoyPropB as the grab helpers do, but ropes it to AltVehicle with no offsets or
        ''' bones.
        ''' </summary>
        Private Sub AttachFirstVehicle(position As Vector3, target As Entity)

            If THelper.Exists(target) Then
                DecoyPropB.AttachTo(target, 0)
            ElseIf Not THelper.checkPTFXPropAux() Then
                Return
            Else
                DecoyPropB.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(position), Vector3.Zero)
            End If

            CreateRope(DecoyPropB.Position, DecoyPropB, AltVehicle.Position, AltVehicle, Nothing, Nothing, Nothing, Nothing)

        End Sub

        Private Sub AttachSecondVehicle(position As Vector3, target As Entity)

            ' AnchorProp is detached first so a repeated call, as in modes 1 and 4 of the hold
            ' sequence, can re-anchor it. If the aux prop check then fails, it stays detached and
            ' no rope is made.
            AnchorProp.Detach()

            If THelper.Exists(target) Then
                AnchorProp.AttachTo(target, 0)
            ElseIf Not THelper.checkPTFXPropAux() Then
                Return
            Else
                AnchorProp.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(position), Vector3.Zero)
            End If

            CreateRope(AnchorProp.Position, AnchorProp, DecoyVehicleB.Position, DecoyVehicleB, Nothing, Nothing, Nothing, Nothing)

        End Sub

        ''' <summary>
        ''' Each new rope is added to ActiveRopes right after creation, before it is attached, so
        ''' ClearRopes can delete it later.
        ''' </summary>
        Private Sub CreateRope(propPosition As Vector3, prop As Entity, targetPosition As Vector3, target As Entity, Optional propOffset As Vector3 = Nothing, Optional targetOffset As Vector3 = Nothing, Optional propBone As String = Nothing, Optional targetBone As String = Nothing)

            ' CreateRopeBetween takes the target end first. AttachRope keeps the same
            ' target-then-prop order for entities, offsets and bones, so targetBone lands on the
            ' target entity, which is the Ped in the grab helpers.
            Dim newRope As Rope = GetChaseState().CreateRopeBetween(targetPosition, propPosition, 1.25, 0, False, 4)
            ActiveRopes.Add(newRope)

            GetChaseState().AttachRope(newRope, target, prop, 1, 0, targetOffset, propOffset, targetBone, propBone)

        End Sub

        ''' <summary>
        ''' Deletes every tracked rope and then empties the list, so a repeated call finds nothing
        ''' to delete and an empty list is a no-op.
        ''' </summary>
        Private Sub ClearRopes()

            For Each ropeItem As Rope In ActiveRopes
                ropeItem.Delete()
            Next

            ActiveRopes.Clear()

        End Sub

    End Class

End Class
