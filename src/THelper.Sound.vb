Partial Public Module THelper

    Private sound3DPlayers As New List(Of T3DSoundPlayer)

    ' A sound file played at an entity or a point: volume falls with the distance from the camera
    ' (silent at maxDist), balance follows the side. p2, p5 and p6 are False at every call site.
    Public Function play3DSound(ByVal file As String, ByVal source As GTA.Entity, ByVal p2 As Boolean, ByVal volume As Double, ByVal maxDist As Double, ByVal p5 As Boolean, ByVal p6 As Boolean) As T3DSoundPlayer
        Return start3DSound(New T3DSoundPlayer(source, Nothing, volume, maxDist), file)
    End Function

    Public Function play3DSound(ByVal file As String, ByVal position As GTA.Math.Vector3, ByVal p2 As Boolean, ByVal volume As Double, ByVal maxDist As Double, ByVal p5 As Boolean, ByVal p6 As Boolean) As T3DSoundPlayer
        Return start3DSound(New T3DSoundPlayer(Nothing, position, volume, maxDist), file)
    End Function

    Private Function start3DSound(ByVal sound As T3DSoundPlayer, ByVal file As String) As T3DSoundPlayer
        If Not sound.player.OpenMedia(file) Then
            logMsg("Sound file not found or unreadable: " & file, True, True, False, "", 0)
            Return Nothing
        End If
        sound.update()
        sound.player.Play(True)
        sound3DPlayers.Add(sound)
        Return sound
    End Function

    ' Called from the mod's tick: updates the live 3D sounds and drops the closed ones.
    Public Sub sound3DTick()
        For i = sound3DPlayers.Count - 1 To 0 Step -1
            Dim sound = sound3DPlayers(i)
            If sound.player.IsFinished() Then sound.stopPlay(True)
            If sound.player.mediaControl Is Nothing Then sound3DPlayers.RemoveAt(i) Else sound.update()
        Next
    End Sub

    Public Class T3DSoundPlayer
        Public ReadOnly player As New MediaPlayer
        Private sourceEnt As GTA.Entity
        Private sourcePos As GTA.Math.Vector3
        Private volumeCoef As Double
        Private maxDist As Double

        Friend Sub New(ByVal ent As GTA.Entity, ByVal pos As GTA.Math.Vector3, ByVal volume As Double, ByVal maxDist As Double)
            sourceEnt = ent
            sourcePos = pos
            volumeCoef = volume
            Me.maxDist = maxDist
        End Sub

        Friend Sub update()
            If sourceEnt IsNot Nothing AndAlso Exists(sourceEnt) Then sourcePos = sourceEnt.Position
            Dim toSource As GTA.Math.Vector3 = sourcePos - GTA.GameplayCamera.Position
            Dim camDir As GTA.Math.Vector3 = GTA.GameplayCamera.Direction
            Dim dist As Double = toSource.Length()
            Dim flat As Double = System.Math.Sqrt(camDir.X * camDir.X + camDir.Y * camDir.Y)
            player.SetVolume(volumeCoef * System.Math.Max(0, 1 - dist / maxDist))
            ' Side: the source's direction along the camera's right (+1) or left (-1) in the ground plane.
            If dist > 0 AndAlso flat > 0 Then player.SetBalance((toSource.X * camDir.Y - toSource.Y * camDir.X) / (dist * flat))
        End Sub

        ' bClose: close the file now; else it is only stopped, and closed by the next tick as finished.
        Public Sub stopPlay(ByVal bClose As Boolean)
            player.Stop()
            If bClose Then player.CloseMedia()
        End Sub
    End Class

End Module
