Imports Xunit

Public Class SoundTests
    <Fact>
    Public Sub SoundAtAnEntityFadesWithDistanceAndClosesWhenTheFileEnds()
        Using g As New Game()
            g.Run("spawn ped 0 5 1")
            ' The ped wraps the handle of the last spawned entity, so moving it moves the host's
            ' entity.
            Dim ped As New GTA.Ped(g.Host.Entities.Last().Handle)
            Dim sound = THelper.play3DSound(THelper.modFilesFolder() & AnimNames.GrabSoundFile, ped, False, 1, 75, False, False)
            ' The volume is read right after the sound starts, while the ped is 5 away.
            Dim nearVolume As Double = sound.player.GetVolume()
            ped.Position = New GTA.Math.Vector3(0, 40, 1)
            g.Run("ticks 3")
            ' Three ticks after the ped moves 40 away, the volume has been updated for the new
            ' distance.
            Dim farVolume As Double = sound.player.GetVolume()
            Assert.NotNull(sound.player.mediaControl)
            ' The far volume is at least 0.01 and at least 0.1 below the near volume.
            Assert.InRange(farVolume, 0.01, nearVolume - 0.1)
            g.Run("wait 500")
            ' After 500 ms the file has ended, and the player has dropped its media control.
            Assert.Null(sound.player.mediaControl)
        End Using
    End Sub

    <Fact>
    Public Sub PausedSoundResumesWhereItWas()
        Using g As New Game()
            Dim player As New MediaPlayer
            Assert.True(player.OpenMedia(THelper.modFilesFolder() & AnimNames.GrabSoundFile))
            player.Play(True)
            ' About 100 ms of the file plays before the pause.
            Threading.Thread.Sleep(100)
            player.Pause()
            ' Polled while paused, the unchanged position is not the end.
            Assert.False(player.IsFinished())
            Assert.False(player.IsFinished())
            ' Play(False) is used for the resume here, while Play(True) was used at the start.
            player.Play(False)
            ' A position of at least 0.09 shows that resuming did not start from 0.
            Assert.True(player.GetPosition() >= 0.09)
            player.CloseMedia()
        End Using
    End Sub

    <Fact>
    Public Sub MissingSoundFileIsLoggedNotThrown()
        Using g As New Game()
            ' A missing file makes play3DSound return Nothing rather than throw.
            Assert.Null(THelper.play3DSound(THelper.modFilesFolder() & "nope.wav", GTA.Game.Player.Character, False, 1, 75, False, False))
            ' The file name is written to App.log in the game folder instead.
            Assert.Contains("nope.wav", IO.File.ReadAllText(g.Path("scripts/App/App.log")))
        End Using
    End Sub
End Class
