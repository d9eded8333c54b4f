Imports ScriptHost
Imports Xunit

''' <summary>The player's powers, driven by the controls behind the licence.</summary>
Public Class PowerTests
    Private Const Config As String = "scripts/App/App.ini"

    ''' <summary>A licensed player in a suit with the power picked by `cycles` presses of the context control, a ped 6 ahead under the aim.</summary>
    Private Shared Function Armed(cycles As Integer, Optional victim As Boolean = True, Optional prepare As Action(Of Game) = Nothing) As Game
        ' prepare runs before the mod loads, so INI values written in it are already in place when
        ' the suit is put on.
        Dim g As New Game(prepare)
        g.Unlock()
        g.WearSuit()
        For i = 1 To cycles
            ' Each press of the context control moves the selection one power forward.
            g.Run("control INPUT_CONTEXT", "wait 50")
        Next
        ' The victim stands 6 north under the aim, and the 200 ms wait lets the aim settle.
        If victim Then g.Run("spawn ped 0 6 1", "aim 0 6 1", "wait 200")
        Return g
    End Function

    Private Shared Function Victim(g As Game) As EntityState
        ' The last ped in Entities is the most recently spawned one. Last throws if there are no
        ' peds.
        Return g.Host.Entities.Last(Function(e) e.Kind = "ped")
    End Function

    ''' <summary>Holds the reload control, then lets it go.</summary>
    Private Shared Sub Release(g As Game)
        ' The control is held for 400 ms, and the power fires on release.
        g.Run("controldown INPUT_RELOAD", "wait 400", "controlup INPUT_RELOAD")
    End Sub

    <Fact>
    Public Sub ContextControlCyclesThePowerShowsAndSavesIt()
        Using g = Armed(1, False)
            Assert.Contains("subtitle: " & AnimNames.PowerPrefix & AnimNames.ShootSpikesLabel, g.Host.Screen)
            Assert.Contains("text: " & AnimNames.PowerPrefix & AnimNames.ShootSpikesLabel, g.Host.Screen)
            ' Powers are saved as 1-based numbers: 1 is eat head, 2 is shoot spikes, 3 is ground
            ' spikes.
            Assert.Equal("2", g.Ini(Config, "Power", "Settings"))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub EatHeadPullsTheVictimInAndBitesIt()
        Using g = Armed(0)
            Release(g)
            ' Seen checks the condition on each frame, so the check passes as soon as the victim
            ' dies within 1.5 s.
            Assert.True(g.Seen(1500, Function() Victim(g).Health <= 0))
            ' The victim is still attached after the bite.
            Assert.NotEqual(0, Victim(g).AttachedTo)
            ' Eating raises the player's maximum health above 200.
            Assert.True(g.Host.Player.MaxHealth > 200)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub ShootSpikesHitsAndThrowsTheVictim()
        Using g = Armed(1)
            Release(g)
            Dim throwing = Function() g.Host.Player.IsPlaying(AnimNames.ThrowPlayDict, AnimNames.ThrowPlayClip)
            Assert.True(g.Seen(1000, throwing))
            ' The victim was spawned at y 6, so y above 7 means it was thrown back.
            Assert.True(g.Seen(1000, Function() Victim(g).Health < 200 AndAlso Victim(g).Position.Y > 7))
            ' The throw clip must end within 1.5 s.
            Assert.True(g.Seen(1500, Function() Not throwing()))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub GroundSpikesImpaleAndThrowTheVictim()
        Using g = Armed(2)
            Release(g)
            ' The victim is first held up above z 2 while attached.
            Assert.True(g.Seen(1000, Function() Victim(g).AttachedTo <> 0 AndAlso Victim(g).Position.Z > 2))
            ' The victim then dies and is detached.
            Assert.True(g.Seen(1500, Function() Victim(g).Health <= 0 AndAlso Victim(g).AttachedTo = 0))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub JumpLaunchesThePlayerWhoComesBackDown()
        Using g = Armed(0, False)
            g.Run("control INPUT_JUMP")
            ' The jump lifts the player above z 5 and brings it back to the ground, below z 1.1.
            Assert.True(g.Seen(1000, Function() g.Host.Player.Position.Z > 5))
            Assert.True(g.Seen(3000, Function() g.Host.Player.Position.Z < 1.1))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    ' Rules and branches the powers rest on.

    <Fact>
    Public Sub PowerCycleWrapsFromTheLastToTheFirst()
        ' Three presses go 1 → 2 → 3 → 1, wrapping back to eat head.
        Using g = Armed(3, False)
            Assert.Contains("text: " & AnimNames.PowerPrefix & AnimNames.EatHeadLabel, g.Host.Screen)
            Assert.Equal("1", g.Ini(Config, "Power", "Settings"))
        End Using
    End Sub

    <Fact>
    Public Sub SavedPowerIsTheOneASuitStartsWith()
        ' "3" is written before load, so the suit starts on ground spikes.
        Using g = Armed(0, False, Sub(x) x.SetIni(Config, "Power", "Settings", "3"))
            Assert.Contains("text: " & AnimNames.PowerPrefix & AnimNames.GroundSpikesLabel, g.Host.Screen)
        End Using
    End Sub

    <Fact>
    Public Sub VictimThatSurvivesTheBiteIsLetGo()
        Using g = Armed(0)
            ' Health of 5000 is more than the bite takes, so the victim survives.
            Victim(g).Health = 5000
            Release(g)
            Assert.True(g.Seen(1500, Function() Victim(g).Health < 5000 AndAlso Victim(g).AttachedTo = 0))
            g.Run("wait 500")
            ' After a further 500 ms the victim has not been taken again.
            Assert.Equal(0, Victim(g).AttachedTo)
            Assert.True(Victim(g).Health > 0)
        End Using
    End Sub

    <Fact>
    Public Sub StrikePhaseOverTwoSecondsEndsWithoutMovingOrStriking()
        Using g = Armed(0)
            ' The player's controller in the strike phase on the victim, begun three seconds ago.
            Dim c = Field(g.Host.Scripts(0), "playerController")
            ' The Ped wraps the victim's handle, so the controller's fields point at the same
            ' entity the host tracks.
            Dim bitten As New GTA.Ped(Victim(g).Handle)
            ' FieldInfo.SetValue does not convert types, so the byte fields are given CByte
            ' values. LastGuardTime 3 s ago is past the 2 s limit the test name refers to.
            Dim values As New Dictionary(Of String, Object) From {{"Captive", bitten}, {"Companion", bitten}, {"AnimPhase", CByte(101)}, {"CompanionState", CByte(1)}, {"LastGuardTime", Now.AddSeconds(-3)}}
            For Each v In values
                c.GetType().GetField(v.Key, Any).SetValue(c, v.Value)
            Next
            ' The method is called directly, once, with no frames run.
            Invoke(c, "UpdateEatSequence")
            ' AnimPhase returns to 0, the player does not move, and the victim is released.
            Assert.Equal(0, CInt(Field(c, "AnimPhase")))
            Assert.Equal(GTA.Math.Vector3.Zero, g.Host.Player.Velocity)
            Assert.Equal(0, Victim(g).AttachedTo)
        End Using
    End Sub

    <Theory>
    <InlineData(0, eAnimDictionaries._ig.pb2_cations, eAnimClips._ig.pb2_shove)>
    <InlineData(2, AnimNames.SpikeStartDict, AnimNames.SpikeStartAnim)>
    Public Sub ReleaseWithoutATargetStartsNothing(cycles As Integer, dict As String, clip As String)
        ' No victim is spawned, so nothing is under the aim.
        Using g = Armed(cycles, False)
            Release(g)
            ' Neither the shove (cycle 0) nor the spike start (cycle 2) clip may begin within 500
            ' ms.
            Assert.False(g.Seen(500, Function() g.Host.Player.IsPlaying(dict, clip)))
        End Using
    End Sub

    <Fact>
    Public Sub NoLaunchFromTheAir()
        Using g = Armed(0, False)
            ' Two ticks after being placed at z 10 the player is airborne when jump is pressed.
            g.Run("player 0 0 10", "ticks 2", "control INPUT_JUMP")
            ' Staying at or below 10.05 means the jump gave no lift in the air.
            Assert.False(g.Seen(400, Function() g.Host.Player.Position.Z > 10.05))
        End Using
    End Sub
End Class
