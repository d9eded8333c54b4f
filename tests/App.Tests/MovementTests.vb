Imports GTA.Math
Imports ScriptHost
Imports Xunit

Public Class MovementTests
    ''' <summary>
    ''' The wall is centred at y 2 and z 2.5, 4 wide, 1 deep and 5 tall. Its near face is at y 1.5
    ''' and its top at z 5, which is what the climb test relies on.
    ''' </summary>
    Private Const Wall As String = "wall 0 2 2.5 4 1 5"
    ''' <summary>
    ''' The steps are joined with "|" so they fit in one ParamArray element, and Suited splits them
    ''' apart again.
    ''' </summary>
    Private Const ClimbAndLetGo As String = "controldown INPUT_MOVE_UP_ONLY|wait 100|controlup INPUT_MOVE_UP_ONLY|wait 600"

    ''' <summary>The mod behind the licence, the default suit on, the camera looking north, then the lines run.</summary>
    Private Shared Function Suited(ParamArray lines() As String) As Game
        Dim g As New Game()
        g.Unlock()
        g.WearSuit()
        ' Aiming at a point 1000 north turns the camera so that "up" moves along +y.
        g.Run("aim 0 1000 1")
        ' Joining then splitting on "|" lets constants such as ClimbAndLetGo expand into separate
        ' host lines.
        g.Run(String.Join("|", lines).Split("|"c))
        Return g
    End Function

    ''' <summary>Runs the lines, then frames for ms: the player (position, velocity, rotation, clips) after each.</summary>
    Private Shared Function Watch(g As Game, ms As Integer, ParamArray lines() As String) As List(Of EntityState)
        ' Frames are counted by wall-clock time, so the number of frames can vary from run to run.
        g.Run(lines)
        Dim frames As New List(Of EntityState)
        Dim [end] = Now.AddMilliseconds(ms)
        While Now < [end]
            g.Run("ticks 1")
            Dim p = g.Host.Player
            ' Each frame is a copy. The Anims dictionary is copied too, so later changes to the
            ' player's clips do not rewrite earlier frames.
            frames.Add(New EntityState With {.Position = p.Position, .Velocity = p.Velocity, .Rotation = p.Rotation, .Anims = New Dictionary(Of String, Clip)(p.Anims)})
        End While
        Return frames
    End Function

    <Fact>
    Public Sub RunSprintAndWalkMoveThePlayerAndStop()
        Using g = Suited("controldown INPUT_MOVE_UP_ONLY", "wait 500")
            Dim p = g.Host.Player
            Assert.True(p.IsPlaying("suit@run", "run"))
            ' Running speed is 15, and sprinting is 30, checked to one digit.
            Assert.Equal(15, p.Velocity.Y, 1)
            g.Run("controldown INPUT_SPRINT", "wait 300")
            Assert.True(p.IsPlaying(AnimNames.SprintStopDict, AnimNames.SprintStopAnim))
            Assert.Equal(30, p.Velocity.Y, 1)
            ' Sprint drops back to run 300 ms after its key is released.
            g.Run("controlup INPUT_SPRINT", "wait 500")
            ' Sprint was released and 500 ms waited, which is longer than the 300 ms delay, so the
            ' speed is back to 15.
            Assert.Equal(15, p.Velocity.Y, 1)
            g.Run("controlup INPUT_MOVE_UP_ONLY", "wait 400")
            ' Once up is released, the velocity drops to exactly zero within 400 ms.
            Assert.Equal(Vector3.Zero, p.Velocity)
            Assert.False(p.IsPlaying("suit@run", "run"))
            ' Duck switches to walking, which the game does itself.
            g.Run("control INPUT_DUCK", "controldown INPUT_MOVE_UP_ONLY", "wait 300")
            ' After duck, holding up walks at 1.5 and does not play the suit's run clip.
            Assert.Equal(1.5, p.Velocity.Y, 1)
            Assert.False(p.IsPlaying("suit@run", "run"))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub DuckTogglesTheCrouchWhichHoldsThePlayerStill()
        ' The crouch waits 1.5 s after the suit is put on.
        Using g = Suited("wait 1200", "control INPUT_DUCK", "wait 300")
            Dim p = g.Host.Player
            Dim crouched = p.Position
            Assert.True(p.IsPlaying(AnimNames.CrouchIdleDict, AnimNames.CrouchIdleClip))
            g.Run("wait 300")
            ' A crouch keeps the exact same position after another 300 ms.
            Assert.Equal(crouched, p.Position)
            g.Run("control INPUT_DUCK", "wait 300")
            Assert.False(p.IsPlaying(AnimNames.CrouchIdleDict, AnimNames.CrouchIdleClip))
        End Using
    End Sub

    <Fact>
    Public Sub FallFromHighComesDownAndLandsWithTheImpact()
        Using g = Suited()
            ' The player is dropped from z 30, and 2 s is enough time to fall, land and finish the
            ' landing clip.
            Dim frames = Watch(g, 2000, "player 0 0 30")
            Assert.Contains(frames, Function(f) f.IsPlaying(AnimNames.JumpName, AnimNames.JumpDict))
            ' Falling from this height must reach more than 25 downward at some frame.
            Assert.True(frames.Min(Function(f) f.Velocity.Z) < -25)
            Assert.Contains(frames, Function(f) f.IsPlaying(AnimNames.LandName, AnimNames.LandDict))
            ' Standing on the ground leaves the player at z 1.
            Assert.Equal(1, g.Host.Player.Position.Z, 2)
            Assert.False(g.Host.Player.IsPlaying(AnimNames.LandName, AnimNames.LandDict))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub ShortDropLandsWithoutTheImpact()
        Using g = Suited()
            ' A drop from z 5 is too short for the impact landing clip.
            Dim frames = Watch(g, 1500, "player 0 0 5")
            Assert.DoesNotContain(frames, Function(f) f.IsPlaying(AnimNames.LandName, AnimNames.LandDict))
            Assert.Equal(1, g.Host.Player.Position.Z, 2)
        End Using
    End Sub

    <Fact>
    Public Sub WallIsHuggedHeldAndClimbedToItsTop()
        Using g = Suited(Wall, ClimbAndLetGo)
            Dim p = g.Host.Player
            ' The player is hanging on the face, somewhere between 1.5 and 4 in height.
            Dim held = p.Position
            Assert.True(p.IsPlaying(AnimNames.HangPlayDict, AnimNames.HangPlayAnim))
            Assert.InRange(held.Z, 1.5, 4)
            g.Run("wait 300")
            ' Held means the player drifts less than 0.05 over 300 ms.
            Assert.True(held.DistanceTo(p.Position) < 0.05)
            ' Up climbs to the top, where the mod lets go for the game's vault (not in the stand-in world).
            Dim climb = Watch(g, 300, "controldown INPUT_MOVE_UP_ONLY").Concat(Watch(g, 1500, "controlup INPUT_MOVE_UP_ONLY"))
            Assert.Contains(climb, Function(f) f.IsPlaying(AnimNames.ShimmyPlayDict, AnimNames.ShimmyPlayAnim))
            ' The highest point reached is between 3.9 and 5, near the wall top, and the player
            ' never goes past the face at y 1.5.
            Assert.InRange(climb.Max(Function(f) f.Position.Z), 3.9, 5)
            Assert.True(climb.Max(Function(f) f.Position.Y) <= 1.5)
            ' With no vault, the player ends on the ground at z 1 and no hang clip is left
            ' playing.
            Assert.Equal(1, p.Position.Z, 2)
            Assert.DoesNotContain(p.Anims.Keys, Function(k) k.StartsWith(AnimNames.HangPlayDict))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub DownLetsGoOfTheWallNearTheGroundFacingAway()
        Using g = Suited(Wall, ClimbAndLetGo)
            Dim down = Watch(g, 800, "controldown INPUT_MOVE_DOWN_ONLY")
            ' At least one frame shows the player shimmying while still above the ground.
            Assert.Contains(down, Function(f) f.Position.Z > 1.1 AndAlso f.IsPlaying(AnimNames.ShimmyPlayDict, AnimNames.ShimmyPlayAnim))
            Dim p = down.Last()
            Assert.Equal(1, p.Position.Z, 2)
            Assert.True(p.Position.Y < 1.5)
            ' A heading between 135 and 225 faces roughly south, away from the wall to the north.
            Assert.InRange(p.Rotation.Z, 135, 225)
            Assert.False(p.IsPlaying(AnimNames.ShimmyPlayDict, AnimNames.ShimmyPlayAnim))
        End Using
    End Sub

    <Fact>
    Public Sub SidewaysIntoAnInsideCornerGoesOnToTheOtherWall()
        ' The second wall's face is at x 2, at right angles to the first wall's face at y 1.5. The
        ' player starts in the corner between them and moves right.
        Using g = Suited("wall 0 2 5 4 1 10", "wall 2.5 -1 5 1 7 10", "player 1.2 0.6 1", "controldown INPUT_MOVE_RIGHT_ONLY", "wait 700")
            Dim p = g.Host.Player
            ' A heading of 270 means the player has turned onto the side wall.
            Assert.Equal(270, p.Rotation.Z, 0)
            ' X between 1.5 and 2 keeps the player just in front of that face.
            Assert.InRange(p.Position.X, 1.5, 2)
        End Using
    End Sub
End Class
