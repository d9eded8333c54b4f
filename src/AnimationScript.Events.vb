Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class AnimationScript
    Inherits Script

#Region "Script start"
    ''' <summary>
    ''' Sets the power range, the meter values and the debug flag, then hooks the three script
    ''' events. OnTick does no work until Initialize returns True, so the per-frame code below never
    ''' runs on a script that is only half set up.
    ''' </summary>
    Public Sub New()
        needsInit = True
        lastInitTime = Now
        ' CyclePower steps from the first power to the last.
        firstPower = AttackKind.eatHead
        lastPower = AttackKind.groundSpikes
        ' The hunger meter fills by meterRate * meterStep a second up to meterMax.
        meterMax = 100
        meterRate = 1
        meterStep = 1
        ' LoadMatchingMods and ApplyActionRequest need modRegistry, which only this branch builds.
        showDebugInfo = True
        AddHandler Tick, AddressOf OnTick
        AddHandler KeyDown, AddressOf OnKeyDown
        AddHandler Aborted, AddressOf OnAborted
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        If Not Initialize() Then Exit Sub
        ' Wrapped at a multiple of 500, so the Mod 100, 200 and 500 gates keep their rhythm.
        stateCounter += 1S
        If stateCounter >= 32000 Then stateCounter = 0
        THelper.helpersTick()
        _menuConfig.ShowLicenseMenu()
        PollScriptState()
        ' Ticks every menu that exists each frame and skips any that is still Nothing.
        For Each menu As ItemMenu In New ItemMenu() {MainMenu, OptionsMenu, modListMenu, modInfoMenu}
            If menu IsNot Nothing Then menu.OnTick()
        Next
        ' Runs before UpdateCamera and HandleControls, so ScanTarget, GetAimDirection and TryGrab
        ' read this frame's aim point rather than the last one.
        UpdateAimPoint()
        UpdateCamera()
        ' Only LoadSuit creates playerController, so these player steps run only while a suit is
        ' worn. Input from HandleControls and a power change are applied before UpdateBehaviour,
        ' and the HUD and meter draw afterwards. UpdateActions runs either way.
        If playerController IsNot Nothing Then
            HandleControls()
            If contextHotkey.justPressed() Then CyclePower()
            playerController.UpdateBehaviour()
            ProcessFrame()
            DrawMeter()
        End If
        UpdateActions()
    End Sub

    ''' <summary>
    ''' The point and entity under the camera's aim, which ScanTarget, GetAimDirection and TryGrab
    ''' read.
    ''' </summary>
    Private Sub UpdateAimPoint()
        Dim camPos As Vector3 = THelper.getPlayerCamPos()
        Dim camEnd As Vector3 = camPos + THelper.getPlayerCamDir() * 100
        ' Passing the player's character as the ignored entity stops the ray from hitting the
        ' player's own body.
        Dim ray As RaycastResult = World.Raycast(camPos, camEnd, IntersectOptions.Everything, Game.Player.Character)
        ' On a miss the aim falls back to the ray's far end, 100 units along the camera direction,
        ' so _aimPoint is always set.
        If ray.DitHitAnything Then _aimPoint = ray.HitCoords Else _aimPoint = camEnd
        _targetPosition = _aimPoint
        ' Cleared on a miss, so TryGrab never receives an entity from an earlier frame.
        If ray.DitHitEntity Then _targetEntity = ray.HitEntity Else _targetEntity = Nothing
    End Sub

    ''' <summary>
    ''' Checks the menus in the order main, options, mod list, mod info and returns the first open
    ''' one. It returns Nothing when all are closed or not built.
    ''' </summary>
    Private Function FindOpenMenu() As ItemMenu
        For Each menu As ItemMenu In New ItemMenu() {MainMenu, OptionsMenu, modListMenu, modInfoMenu}
            If menu IsNot Nothing AndAlso menu.IsOpen Then Return menu
        Next
        Return Nothing
    End Function

    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Nothing before Initialize has built the menus.
        If MainMenu Is Nothing Then Exit Sub
        Dim menu As ItemMenu = FindOpenMenu()
        ' Either toggle key closes whatever is open. If nothing was open, it also opens the main
        ' menu, after CloseMenus, so that only one menu is showing.
        If e.KeyCode = toggleKey OrElse e.KeyCode = toggleKeyAlt Then
            If menu IsNot Nothing Then
                CloseMenus()
            Else
                CloseMenus()
                MainMenu.OpenMenu()
            End If
        ElseIf menu IsNot Nothing Then
            ' While a menu is open, keys go only to that menu, and a selection is passed on with
            ' the current item.
            If menu.HandleKey(e.KeyCode) = ItemMenu.MenuResult.selectItem Then SelectItem(menu, menu.GetCurrentItem())
        ElseIf modRegistry IsNot Nothing Then
            Dim suit As SuitLibrary.Suit = modRegistry.FindByKey(e.KeyCode)
            If suit IsNot Nothing Then
                ' Pressing the key of the suit already worn takes it off. Any other suit's key
                ' swaps to that suit.
                If suit Is _selectedMod Then LoadSuit(Nothing) Else LoadSuit(suit)
            End If
        End If
    End Sub

    Private Sub SelectItem(ByVal menu As ItemMenu, ByVal item As ItemMenu.MenuItem)
        If item Is Nothing Then Exit Sub
        ' Items are dispatched by name. Each toggle saves its new value to the config and writes
        ' it into item.value, so the menu shows the current state.
        Select Case item.name
            Case AnimNames.MainItemDebugKey
                isDebugMode = Not isDebugMode
                configFile.WriteValue(AnimNames.DebugSection, AnimNames.DebugKey, CStr(isDebugMode))
                item.value = CStr(isDebugMode)
            Case AnimNames.MainItemModsKey
                OpenSubmenu(modListMenu)
            Case AnimNames.MainItem1Key
                OpenSubmenu(OptionsMenu)
            Case AnimNames.MainItem2Key
                OpenSubmenu(modInfoMenu)
            Case AnimNames.MainItem3Key
                infoDisplay.visible = Not infoDisplay.visible
            Case AnimNames.MainItem4Key
                LoadSuit(Nothing)
            Case AnimNames.MainItem5Key
                If playerController IsNot Nothing Then CyclePower()
            Case AnimNames.MainItem6Key
                ' An error from the update check is logged and shown instead of escaping the key
                ' handler.
                Try
                    _menuConfig.UpdateLatestVersion()
                    UI.ShowSubtitle(modVersion & " / " & _menuConfig.latestVersion)
                Catch ex As Exception
                    THelper.logMsg(_menuConfig._modTitle & " / " & ex.Message, True, True, False, "", 0)
                    THelper.showMessage(ex.Message, _menuConfig._modTitle, False, "", True)
                End Try
            Case AnimNames.MainItem7Key
                _menuConfig.TryLicenseCheck()
            Case AnimNames.OptionSoundKey
                soundEnabled = Not soundEnabled
                configFile.WriteBool(AnimNames.SettingsSection, AnimNames.OptionSoundKey, soundEnabled)
                item.value = CStr(soundEnabled)
            Case AnimNames.OptionAutoHealKey
                autoHealEnabled = Not autoHealEnabled
                configFile.WriteBool(AnimNames.AutoHealSection, AnimNames.AutoHealKey, autoHealEnabled)
                item.value = CStr(autoHealEnabled)
            Case AnimNames.OptionPlaySoundKey
                item.value = THelper.getPlaysoundMethodStr
            Case AnimNames.OptionAutoUpdateKey
                autoUpdateEnabled = Not autoUpdateEnabled
                configFile.WriteBool(AnimNames.AutoUpdateSection, AnimNames.AutoUpdateKey, autoUpdateEnabled)
                item.value = CStr(autoUpdateEnabled)
            Case AnimNames.ModListExtra1Key
                LoadSuit(Nothing)
            Case AnimNames.ModListExtra2Key
                ' Stores this submenu's index before the main menu opens again.
                menu.SaveIndex()
                MainMenu.OpenMenu()
            Case AnimNames.MainItem8Key
                CloseMenus()
            Case Else
                ' Any other item counts only if it carries a Suit. It is loaded from the mod list
                ' and described for 5000 from any other menu.
                Dim suit As SuitLibrary.Suit = TryCast(item.obj, SuitLibrary.Suit)
                If suit Is Nothing Then Exit Select
                If menu Is modListMenu Then
                    LoadSuit(suit)
                Else
                    UI.ShowSubtitle(suit.Description & " / " & suit._modelName & " / " & suit.FilePath, 5000)
                End If
        End Select
    End Sub

    Private Sub OpenSubmenu(ByVal submenu As ItemMenu)
        If submenu Is Nothing Then Exit Sub
        MainMenu.SaveIndex()
        submenu.OpenMenu()
    End Sub

    ''' <summary>
    ''' Takes off the worn suit, then puts on the given one and gives the player a controller.
    ''' Nothing only removes the suit and restores the player.
    ''' </summary>
    Private Sub LoadSuit(ByVal suit As SuitLibrary.Suit)
        ' Teardown comes first, so the old controller's ped health is reset and the controller
        ' leaves independentControllers before any new one is added.
        If playerController IsNot Nothing Then
            playerController.ResetPedHealth()
            independentControllers.Remove(playerController)
            playerController = Nothing
        End If
        If _selectedMod IsNot Nothing Then
            _selectedMod.RemoveSuit()
            _selectedMod.IsActive = False
            _selectedMod = Nothing
        End If
        ' Returning after teardown makes Nothing a plain removal.
        If suit Is Nothing Then Exit Sub

        SuitLibrary.KeepPlayerModel()
        If suit.HasModelName Then
            Dim model As Model = suit.LoadModel()
            Dim startT As Date = Now
            ' Waits at most 1000 ms for the model and yields a frame with Wait(0) each pass. If
            ' the model is still not ready, the swap below runs anyway.
            While Not suit.IsModelReady() AndAlso Now.Subtract(startT).TotalMilliseconds < 1000
                Script.Wait(0)
            End While
            [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, model.Hash)
            Script.Wait(0)
        End If
        ' Read after the model swap and a one-frame wait, because SET_PLAYER_MODEL gives the
        ' player a new ped.
        suit.ped = Game.Player.Character
        suit.ApplyComponents()
        For Each part As SuitLibrary.Suit.TSuitPart In suit.Parts
            part.mModel = New Model(part.sModel)
            part.mModel.Request()
            part.objPart = World.CreateProp(part.mModel, suit.ped.Position, False, False)
            ' Each prop is created at the ped's position and attached only if it exists, so a part
            ' that fails to spawn is skipped.
            If THelper.Exists(part.objPart) Then part.attach(suit.ped)
        Next
        suit.ShowParts()
        suit.ApplyMovementClipset(suit.ped)
        suit.IsActive = True
        _selectedMod = suit

        playerController = New PedController(suit.ped, True)
        ' Reads the power that CyclePower saves as an integer. It defaults to firstPower when the
        ' setting is absent.
        playerController.AttackKind = CType(configFile.ReadInt(AnimNames.SettingsSection, AnimNames.PowerKey, CInt(firstPower), True), AttackKind)
        ' Keeps activeMode and the HUD in step with the loaded power, just as CyclePower does.
        activeMode = playerController.AttackKind
        THelper.HUD_selectedPower = CInt(activeMode)
        playerController.Initialize()
        independentControllers.Add(playerController)
    End Sub

    Private Sub OnAborted(ByVal sender As Object, ByVal e As EventArgs)
        If MainMenu IsNot Nothing Then CloseMenus()
        ' Removes the suit and restores the player before the controller lists are cleared.
        LoadSuit(Nothing)
        THelper.deactivateCam()
        For Each ai As ActionItem In New List(Of ActionItem)(pendingActions)
            ' The ped is taken before Cleanup and is deleted only if it still exists after
            ' Cleanup.
            Dim ped As Ped = ai.Controller.Ped
            ai.Cleanup()
            If THelper.Exists(ped) Then ped.Delete()
        Next
        allyControllers.Clear()
        enemyControllers.Clear()
        independentControllers.Clear()
    End Sub
#End Region

End Class
