Imports GTA.Math
Imports ScriptHost
Imports Xunit

''' <summary>The suited player's grab-and-throw powers: melee, capture, throws and rope grabs.</summary>
Public Class GrabTests
    ''' <summary>
    ''' Each test builds its own Game, so it gets a new temp folder and a freshly loaded mod. The
    ''' caller must dispose it, which every test does with Using, so the host quits and the folder
    ''' is deleted. Unlock runs before WearSuit, so the suit is picked from the menu after the
    ''' locked item has been renamed.
    ''' </summary>
    Private Shared Function Suited() As Game
        Dim g As New Game()
        g.Unlock()
        g.WearSuit()
        Return g
    End Function

    ''' <summary>Runs a spawn or wall command; the entity it printed.</summary>
    Private Shared Function Spawn(g As Game, command As String) As EntityState
        ' Host.Output keeps everything printed since the game started.
        g.Run(command)
        ' Because Output accumulates, the last "spawned <kind> <handle>" match is the entity this
        ' command made: after "spawned ped 12" and then "spawned vehicle 15", it returns 15.
        Dim m = Text.RegularExpressions.Regex.Matches(g.Host.Output, "spawned \w+ (\d+)")
        ' If nothing has ever matched, m.Count is 0 and indexing m(-1) throws.
        Return g.Host.Find(CInt(m(m.Count - 1).Groups(1).Value))
    End Function

    ''' <summary>Aims at what it spawns and presses cover: the capture.</summary>
    Private Shared Function Capture(g As Game, command As String) As EntityState
        ' The position is read once, before aiming, so the aim goes to where the entity was
        ' spawned.
        Dim e = Spawn(g, command)
        ' The 300 ms wait lets the aim settle before cover is pressed. The 1500 ms wait leaves
        ' time for the pull or lift to finish before the test asserts.
        g.Run("aim " & e.Position.ToString(), "wait 300", "control INPUT_COVER", "wait 1500")
        Return e
    End Function

    Private Shared Sub Rope(g As Game, aimAt As String)
        ' Aim is held first and duck is pressed inside it, so the two controls are down together
        ' for two frames. Duck is released before aim.
        g.Run("aim " & aimAt, "wait 200", "controldown INPUT_AIM", "controldown INPUT_DUCK", "ticks 2", "controlup INPUT_DUCK", "controlup INPUT_AIM")
    End Sub

    <Fact>
    Public Sub AttackStrikesThePedInReachAway()
        Using g = Suited()
            ' At 2.5 ahead the ped is within striking reach.
            Dim ped = Spawn(g, "spawn ped 0 2.5 1")
            g.Run("aim 0 2.5 1", "wait 300", "control INPUT_ATTACK", "wait 600")
            Assert.True(ped.Health <= 0)
            Assert.True(ped.RagdollUntil > Now)
            ' The ped was spawned at y 2.5, so y above 4 means the strike knocked it more than 1.5
            ' further away.
            Assert.True(ped.Position.Y > 4)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub CoverPullsTheAimedPedInAndHoldsItCaptive()
        Using g = Suited()
            Dim ped = Capture(g, "spawn ped 0 3 1")
            ' AttachedTo equal to the player's handle is how these tests detect that something is
            ' held.
            Assert.Equal(Host.PlayerHandle, ped.AttachedTo)
            Assert.True(ped.IsPlaying(eAnimDictionaries._bfu, eAnimClips._mov_ped_bind.idle))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub CoverLiftsTheAimedVehicle()
        Using g = Suited()
            Dim car = Capture(g, "spawn vehicle 0 4 0.75")
            Assert.Equal(Host.PlayerHandle, car.AttachedTo)
            ' The player starts near y 0 and the car sits at y 4, so y between 2 and 5 means the
            ' player ended up next to the car.
            Assert.InRange(g.Host.Player.Position.Y, 2, 5)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub AttackThrowsTheHeldVehicleAtTheAimedPed()
        Using g = Suited()
            Dim car = Capture(g, "spawn vehicle 0 4 0.75")
            ' The ped is placed far enough away that the car must fly to reach it.
            Dim ped = Spawn(g, "spawn ped 0 25 1")
            g.Run("aim 0 25 1", "wait 300", "control INPUT_ATTACK", "wait 300")
            ' AttachedTo of 0 means detached, so the car has left the player's hold.
            Assert.Equal(0, car.AttachedTo)
            Assert.True(car.Velocity.Y > 20)
            g.Run("wait 600")
            ' Health between 1 and 199 means the ped was hurt but not killed.
            Assert.InRange(ped.Health, 1, 199)
            Assert.True(ped.RagdollUntil > Now)
            ' The car comes to rest; 5 s after the throw its hit window still closes, so the ped can be hit again.
            Dim ragdoll = DirectCast(Field(Field(g.Host.Scripts(0), "playerController"), "Controller"), RagdollController)
            Assert.Contains(ped.Handle, ragdoll.HitEntityHandles)
            ' Stopping the car keeps its motion from adding new hits, so only the timer can empty
            ' the list.
            car.Velocity = Vector3.Zero
            ' Counting from the throw, 300 + 600 + 4300 = 5200 ms have passed, just past the 5 s
            ' window.
            g.Run("wait 4300")
            Assert.Empty(ragdoll.HitEntityHandles)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub HeldAttackThrowsTheCaptiveIntoTheWall()
        Using g = Suited()
            Dim ped = Capture(g, "spawn ped 0 3 1")
            ' This wall stands beyond the aim point, in the captive's path.
            g.Run("wall 0 15 2 6 1 4")
            ' Holding attack for 600 ms before release is what makes this a held attack rather
            ' than a tap.
            g.Run("aim 0 14 1", "controldown INPUT_ATTACK", "wait 600", "controlup INPUT_ATTACK", "wait 800")
            Assert.Equal(0, ped.AttachedTo)
            ' The captive started at y 3, so y above 8 means it was thrown toward the wall.
            Assert.True(ped.Position.Y > 8)
            Assert.InRange(ped.Health, 1, 199)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub AimAndDuckRopeThePlayerToTheAimedWall()
        Using g = Suited()
            ' Going by the aim points these tests use, the wall's near face is at y 39.5. The aim
            ' at 39.4 lands just in front of it.
            Dim wall = Spawn(g, "wall 0 40 3 4 1 6")
            Rope(g, "0 39.4 4")
            g.Run("ticks 5")
            ' A rope ties a hook on the wall to one in the player's hand.
            Dim Holds = Function(e As Integer, parent As Integer) g.Host.Find(e) IsNot Nothing AndAlso g.Host.Find(e).AttachedTo = parent
            ' Ropes maps each rope to the entity handles it ties. One rope must have one end on
            ' the wall and the other on the player.
            Assert.Contains(g.Host.Ropes.Values, Function(r) r.Any(Function(e) Holds(e, wall.Handle)) AndAlso r.Any(Function(e) Holds(e, Host.PlayerHandle)))
            g.Run("wait 1000")
            ' The player is pulled up to the wall face at about 39.5 and does not pass it. After
            ' that the rope is removed.
            Assert.InRange(g.Host.Player.Position.Y, 37, 39.5)
            Assert.Empty(g.Host.Ropes)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    ' Rules the grabs rest on.

    <Fact>
    Public Sub RopeToAPointBelowDivesOntoItAndNoRopeIsThrownWhileHolding()
        Using g = Suited()
            ' The wall's top is at z 10, and the player is placed just above it.
            g.Run("wall 0 0 5 2 2 10", "player 0 0 11", "wait 300")
            Rope(g, "0 25 0")
            g.Run("wait 1000")
            ' The player dives to ground level (z about 1) near the roped point at y 25.
            Assert.InRange(g.Host.Player.Position.Y, 24, 29)
            Assert.InRange(g.Host.Player.Position.Z, 0.9, 1.1)

            ' The car is captured first, so the next rope attempt happens while something is
            ' already held.
            Dim car = Capture(g, "spawn vehicle 0 30 0.75")
            Rope(g, "0 60 0")
            g.Run("wait 500")
            ' The car is still attached and the player stays near it, so no rope was thrown toward
            ' y 60.
            Assert.Equal(Host.PlayerHandle, car.AttachedTo)
            Assert.InRange(g.Host.Player.Position.Y, 28, 31)
        End Using
    End Sub

    <Fact>
    Public Sub ACaptiveIsThrownOnlyByAHeldAttackAndCoverLetsItGo()
        Using g = Suited()
            Dim ped = Capture(g, "spawn ped 0 3 1")
            ' A single tap of attack is not a held attack, so the captive stays attached.
            g.Run("control INPUT_ATTACK", "wait 500")
            Assert.Equal(Host.PlayerHandle, ped.AttachedTo)
            ' Cover pressed again releases the captive, and it is left ragdolling.
            g.Run("control INPUT_COVER", "wait 200")
            Assert.Equal(0, ped.AttachedTo)
            Assert.True(ped.RagdollUntil > Now)
        End Using
    End Sub

    <Fact>
    Public Sub AHeldVehicleIsDroppedByCoverOrWhenSomethingElseDetachesIt()
        Using g = Suited()
            Dim car = Capture(g, "spawn vehicle 0 4 0.75")
            g.Run("control INPUT_COVER", "wait 300")
            Assert.Equal(0, car.AttachedTo)
            ' A speed under 1 means the car was dropped, not thrown.
            Assert.True(car.Velocity.Length() < 1)

            ' The aim has not changed, so a second cover press picks the same car up again.
            g.Run("control INPUT_COVER", "wait 1000")
            Assert.Equal(Host.PlayerHandle, car.AttachedTo)
            ' The car is detached from outside the mod to check that it is not reattached.
            car.AttachedTo = 0
            g.Run("wait 300")
            Assert.Equal(0, car.AttachedTo)
        End Using
    End Sub

    <Fact>
    Public Sub AVehicleThatOutrunsTheChaseIsLetGoAfterTwoSeconds()
        Using g = Suited()
            Dim car = Spawn(g, "spawn vehicle 0 6 0.75")
            g.Run("aim 0 6 0.75", "wait 300")
            ' The car is sent off at 60 along y before cover is pressed, so the capture turns into
            ' a chase.
            car.Velocity = New Vector3(0, 60, 0)
            g.Run("control INPUT_COVER", "wait 1000")
            ' The player is dragged along at more than 10 while chasing the car.
            Assert.True(g.Host.Player.Velocity.Y > 10)
            g.Run("wait 1500")
            ' After 2.5 s in total the car is released, and the player is almost at a stop.
            Assert.Equal(0, car.AttachedTo)
            Assert.True(g.Host.Player.Velocity.Length() < 2)
        End Using
    End Sub
End Class
