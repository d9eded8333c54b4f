' Handles the script-side housekeeping for an animation mod. Initialize builds everything once,
' after a 200 ms delay: the settings and config files, the main, options and optional mod menus,
' the info lines, the menu/license wrapper and the hotkey table. PollScriptState then checks the
' shared settings file at most once a second for requests stored there. These can be a reload
' aimed at this script's name, a suit file to load, a reset, or one of three named action requests
' that apply suit data. Each request is matched by full file path against files found under
' modFilesFolder. The entry that a handled request names is blanked, so the request is not
' repeated. Initialize has to run before polling, because settingsFile, the menus and the suit
' registry are created there.
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Management
Imports Microsoft.VisualBasic.CallType
Imports System.Runtime.CompilerServices
Imports GTA.Native
Imports System.Media
Imports THelper
Imports System.IO

Partial Public Class AnimationScript
    Inherits Script

#Region "Script variables"
    ''' <summary>
    ''' These shared values are copied from AnimNames when the type initializes; modTitle is later
    ''' used as the prefix of every menu title.
    ''' </summary>
    Shared Private modTitle As String = AnimNames.ModTitle
    Shared Private modVersion As String = AnimNames.ModVersion
    Shared Private defaultLabel As String = AnimNames.DefaultLabel
    ''' <summary>
    ''' This is appended to modTitle to form the main menu title in Initialize.
    ''' </summary>
    Private subfolderName As String
    Private pendingFileKey As String
    Private pendingModName As String
    ''' <summary>
    ''' The default of True is overwritten in Initialize, where it becomes True only when the config
    ''' string equals AnimNames.DebugOn exactly.
    ''' </summary>
    Shared Private isDebugMode As Boolean = True
    Shared Private randomGenerator As Random 'random
    ''' <summary>
    ''' Shared menus that are created in Initialize; PollScriptState tests them for Nothing before
    ''' saving their positions.
    ''' </summary>
    Shared Public MainMenu As ItemMenu = Nothing
    Shared Public OptionsMenu As ItemMenu = Nothing
    ''' <summary>
    ''' The shared settings file through which reload, suit, reset and action requests arrive and
    ''' are blanked once they are handled.
    ''' </summary>
    Private settingsFile As IniFile ' main settings file
    ''' <summary>
    ''' While unset this holds Date.MinValue, so the first PollScriptState call passes the
    ''' one-second gate at once.
    ''' </summary>
    Private lastCheckTime As Date
    Private toggleKey As Keys
    Private toggleKeyAlt As Keys
    ''' <summary>
    ''' The per-mod config in modFilesFolder, which supplies screen coefficients, options, camera
    ''' values and the hotkey bindings.
    ''' </summary>
    Private configFile As IniFile
    Private frameCounter As Int16
    ''' <summary>
    ''' Initialize does its setup only while this is True, and it clears the flag before the work
    ''' starts.
    ''' </summary>
    Private needsInit As Boolean
    Private lastInitTime As Date
    Private showDebugInfo As Boolean
    ''' <summary>
    ''' Created only when showDebugInfo is True, together with the two mod menus; the suit and
    ''' action lookups go through it.
    ''' </summary>
    Private modRegistry As SuitLibrary
    Private _selectedMod As SuitLibrary.Suit
    Shared Private autoUpdateEnabled As Boolean = True
    Private modListMenu As ItemMenu
    Private modInfoMenu As ItemMenu
    ''' <summary>
    ''' Shared lists live across script instances and are not touched by the setup code in this
    ''' file.
    ''' </summary>
    Shared Private watchedThrowables As New List(Of TWatchThrowEnt)
    Shared Private trainDerailer As TDerailTrain
    Private hotkeySystem As THotkeySystem
    Private aimHotkey As THotkeySystem.THotkey
    Private jumpHotkey As THotkeySystem.THotkey
    Private jumpAltHotkey As THotkeySystem.THotkey
    Private moveUpHotkey As THotkeySystem.THotkey
    Private moveDownHotkey As THotkeySystem.THotkey
    Private moveLeftHotkey As THotkeySystem.THotkey
    Private moveRightHotkey As THotkeySystem.THotkey
    Private sprintShoulderHotkey As THotkeySystem.THotkey
    Private duckShoulderHotkey As THotkeySystem.THotkey
    Private attackHotkey As THotkeySystem.THotkey
    Private reloadHotkey As THotkeySystem.THotkey
    Private contextHotkey As THotkeySystem.THotkey
    Private sprintHotkey As THotkeySystem.THotkey
    Private coverHotkey As THotkeySystem.THotkey
    Private duckXHotkey As THotkeySystem.THotkey
    Private duckShoulderAlt1Hotkey As THotkeySystem.THotkey
    Private duckShoulderAlt2Hotkey As THotkeySystem.THotkey
    Private infoDisplay As TInfoDisplay
    Shared Private allyControllers As New List(Of PedController)
    Shared Private enemyControllers As New List(Of PedController)
    Shared Private stateCounter As Int16 = 0
    Shared Private isInitialized As Boolean = False
    Private isPaused As Boolean
    Private activeRope As Rope
    Shared Private xyHelper As TXYHelper = Nothing
    Private isAimingLocked As Boolean
    Private soundEnabled As Boolean
    Private autoHealEnabled As Boolean
    Private _lastUpdateTime As Date
    Private tickCounter As Int16
    Shared Private isLoading As Boolean = False
    Private wasLoaded As Boolean
    Shared Private independentControllers As New List(Of PedController)
    Private playerController As PedController
    Shared Private pendingActions As New List(Of ActionItem)
    Shared Private modFolderName As String = AnimNames.ModFolder
    Shared Private canSpawn As Boolean = True
    Private isVehicleMode As Boolean
    Private cameraMode As Byte
    Private meterHeld As Boolean
    Private meterStep As Double
    Private _lastMeterRefill As DateTime
    Private lastAnimTime As DateTime
    Private healthTick As Double
    Private meterMax As Double
    Private meterRate As Double
    Private meterLevel As Double
    Private lastPowerChangeTime As DateTime
    Private headingOffset As Double
    Private lastSprintPressTime As DateTime
    Dim _sprintDropPending As Boolean
    Dim firstPower As AttackKind
    Dim lastPower As AttackKind
    Private availablePowers As List(Of TPowers)
    Shared Private activeMode As AttackKind = AttackKind.none
    Dim lastPowerTime As Date
    Dim _lastCooldownTime As DateTime
    Dim _healthRatio As Double
    Dim _armorRatio As Double
    Dim _aimPoint As Vector3
    Dim _screenOffset As Vector2
    Dim _highlightColor As Color
    Dim _shadowColor As Color
    Dim _cameraDistance As Double
    Dim _cameraHeight As Double
    Dim _targetPosition As Vector3
    Dim _targetEntity As Entity
    Dim _lastScanTime As DateTime
#End Region

#Region "License manager"
    ''' <summary>
    ''' The wrapper that receives the menu pages and the title and version strings, and then runs
    ''' its trial flow at the end of menu setup.
    ''' </summary>
    Shared _menuConfig As MediaPlayer.LicenseManager
#End Region

#Region "Script side code"
    ''' <summary>
    ''' Rate-limited poll: the body runs only when more than 1000 ms have passed since
    ''' lastCheckTime, so frequent calls act at most once a second.
    ''' </summary>
    Private Sub PollScriptState()
        ' update not so important settings
        Const calldepth As Int16 = Api.calldepthSub.Script_side
        If DateAndTime.Now.Subtract(lastCheckTime).TotalMilliseconds > 1000 Then
            ' The timestamp is set before any request is handled, so a failure further down still
            ' waits a full second before the next attempt.
            lastCheckTime = Now()
            ' Only the script instance whose getScriptname() equals the stored value reacts, which
            ' lets one settings file address a single running script.
            If settingsFile.ReadString(AnimNames.ReloadSection, AnimNames.ReloadKey, "", True) = getScriptname() Then
                settingsFile.WriteValue(AnimNames.ReloadClearSection, AnimNames.ReloadClearKey, "")
                ' A False result ends the whole poll for this second, which also skips suit
                ' loading and the three action requests.
                If Not IsSafeToRun(True) Then Exit Sub
                ' Each menu's selected position is saved before MainMenu is reopened, so the
                ' reopened menu can return to where the user was.
                If Not (OptionsMenu Is Nothing) Then OptionsMenu.SaveIndex()
                If Not modListMenu Is Nothing Then modListMenu.SaveIndex()
                If Not modInfoMenu Is Nothing Then modInfoMenu.SaveIndex()
                If Not MainMenu Is Nothing Then
                    MainMenu.SaveIndex()
                    MainMenu.OpenMenu()
                End If
            End If
            ' Requests are handled in a fixed order each second: suit or reset first, then the
            ' first, second and third action.
            LoadMatchingMods()
            ApplyActionRequest(AnimNames.ActionFirst)
            ApplyActionRequest(AnimNames.ActionSecond)
            ApplyActionRequest(AnimNames.ActionThird)
        End If
    End Sub

    ''' <summary>
    ''' Scans modFilesFolder for suit files and handles a pending suit-load or reset request that
    ''' names one of them.
    ''' </summary>
    Private Sub LoadMatchingMods()
        Const calldepth As Int16 = Api.calldepthSub.Script_side
        ' Both stored paths are lowercased, and so is each file's full path below, which makes the
        ' match case-insensitive but requires a full path rather than a bare file name.
        Dim file As String = settingsFile.ReadString(AnimNames.ResetSection, AnimNames.ResetKey, "", False).ToLower
        Dim asiName As String = settingsFile.ReadString(AnimNames.SuitFileSection, AnimNames.SuitFileKey, "", True).ToLower
        ' With both entries empty the recursive directory scan is skipped, which is the common
        ' case on most polls.
        If file = "" AndAlso asiName = "" Then Exit Sub
        Dim asiDi = New IO.DirectoryInfo(modFilesFolder)
        For Each ifile In asiDi.GetFiles(AnimNames.SuitFilePattern, IO.SearchOption.AllDirectories)
            ' The suit request is tested first. If both entries name the same file, the ElseIf
            ' means only the suit is loaded and the reset entry stays set.
            If asiName <> "" AndAlso ifile.FullName.ToLower = asiName Then
                Dim mfi As SuitLibrary.Suit
                ' The request entry is blanked before the registry lookup, so a path that is
                ' missing from modRegistry is still consumed and not retried.
                settingsFile.WriteValue(AnimNames.SuitFileClearSection, AnimNames.SuitFileClearKey, "")
                mfi = modRegistry.FindByFileName(asiName)
                If Not mfi Is Nothing Then LoadSuit(mfi)
            ElseIf file <> "" AndAlso ifile.FullName.ToLower = file Then
                settingsFile.WriteValue(AnimNames.ResetClearSection, AnimNames.ResetClearKey, "")
                ' Passing Nothing to LoadSuit is how a reset is expressed here.
                LoadSuit(Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles one named action request. A non-empty check entry gates the work, the file entry
    ''' gives the full path, and a matching action file is looked up in the registry and dispatched
    ''' by name.
    ''' </summary>
    Private Sub ApplyActionRequest(ByVal actionName As String)
        Const calldepth As Int16 = Api.calldepthSub.Script_side
        ' The section names are built from the prefix plus the lowercased action name; for
        ' example, a prefix followed by "Foo" reads the section prefix & "foo".
        If settingsFile.ReadString(AnimNames.ActionCheckPrefix & actionName.ToLower, AnimNames.ActionCheckKey, "", False) <> "" Then
            Dim theFile As String = settingsFile.ReadString(AnimNames.ActionFilePrefix & actionName.ToLower, AnimNames.ActionFileKey, "", True).ToLower
            Dim mainDI = New IO.DirectoryInfo(modFilesFolder)
            For Each ifile In mainDI.GetFiles(AnimNames.ActionFilePattern, IO.SearchOption.AllDirectories)
                If ifile.FullName.ToLower = theFile Then
                    ' The entry is blanked as soon as the file is found on disk, even when the
                    ' registry has no matching suit.
                    settingsFile.WriteValue(AnimNames.ActionClearPrefix & actionName.ToLower, AnimNames.ActionClearKey, "")
                    Dim dataFile As SuitLibrary.Suit = modRegistry.FindByFileName(theFile)
                    If Not dataFile Is Nothing Then ' data file found
                        ' Because the name is lowercased before the comparisons below, only
                        ' lowercase values of the ActionXName constants can match; anything else
                        ' falls through without applying.
                        actionName = actionName.ToLower
                        If actionName = AnimNames.ActionFirstName Then
                            ApplyFirstAction(dataFile)
                        ElseIf actionName = AnimNames.ActionSecondName Then
                            ApplySecondAction(dataFile)
                        ElseIf actionName = AnimNames.ActionThirdName Then
                            ApplyThirdAction(dataFile)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False only while deferring within 200 ms of lastInitTime, and True otherwise,
    ''' including on every call after setup has finished.
    ''' </summary>
    Private Function Initialize() As Boolean
        Const calldepth As Int16 = Api.calldepthSub.Script_side
        If needsInit = True Then
            ' Inside the 200 ms window needsInit stays True so a later call retries; past it the
            ' flag is cleared first, so an exception further down will not cause setup to run
            ' again.
            If DateAndTime.Now.Subtract(lastInitTime).TotalMilliseconds < 200 Then Return False Else needsInit = False
            createModsFolder()
            ' Seeded from Now.Millisecond, so only 1000 distinct seeds (0 to 999) are possible.
            randomGenerator = New Random(Now.Millisecond)
            ' A failure to create the folder is logged with exception details and setup continues,
            ' which leaves later file reads to cope with a missing folder.
            Try
                If Not IO.Directory.Exists(modFilesFolder) Then IO.Directory.CreateDirectory(modFilesFolder)
            Catch ex As Exception
                logMsg(AnimNames.FolderErrorPrefix & modFilesFolder & AnimNames.FolderErrorSuffix & getExceptDetailedInfo(ex), True, True, True, "", 0)
            End Try
            ' The settings file has to exist before the toggle keys are read on the next two lines
            ' and before any polling.
            settingsFile = New IniFile(AnimNames.SettingsFileName, "")
            ' The current field value is passed as the default, so a missing entry keeps whatever
            ' key was already assigned.
            toggleKey = settingsFile.ReadKeys(AnimNames.ToggleKeySection, AnimNames.ToggleKeyName, toggleKey, True)
            toggleKeyAlt = settingsFile.ReadKeys(AnimNames.ToggleKeyAltSection, AnimNames.ToggleKeyAltName, toggleKeyAlt, True)
            ' This writes getScriptname() into a file whose name also contains it; it is the same
            ' value that PollScriptState compares against the reload request.
            Dim SW = New StreamWriter(AnimNames.ScriptNameFilePrefix & getScriptname() & AnimNames.ScriptNameFileSuffix)
            SW.Write(getScriptname())
            SW.Close()
            SW.Dispose()
            configFile = New IniFile("", modFilesFolder)
            configFile.ReadString(AnimNames.ConfigCheckSection, AnimNames.ConfigCheckKey, AnimNames.ConfigCheckDefault, True)
            ' The current coefficients serve as defaults, so an unset entry leaves the screen
            ' scaling unchanged.
            setScreenHeightCoef(configFile.ReadDouble(AnimNames.ScreenHeightSection, AnimNames.ScreenHeightKey, getScreenHeightCoef, True))
            setScreenWidthCoef(configFile.ReadDouble(AnimNames.ScreenWidthSection, AnimNames.ScreenWidthKey, getScreenwidthCoef, True))
            setbUseCustomScreenCoef(configFile.ReadString(AnimNames.CustomScreenSection, AnimNames.CustomScreenKey, AnimNames.CustomScreenDefault, True) = AnimNames.CustomScreenOn)

            isDebugMode = configFile.ReadString(AnimNames.DebugSection, AnimNames.DebugKey, AnimNames.DebugDefault, True) = AnimNames.DebugOn
            ' Each of these reads falls back to the field's present value, so defaults come from
            ' the field initializers or from earlier assignments.
            autoUpdateEnabled = configFile.ReadBool(AnimNames.AutoUpdateSection, AnimNames.AutoUpdateKey, autoUpdateEnabled, True)
            isVehicleMode = configFile.ReadBool(AnimNames.VehicleModeSection, AnimNames.VehicleModeKey, isVehicleMode, True)
            _cameraDistance = configFile.ReadDouble(AnimNames.CameraDistanceSection, AnimNames.CameraDistanceKey, _cameraDistance, True)
            _cameraHeight = configFile.ReadDouble(AnimNames.CameraHeightSection, AnimNames.CameraHeightKey, _cameraHeight, True)
            meterHeld = configFile.ReadBool(AnimNames.MeterHeldSection, AnimNames.MeterHeldKey, meterHeld, True)
            meterStep = configFile.ReadDouble(AnimNames.MeterStepSection, AnimNames.MeterStepKey, meterStep, True)
            ' Items are inserted in display order, and only item 7 is given the highlight color.
            MainMenu = New ItemMenu(modTitle & subfolderName, False)
            MainMenu.InsertItem(AnimNames.MainItemDebugKey, AnimNames.MainItemDebugText, isDebugMode, -1)
            If showDebugInfo = True Then
                MainMenu.InsertItem(AnimNames.MainItemModsKey, AnimNames.MainItemModsText, "", -1)
            End If

            MainMenu.InsertItem(AnimNames.MainItem1Key, AnimNames.MainItem1Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem2Key, AnimNames.MainItem2Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem3Key, AnimNames.MainItem3Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem4Key, AnimNames.MainItem4Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem5Key, AnimNames.MainItem5Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem6Key, AnimNames.MainItem6Text, "", -1)
            MainMenu.InsertItem(AnimNames.MainItem7Key, AnimNames.MainItem7Text, "", -1).textColor = MainMenu.HighlightColor
            MainMenu.InsertItem(AnimNames.MainItem8Key, AnimNames.MainItem8Text, "", -1)
            ' The mod list and mod info menus, and the suit registry, exist only in debug-info
            ' mode; the later Nothing checks depend on that.
            If showDebugInfo = True Then
                modListMenu = New ItemMenu(AnimNames.ModListMenuTitle, False) 'top
                modInfoMenu = New ItemMenu(AnimNames.ModInfoMenuTitle, False)
                modRegistry = New SuitLibrary
                modRegistry.LoadFolder(modFilesFolder() & AnimNames.SuitsSubfolder, AnimNames.SuitsPattern, modTitle)
                For Each suit In modRegistry.Suits
                    ' The item key uses suit.Index, while the visible number is the 1-based list
                    ' position; for example, the third suit in Suits is shown as 3, then the
                    ' separator, then its description.
                    modListMenu.InsertItem(AnimNames.ModListItemPrefix & suit.Index, (modRegistry.Suits.IndexOf(suit) + 1) & AnimNames.ModListItemSeparator & suit.Description, "", -1).obj = suit
                    modInfoMenu.InsertItem(AnimNames.ModInfoItemPrefix & suit.Index, (modRegistry.Suits.IndexOf(suit) + 1) & AnimNames.ModInfoItemSeparator & suit.Description, "", -1).obj = suit
                Next
                modListMenu.InsertItem(AnimNames.ModListExtra1Key, AnimNames.ModListExtra1Text, "", -1)
                modListMenu.InsertItem(AnimNames.ModListExtra2Key, AnimNames.ModListExtra2Text, "", -1)
                modListMenu.ParentMenu = MainMenu
                modInfoMenu.InsertItem(AnimNames.ModInfoExtraKey, AnimNames.ModInfoExtraText, "", -1)
                modInfoMenu.ParentMenu = MainMenu
            End If
            ' Auto-heal is read here, before OptionsMenu is built, so its item shows the loaded
            ' value; soundEnabled is not read and shows its current field value.
            autoHealEnabled = configFile.ReadBool(AnimNames.AutoHealSection, AnimNames.AutoHealKey, autoHealEnabled, True)
            OptionsMenu = New ItemMenu(modTitle & AnimNames.OptionsMenuSuffix, False)
            OptionsMenu.InsertItem(AnimNames.OptionItem1Key, AnimNames.OptionItem1Text, "", -1)
            OptionsMenu.InsertItem(AnimNames.OptionSoundKey, AnimNames.OptionSoundText, soundEnabled, -1)
            OptionsMenu.InsertItem(AnimNames.OptionAutoHealKey, AnimNames.OptionAutoHealText, autoHealEnabled, -1)
            OptionsMenu.InsertItem(AnimNames.OptionPlaySoundKey, AnimNames.OptionPlaySoundText, getPlaysoundMethodStr, -1)
            OptionsMenu.InsertItem(AnimNames.OptionAutoUpdateKey, AnimNames.OptionAutoUpdateText, autoUpdateEnabled, -1)
            OptionsMenu.InsertItem(AnimNames.OptionItem6Key, AnimNames.OptionItem6Text, "", -1)
            OptionsMenu.ParentMenu = MainMenu
            RequestPtfxAssets()
            ResetState()
            ' The 42 info lines are added in a fixed order, InfoLine01 through InfoLine42.
            infoDisplay = New TInfoDisplay
            infoDisplay.addInfo(AnimNames.InfoLine01)
            infoDisplay.addInfo(AnimNames.InfoLine02)
            infoDisplay.addInfo(AnimNames.InfoLine03)
            infoDisplay.addInfo(AnimNames.InfoLine04)
            infoDisplay.addInfo(AnimNames.InfoLine05)
            infoDisplay.addInfo(AnimNames.InfoLine06)
            infoDisplay.addInfo(AnimNames.InfoLine07)
            infoDisplay.addInfo(AnimNames.InfoLine08)
            infoDisplay.addInfo(AnimNames.InfoLine09)
            infoDisplay.addInfo(AnimNames.InfoLine10)
            infoDisplay.addInfo(AnimNames.InfoLine11)
            infoDisplay.addInfo(AnimNames.InfoLine12)
            infoDisplay.addInfo(AnimNames.InfoLine13)
            infoDisplay.addInfo(AnimNames.InfoLine14)
            infoDisplay.addInfo(AnimNames.InfoLine15)
            infoDisplay.addInfo(AnimNames.InfoLine16)
            infoDisplay.addInfo(AnimNames.InfoLine17)
            infoDisplay.addInfo(AnimNames.InfoLine18)
            infoDisplay.addInfo(AnimNames.InfoLine19)
            infoDisplay.addInfo(AnimNames.InfoLine20)
            infoDisplay.addInfo(AnimNames.InfoLine21)
            infoDisplay.addInfo(AnimNames.InfoLine22)
            infoDisplay.addInfo(AnimNames.InfoLine23)
            infoDisplay.addInfo(AnimNames.InfoLine24)
            infoDisplay.addInfo(AnimNames.InfoLine25)
            infoDisplay.addInfo(AnimNames.InfoLine26)
            infoDisplay.addInfo(AnimNames.InfoLine27)
            infoDisplay.addInfo(AnimNames.InfoLine28)
            infoDisplay.addInfo(AnimNames.InfoLine29)
            infoDisplay.addInfo(AnimNames.InfoLine30)
            infoDisplay.addInfo(AnimNames.InfoLine31)
            infoDisplay.addInfo(AnimNames.InfoLine32)
            infoDisplay.addInfo(AnimNames.InfoLine33)
            infoDisplay.addInfo(AnimNames.InfoLine34)
            infoDisplay.addInfo(AnimNames.InfoLine35)
            infoDisplay.addInfo(AnimNames.InfoLine36)
            infoDisplay.addInfo(AnimNames.InfoLine37)
            infoDisplay.addInfo(AnimNames.InfoLine38)
            infoDisplay.addInfo(AnimNames.InfoLine39)
            infoDisplay.addInfo(AnimNames.InfoLine40)
            infoDisplay.addInfo(AnimNames.InfoLine41)
            infoDisplay.addInfo(AnimNames.InfoLine42)

            _menuConfig = New MediaPlayer.LicenseManager
            _menuConfig._modTitle = modTitle
            _menuConfig._selectedLevel = 200
            _menuConfig._modVersion = modVersion
            ' Pages are added in the order options, mod list, mod info, main; the two mod pages
            ' are added only when they were created.
            _menuConfig.menuPages.Add(OptionsMenu)
            If Not modListMenu Is Nothing Then _menuConfig.menuPages.Add(modListMenu)
            If Not modInfoMenu Is Nothing Then _menuConfig.menuPages.Add(modInfoMenu)
            _menuConfig.menuPages.Add(MainMenu)
            _menuConfig.RunTrialFlow()
            If Reflection.MethodBase.GetCurrentMethod().ToString().ToLower().Trim() = New String(CType(AnimNames.InitMethodSignature, Char())).ToLower().Trim() Then UI.Notify(modTitle & AnimNames.InitNotifySuffix, False)

            ' All hotkeys are registered under one config section; each call gives a name, a game
            ' control, a controller button, the config file and a default string.
            hotkeySystem = New THotkeySystem(AnimNames.HotkeySection)
            ' Several entries share one control and button, such as the three on INPUT_DUCK; each
            ' has its own name and so its own config entry.
            moveUpHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyMoveUp, controls.INPUT_MOVE_UP_ONLY, controllerControls.button_l_stick_u, configFile, "")
            moveDownHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyMoveDown, controls.INPUT_MOVE_DOWN_ONLY, controllerControls.button_l_stick_d, configFile, "")
            moveLeftHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyMoveLeft, controls.INPUT_MOVE_LEFT_ONLY, controllerControls.button_l_stick_l, configFile, "")
            moveRightHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyMoveRight, controls.INPUT_MOVE_RIGHT_ONLY, controllerControls.button_l_stick_r, configFile, "")
            sprintShoulderHotkey = hotkeySystem.addHotkey(AnimNames.HotkeySprintShoulder, controls.INPUT_SPRINT, controllerControls.button_l_shoulder, configFile, "")
            duckShoulderHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyDuckShoulder, controls.INPUT_DUCK, controllerControls.button_r_shoulder, configFile, "")
            ' Aim is the only hotkey given a non-empty default string; every other entry passes an
            ' empty string.
            aimHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyAim, controls.INPUT_AIM, controllerControls.button_l_trigger, configFile, AnimNames.HotkeyAimDefault)
            jumpHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyJump, controls.INPUT_JUMP, controllerControls.button_x, configFile, "")
            attackHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyAttack, controls.INPUT_ATTACK, controllerControls.button_r_trigger, configFile, "")
            reloadHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyReload, controls.INPUT_RELOAD, controllerControls.button_b, configFile, "")
            contextHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyContext, controls.INPUT_CONTEXT, controllerControls.button_dpad_r, configFile, "")
            sprintHotkey = hotkeySystem.addHotkey(AnimNames.HotkeySprint, controls.INPUT_SPRINT, controllerControls.button_a, configFile, "")
            coverHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyCover, controls.INPUT_COVER, controllerControls.button_l_stick, configFile, "")
            ' The alternate jump uses the same INPUT_JUMP control and X button as jumpHotkey, but
            ' its own name gives it a separate config entry.
            jumpAltHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyJumpAlt, controls.INPUT_JUMP, controllerControls.button_x, configFile, "")
            duckXHotkey = hotkeySystem.addHotkey(AnimNames.HotkeyDuckX, controls.INPUT_DUCK, controllerControls.button_x, configFile, "")
            duckShoulderAlt1Hotkey = hotkeySystem.addHotkey(AnimNames.HotkeyDuckShoulderAlt1, controls.INPUT_DUCK, controllerControls.button_r_shoulder, configFile, "")
            duckShoulderAlt2Hotkey = hotkeySystem.addHotkey(AnimNames.HotkeyDuckShoulderAlt2, controls.INPUT_DUCK, controllerControls.button_r_shoulder, configFile, "")
            trainDerailer = New TDerailTrain
            cameManageCameraPreset = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Requests the particle-effect asset once during Initialize, so that the effects are requested
    ''' before any later use.
    ''' </summary>
    Private Sub RequestPtfxAssets()
        ' PTFX prep
        Const calldepth As Int16 = Api.calldepthSub.Script_side
        ptfx_requestAsset(AnimNames.PtfxAsset)
    End Sub

    Private Sub ResetState()
        Const calldepth As Int16 = Api.calldepthSub.Script_side
    End Sub

    Private Shared Function IsSafeToRun(Optional ByVal useParent As Boolean = True) As Boolean
        Const calldepth As Int16 = Api.calldepthSub.Static
        Try
            IsSafeToRun = True
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Saves the selected position of each menu. MainMenu is used without a Nothing check, so this
    ''' must only run after Initialize has created it.
    ''' </summary>
    Private Sub CloseMenus()
        If Not OptionsMenu Is Nothing Then OptionsMenu.SaveIndex()
        If Not modListMenu Is Nothing Then modListMenu.SaveIndex()
        If Not modInfoMenu Is Nothing Then modInfoMenu.SaveIndex()
        MainMenu.SaveIndex()
    End Sub

#End Region

End Class
