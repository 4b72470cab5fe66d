Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers night vision, thermal and off, which N cycles through.
''' </summary>
Public Class NightVisionTests
    Private Function LightsOn() As Integer
        Return Host.Lights.Where(Function(l) l.Enabled).Count()
    End Function

    <Fact>
    Sub NightVisionLightsPedsAndVehiclesThenThermalThenOffAndLeavingClearsIt()
        Dim script = Load()
        ' The Expansion episode allows thermal vision without forcing it.
        Game.CurrentEpisode = GameEpisode.Expansion
        Dim ped = Host.Spawn("ped", New Vector3(10, 10, 1)), dying = Host.Spawn("ped", New Vector3(-10, 10, 1))
        Host.Spawn("car", New Vector3(20, 0, 0.7))
        CallIn(script)
        Host.Press(script, Keys.N)
        Host.Tick(script)
        ' Two peds and a car give seven lights: two for each ped and three for the car.
        Assert.Equal(2 + 2 + 3, LightsOn())
        Assert.Equal(1, Drawn("rectangle at 969.2 560.3 size 1938.5 1120.6 5000ff00"))

        dying.Health = 0
        Ticks(script, 10)
        ' Ten ticks after one ped dies, exactly two lit lights have an intensity below 1000.
        Assert.Equal(2, Host.Lights.Where(Function(l) l.Enabled AndAlso l.Intensity < 1000).Count())

        Host.Press(script, Keys.N)
        Host.Tick(script)
        ' A second N turns thermal on, with the "death" time-cycle modifier and a full-screen
        ' overlay. A third N clears both.
        Assert.Equal("death", Host.TimeCycleModifier)
        Assert.Equal(1, Drawn("rectangle at 969.2 560.3 size 1938.5 1120.6 64323232"))
        Host.Press(script, Keys.N)
        Host.Tick(script)
        Assert.Equal("", Host.TimeCycleModifier)
        Assert.Equal(0, Drawn("rectangle at 969.2 560.3 size 1938.5"))

        Host.Press(script, Keys.N)
        Host.Press(script, Keys.N)
        Host.Tick(script)
        ' Leaving while thermal is on switches off every light and clears the modifier.
        CallIn(script)
        Assert.Equal(0, LightsOn())
        Assert.Equal("", Host.TimeCycleModifier)
    End Sub

    <Fact>
    Sub ThermalVisionFallsBackToOffInTheBaseEpisodeUnlessForced()
        ' In the base episode, two N presses end at off unless bForceThermalVision=1.
        For Each forced In {False, True}
            Dim script = Load("[General]" & vbLf & "bForceThermalVision=" & If(forced, "1", "0"))
            CallIn(script)
            Host.Press(script, Keys.N)
            Host.Press(script, Keys.N)
            Host.Tick(script)
            Assert.Equal(If(forced, "death", ""), Host.TimeCycleModifier)
            Assert.Equal(If(forced, 1, 0), Drawn("rectangle at 969.2 560.3 size 1938.5 1120.6 64323232"))
        Next
    End Sub
End Class
