Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Module THelper

    ' Game control ids.
    Public Enum controls As Integer
        ''' <summary>
        ''' Each value is the game's control index, sent as an integer to the control natives with
        ''' group 0 or 2.
        ''' </summary>
        INPUT_NEXT_CAMERA = 0
        INPUT_CHARACTER_WHEEL = 19
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ENTER = 23
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_PHONE = 27
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DUCK = 36
        INPUT_SELECT_WEAPON = 37
        INPUT_PICKUP = 38
        INPUT_COVER = 44
        INPUT_RELOAD = 45
        INPUT_TALK = 46
        INPUT_CONTEXT = 51
        INPUT_VEH_EXIT = 75
        INPUT_VEH_CIN_CAM = 80
        INPUT_VEH_NEXT_RADIO = 81
        INPUT_VEH_PREV_RADIO = 82
        INPUT_VEH_RADIO_WHEEL = 85
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_PARACHUTE_DEPLOY = 144
        INPUT_PARACHUTE_DETACH = 145
        INPUT_SELECT_WEAPON_UNARMED = 157
        INPUT_SELECT_WEAPON_MELEE = 158
        INPUT_SELECT_WEAPON_HANDGUN = 159
        INPUT_SELECT_WEAPON_SHOTGUN = 160
        INPUT_SELECT_WEAPON_SMG = 161
        INPUT_SELECT_WEAPON_AUTO_RIFLE = 162
        INPUT_SELECT_WEAPON_SNIPER = 163
        INPUT_SELECT_WEAPON_HEAVY = 164
        INPUT_SELECT_WEAPON_SPECIAL = 165
        INPUT_CELLPHONE_UP = 172
        INPUT_CELLPHONE_DOWN = 173
        INPUT_CELLPHONE_LEFT = 174
        INPUT_CELLPHONE_RIGHT = 175
        INPUT_CELLPHONE_SELECT = 176
        INPUT_CELLPHONE_CANCEL = 177
        INPUT_FRONTEND_PAUSE = 199
        INPUT_INTERACTION_MENU = 244
    End Enum

    ' Pad buttons and stick directions, as the game controls they press.
    Public Enum controllerControls As Integer
        ''' <summary>
        ''' Stick directions share the values of INPUT_MOVE_UP_ONLY to INPUT_MOVE_RIGHT_ONLY;
        ''' buttons are control indices read in group 0 by THotkey.
        ''' </summary>
        button_l_stick_u = 32
        button_l_stick_d = 33
        button_l_stick_l = 34
        button_l_stick_r = 35
        button_dpad_r = 190
        button_a = 201
        button_b = 202
        button_x = 203
        button_l_shoulder = 205
        button_r_shoulder = 206
        button_l_trigger = 207
        button_r_trigger = 208
        button_l_stick = 209
    End Enum

    ' The game controls on the keys a menu uses (arrows, Enter, Backspace, NumPad0).
    Private ReadOnly menuControls As controls() = {controls.INPUT_PHONE, controls.INPUT_CELLPHONE_UP, controls.INPUT_CELLPHONE_DOWN, controls.INPUT_CELLPHONE_LEFT, controls.INPUT_CELLPHONE_RIGHT, controls.INPUT_CELLPHONE_SELECT, controls.INPUT_CELLPHONE_CANCEL, controls.INPUT_VEH_CIN_CAM}
    ''' <summary>
    ''' Every THotkeySystem adds itself here when built and is never removed; hotkeysTick updates
    ''' them in order.
    ''' </summary>
    Private ReadOnly hotkeySystems As New List(Of THotkeySystem)
    ''' <summary>
    ''' Starts at Date.MinValue, so getLookingBehind is False until the control is first held.
    ''' </summary>
    Private lookBehindTime As Date

    Public Function _iskeyPressed(ByVal key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function

    Public Function usingController() As Boolean
        ' The native is False for group 2 while a gamepad is the active device, so this returns
        ' True then.
        Return Not [Function].Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function

    Public Function isButtonJustPressed(ByVal control As controls, ByVal frontendGroup As Boolean) As Boolean
        ' frontendGroup picks control group 2 instead of 0.
        Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, If(frontendGroup, 2, 0), CInt(control))
    End Function

    ' Also answers for a control disabled this frame.
    Public Function isDisabledButtonJustPressed(ByVal control As controls, ByVal frontendGroup As Boolean) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, If(frontendGroup, 2, 0), CInt(control))
    End Function

    ' Disabling lasts one frame, so callers disable every tick.
    Public Sub toggleControl(ByVal control As controls, ByVal enable As Boolean)
        ' Always acts on group 0, even though the press checks can read group 2.
        [Function].Call(If(enable, Hash.ENABLE_CONTROL_ACTION, Hash.DISABLE_CONTROL_ACTION), 0, CInt(control), True)
    End Sub

    Public Sub toggleMenuControl(ByVal enable As Boolean)
        ' Applies the same state to each entry of menuControls; to keep them off, call with False
        ' every tick.
        For Each c In menuControls
            toggleControl(c, enable)
        Next
    End Sub

    ' The look-behind control is held, or was released less than ms ago.
    Public Function getLookingBehind(ByVal ms As Double) As Boolean
        ' The disabled-control query also sees the key while it is disabled; with ms 500,
        ' releasing at time t keeps the result True until t + 0.5 s.
        If [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(controls.INPUT_LOOK_BEHIND)) Then lookBehindTime = Now
        Return Now.Subtract(lookBehindTime).TotalMilliseconds < ms
    End Function

    Private Sub hotkeysTick()
        ' Runs once a frame, so each hotkey's previous state is exactly one frame old.
        For Each hs In hotkeySystems
            hs.update()
        Next
    End Sub

    ''' <summary>
    ''' Hotkeys named in a section of a config INI. Each is pressed when its key (read from the INI,
    ''' the default written there on first use) is held, or its game control (its pad button while
    ''' a controller is used). States are taken once a frame, by helpersTick.
    ''' </summary>
    Public Class THotkeySystem
        Private ReadOnly section As String
        Private ReadOnly hotkeys As New List(Of THotkey)

        Public Sub New(ByVal section As String)
            Me.section = section
            ' Constructing a system is enough to have its hotkeys updated by hotkeysTick.
            hotkeySystems.Add(Me)
        End Sub

        ' defaultValue: a Keys name ("" for none).
        Public Function addHotkey(ByVal name As String, ByVal control As controls, ByVal button As controllerControls, ByVal ini As IniFile, ByVal defaultValue As String) As THotkey
            Dim defaultKey As Keys = Keys.None
            ' An empty or unknown name falls back to Keys.None; parsing ignores case.
            If Not [Enum].TryParse(defaultValue, True, defaultKey) Then defaultKey = Keys.None
            ' The hotkey keeps the key returned for this name and section, with defaultKey as its
            ' fallback.
            Dim hotkey As New THotkey(ini.ReadKeys(name, section, defaultKey, True), control, button)
            hotkeys.Add(hotkey)
            Return hotkey
        End Function

        Friend Sub update()
            For Each hk In hotkeys
                hk.update()
            Next
        End Sub

        Public Class THotkey
            Private ReadOnly key As Keys
            Private ReadOnly control As controls
            Private ReadOnly button As controllerControls
            ''' <summary>
            ''' States of the current and previous update, from which the edge checks are derived.
            ''' </summary>
            Private pressedNow, pressedBefore As Boolean

            Friend Sub New(ByVal key As Keys, ByVal control As controls, ByVal button As controllerControls)
                Me.key = key
                Me.control = control
                Me.button = button
            End Sub

            Friend Sub update()
                ' Shifted before reading, so justPressed and justReleased are True for exactly one
                ' update after a change.
                pressedBefore = pressedNow
                ' With a controller the button's index is read; otherwise the keyboard's game
                ' control is read.
                Dim id As Integer = If(usingController(), CInt(button), CInt(control))
                ' Keys.None skips the keyboard, and the disabled-control query still sees a
                ' control disabled this frame; F5 held counts as pressed with or without a
                ' controller.
                pressedNow = (key <> Keys.None AndAlso Game.IsKeyPressed(key)) OrElse [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, id)
            End Sub

            Public Function isPressed() As Boolean
                Return pressedNow
            End Function

            Public Function justPressed() As Boolean
                ' Example: held in updates 2 and 3, this is True only after update 2.
                Return pressedNow AndAlso Not pressedBefore
            End Function

            Public Function justReleased() As Boolean
                ' Example: released in update 4 after being held, this is True only after update
                ' 4.
                Return pressedBefore AndAlso Not pressedNow
            End Function
        End Class
    End Class

End Module
