Imports System.Globalization
Imports Xunit

''' <summary>The HUD of a licensed player in a suit: stamina bar, hunger meter, selected power, vehicle camera.</summary>
Public Class HudTests
    ''' <summary>
    ''' The path is relative to the game folder, which is how Game.Ini and Game.SetIni resolve it.
    ''' </summary>
    Private Const Config As String = "scripts/App/App.ini"

    ''' <summary>
    ''' Game calls prepare before the mod is loaded, so INI values written there are the ones the
    ''' mod starts with.
    ''' </summary>
    Private Shared Function Suited(Optional prepare As Action(Of Game) = Nothing) As Game
        Dim g As New Game(prepare)
        g.Unlock()
        g.WearSuit()
        Return g
    End Function

    ''' <summary>The width of this frame's rectangle drawn at that height.</summary>
    Private Shared Function RectWidth(g As Game, y As Single) As Single
        ' Each Drawn entry is one space-separated draw call. For "rect", field 2 is the y position
        ' and field 3 is the width.
        For Each d In g.Host.Drawn
            Dim p = d.Split(" "c)
            ' Numbers are parsed with the current culture and compared within 0.0001, so a
            ' rectangle only a little off in height is still found.
            If p(0) = "rect" AndAlso System.Math.Abs(Single.Parse(p(2), CultureInfo.CurrentCulture) - y) < 0.0001 Then Return Single.Parse(p(3), CultureInfo.CurrentCulture)
        Next
        ' -1 means no rectangle was drawn at that height on this frame.
        Return -1
    End Function

    Private Shared Function CamDistance(g As Game) As Single
        ' ScriptCam is nullable, and .Value throws when no script camera is active, so only call
        ' this while one exists.
        Return g.Host.ScriptCam.Value.DistanceTo(g.Host.Player.Position)
    End Function

    <Fact>
    Public Sub StaminaBarAndSelectedPowerAreDrawnAndFollowTheNextPowerControl()
        Using g = Suited()
            Assert.Contains("text: Power: Eat head", g.Host.Screen)
            Assert.Contains(g.Host.Drawn, Function(d) d.StartsWith("sprite ") AndAlso d.Contains("stamina_background"))
            ' The stamina bar is the rectangle at y 0.961, and its width is checked to three
            ' digits.
            Assert.Equal(0.044F, RectWidth(g, 0.961F), 3)
            g.Run("control INPUT_CONTEXT", "wait 50")
            Assert.Contains("text: Power: Shoot spikes", g.Host.Screen)
            ' HUD_selectedPower holds the AttackKind as an integer, so the enum is converted
            ' before comparing.
            Assert.Equal(CInt(AnimationScript.AttackKind.shootSpikes), THelper.HUD_selectedPower)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub HungerMeterFillsAndWhenFullCostsHealth()
        ' A Meter step of 40 is written before load so the meter fills within a few seconds.
        Using g = Suited(Sub(x) x.SetIni(Config, "Step", "Meter", "40"))
            Dim before = RectWidth(g, 0.983F)
            g.Run("wait 1100")
            ' Polled after 1.1 s, the meter's rectangle is wider than it was at start.
            Assert.True(RectWidth(g, 0.983F) > before)
            g.Run("wait 2500")
            ' After 3.6 s in total the meter is at full width, 0.088. Health below 200 shows that
            ' a full meter costs health.
            Assert.Equal(0.088F, RectWidth(g, 0.983F), 3)
            Assert.Contains("subtitle: " & AnimNames.MeterFullMessage, g.Host.Screen)
            Assert.Contains(g.Host.Drawn, Function(d) d.Contains("meter_full_frame"))
            Assert.True(g.Host.Player.Health < 200)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub VehicleCameraCyclesItsDistancesWithTheNextCameraControl()
        Using g = Suited(Sub(x) x.SetIni(Config, "VehicleMode", "Settings", "True"))
            ' Behind the player by the mode's distance, 0.79 up and 1.28 to the right.
            For Each d In {3, 4, 6.5}
                g.Run("control INPUT_NEXT_CAMERA", "wait 50")
                Assert.Equal(System.Math.Sqrt(d * d + 0.79 ^ 2 + 1.28 ^ 2), CamDistance(g), 2)
            Next
            ' A fourth press goes past the last distance and removes the script camera.
            g.Run("control INPUT_NEXT_CAMERA", "wait 50")
            Assert.Null(g.Host.ScriptCam)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutVehicleModeTheGameplayCameraStays()
        Using g = Suited()
            ' With VehicleMode not set, the control creates no script camera.
            g.Run("control INPUT_NEXT_CAMERA", "wait 50")
            Assert.Null(g.Host.ScriptCam)
        End Using
    End Sub
End Class
