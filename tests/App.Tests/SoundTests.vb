Imports Xunit

Public Class SoundTests
    <Fact>
    Public Sub SoundAtAnEntityFadesWithDistanceAndClosesWhenTheFileEnds()
        Using g As New Game()
            g.Run("spawn ped 0 5 1")
            Dim ped As New GTA.Ped(g.Host.Entities.Last().Handle)
            Dim sound = THelper.play3DSound(THelper.modFilesFolder() & AnimNames.GrabSoundFile, ped, False, 1, 75, False, False)
            Dim nearVolume As Double = sound.player.GetVolume()
            ped.Position = New GTA.Math.Vector3(0, 40, 1)
            g.Run("ticks 3")
            Dim farVolume As Double = sound.player.GetVolume()
            Assert.NotNull(sound.player.mediaControl)
            Assert.InRange(farVolume, 0.01, nearVolume - 0.1)
            g.Run("wait 500")
            Assert.Null(sound.player.mediaControl)
        End Using
    End Sub

    <Fact>
    Public Sub MissingSoundFileIsLoggedNotThrown()
        Using g As New Game()
            Assert.Null(THelper.play3DSound(THelper.modFilesFolder() & "nope.wav", GTA.Game.Player.Character, False, 1, 75, False, False))
            Assert.Contains("nope.wav", IO.File.ReadAllText(g.Path("scripts/App/App.log")))
        End Using
    End Sub
End Class
