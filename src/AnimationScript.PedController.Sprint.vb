' Drives a ped's scripted running and launch movement on each tick. UpdateSprint picks one of
' three paths: a backward walk, a looped run or sprint animation with a velocity it sets itself,
' or ending the run through EndSprint. StartLaunch loads the launch state (ResumeLevel,
' AbortDirection, AbortSpeed and the timestamps), and UpdateLaunch then steps ResumeLevel from 1
' to 4 until a time limit calls EndLaunch. The nested BoneEffect draws timed markers at a bone.
' The nested DebrisSpawn moves a point toward a target and catches or pushes the entities it
' touches, then plays effects and removes itself from the owner's ImpactRecords. The fields
' IsRunning, WalkSpeed, CurrentSprint and ResumeLevel carry state between these calls.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        '===============================================================================================================
        '===============================================================================================================

        'sprint

        '===============================================================

        '===============================================================
        Private Sub UpdateSprint()
            ' While IsEnteringVehicle is set the whole tick does nothing, and ForceReset also
            ' returns. Only the last branch runs the sprint logic.
            If IsEnteringVehicle Then

            ElseIf ForceReset Then
                Return
            Else

                ' Captured once so that the early exit below and the LastPauseTime update further
                ' down see the same result.
                Dim pCanStart As Boolean = CanStartAction()
                ' A blocked start during a launch (ResumeLevel above 0), while aiming, or with
                ' ClampVerticalAim ends any run before the other checks.
                If pCanStart = False AndAlso (ResumeLevel > 0 OrElse IsAiming OrElse ClampVerticalAim) Then
                    EndSprint()
                    Return
                End If

                ' When CanAct returns True the tick stops here, so everything below runs only when
                ' it returns False.
                If CanAct() = True Then Return

                '===============================================================
                'jogging
                Dim pNow As Date = Now
                ' The backward walk needs LastRunTime within 200 ms. For example, 150 ms ago with
                ' back held takes this branch, while 250 ms ago falls through to the run logic.
                Dim dif As TimeSpan = pNow.Subtract(LastRunTime)
                If dif.TotalMilliseconds < 200 AndAlso IsBackHeld AndAlso NeedsReset = False AndAlso Not CheckRecoveryNeeded() Then
                    IsWalkingBack = True
                    ' Playing only when the check animation is absent keeps the walk-back clip
                    ' from restarting on every tick.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.WalkBackCheckDict, AnimNames.WalkBackCheckAnim, 1) Then
                        anim_playPedAnim(Ped, AnimNames.WalkBackDict, AnimNames.WalkBackAnim, 8, animFlags.unk2_air, False, 1, 0, True)
                    End If

                Else

                    ' Leaving the walk-back path stops its clip exactly once, because StopIdleAnim
                    ' clears IsWalkingBack.
                    StopIdleAnim()

                    ' The walk level is treated as not running, so only run and sprint reach the
                    ' velocity code.
                    If CurrentSprint <> TSprintLevel.walk Then
                        ' AndAlso binds tighter than OrElse, so this ends the sprint when all four
                        ' direction flags are False, or when a reset or recovery is needed.
                        If IsForwardHeld = False AndAlso IsBackHeld = False AndAlso IsLeftHeld = False AndAlso IsRightHeld = False OrElse NeedsReset OrElse CheckRecoveryNeeded() Then
                            EndSprint()
                            Return
                        End If

                        ' A get-up task is cleared so that the velocity set below is not fighting
                        ' it.
                        If Ped.IsGettingUp Then Ped.Task.ClearAllImmediately()

                        ' Returning before IsRunning is set leaves vaulting and climbing to the
                        ' game's own movement for this tick.
                        If Ped.IsVaulting OrElse Ped.IsClimbing Then Return

                        IsRunning = True
                        ' EndPosition is used as a direction vector here and for the heading
                        ' below. The copy lets only its Z be replaced.
                        Dim pNewDir As Vector3 = EndPosition


                        'fall check
                        Dim groundRay As RaycastResult = World.Raycast(Ped.Position, Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 2) + Vector3.WorldDown * 3, IntersectOptions.Map)
                        ' The ray runs from the ped to a point 2 units ahead and 3 units down, and
                        ' tests only map geometry.
                        If groundRay.DitHitAnything Then
                            ' Z becomes the drop from 0.9 below the ped to the hit point. For
                            ' example, ped Z 10 with a hit at 8.6 gives -((10-0.9)-8.6) = -0.5,
                            ' which steers downward.
                            pNewDir.Z = -((Ped.Position.Z - 0.9) - groundRay.HitCoords.Z)
                            LastWalkTime = Now
                        Else
                            pNow = Now
                            dif = pNow.Subtract(LastWalkTime)
                            ' A missing ground hit is tolerated for up to 200 ms after the last
                            ' hit, so short gaps don't end the run.
                            If dif.TotalMilliseconds > 200 Then
                                EndSprint()
                                Return
                            End If
                        End If


                        ' LastPauseTime keeps refreshing on every tick where the start check fails
                        ' while running.
                        If Not pCanStart Then LastPauseTime = Now

                        ' smoothedZ persists between ticks and closes 10% of the gap each time.
                        ' For example, 0 toward -0.5 becomes -0.05 and then -0.095.
                        smoothedZ += (pNewDir.Z - smoothedZ) * 0.1
                        pNewDir.Z = smoothedZ


                        'get anim name, start playing the anim if necessary and adjust its speed
                        If IsRecentlyImpacted() AndAlso FallDamageScale < 0.5 Then
                            ' A recent impact with FallDamageScale below 0.5 uses the same pair as
                            ' the run level. If no branch matches, the previous WalkDict and
                            ' WalkFileName stay.
                            WalkDict = IdleAnimName
                            WalkFileName = IdleAnimDict
                        ElseIf CurrentSprint = TSprintLevel.run Then
                            WalkDict = IdleAnimName
                            WalkFileName = IdleAnimDict
                        ElseIf CurrentSprint = TSprintLevel.sprint Then
                            WalkDict = WalkAnimName
                            WalkFileName = WalkAnimDict
                        End If

                        ' On the first tick the looped clip only starts. Heading and velocity are
                        ' applied on later ticks, once the clip reports as playing.
                        If Not anim_isPlayingPedAnim(Ped, WalkDict, WalkFileName, 1) Then
                            anim_playPedAnim(Ped, WalkDict, WalkFileName, 14, animFlags.repeat, False, 1, 0, True)
                        Else
                            anim_setAnimSpeed(Ped, WalkDict, WalkFileName, 1)

                            Ped.Heading = directionToHeading(EndPosition)
                            Dim pLen As Double
                            ' FallDamageScale is clamped into 0.5..1.3, and the run level raises
                            ' the floor to 0.75.
                            pLen = System.Math.Max(0.5, System.Math.Min(1.3, FallDamageScale))
                            If CurrentSprint = TSprintLevel.run Then pLen = System.Math.Max(0.75, pLen)
                            ' CurrentSprint multiplies as its numeric enum value. WalkSpeed starts
                            ' at 0.1 after EndSprint and grows 0.07 per tick, reaching the cap of
                            ' 1 after 13 ticks (0.1 + 0.07 × 13 = 1.01, clamped).
                            Ped.Velocity = pNewDir * 15 * CurrentSprint * WalkSpeed * pLen
                            If WalkSpeed < 1 Then
                                WalkSpeed += 0.07
                                If WalkSpeed > 1 Then WalkSpeed = 1
                            End If
                        End If

                    Else
                        ' Called on every walk-level tick; it has no effect unless IsRunning is
                        ' set.
                        EndSprint()

                        ' stateCounter is not changed here, so the idle pose is reapplied on ticks
                        ' where another part keeps it at a multiple of 500.
                        If stateCounter Mod 500 = 0 Then
                            ApplyMovementClipset()   'change idle pose
                        End If
                    End If

                    ' Runs on both the walk and run paths, but not on the walk-back path.
                    UpdatePoseAnim()
                End If
                '===============================================================
            End If
        End Sub

        ''' <summary>
        ''' The stand clipset is used for the stand pose or when Controller.IsTargetFree returns
        ''' False, otherwise the jog clipset. Each clipset is requested before it is set on the ped.
        ''' </summary>
        Public Sub ApplyMovementClipset()     'change idle pose
            If CurrentIdlePose = TIdlePose.stand OrElse Not Controller.IsTargetFree() Then
                'non-jogging idle pose
                requestPedMovementClipset(AnimNames.StandClipsetRequest)
                setPedMovementClipset(Ped, AnimNames.StandClipset, 1)
            Else
                'jogging idle pose
                requestPedMovementClipset(AnimNames.JogClipsetRequest)
                setPedMovementClipset(Ped, AnimNames.JogClipset, 1)
            End If
        End Sub

        ''' <summary>
        ''' Calls the native through the hash held in the local variable, with rate 1.0 for the
        ''' stand pose and 1.15 for any other pose.
        ''' </summary>
        Private Sub SetMoveRate()
            If CurrentIdlePose = TIdlePose.stand Then
                'non-jogging idle pose
                Dim NATIVE_SET_PED_MOVE_RATE_OVERRIDE As Hash = &H85BF80FA50A39D1
                Call [Function].Call(NATIVE_SET_PED_MOVE_RATE_OVERRIDE, Ped, 1.0)
            Else
                'jogging idle pose
                Dim NATIVE_SET_PED_MOVE_RATE_OVERRIDE As Hash = &H85BF80FA50A39D1
                Call [Function].Call(NATIVE_SET_PED_MOVE_RATE_OVERRIDE, Ped, 1.15)
            End If
        End Sub

        ''' <summary>
        ''' Only acts while IsWalkingBack is set, and clears it so the stop runs once per backward
        ''' walk.
        ''' </summary>
        Private Sub StopIdleAnim()
            If IsWalkingBack Then
                IsWalkingBack = False
                anim_stopPedAnim(Ped, AnimNames.WalkBackStopDict, AnimNames.WalkBackStopAnim, 2)
            End If
        End Sub

        ''' <summary>
        ''' The IsRunning guard makes repeated calls harmless. Resetting WalkSpeed to 0.1 makes the
        ''' next run ramp up again, and a sprint drops back to run.
        ''' </summary>
        Private Sub EndSprint()
            If IsRunning Then
                IsRunning = False
                WalkSpeed = 0.1
                If CurrentSprint = TSprintLevel.sprint Then CurrentSprint = TSprintLevel.run
                anim_stopPedAnim(Ped, AnimNames.SprintStopDict, AnimNames.SprintStopAnim, 2)
                anim_stopPedAnim(Ped, WalkDict, WalkFileName, 2)

                ' Script.Wait(0) yields one frame between the two settings, so the cap of 4 limits
                ' the ped's speed for that frame before it is lifted to 1000. Skipped while
                ' NeedsReset is set.
                If Not NeedsReset Then
                    Ped.MaxSpeed = 4
                    Script.Wait(0)
                    Ped.MaxSpeed = 1000
                End If

                If Not NeedsReset AndAlso Not CheckRecoveryNeeded() AndAlso Not Ped.IsGettingUp Then
                End If
            End If
        End Sub

        '===============================================================
        Private Sub UpdatePoseAnim()
            ' PauseLevel 1 keeps starting the pose clip until the check clip plays, then moves to
            ' 2. Level 2 waits until the end check no longer plays, then stops the clip and
            ' returns to 0. Level 0 does nothing.
            If PauseLevel = 1 Then
                If Not anim_isPlayingPedAnim(Ped, AnimNames.PoseCheckDict, AnimNames.PoseCheckAnim, 1) Then
                    anim_playPedAnim(Ped, AnimNames.PoseDict, AnimNames.PoseAnim, 8, animFlags.normal, False, 1, 0, True)
                Else
                    PauseLevel = 2
                End If

            ElseIf PauseLevel = 2 Then
                If Not anim_isPlayingPedAnim(Ped, AnimNames.PoseEndCheckDict, AnimNames.PoseEndCheckAnim, 0.25) Then
                    PauseLevel = 0
                    anim_stopPedAnim(Ped, AnimNames.PoseStopDict, AnimNames.PoseStopAnim, 1)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Reports True for the whole launch, from level 1 until EndLaunch sets ResumeLevel back to
        ''' 0.
        ''' </summary>
        Public Function IsFalling() As Boolean
            Return ResumeLevel > 0
        End Function
        ''' <summary>
        ''' A new launch starts only from ResumeLevel 0. During an active launch the call just
        ''' refreshes LastResumeTime, which extends the level-4 push window.
        ''' </summary>
        Public Sub StartLaunch(Optional pForce As Boolean = False)
            If ResumeLevel = 0 Then
                If Exists(Ped.CurrentVehicle) Then Return


                ' An attached ped is detached and its collision turned back on before it can be
                ' launched.
                If Ped.IsAttached Then
                    Ped.Detach()
                    setCollision(Ped, True, True)
                End If


                Dim pNow As Date = Now
                Dim dif As TimeSpan = pNow.Subtract(LastBoneTime)
                ' Blocked within 200 ms of LastBoneTime unless pForce is True.
                If dif.TotalMilliseconds < 200 AndAlso Not pForce Then Return
                ' ClampVerticalAim blocks the launch unless pForce or ForceReset is set.
                If ClampVerticalAim AndAlso Not pForce AndAlso Not ForceReset Then Return

                ResetActionTimer()
                StopHugging(True)

                ' Set before EndSprint so that IsFalling and the other checks already see the
                ' launch.
                ResumeLevel = 1    'mode 1
                If CheckRecoveryNeeded() Then Ped.Task.ClearAllImmediately()
                StopAnims()
                Ped.FreezePosition = False

                ' The velocity is read before EndSprint, which changes MaxSpeed and waits a frame.
                Dim pVel As Vector3 = Ped.Velocity
                EndSprint()
                ' AbortFrames is used in milliseconds: it is the length of the level-4 push,
                ' measured from LastResumeTime.
                AbortFrames = 200
                pVel.Z = 0
                ' A non-zero AbortOrigin replaces the horizontal velocity, including its own Z,
                ' and is reset so it affects only this launch.
                If AbortOrigin <> Vector3.Zero Then
                    pVel = AbortOrigin
                    AbortOrigin = Vector3.Zero
                End If
                ' For example, pVel (3,0,0) with AbortDistance 1 and FallDamageScale 0.5 uses the
                ' floor 0.65, giving AbortDirection (3, 0, 16.25).
                AbortDirection = pVel + (Vector3.WorldUp * 25 * AbortDistance * System.Math.Max(0.65, FallDamageScale))
                ' Reset to 1 so that a raised distance applies to a single launch.
                AbortDistance = 1
                ' Starts low so the level-4 push ramps in.
                AbortSpeed = 0.1

                LastResumeTime = Now
                LastAbortTime = Now

            Else
                LastResumeTime = Now
            End If

        End Sub

        Private Sub UpdateLaunch()
            If ResumeLevel > 0 Then
                ' These flags are reasserted on every tick while the launch is active.
                PendingRotation = True
                KeepLevel = True
                LeanOffset = Vector3.Zero
                RotationBlend = 1

                'prevent infinite periods of flailing
                Dim pNow As Date = Now
                Dim dif As TimeSpan = pNow.Subtract(LastAbortTime)
                ' LastAbortTime is set only when a launch starts, so the launch ends 500 ms after
                ' it began, whatever level it has reached. Refreshing LastResumeTime does not
                ' extend this.
                If dif.TotalMilliseconds > 500 Then
                    EndLaunch()
                    Return
                End If

                If ResumeLevel = 1 Then
                    ' Level 1 keeps starting the launch clip until the check clip plays or
                    ' IsRunning is set, then moves to level 2.
                    If Not IsRunning AndAlso Not anim_isPlayingPedAnim(Ped, AnimNames.LaunchCheckDict, AnimNames.LaunchCheckAnim, 1) Then
                        anim_playPedAnim(Ped, AnimNames.LaunchDict, AnimNames.LaunchAnim, 8, animFlags.unk2_air, False, 1, 0.103667065501213, True)
                    Else
                        ResumeLevel = 2
                    End If

                ElseIf ResumeLevel = 2 Then

                    ' Once the end check stops playing, level 3 begins and the stored launch
                    ' velocity is applied in one step.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.LaunchEndCheckDict, AnimNames.LaunchEndCheckAnim, 0.212F) Then
                        ResumeLevel = 3
                        Ped.Velocity = AbortDirection
                    End If

                ElseIf ResumeLevel = 3 Then

                    ' Starts the fall clip at a start time of AimSpeed. Once it plays, the clip is
                    ' slowed to 0.1 and level 4 begins.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.FallCheckDict, AnimNames.FallCheckAnim, 1) Then
                        anim_playPedAnim(Ped, AnimNames.FallDict, AnimNames.FallAnim, 8, animFlags.unk2_air, False, 1, AimSpeed, True)
                    Else
                        anim_setAnimSpeed(Ped, AnimNames.FallSpeedDict, AnimNames.FallSpeedAnim, 0.1)

                        ResumeLevel = 4
                    End If

                ElseIf ResumeLevel = 4 Then
                    ClampAnimTime()

                    Dim pNowSpringTime As Date = Now, pSpringTimeElapsed As TimeSpan = pNowSpringTime.Subtract(LastResumeTime)
                    ' The push lasts AbortFrames milliseconds from LastResumeTime; after that
                    ' EndLaunch runs.
                    If pSpringTimeElapsed.TotalMilliseconds < AbortFrames Then

                        Dim pVel As Vector3
                        pVel = AbortDirection + GetForwardOffset()
                        ' Adds back part of the current vertical speed. For example, Z 10 with
                        ' AbortSpeed 0.1 and FallDamageScale 1 adds 0.8 upward.
                        pVel += (Ped.Velocity.Z * Vector3.WorldUp) * 0.8 * AbortSpeed * FallDamageScale
                        ' Only the upward speed is capped, at 40. Downward speed is not limited.
                        pVel.Z = System.Math.Min(40, pVel.Z)
                        Ped.Velocity = pVel

                        ' Grows 0.05 per tick, so from 0.1 it reaches 1 after about 18 ticks.
                        If AbortSpeed < 1 Then
                            AbortSpeed += 0.05
                            If AbortSpeed > 1 Then AbortSpeed = 1
                        End If

                    Else
                        EndLaunch()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Once the clip passes the time in TurnSpeed, it is slowed to 0.01 and set back to that
        ''' time, which holds the pose there.
        ''' </summary>
        Private Sub ClampAnimTime()
            If anim_isPlayingPedAnim(Ped, AnimNames.ClampCheckDict, AnimNames.ClampCheckAnim, 1) Then

                If anim_getAnimTime(Ped, AnimNames.ClampTimeDict, AnimNames.ClampTimeAnim) > TurnSpeed Then
                    anim_setAnimSpeed(Ped, AnimNames.ClampSpeedDict, AnimNames.ClampSpeedAnim, 0.01)
                    anim_setAnimTime(Ped, AnimNames.ClampSetDict, AnimNames.ClampSetAnim, TurnSpeed)
                End If

            End If
        End Sub

        ''' <summary>
        ''' Only acts during a launch. The launch clip is left playing while ClampVerticalAim is
        ''' set.
        ''' </summary>
        Private Sub EndLaunch()
            If ResumeLevel > 0 Then
                ResumeLevel = 0
                If Not ClampVerticalAim Then
                    StopLaunchAnim()
                End If
            End If
        End Sub

        Private Sub StopLaunchAnim()
            anim_stopPedAnim(Ped, AnimNames.LaunchStopDict, AnimNames.LaunchStopAnim, 2)
        End Sub

        '===============================================================

        Private Class BoneEffect
            ''' <summary>
            ''' Markers are drawn at this bone of _ped, along direction plus each marker's own
            ''' offset.
            ''' </summary>
            Private Bone As Bone
            Private _startTime As Date
            Private _ped As Ped
            Private trails As List(Of TrailMarker)
            Private direction As Vector3
            Public _scale As Double

            ''' <summary>
            ''' Looping backward keeps RemoveAt from skipping entries. A marker that throws, for
            ''' example when it has finished shrinking, is removed.
            ''' </summary>
            Public Sub UpdateTrails()
                For xx As Integer = trails.Count - 1 To 0 Step -1
                    Try
                        trails(xx).DrawMarker()
                    Catch ex As Exception
                        trails.RemoveAt(xx)
                    End Try
                Next

                Dim pNow As Date = Now, dif As TimeSpan = pNow.Subtract(_startTime)
                ' The effect signals its end by throwing after 2000 ms or when no markers remain,
                ' so the caller has to catch the exception to drop it.
                If dif.TotalMilliseconds > 2000 Then Throw New Exception(AnimNames.TrailExpiredMessage)
                If trails.Count = 0 Then Throw New Exception(AnimNames.TrailEmptyMessage)
            End Sub

            Private Class TrailMarker
                Public _offset As Vector3
                Public _owner As BoneEffect
                Private _length As Double
                Private _growth As Double
                Private phase As Byte
                Private _phaseStartTime As Date

                ''' <summary>
                ''' The marker's position and size scale with _length, _growth and the owner's
                ''' _scale.
                ''' </summary>
                Public Sub DrawMarker()
                    Dim pArrowDir As Vector3 = Vector3.Normalize(_owner.direction + _offset)
                    World.DrawMarker(MarkerType.WolfHead, _owner._ped.GetBoneCoord(_owner.Bone, Vector3.Zero) + pArrowDir * _length * 0.2 * _growth * _owner._scale, Vector3.Normalize(_owner.direction + _offset), New Vector3(-90, 0, 0), New Vector3(0.07, 0.83, 0.93) * _length * _growth * 1.1 * _owner._scale, Color.FromArgb(50, 0, 0, 0))

                    ' Phase 1 grows 0.13 per tick up to 1, about 8 ticks from 0. Phase 2 holds for
                    ' 250 ms. Any other phase value leaves the growth unchanged.
                    If phase = 1 Then
                        _growth += 0.13
                        If _growth > 1 Then
                            _growth = 1
                            phase = 2
                            _phaseStartTime = Now
                        End If

                    ElseIf phase = 2 Then
                        Dim pNow As Date = Now, dif As TimeSpan = pNow.Subtract(_phaseStartTime)
                        If dif.TotalMilliseconds > 250 Then phase = 3

                    ElseIf phase = 3 Then
                        ' Phase 3 shrinks 0.05 per tick, about 21 ticks from 1, and throws once
                        ' growth drops below 0 so UpdateTrails removes the marker.
                        _growth -= 0.05
                        If _growth < 0 Then Throw New Exception(AnimNames.MarkerDoneMessage)
                    End If

                End Sub
            End Class

        End Class


        '===============================================================

        Partial Private Class DebrisSpawn
            Private owner As PedController
            Private position As Vector3
            Private targetPosition As Vector3
            Private direction As Vector3
            Private rightDirection As Vector3
            Private markerSize As Vector3
            Private shade As Double
            Private _lastEffectTime As Date
            Private waveStartTime As Date
            Private durationMs As Short
            Private isSweeping As Boolean
            Public _intensity As Double


            ''' <summary>
            ''' Peds caught during the sweep are carried along with position until ApplyHits
            ''' releases them.
            ''' </summary>
            Private hitTargets As List(Of AttachedPedRagdoll)
            Private isFinished As Boolean
            Public _isDone As Boolean

            ''' <summary>
            ''' Draws two cones, one facing direction and one facing rightDirection, until _isDone
            ''' is set.
            ''' </summary>
            Public Sub Pulse()
                If Not _isDone Then
                    World.DrawMarker(MarkerType.UpsideDownCone, position + Vector3.WorldUp * -1.03, direction, New Vector3(-90, 0, 0), markerSize * 1.38 * _intensity, Color.FromArgb(150, shade, shade, shade))
                    World.DrawMarker(MarkerType.UpsideDownCone, position + Vector3.WorldUp * -1.03, rightDirection, New Vector3(-90, 0, 0), markerSize * 1.38 * _intensity, Color.FromArgb(150, shade, shade, shade))
                End If


                ' After ApplyHits the point moves back 1.1 times direction per tick. With a unit
                ' direction, it starts at the target and exceeds 1.5 on the second tick.
                If isFinished Then
                    'effects
                    position -= direction * 1.1

                    Dim n As Date = Now, e As TimeSpan = n.Subtract(_lastEffectTime)
                    ' Effects fire at most once per 100 ms, and only when checkPTFXPropAux returns
                    ' True.
                    If e.TotalMilliseconds > 100 AndAlso checkPTFXPropAux() Then
                        _lastEffectTime = Now
                        ptfx_triggerOnEntity(ptfxPropAux, AnimNames.ImpactFxAsset, AnimNames.ImpactFxName, ptfxPropAuxGetOffset(targetPosition + Vector3.WorldDown * 0.95), New Vector3(0, 0, 0), 1.5, 1)
                        ptfx_triggerOnEntity(ptfxPropAux, AnimNames.ImpactFxAsset2, AnimNames.ImpactFxName2, ptfxPropAuxGetOffset(targetPosition + Vector3.WorldDown * 0.95), New Vector3(0, 0, 0), 1.5, 1)
                    End If


                    ' Marks itself done and leaves the owner's ImpactRecords.
                    If position.DistanceTo(targetPosition) > 1.5 Then
                        _isDone = True
                        owner.ImpactRecords.Remove(Me)
                    End If
                Else
                    If position.DistanceTo(targetPosition) > 0.1 Then
                        position += direction * 1.1
                        If position.DistanceTo(targetPosition) <= 0.1 Then
                            position = targetPosition
                            isSweeping = False
                        End If
                    End If

                    ' Hits are only tested while isSweeping is set.
                    If isSweeping Then  'impact
                        'find the entity which was hit
                        Dim pEnt As Entity = FindHitEntity()
                        ' owner.NearbyEntities records each hit entity, so one entity is handled
                        ' at most once.
                        If Exists(pEnt) AndAlso Not entityListContains(owner.NearbyEntities, pEnt.Handle) Then
                            owner.NearbyEntities.Add(pEnt)
                            If Not isPed(pEnt) Then
                                If isVehicle(pEnt) Then
                                    damageVehicleVisual(CType(pEnt, Vehicle), position, 200, 200, 0, 1, 0.2)
                                    ' Intensity above 0.7 also explodes a hit vehicle.
                                    If _intensity > 0.7 Then CType(pEnt, Vehicle).Explode()
                                End If

                                ' The horizontal push points away from the sweep point, and Z is
                                ' zeroed before the upward part is added.
                                Dim pVec As Vector3 = Vector3.Normalize(pEnt.Position - position)
                                pVec.Z = 0
                                pEnt.ApplyForce(Vector3.WorldUp * 15 + pVec * 5 * _intensity, Vector3.WorldNorth + Vector3.WorldEast)

                                Dim pTK As TKeepSpeed = New TKeepSpeed(pEnt, Vector3.WorldUp * 15 + pVec * 5 * _intensity, 200, Bone.SKEL_ROOT, "")

                                playSoundFromEntity(-1, AnimNames.ImpactSound, pEnt, "")
                                playSoundFromEntity(-1, AnimNames.ImpactSound2, pEnt, AnimNames.ImpactSoundSet)
                            Else
                                ' Peds are caught only while owner.Barrier exists, and each catch
                                ' takes the current _intensity as its Strength.
                                If Exists(owner.Barrier) Then
                                    Dim caught = New AttachedPedRagdoll(CType(pEnt, Ped), Me)
                                    caught.Strength = _intensity
                                    hitTargets.Add(caught)
                                End If
                            End If
                        End If
                    End If


                    ' Once durationMs has passed since waveStartTime, ApplyHits ends the sweep.
                    Dim pNow As Date = Now, dif As TimeSpan = pNow.Subtract(waveStartTime)
                    If dif.TotalMilliseconds > durationMs Then ApplyHits()

                    ' Each caught ped is moved to follow the current position.
                    For Each l As AttachedPedRagdoll In hitTargets
                        l.UpdateAttachment(position)
                    Next
                End If

            End Sub

            ''' <summary>
            ''' The capsule has a 0.2 radius and runs from ahead of the point to behind it. It
            ''' ignores the owner's ped and any entity that is attached or invisible.
            ''' </summary>
            Private Function FindHitEntity() As Entity
                Dim capsuleHit As RaycastResult = World.RaycastCapsule(position + direction * 0.5 * _intensity, position - direction, 0.2, IntersectOptions.Everything, Nothing)
                If capsuleHit.DitHitEntity AndAlso Not entityIs(capsuleHit.HitEntity, owner.Ped) AndAlso Not capsuleHit.HitEntity.IsAttached AndAlso capsuleHit.HitEntity.IsVisible Then
                    Return capsuleHit.HitEntity
                Else
                    Return Nothing
                End If
            End Function

            ''' <summary>
            ''' Switches Pulse into its finished path, releases and clears the caught peds, and
            ''' delays the first effect by 100 ms.
            ''' </summary>
            Public Sub ApplyHits()
                isFinished = True
                For Each l As AttachedPedRagdoll In hitTargets
                    l.Release()
                Next
                hitTargets.Clear()
                _lastEffectTime = Now
            End Sub

            Partial Private Class AttachedPedRagdoll
                ''' <summary>
                ''' Fields of a ped held by a DebrisSpawn. Strength is set from the spawn's
                ''' _intensity when the ped is caught.
                ''' </summary>
                Private TargetPed As Ped
                Private State As Byte
                Private Owner As DebrisSpawn
                Private AttachRotation As Vector3
                Private ForceScale As Double
                Private IsActive As Boolean

                Public Strength As Double
            End Class

        End Class
        '===============================================================

    End Class

End Class
