' Runs one ped's ledge hang and shimmy each call: horizontal raycasts find map geometry, and the
' grab point and wall direction are kept in shared fields so a brief miss can reuse them.
' ForceReset is the hanging flag. While it is set the ped is either pushed along the wall by
' velocity or pulled back to AnchorPoint with a posed animation. Every exit passes through
' StopHugging. A forward release goes to StartLaunch or ScanLanding, which starts the JumpState
' sequence that UpdateVaultStage advances and ClearTasks ends. UpdateState refreshes LinkedEntity
' and SearchPoint through FindNearbyVehicle, and UpdateLanding walks DropLevel from 1 to 6 through
' drop and fall animations.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' Called once per update. A ledge is found or kept only through the shared fields
        ''' BlastDirection, JumpVector, DodgeVector, LandVector and LastAccelTime, so results from
        ''' earlier calls feed this one.
        ''' </summary>
        Private Sub ProcessWallHug()
            Dim ledgePoint As Vector3
            Dim topPoint As Vector3
            Dim hit As RaycastResult
            Dim lowerRay As RaycastResult
            Dim moveOffset As Vector3
            Dim rightVector As Vector3
            Dim lowerHit As Vector3
            Dim scanStep As Double
            Dim moveDirection As Vector3
            Dim isHanging As Boolean
            Dim speedFactor As Double
            Dim pitchOffset As Short
            Dim poseOffset As Vector3
            Dim animSpeed As Double

            '======================================
            ' JUST GRABBED LEDGE stuff
            '======================================
            If Now.Subtract(LastStateChange).TotalMilliseconds < 500 Then
                ' Within 500 ms of the last state change any hang is dropped without restamping
                ' the time, so this lockout is not extended.
                StopHugging(False)
                Exit Sub
            ElseIf Ped.IsClimbing OrElse Ped.IsVaulting Then
                ' Climbing or vaulting ends the hang and stamps LastStateChange, which starts the
                ' 500 ms lockout above.
                StopHugging(True)
                Exit Sub
            End If

            '======================================
            ' CHECK THINGS THAT WE DONT NEED TO SEE IF WE HAVE OR NOT
            '======================================
            If Not (ForceReset OrElse IsForwardHeld OrElse IsBackHeld OrElse IsLeftHeld OrElse IsRightHeld OrElse ActionCode <> 0 OrElse AnimationMode <> 0) Then Exit Sub

            Dim currentRotation As Vector3 = Ped.Rotation
            ' check if we have grabbed a ledge
            If Not ForceReset Then
                ' The facing direction is taken only when not hanging; while hanging,
                ' BlastDirection keeps the wall direction set below, so the probe stays aimed into
                ' the wall.
                BlastDirection = THelper.RotationToDirection(Ped.Rotation)
                If ActionCode > 0 OrElse AnimationMode > 0 Then BlastDirection = GTA.Math.Vector3.Normalize(Ped.Velocity)
                ' Z is zeroed without renormalising, so a steep velocity gives a shorter
                ' horizontal probe.
                BlastDirection.Z = 0.0F
            End If
            ' The ray starts one probe length behind the ped and ends 1.5 lengths ahead, both 0.5
            ' above the ped position.
            hit = GTA.World.Raycast(Ped.Position - BlastDirection + GTA.Math.Vector3.WorldUp * 0.5F, Ped.Position + (BlastDirection * 1.5F) + (GTA.Math.Vector3.WorldUp * 0.5F), IntersectOptions.Map, Ped)
            ' check if we just grabbed ledge recently
            Dim recentGrab As Boolean = (Now.Subtract(LastAccelTime).TotalMilliseconds < 300)
            ' A zero vector means no grab this call.
            Dim grabPoint As Vector3 = Vector3.Zero
            Dim grabDirection As Vector3 = Vector3.Zero
            If hit.DitHitAnything Then
                ' The grab point sits 0.5 below the hit. The inverted surface normal points into
                ' the wall.
                JumpVector = hit.HitCoords + GTA.Math.Vector3.WorldDown * 0.5F
                DodgeVector = GTA.Math.Vector3.Normalize(hit.SurfaceNormal * -1.0F)
                grabPoint = JumpVector
                grabDirection = DodgeVector
            ElseIf recentGrab Then
                ' For 300 ms after a lower-ray grab, the stored point and direction are reused, so
                ' one missed ray does not drop the ledge.
                grabPoint = JumpVector
                grabDirection = DodgeVector
            End If
            Dim missedLedge As Boolean = False
            If grabPoint <> Vector3.Zero Then
                ' The scan rays below still use the facing or velocity direction, while
                ' BlastDirection switches to the wall direction.
                Dim previousDirection As Vector3 = BlastDirection
                BlastDirection = grabDirection
                DodgeVector = BlastDirection

                ' A direction with Z below -0.75 comes from a normal pointing mostly upward, such
                ' as a floor, so the hang ends.
                If BlastDirection.Z < -0.75 Then
                    StopHugging(False)
                    Exit Sub
                End If

                ' The base rotation faces the wall with 65 degrees of pitch and is set only on the
                ' first grab; while hanging it is eased further down.
                If Not ForceReset Then AccelerationVector = THelper.directionToRotation(BlastDirection, 0) + New Vector3(65, 0, 0)
                ledgePoint = grabPoint
                moveOffset = Vector3.Zero
                ' The ped's world-space right axis is found by subtracting its position from its
                ' right-hand offset.
                rightVector = GTA.Math.Vector3.Normalize(Ped.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeRight) - Ped.Position)
                ' Forward means up and back means down, and left or right is added without
                ' normalising. For example, forward plus right gives a length of about 1.41.
                If IsForwardHeld Then
                    moveOffset = GTA.Math.Vector3.WorldUp
                ElseIf IsBackHeld Then
                    moveOffset = GTA.Math.Vector3.WorldDown
                End If
                If IsLeftHeld Then
                    moveOffset += rightVector * -1.0F
                ElseIf IsRightHeld Then
                    moveOffset += rightVector
                End If
                lowerHit = Vector3.Zero
                scanStep = 0.5
                ' Steps 0.5, 0.75 and 1.0 each cast a shifted ray. Nothing exits early, so hit
                ' holds the ray at step 1.0.
                Do
                    hit = GTA.World.Raycast(Ped.Position - previousDirection + moveOffset * CSng(scanStep), Ped.Position + (previousDirection * 1.5F) + (moveOffset * CSng(scanStep)), IntersectOptions.Map, Ped)
                    scanStep += 0.25
                Loop Until scanStep > 1

                ' if we cant grab ledge at top, try try to bottom then up a amount and check there
                ' basicly for jumping down onto ledge
                If Not recentGrab AndAlso moveOffset.Z < 0.85 Then
                    ' When not pushing up (Z under 0.85), a segment one unit behind the ped,
                    ' running from minus to plus moveOffset, looks for a ledge to drop onto.
                    lowerRay = GTA.World.Raycast(Ped.Position - moveOffset - previousDirection, Ped.Position + moveOffset - previousDirection, IntersectOptions.Map, Ped)
                    ' if trying to grab ledge at bottom succeded then just check up a bit to see if we can still grab ledge
                    If lowerRay.DitHitAnything Then
                        ' A lower grab is kept only below speed 4. It stamps LastAccelTime, which
                        ' opens the 300 ms reuse window, and LandVector.
                        If Ped.Velocity.Length() < 4 Then
                            lowerHit = lowerRay.HitCoords
                            LastAccelTime = Now
                            LandVector = lowerHit
                        End If
                    End If
                End If

                ' A missed ledge blocks movement further down, so the ped only holds its anchor.
                If Not hit.DitHitAnything AndAlso Not recentGrab Then missedLedge = True
                ' use either the hit at bottom or top
                Dim ledgeHit As Vector3 = lowerHit
                ' The lower hit wins, then the final scan hit, then LandVector during the reuse
                ' window.
                If ledgeHit = Vector3.Zero Then
                    If Not hit.DitHitAnything Then
                        If recentGrab Then
                            ledgeHit = LandVector
                        End If
                    Else
                        ledgeHit = hit.HitCoords
                    End If
                End If

                If ledgeHit <> Vector3.Zero Then
                    ' grabbed a ledge
                    If Not ForceReset Then
                        ' On the first grab the anchor is set 0.5 back from the ledge, away from
                        ' the wall, and any upper-body animation is stopped.
                        ForceReset = True
                        AnchorPoint = ledgeHit - (BlastDirection * 0.5F)

                        THelper.stopPedPlayingUpperAnim(Ped, 2)
                    End If
                    ' topPoint and ledgePoint give the movement direction: from the grab point
                    ' toward the shifted scan hit.
                    topPoint = ledgeHit
                Else
                    ' The ledge is lost while hanging. Holding forward either launches upward or
                    ' climbs over through ScanLanding, depending on up, Captive and target state.
                    If ForceReset Then
                        StopHugging(False)
                        If IsForwardHeld Then
                            If IsUpHeld OrElse THelper.Exists(Captive) OrElse Not Controller.IsTargetFree() Then
                                AbortOrigin = Vector3.WorldUp * 1.0F
                                AbortDistance = 0.5
                                StartLaunch(True)
                            Else
                                ScanLanding(BlastDirection)
                            End If
                        End If
                    End If
                End If
            Else
                ' Same release as above, for when the first probe found nothing at all.
                If ForceReset Then
                    StopHugging(False)
                    If IsForwardHeld Then
                        If IsUpHeld OrElse THelper.Exists(Captive) OrElse Not Controller.IsTargetFree() Then
                            AbortOrigin = Vector3.WorldUp * 1.0F
                            AbortDistance = 0.5
                            StartLaunch(True)
                        Else
                            ScanLanding(BlastDirection)
                        End If
                    End If
                End If
            End If

            ' Holding back with ground within one unit below lets go and turns the ped to face
            ' away from the wall.
            If ForceReset AndAlso IsBackHeld Then
                hit = GTA.World.Raycast(Ped.Position, Ped.Position + GTA.Math.Vector3.WorldDown, IntersectOptions.Map, Ped)
                If hit.DitHitAnything Then
                    StopHugging(True)
                    THelper.setEntRotation(Ped, THelper.directionToRotation(BlastDirection * -1.0F, 0), 0, True)
                End If
            End If

            ' If the flag is still set here, the grab branch ran in this call, so ledgePoint and
            ' topPoint are both set.
            If ForceReset Then
                moveDirection = GTA.Math.Vector3.Normalize(topPoint - ledgePoint)
                isHanging = True
                speedFactor = 2
                If Not missedLedge AndAlso (IsForwardHeld OrElse IsBackHeld OrElse IsLeftHeld OrElse IsRightHeld) Then
                    isHanging = False

                    If IsUpHeld Then speedFactor = 4
                    ' Example: speedFactor 2 and JumpHeight 0.5 give 6 along the ledge plus 2 into
                    ' the wall.
                    Ped.Velocity = (moveDirection * 6.0F * CSng(speedFactor) * CSng(JumpHeight)) + (BlastDirection * 2.0F)
                    ' JumpHeight ramps from 0 by 0.05 per moving call, capped at 1. The first
                    ' moving call pushes only into the wall, and full speed comes after 20 calls.
                    If JumpHeight < 1.0 Then
                        JumpHeight += 0.05
                        If JumpHeight > 1 Then JumpHeight = 1
                    End If

                    ' The anchor follows the grab point, so releasing input holds the ped where it
                    ' last grabbed.
                    AnchorPoint = ledgePoint
                    Dim targetRotation As Vector3 = THelper.directionToRotation(BlastDirection, 0)
                    Dim pitch As Integer = 65
                    Dim roll As Double = 0
                    Dim yaw As Double = 0
                    If IsForwardHeld Then
                        yaw = 0.0
                        pitch = 65
                    ElseIf IsBackHeld Then
                        yaw = 180.0
                        pitch = -65
                    End If
                    If IsRightHeld Then
                        roll = 90
                    ElseIf IsLeftHeld Then
                        roll = -90
                    End If
                    ' Vertical input halves roll to ±45, while pure sideways input uses ±75. For
                    ' example, back plus left gives pitch -65, yaw 180 and roll -45.
                    If IsForwardHeld OrElse IsBackHeld Then
                        roll *= 0.5
                    Else
                        If roll = 90 Then
                            roll = 75
                        ElseIf roll = -90 Then
                            roll = -75
                        End If
                    End If

                    targetRotation.X += pitch
                    targetRotation.Y += roll
                    targetRotation.Z += yaw

                    Dim desiredRotation As Vector3 = targetRotation
                    ' The rotation eases 25% toward the target each call. For example, pitch goes
                    ' from 0 toward 40 as 10, then 17.5.
                    AccelerationVector += (desiredRotation - AccelerationVector) * 0.25F
                Else
                    ' Holding pulls the ped toward the anchor at ten times the gap: 0.2 units away
                    ' gives a speed of 2. JumpHeight is reset so the next move ramps up again.
                    Ped.Velocity = (AnchorPoint - Ped.Position) * 10.0F
                    JumpHeight = 0
                End If

                pitchOffset = 0
                ' IsJumping and JumpLevel reset only on entering the hang, so a JumpLevel set
                ' elsewhere survives later calls.
                If isHanging Then
                    If Not IsJumping Then
                        IsJumping = True
                        JumpLevel = 0
                    End If
                Else
                    IsJumping = False
                End If
                If isHanging Then
                    If AccelerationVector.X > 0 Then
                        pitchOffset = 30
                    Else
                        pitchOffset = -15
                    End If
                End If

                poseOffset = GTA.Math.Vector3.Zero
                If isHanging Then
                    ' Each pose follows one pattern: start the animation at a fixed phase if it
                    ' isn't playing, otherwise pin its time and set near-zero speed each call,
                    ' holding a still pose.
                    If THelper.Exists(Captive) OrElse Not Controller.IsTargetFree() Then
                        Controller.StopPendingAnim()
                        poseOffset = New Vector3(-21.3F, -45.0F, 22.55F)
                        If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LeanCheckDict, AnimNames.LeanCheckAnim, 1) Then
                            THelper.anim_playPedAnim(Ped, AnimNames.LeanPlayDict, AnimNames.LeanPlayAnim, 8, THelper.animFlags.unk2_air, False, 1, 0.363510876893997, True)
                        Else
                            THelper.anim_setAnimSpeed(Ped, AnimNames.LeanSpeedDict, AnimNames.LeanSpeedAnim, 0.01)
                            THelper.anim_setAnimTime(Ped, AnimNames.LeanTimeDict, AnimNames.LeanTimeAnim, 0.363510876893997)
                            If Not Controller.IsTargetFree() Then
                                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SideLeanCheckDict, AnimNames.SideLeanCheckAnim, 1) Then
                                    THelper.anim_playPedAnim(Ped, AnimNames.SideLeanPlayDict, AnimNames.SideLeanPlayAnim, 8, THelper.animFlags.unk14, False, 1, 0.524, True)
                                Else
                                    THelper.anim_setAnimSpeed(Ped, AnimNames.SideLeanSpeedDict, AnimNames.SideLeanSpeedAnim, 0.01)
                                    THelper.anim_setAnimTime(Ped, AnimNames.SideLeanTimeDict, AnimNames.SideLeanTimeAnim, 0.524)
                                End If
                                ' When the target is not free, the side lean replaces the lean
                                ' pose offset.
                                poseOffset = New Vector3(-63.86F, -50.05F, 48.05F)
                            End If
                        End If
                    Else
                        If JumpLevel = 0 Then
                            ' single hold ledge anim
                            If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HangCheckDict, AnimNames.HangCheckAnim, 1) Then
                                THelper.anim_playPedAnim(Ped, AnimNames.HangPlayDict, AnimNames.HangPlayAnim, 8, THelper.animFlags.unk2_air, False, 1, 0.991000294685364, True)
                            Else
                                THelper.anim_setAnimSpeed(Ped, AnimNames.HangSpeedDict, AnimNames.HangSpeedAnim, 0)
                                THelper.anim_setAnimTime(Ped, AnimNames.HangTimeDict, AnimNames.HangTimeAnim, 0.991000294685364)
                            End If

                        ElseIf JumpLevel = 1 Then
                            ' PULLUP ANIM
                            poseOffset = New Vector3(-135.0F, -15.0F, 0.0F)
                            If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullUpCheckDict, AnimNames.PullUpCheckAnim, 1) Then
                                THelper.anim_playPedAnim(Ped, AnimNames.PullUpPlayDict, AnimNames.PullUpPlayAnim, 8, THelper.animFlags.unk14, False, 1, 0.16404515504837, True)
                            Else
                                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullUpPhaseDict, AnimNames.PullUpPhaseAnim, 0.404000222682953) Then
                                    THelper.anim_setAnimTime(Ped, AnimNames.PullUpTimeDict, AnimNames.PullUpTimeAnim, 0.16404515504837)
                                End If
                                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.PullUpLoopCheckDict, AnimNames.PullUpLoopCheckAnim, 1) Then
                                    THelper.anim_playPedAnim(Ped, AnimNames.PullUpLoopPlayDict, AnimNames.PullUpLoopPlayAnim, 8, THelper.animFlags.unk2_air, True, 1, 0.00800000037997961, True)
                                Else
                                    THelper.anim_setAnimSpeed(Ped, AnimNames.PullUpLoopSpeedDict, AnimNames.PullUpLoopSpeedAnim, 0)
                                    THelper.anim_setAnimTime(Ped, AnimNames.PullUpLoopTimeDict, AnimNames.PullUpLoopTimeAnim, 0.00800000037997961)
                                End If
                            End If
                        End If
                    End If
                    ' The head looks 10 units to the ped's left.
                    Ped.Task.LookAt(Ped.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeLeft * 10.0F))

                Else
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.ShimmyCheckDict, AnimNames.ShimmyCheckAnim, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.ShimmyPlayDict, AnimNames.ShimmyPlayAnim, 8, THelper.animFlags.unk0 Or THelper.animFlags.unk3, False, 1, 0, True)
                    Else
                        animSpeed = 1.0
                        ' Up held (speedFactor 4) plays the shimmy 20% faster.
                        If speedFactor > 2 Then animSpeed = 1.2
                        THelper.anim_setAnimSpeed(Ped, AnimNames.ShimmySpeedDict, AnimNames.ShimmySpeedAnim, animSpeed)
                    End If
                End If

                ' The final rotation is the eased base plus the hang pitch and the pose offset.
                THelper.setEntRotation(Ped, AccelerationVector + New Vector3(pitchOffset, 0, 0) + poseOffset, 0, True)
            End If
        End Sub

        ''' <summary>
        ''' Only an active hang is cleared, but markTime stamps LastStateChange either way, starting
        ''' the 500 ms lockout.
        ''' </summary>
        Private Sub StopHugging(markTime As Boolean)
            If ForceReset Then
                ForceReset = False

                JumpHeight = 0

                THelper.anim_stopPedAnim(Ped, AnimNames.Release1Dict, AnimNames.Release1Anim, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.Release2Dict, AnimNames.Release2Anim, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.Release3Dict, AnimNames.Release3Anim, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.Release4Dict, AnimNames.Release4Anim, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.Release5Dict, AnimNames.Release5Anim, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.Release6Dict, AnimNames.Release6Anim, 2)
            End If
            If markTime Then LastStateChange = Now
        End Sub

        ''' <summary>
        ''' Runs only from JumpState 0, so repeat calls during a vault do nothing. On the release
        ''' path the hang is already cleared, so StopHugging is skipped there.
        ''' </summary>
        Private Sub ScanLanding(direction As Vector3)
            Dim hit As RaycastResult
            Dim distance As Double

            If JumpState = 0 Then
                JumpState = 1
                LastStateChange = Now
                If ForceReset Then StopHugging(True)
                Ped.Velocity = GTA.Math.Vector3.WorldUp
                distance = 0.75
                ' Downward rays from 1.5 above test 0.75, 1.0 and 1.25 ahead, and stop at the
                ' first hit.
                Do
                    hit = GTA.World.Raycast(Ped.Position + GTA.Math.Vector3.WorldUp * 1.5F + direction * CSng(distance), Ped.Position + (direction * CSng(distance)), IntersectOptions.Map, Ped)
                    If hit.DitHitAnything Then Exit Do
                    distance += 0.25
                Loop Until distance > 1.25

                If hit.DitHitAnything Then
                    CrouchOffset = hit.HitCoords + GTA.Math.Vector3.WorldUp * 0.5F
                Else
                    ' If nothing is hit, the target falls back to 1.1 up and 0.85 ahead.
                    CrouchOffset = Ped.Position + GTA.Math.Vector3.WorldUp * 1.1F + direction * 0.85F
                End If
            End If
        End Sub

        Private Sub UpdateVaultStage()
            ' Stamping LastStateChange every call while JumpState is above 0 keeps the wall-hug
            ' lockout active for the whole vault.
            If JumpState > 0 Then
                LastStateChange = Now
                If JumpState = 1 Then
                    JumpState = 2
                    Native.Function.Call(CType(9933248364425581297UL, Hash), Ped, 1)
                    LastJumpStart = Now
                ElseIf JumpState = 2 Then
                    ' The vault ends only after 1200 ms and once speed falls below 0.65.
                    If Now.Subtract(LastJumpStart).TotalMilliseconds > 1200 AndAlso Ped.Velocity.Length() < 0.65 Then
                        ClearTasks()
                    End If
                End If
            End If
        End Sub

        Private Sub ClearTasks()
            ' Clearing happens once, because JumpState returns to 0.
            If JumpState > 0 Then
                JumpState = 0
                Ped.Task.ClearAllImmediately()
            End If
        End Sub

        Public Sub UpdateState(Optional pForce As Boolean = False)
            ' Since FindNearbyVehicle returns True on every path, ActionCode 0 never exits here;
            ' it only runs the search.
            If Not Controller.IsTargetFree() Then Exit Sub
            ' With ActionCode 0, the vehicle search runs here and refreshes LinkedEntity and
            ' SearchPoint first.
            If ActionCode = 0 AndAlso Not FindNearbyVehicle() Then Exit Sub

            LastCrouchTime = Now
            StopLoopAnims()
            ' A forced reset skips DropLevel 1 and 2, the start of the drop animation.
            If ActionCode = 201 AndAlso pForce AndAlso DropLevel <> 1 AndAlso DropLevel <> 2 Then
                ActionCode = 0
                LastStanceTime = Now
                DropLevel = 0
            End If
        End Sub

        Private Function FindNearbyVehicle() As Boolean
            Dim aimPoint As Vector3
            Dim lookDirection As Vector3 = LastDirection
            Dim searchCenter As Vector3
            Dim moveDirection As Vector3
            Dim candidate As Vehicle
            Dim probeTarget As Vector3
            Dim hitPoint As Vector3
            Dim baseHeading As Double
            Dim sweepAngle As Double
            Dim angle As Double
            Dim probe As RaycastResult
            Dim probeDirection As Vector3
            Dim index As Integer
            Dim vehicles As Vehicle()

            If IgnoreStuckCheck Then
                lookDirection = THelper.getPlayerCamDir()
            End If

            LinkedEntity = Nothing
            aimPoint = LastCameraPoint
            ' Example: at speed 10 with vertical speed -5, the aim point is 35 ahead and 60 up.
            aimPoint = Ped.Position + (lookDirection * System.Math.Max(35.0F, Ped.Velocity.Length())) + (GTA.Math.Vector3.WorldUp * (60.0F + System.Math.Max(0.0F, Ped.Velocity.Z)))
            SearchPoint = aimPoint

            moveDirection = GTA.Math.Vector3.Normalize(Ped.Velocity + THelper.RotationToDirection(Ped.Rotation))
            If IgnoreStuckCheck Then
                moveDirection = THelper.getPlayerCamDir()
            End If
            moveDirection.Z = 0
            ' The horizontal direction is not renormalised, so the 70-radius search centre sits up
            ' to 150 ahead and 100 up.
            searchCenter = Ped.Position + moveDirection * 150.0F + GTA.Math.Vector3.WorldUp * 100
            vehicles = GTA.World.GetNearbyVehicles(searchCenter, 70)

            index = 0
            Do While index < vehicles.Length

                candidate = vehicles(index)

                Try
                    ' A vehicle qualifies when it is over 100 above ground and higher than the ped
                    ' by max(25, 15% of distance). At 200 away it must be more than 30 above.
                    ' Exceptions skip the candidate.
                    If THelper.Exists(candidate) AndAlso candidate.Position.Z - THelper.getGroundPos(candidate.Position).Z > 100 AndAlso candidate.Position.Z - Ped.Position.Z > System.Math.Max(25, Ped.Position.DistanceTo(candidate.Position) * 0.15) Then
                        LinkedEntity = candidate
                        Exit Do
                    End If
                Catch
                End Try

                index += 1
            Loop

            If Not THelper.Exists(LinkedEntity) Then
                hitPoint = Vector3.Zero
                baseHeading = THelper.directionToHeading(lookDirection)
                sweepAngle = -65
                ' Twenty-seven rays sweep -65 to 65 degrees in steps of 5, mirrored when
                ' IsGrabbing. Each starts 10 out and runs 300 out, rising 25. The first hit gives
                ' a point 200 above it.
                Do
                    angle = sweepAngle
                    If IsGrabbing Then angle *= -1
                    probeDirection = THelper.HeadingToDirection(baseHeading + angle)
                    probeTarget = Ped.Position + probeDirection * 300.0F + GTA.Math.Vector3.WorldUp * 25
                    probe = GTA.World.Raycast(Ped.Position + probeDirection * 10.0F, probeTarget, IntersectOptions.Map)
                    If probe.DitHitAnything Then
                        hitPoint = probe.HitCoords + GTA.Math.Vector3.WorldUp * 200.0F
                        Exit Do
                    End If
                    sweepAngle += 5
                Loop Until sweepAngle > 65

                ' With no hit, SearchPoint keeps the aim point.
                If hitPoint <> Vector3.Zero Then SearchPoint = hitPoint
            End If

            If IgnoreStuckCheck Then LastCameraPoint = aimPoint

            Return True
        End Function

        Private Sub UpdateLanding()
            ' Above level 3 the lean rises by 2 per call; otherwise it falls by 4.
            If DropLevel > 3 Then
                LeanOffset.X += 2.0F
            Else
                LeanOffset.X -= 4.0F
            End If

            ' Level 1 starts the drop animation and moves on once it is playing, doubling its
            ' speed.
            If DropLevel = 1 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.DropCheckDict, AnimNames.DropCheckAnim, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.DropPlayDict, AnimNames.DropPlayAnim, 8, THelper.animFlags.unk2_air, False, 1, 0.628657042980194, True)
                Else
                    DropLevel = 2
                    THelper.anim_setAnimSpeed(Ped, AnimNames.DropSpeedDict, AnimNames.DropSpeedAnim, 2.0)
                End If

            ElseIf DropLevel = 2 Then
                ' Level 2 waits until the phase check fails.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.DropPhaseDict, AnimNames.DropPhaseAnim, 0.706657581329346) Then
                    DropLevel = 3
                End If

            ElseIf DropLevel = 3 Then
                ' Level 3 clears the ropes and stamps the drop time.
                DropLevel = 4
                ClearRopes()
                LastDropTime = Now

            ElseIf DropLevel = 4 Then
                If Not IgnoreStuckCheck Then
                    ' With IgnoreStuckCheck set, DelayMilliseconds keeps whatever value it already
                    ' had.
                    DelayMilliseconds = 500
                End If
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallCheckDict, AnimNames.FallCheckAnim, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.FallPlayDict, AnimNames.FallPlayAnim, 3, THelper.animFlags.unk2_air, False, 1, 0.300606667995453, True)
                Else
                    DropLevel = 5
                    THelper.anim_stopPedAnim(Ped, AnimNames.FallStopDict, AnimNames.FallStopAnim, 1)
                End If

            ElseIf DropLevel = 5 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.FallPhaseDict, AnimNames.FallPhaseAnim, 0.306606590747833) Then
                    DropLevel = 6
                    LastDropTime = Now
                End If
            ElseIf DropLevel = 6 Then
                ' Level 6 freezes the fall. It ends after the delay, or 500 ms after a recent
                ' impact, or once falling faster than 15 downward.
                THelper.anim_setAnimSpeed(Ped, AnimNames.FallSpeedDict, AnimNames.FallSpeedAnim, 0.0)

                Dim delay As Double = DelayMilliseconds
                If IsRecentlyImpacted() Then delay = 500.0
                If Now.Subtract(LastDropTime).TotalMilliseconds > delay OrElse Ped.Velocity.Z < -15 Then
                    ResetAnimation()
                    THelper.anim_stopPedAnim(Ped, AnimNames.FallEndDict, AnimNames.FallEndAnim, 1)
                End If
            End If
        End Sub
    End Class
End Class
