Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Module THelper

    ' Gameplay camera replaced by a script camera behind the ped (camTick): distance, height, side.
    Public camDist As Double = 3
    Public camZOff As Double
    Public camRightOff As Double
    ' When set, the follow camera's view mode is saved when the script camera starts and restored when it ends.
    Public cameManageCameraPreset As Boolean

    Private camHandle As Integer
    Private camActive As Boolean
    Private camPos As Vector3
    Private savedViewMode As Integer
    Private screenHeightCoef As Double = 1
    Private screenWidthCoef As Double = 1
    Private bUseCustomScreenCoef As Boolean
    Private ReadOnly messagesShown As New Dictionary(Of String, Date)

    ''' <summary>
    ''' Shows the message as a notification. An id with onlyOnce shows it once per notification
    ''' time (5 s), so per-tick calls do not repeat it; False when not shown. A question waits for
    ''' the on-screen keyboard and is True when the answer is not empty (confirmed).
    ''' </summary>
    Public Function showMessage(ByVal text As String, ByVal title As String, ByVal question As Boolean, ByVal id As String, ByVal onlyOnce As Boolean) As Boolean
        Dim key As String = If(id <> "", id, text)
        Dim shownAt As Date
        If onlyOnce AndAlso messagesShown.TryGetValue(key, shownAt) AndAlso Now.Subtract(shownAt).TotalSeconds < 5 Then Return False
        messagesShown(key) = Now
        UI.Notify(If(title <> "", title & ": ", "") & text)
        If Not question Then Return True
        Return Game.GetUserInput("", 30).Trim() <> ""
    End Function

    Public Function getScreenHeightCoef() As Double
        Return screenHeightCoef
    End Function

    Public Function getScreenwidthCoef() As Double
        Return screenWidthCoef
    End Function

    Public Sub setScreenHeightCoef(ByVal coef As Double)
        screenHeightCoef = coef
    End Sub

    Public Sub setScreenWidthCoef(ByVal coef As Double)
        screenWidthCoef = coef
    End Sub

    ' With the custom coefficients off, textures are drawn at their given size.
    Public Sub setbUseCustomScreenCoef(ByVal value As Boolean)
        bUseCustomScreenCoef = value
    End Sub

    ''' <summary>
    ''' Draws a texture file of the mod's folder this frame. pos and size are screen fractions; center
    ''' is the point of the texture placed at pos (0,0 its top left corner). The size is scaled by
    ''' aspectRatio in width and by the custom screen coefficients when they are on. time, level and
    ''' index are the texture's display time, draw level and slot.
    ''' </summary>
    Public Sub drawTextureAux(ByVal file As String, ByVal pos As Vector2, ByVal size As Vector2, ByVal rotation As Double, ByVal color As Color, ByVal time As Integer, ByVal level As Integer, ByVal index As Integer, ByVal aspectRatio As Double, ByVal center As Vector2)
        Dim w As Double = size.X * aspectRatio
        Dim h As Double = size.Y
        If bUseCustomScreenCoef Then
            w *= screenWidthCoef
            h *= screenHeightCoef
        End If
        Dim x As Double = pos.X + w * (0.5 - center.X)
        Dim y As Double = pos.Y + h * (0.5 - center.Y)
        [Function].Call(Hash.DRAW_SPRITE, IO.Path.GetDirectoryName(file), IO.Path.GetFileNameWithoutExtension(file), x, y, w, h, rotation, color.R, color.G, color.B, color.A)
    End Sub

    ''' <summary>
    ''' Runs the script camera behind the ped, looking along the gameplay camera's direction; it
    ''' moves the fraction follow (1 = at once) toward its place each tick.
    ''' </summary>
    Public Sub camTick(ByVal ped As Ped, ByVal follow As Double)
        If Not Exists(ped) Then Exit Sub
        Dim dir As Vector3 = GameplayCamera.Direction
        Dim right As Vector3 = Vector3.Normalize(Vector3.Cross(dir, Vector3.WorldUp))
        Dim target As Vector3 = ped.Position + Vector3.WorldUp * CSng(camZOff) + right * CSng(camRightOff)
        Dim wanted As Vector3 = target - dir * CSng(camDist)
        If Not camActive Then
            If cameManageCameraPreset Then savedViewMode = [Function].Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            camHandle = [Function].Call(Of Integer)(Hash.CREATE_CAM, "DEFAULT_SCRIPTED_CAMERA", True)
            [Function].Call(Hash.RENDER_SCRIPT_CAMS, True, False, 0, True, False)
            camPos = wanted
            camActive = True
        End If
        camPos += (wanted - camPos) * CSng(follow)
        [Function].Call(Hash.SET_CAM_COORD, camHandle, camPos.X, camPos.Y, camPos.Z)
        Dim lookAt As Vector3 = target + dir * 10
        [Function].Call(Hash.POINT_CAM_AT_COORD, camHandle, lookAt.X, lookAt.Y, lookAt.Z)
    End Sub

    ' Back to the gameplay camera.
    Public Sub deactivateCam()
        If Not camActive Then Exit Sub
        camActive = False
        [Function].Call(Hash.RENDER_SCRIPT_CAMS, False, False, 0, True, False)
        [Function].Call(Hash.DESTROY_CAM, camHandle, False)
        If cameManageCameraPreset Then [Function].Call(Hash.SET_FOLLOW_PED_CAM_VIEW_MODE, savedViewMode)
    End Sub

    ''' <summary>
    ''' Lines of text shown on a dark panel while visible (drawn each frame by helpersTick).
    ''' </summary>
    Public Class TInfoDisplay
        Public visible As Boolean
        Private ReadOnly lines As New List(Of String)

        Public Sub New()
            helperTicks.Add(AddressOf drawTick)
        End Sub

        Public Sub addInfo(ByVal text As String)
            lines.Add(text)
        End Sub

        Private Function drawTick() As Boolean
            If visible Then
                Const top As Double = 0.05, lineHeight As Double = 0.021
                ItemMenu.DrawRectangle(0.5, top + lines.Count * lineHeight * 0.5, 0.5, lines.Count * lineHeight + 0.02, Color.FromArgb(180, 0, 0, 0))
                For i = 0 To lines.Count - 1
                    ItemMenu.DrawText(lines(i), 0.26, top + i * lineHeight, Color.White, False, True, 0.25)
                Next
            End If
            Return True
        End Function
    End Class

End Module
