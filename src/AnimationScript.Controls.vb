' Handles the player's camera, HUD meters and controls on each frame, working through shared
' fields of the partial class such as playerController, meterLevel, headingOffset and the hotkey
' objects. UpdateCamera cycles a custom camera distance or hands the view back to the game.
' DrawMeter refills, drains and draws a meter that costs health and stamina while it is full.
' HandleControls turns recent key timestamps into a run direction and passes hotkeys on to
' controller actions. CyclePower rotates the selected attack and saves it. UpdateCamera,
' DrawMeter, HandleControls and ProcessFrame skip their work while playerController is Nothing;
' the other routines do not check it.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Drawing

Partial Public Class AnimationScript
    Inherits Script

    ''' <summary>
    ''' Turns the custom camera off unless there is a living player in vehicle mode. Otherwise the
    ''' next-camera input moves cameraMode from 1 to 4 and wraps: in mode 4, a press gives 5, which
    ''' is reset to 1.
    ''' </summary>
    Private Sub UpdateCamera()
        If playerController Is Nothing OrElse Game.Player.Character.IsDead OrElse Not isVehicleMode Then
            THelper.deactivateCam()
        Else
            If THelper.isButtonJustPressed(THelper.controls.INPUT_NEXT_CAMERA, False) Then
                cameraMode += 1
                If cameraMode > 4 Then
                    cameraMode = 1
                End If
            End If

            ' The height and side offsets are set every frame for all modes; only the distance
            ' differs, at 3, 4 or 6.5 for modes 1 to 3.
            THelper.camZOff = 0.79
            THelper.camRightOff = 1.28
            If cameraMode = 1 Then
                THelper.camDist = 3
            ElseIf cameraMode = 2 Then
                THelper.camDist = 4
            ElseIf cameraMode = 3 Then
                THelper.camDist = 6.5
            ElseIf cameraMode = 4 Then
                Native.Function.Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, 4)
                THelper.deactivateCam()
            End If

            ' camTick is called every frame with the player character in modes 1 to 3; mode 4
            ' skips it because the custom camera was just deactivated above.
            If Not cameraMode = 4 Then THelper.camTick(Game.Player.Character, 1)
        End If
    End Sub

    Private Sub DrawMeter()
        If Not playerController Is Nothing Then
            ' Refills at most once per second by meterRate * meterStep, capped at meterMax. No
            ' refill while meterHeld is set.
            If (Now.Subtract(_lastMeterRefill).TotalMilliseconds > 1000) Then
                _lastMeterRefill = Now
                If (Not meterHeld) Then
                    meterLevel += meterRate * meterStep
                    If (meterLevel > meterMax) Then meterLevel = meterMax
                End If
            End If

            ' With meterLevel 30 and meterMax 120 the ratio is 0.25; a level above the max still
            ' reads as 1.0, and the ratio chooses between the full and filling branches below.
            Dim ratio As Double = System.Math.Max(0.0, System.Math.Min(1.0, meterLevel / meterMax))

            Static meterPos As Vector2 = New Vector2(0.1935F, 0.983F)
            Static meterSize As Vector2 = New Vector2(0.088F, 0.011F)
            THelper.drawTextureAux(THelper.modFilesFolder() + AnimNames.MeterBackground, New Vector2(0.132F, 0.969F), New Vector2(0.123F, 0.03F), 0.0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1.0, New Vector2())

            ' The X passed is meterPos.X less half the missing width: at ratio 1 it is 0.1935 with
            ' width 0.088, and at ratio 0.5 it is 0.1935 - 0.022 = 0.1715 with width 0.044.
            ItemMenu.DrawRectangle(meterPos.X - ((meterSize.X - ((meterSize.X * ratio)))) * 0.5, meterPos.Y, meterSize.X * ratio, meterSize.Y, Color.Red)

            ' Clears the flag so each alert costs only once. It takes meterRate * 10, floored at 0,
            ' and restarts the refill second.
            If playerController.IsAlerted Then
                playerController.IsAlerted = False
                meterLevel -= meterRate * 10
                If meterLevel < 0.0 Then meterLevel = 0.0
                _lastMeterRefill = Now
                ' An alert pushes LastImpactTime 10 s into the past, while a full meter sets it to
                ' Now on every call.
                playerController.LastImpactTime = Now.Subtract(New TimeSpan(0, 0, 10))
            End If

            ' While the meter is full, health drains and FallDamageScale falls by 0.001 per call
            ' toward 0.2; otherwise it climbs back by 0.001 per call toward 1.0.
            If (ratio >= 1.0) Then
                playerController.LastImpactTime = Now

                ' The full-meter subtitle stays hidden for 3 s after a power change, since
                ' CyclePower sets lastPowerChangeTime.
                If (Now.Subtract(lastPowerChangeTime).TotalMilliseconds > 3000) Then
                    UI.ShowSubtitle(AnimNames.MeterFullMessage, 10)
                End If

                ' The struggle animation starts only while fleeing with FallDamageScale under 0.5,
                ' at most once per second, and only if the playing clip is not already running. In
                ' a vehicle the upper-body flag is added to the base flags.
                If (playerController.IsFleeing AndAlso playerController.FallDamageScale < 0.5) Then
                    If (Now.Subtract(lastAnimTime).TotalMilliseconds > 1000) Then
                        lastAnimTime = Now
                        If (Not THelper.anim_isPlayingPedAnim(Game.Player.Character, AnimNames.StrugglePlayingDict, AnimNames.StrugglePlayingName, 1)) Then
                            Dim flags As THelper.animFlags = CType(137, THelper.animFlags)
                            If Game.Player.Character.IsInVehicle() Then flags = CType(flags + THelper.animFlags.upperBody, THelper.animFlags)
                            THelper.anim_playPedAnim(Game.Player.Character, AnimNames.StruggleDict, AnimNames.StruggleName, 4.0, flags, False, 1, 0.5, True)
                        End If
                    End If
                End If

                ' healthTick starts at 1.0 and drops by 0.02 per full-meter call, so 10 health is
                ' taken roughly every 50 calls. It also scales the glow alpha from 150 toward 0
                ' between hits.
                If (healthTick <= 0.0) Then
                    healthTick = 1.0
                    Game.Player.Character.Health -= 10
                End If

                THelper.drawTextureAux(THelper.modFilesFolder() + AnimNames.MeterFullGlow, New Vector2(0.132F, 0.969F), New Vector2(0.123F, 0.03F), 0.0, Color.FromArgb(CInt(150 * healthTick), 255, 0, 0), 100, 1, 0, 1.0, New Vector2())
                THelper.drawTextureAux(THelper.modFilesFolder() + AnimNames.MeterFullFrame, New Vector2(0.132F, 0.969F), New Vector2(0.123F, 0.03F), 0.0, Color.FromArgb(255, 255, 0, 0), 100, 0, 0, 1.0, New Vector2())
                healthTick -= 0.02
                If (playerController.FallDamageScale > 0.2) Then playerController.FallDamageScale -= 0.001
            Else
                If (playerController.FallDamageScale < 1.0) Then playerController.FallDamageScale += 0.001

                Dim remaining As Double = (1.0 - ratio)
                ' The tint follows the remaining share: at ratio 0 it is (255, 255, 128), at ratio
                ' 0.5 it is (255, 128, 64), and it moves toward pure red as the meter fills.
                THelper.drawTextureAux(THelper.modFilesFolder() + AnimNames.MeterFill, New Vector2(0.132F, 0.969F), New Vector2(0.123F, 0.03F), 0.0, Color.FromArgb(255, 255, CInt(255 * remaining), CInt(255 * (remaining * 0.5))), 100, 0, 0, 1.0, New Vector2())
            End If
        End If
    End Sub

    Private Sub DrawStaminaBar()
        ' There is no null check here; it runs only from ProcessFrame, after playerController is
        ' checked. A FallDamageScale of 1.0 shows a half-filled bar.
        Dim ratio As Double = System.Math.Max(0.0, System.Math.Min(1.0, playerController.FallDamageScale / 2))

        Static barPos As Vector2 = New Vector2(0.1935F, 0.961F)
        Static barSize As Vector2 = New Vector2(0.088F, 0.011F)
        THelper.drawTextureAux(THelper.modFilesFolder() + AnimNames.StaminaBackground, New Vector2(0.132F, 0.946F), New Vector2(0.123F, 0.03F), 0.0, Color.FromArgb(150, 255, 255, 255), 100, 0, 0, 1.0, New Vector2())
        ' Uses the same width and X rule as the meter bar with barPos and a light blue colour. A
        ' FallDamageScale of 0.2 gives a ratio of 0.1.
        ItemMenu.DrawRectangle(barPos.X - ((barSize.X - ((barSize.X * ratio)))) * 0.5, barPos.Y, barSize.X * ratio, barSize.Y, Color.FromArgb(255, 50, 200, 255))
    End Sub

    ''' <summary>
    ''' The run direction is worked out before this call records new key timestamps, so a key
    ''' pressed now steers on the next call, within its 100 ms window.
    ''' </summary>
    Private Sub HandleControls()
        If playerController Is Nothing Then Exit Sub
        ScanTarget()
        If Game.Player.Character.Weapons.Current.Hash <> WeaponHash.Unarmed Then
            Game.Player.Character.Weapons.Select(WeaponHash.Unarmed)
        End If

        Dim camHeading As Double = THelper.directionToHeading(THelper.getPlayerCamDir())
        Dim targetOffset As Double = 0.0
        ' A key counts only within 100 ms of its last press. Left gives 90, left plus forward 45,
        ' right -90, right plus forward -45, right plus back 225, back alone 180.
        If Now.Subtract(playerController.LastLeftTime).TotalMilliseconds < 100 Then
            targetOffset += 90
            If Now.Subtract(playerController.LastForwardTime).TotalMilliseconds < 100 Then
                targetOffset += -45
            ElseIf Now.Subtract(playerController.LastBackTime).TotalMilliseconds < 100 Then
                targetOffset += 45
            End If
        ElseIf Now.Subtract(playerController.LastRightTime).TotalMilliseconds < 100 Then
            targetOffset += -90
            If Now.Subtract(playerController.LastForwardTime).TotalMilliseconds < 100 Then
                targetOffset += 45
            ElseIf Now.Subtract(playerController.LastBackTime).TotalMilliseconds < 100 Then
                targetOffset = 225
            End If
        ElseIf Now.Subtract(playerController.LastBackTime).TotalMilliseconds < 100 Then
            targetOffset += 180
        End If

        ' headingOffset moves 10% of the way to the target on each call: going from 0 toward 90 it
        ' reads 9, then 17.1, then 24.39.
        headingOffset += (targetOffset - headingOffset) * 0.1
        playerController.SetRunDirection(THelper.HeadingToDirection(camHeading + headingOffset))

        ' When the controller cannot act, ForceVector aims at an existing, targeted Target, or
        ' else along the camera direction.
        If Not playerController.CanAct() Then
            If THelper.Exists(playerController.Target) AndAlso playerController.IsTargeted Then
                playerController.ForceVector = Vector3.Normalize(playerController.Target.Position - playerController.Ped.Position)
            Else
                playerController.ForceVector = THelper.getPlayerCamDir()
            End If
        End If

        ' When both keys of a pair are held, up wins over down, and left wins over right.
        If moveUpHotkey.isPressed() Then
            playerController.LastForwardTime = Now
        ElseIf moveDownHotkey.isPressed() Then
            playerController.LastBackTime = Now
        End If

        If moveLeftHotkey.isPressed() Then
            playerController.LastLeftTime = Now
        ElseIf moveRightHotkey.isPressed() Then
            playerController.LastRightTime = Now
        End If

        If sprintShoulderHotkey.isPressed() Then
            playerController.LastUpTime = Now
        ElseIf duckShoulderHotkey.isPressed() Then
            playerController.LastDownTime = Now
        End If

        ' justPressed is read once and passed to UpdateState, so it sees the first frame of an aim
        ' press. Holding duck together with aim calls TryGrab with the stored _targetPosition and
        ' _targetEntity instead.
        Dim aimJustPressed As Boolean = aimHotkey.justPressed()
        If aimJustPressed OrElse aimHotkey.isPressed() Then
            If duckXHotkey.isPressed() Then
                playerController.TryGrab(_targetPosition, _targetEntity, False)
            Else
                playerController.UpdateState(aimJustPressed)
            End If
        End If

        THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)    '// remove punching

        If Not playerController.ClampVerticalAim Then
            ' Holding sprint keeps the sprint level. _sprintDropPending marks one pending drop to run, 300
            ' ms after release.
            If sprintHotkey.isPressed() Then
                lastSprintPressTime = Now
                _sprintDropPending = True
            End If
            ' The order sets priority. A press within 300 ms keeps sprint, the first call after
            ' that drops to run once, and only then can the alt duck press set walk.
            If Now.Subtract(lastSprintPressTime).TotalMilliseconds < 300 Then
                playerController.CurrentSprint = PedController.TSprintLevel.sprint
            ElseIf _sprintDropPending Then
                _sprintDropPending = False
                playerController.CurrentSprint = PedController.TSprintLevel.run
            ElseIf duckShoulderAlt1Hotkey.justPressed() Then
                playerController.CurrentSprint = PedController.TSprintLevel.walk
            End If
            ' Crouch and stand toggle only at walk level, and ApplyMovementClipset is called right
            ' after each change of CurrentIdlePose.
            If playerController.CurrentSprint = PedController.TSprintLevel.walk Then
                If duckShoulderAlt1Hotkey.justPressed() Then
                    If playerController.CurrentIdlePose = PedController.TIdlePose.crouch Then
                        playerController.CurrentIdlePose = PedController.TIdlePose.stand
                    Else
                        playerController.CurrentIdlePose = PedController.TIdlePose.crouch
                    End If
                    playerController.ApplyMovementClipset()
                End If
            End If
        End If

        ' StartLaunch is called on every frame the jump key is held. TryCapture is called once,
        ' with the current Target, when the cover key is released.
        If jumpHotkey.isPressed() Then playerController.StartLaunch(False)
        If coverHotkey.justReleased() Then playerController.TryCapture(playerController.Target, False)

        ' Without a target, the facing follows the camera-to-aim-point direction from
        ' GetAimDirection.
        If Not THelper.Exists(playerController.Target) Then playerController.SetDirection(GetAimDirection())

        ' Spike and eat each begin on every held frame and update once on release.
        If attackHotkey.isPressed() Then playerController.BeginSpike()
        If attackHotkey.justReleased() Then playerController.UpdateSpike()

        If reloadHotkey.isPressed() Then playerController.BeginEat()
        If reloadHotkey.justReleased() Then playerController.UpdateEat()
    End Sub

    ''' <summary>
    ''' Runs the ability update and the HUD drawing only once playerController exists;
    ''' DrawStaminaBar relies on this check.
    ''' </summary>
    Private Sub ProcessFrame()
        If playerController Is Nothing Then
            Exit Sub
        End If

        UpdateAbility()
        DrawPowerHud()
        DrawStaminaBar()
    End Sub

    ''' <summary>
    ''' Maps the three named attack kinds to their labels; any other kind gets the default label.
    ''' </summary>
    Private Function GetPowerLabel() As String
        If playerController.AttackKind = AttackKind.eatHead Then
            Return AnimNames.EatHeadLabel
        ElseIf playerController.AttackKind = AttackKind.shootSpikes Then
            Return AnimNames.ShootSpikesLabel
        ElseIf playerController.AttackKind = AttackKind.groundSpikes Then
            Return AnimNames.GroundSpikesLabel
        End If

        Return AnimNames.DefaultPowerLabel
    End Function

    Private Sub CyclePower()
        ' Steps through the powers from firstPower to lastPower, wrapping back to firstPower.
        ' The choice is saved to the ini as an integer.
        playerController.AttackKind += 1
        If playerController.AttackKind > lastPower Then playerController.AttackKind = firstPower

        lastPowerChangeTime = Now

        UI.ShowSubtitle(AnimNames.PowerPrefix & GetPowerLabel())

        ' activeMode and THelper.HUD_selectedPower are set equal to the new AttackKind, so the HUD
        ' index and the saved setting match it.
        activeMode = playerController.AttackKind
        THelper.HUD_selectedPower = CInt(activeMode)

        configFile.WriteValue(AnimNames.SettingsSection, AnimNames.PowerKey, CStr(CInt(activeMode)))
    End Sub

    ''' <summary>
    ''' Reloads nearby entities on every call, but picks a new target at most every 100 ms. It does
    ''' so only while the controller cannot act, is not targeted and has no line of sight.
    ''' </summary>
    Private Sub ScanTarget()
        THelper.reloadEntitiesAround(Game.Player.Character, 100, True, False, 100, -1)

        If Now.Subtract(_lastScanTime).TotalMilliseconds > 100 Then
            _lastScanTime = Now
            If Not playerController.CanAct() AndAlso Not playerController.IsTargeted AndAlso Not playerController.HasLineOfSight Then

                ' Collects handles to pass to getTargetedEntity: the captive, the hostage and the
                ' controller's target entity. It also adds the target ped's vehicle, or the target
                ' vehicle's passengers.
                Dim ignoredHandles As New List(Of Integer)
                If THelper.Exists(playerController.Captive) Then ignoredHandles.Add(playerController.Captive.Handle)
                If THelper.Exists(playerController.Hostage) Then ignoredHandles.Add(playerController.Hostage.Handle)

                If THelper.Exists(playerController.Controller.TargetEntity) Then
                    ignoredHandles.Add(playerController.Controller.TargetEntity.Handle)

                    If THelper.isPed(playerController.Controller.TargetEntity) Then
                        Dim pedVehicle As Vehicle = DirectCast(playerController.Controller.TargetEntity, Ped).CurrentVehicle
                        If THelper.Exists(pedVehicle) Then ignoredHandles.Add(pedVehicle.Handle)
                    ElseIf THelper.isVehicle(playerController.Controller.TargetEntity) Then
                        For Each passenger As Ped In THelper.getVehPassengers(DirectCast(playerController.Controller.TargetEntity, Vehicle))
                            ignoredHandles.Add(passenger.Handle)
                        Next
                    End If
                End If

                ' The search radius narrows from 1.5 to 0.25 for shootSpikes. The direction runs
                ' from the camera toward _aimPoint, the same vector GetAimDirection returns.
                Dim radius As Double = 1.5
                If playerController.AttackKind = AttackKind.shootSpikes Then
                    radius = 0.25
                End If

                Dim direction As Vector3 = Vector3.Normalize(_aimPoint - THelper.getPlayerCamPos())
                playerController.Target = THelper.getTargetedEntity(Nothing, radius, True, True, True, ignoredHandles, True, THelper.getPlayerCamPos(), direction, True, True, True, 100)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the unit vector from the camera position toward _aimPoint, which HandleControls uses
    ''' for facing when there is no target.
    ''' </summary>
    Private Function GetAimDirection() As Vector3
        Return Vector3.Normalize(_aimPoint - THelper.getPlayerCamPos())
    End Function

    Private Function HasPlayer() As Boolean
        Return Not playerController Is Nothing
    End Function

    Private Function IsActive() As Boolean
        Return False
    End Function
End Class
