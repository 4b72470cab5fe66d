Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers the normal call (F7): where the plane and player are put, leaving, the wanted level,
''' flight, the camera and the weapon choice.
''' </summary>
Public Class GunshipTests
    <Fact>
    Sub CallingPutsTheHiddenPlaneBehindAndAboveAndTheHiddenProofedPlayerOutOfControl()
        Dim script = Load()
        CallIn(script)

        Assert.Contains("message: Calling AC130...", Host.Log)
        Assert.Contains("message: Our AC130 is on air...", Host.Log)
        Dim plane = Obj("cj_plane_1")
        Assert.False(plane.Visible)
        ' The player stands at (0, 0, 1), so the plane is set 200 back on -Y and 250 above: (0,
        ' -200, 251).
        Assert.InRange(plane.Position.DistanceTo(New Vector3(0, -200, 251)), 0, 1)
        Dim player = Host.Player.Character
        Assert.False(player.Visible)
        Assert.All(player.Proofs, Sub(p) Assert.True(p))
        Assert.False(player.Collision)
        Assert.False(Host.Player.CanControlCharacter)
        Assert.NotSame(Game.DefaultCamera, Game.CurrentCamera)
        ' The gunship camera looks forward (+Y) and down, with its direction Z between -1 and
        ' -0.5.
        Assert.InRange(Game.CurrentCamera.Direction.Z, -1, -0.5)
        Assert.True(Game.CurrentCamera.Direction.Y > 0)
    End Sub

    <Fact>
    Sub LeavingGivesTheControlBackAndPutsThePlayerBackAtTheCallingPoint()
        Dim script = Load()
        CallIn(script)
        Ticks(script, 20)
        ' Over 20 ticks the player is moved away from the calling point. Leaving must put them
        ' back at exactly (0, 0, 1).
        Assert.NotEqual(New Vector3(0, 0, 1), Host.Player.Character.Position)

        CallIn(script)
        Dim player = Host.Player.Character
        Assert.True(Host.Player.CanControlCharacter)
        Assert.Equal(New Vector3(0, 0, 1), player.Position)
        Assert.True(player.Visible)
        Assert.True(player.Collision)
        Assert.All(player.Proofs, Sub(p) Assert.False(p))
        Assert.Same(Game.DefaultCamera, Game.CurrentCamera)
        Assert.Contains("message: AC130 did his job...", Host.Log)
    End Sub

    <Fact>
    Sub LeavingClearsTheWantedLevelOnlyWhenThePlayerWasNotWantedAtTheCall()
        Dim script = Load()
        CallIn(script)
        ' A 40mm shot raises the wanted level to 2. Since the level was 0 at the call, leaving
        ' clears it.
        Host.Press(script, Keys.D2)
        Host.Press(script, Keys.LButton)
        Assert.Equal(2, Host.Player.WantedLevel)
        CallIn(script)
        Assert.Equal(0, Host.Player.WantedLevel)

        ' Set to 3 before the next call, the level is kept through calling and leaving.
        Host.Player.WantedLevel = 3
        CallIn(script)
        CallIn(script)
        Assert.Equal(3, Host.Player.WantedLevel)
    End Sub

    <Fact>
    Sub TheGunshipCannotBeLeftWhileA105mmRocketFlies()
        Dim script = Load()
        CallIn(script)
        ' Right after the 105mm shot, F7 is refused: no leave message is logged, and control stays
        ' off.
        Host.Press(script, Keys.LButton)
        CallIn(script)
        Assert.DoesNotContain("message: AC130 did his job...", Host.Log)
        Assert.False(Host.Player.CanControlCharacter)
    End Sub

    <Fact>
    Sub ThePlaneFliesAndTurnsAndTheMouseAimsAndZoomsTheCameraWhileThePlayerFollows()
        Dim script = Load()
        CallIn(script)
        Dim plane = Obj("cj_plane_1"), before = plane.Position
        Host.Tick(script)
        ' The base speed is 0.4 a tick. One press of W makes it 0.44.
        Assert.Equal(0.4, plane.Position.DistanceTo(before), 3)
        Host.Press(script, Keys.W)
        before = plane.Position
        Host.Tick(script)
        Assert.Equal(0.44, plane.Position.DistanceTo(before), 3)

        Dim heading = plane.Heading
        Host.Hold(script, Keys.A)
        Ticks(script, 10)
        Host.Release(script, Keys.A)
        ' Holding A for 10 ticks turns the heading by +11, that is 1.1 degrees a tick.
        Assert.Equal(heading + 11, plane.Heading, 3)

        Dim camera = Game.CurrentCamera, turned = camera.Heading
        Host.MouseMovement = New Drawing.PointF(1, -5)
        Host.Tick(script)
        ' A mouse X of 1 turns the camera heading by -20. A mouse Y of -5 brings the pitch up to
        ' the horizon (Z 0), and a second -5 does not raise it above that.
        Assert.InRange(camera.Heading - (turned - 20), -0.01, 0.01)
        Assert.Equal(0, camera.Direction.Z, 3)
        Host.MouseMovement = New Drawing.PointF(0, -5)
        Host.Tick(script)
        Assert.Equal(0, camera.Direction.Z, 3)

        Host.Hold(script, Keys.MButton)
        Host.MouseMovement = New Drawing.PointF(0, 2)
        Host.Tick(script)
        ' With the middle button held, Y +2 gives an FOV of 70 and a further +10 stops at 100.
        ' Together with DeadEye's -10 giving 10, this fits 5 per unit from 60, capped at 100.
        Assert.Equal(70, camera.FOV)
        Host.MouseMovement = New Drawing.PointF(0, 10)
        Host.Tick(script)
        Assert.Equal(100, camera.FOV)
        Host.Release(script, Keys.MButton)

        Host.MouseMovement = New Drawing.PointF(0, 4)
        ' After 30 ticks of a mouse Y of 4, the player is kept exactly 10 above the ground and
        ' within 25 of the point 10 above where the camera's ray meets the ground.
        Ticks(script, 30)
        Dim under = GroundHit(camera.Position, camera.Direction)
        Assert.Equal(10, Host.Player.Character.Position.Z, 3)
        Assert.InRange(Host.Player.Character.Position.DistanceTo(under + Vector3.WorldUp * 10), 0, 25)
    End Sub

    <Fact>
    Sub ThePlanesSpeedStaysWithinHalfAndTwice()
        Dim script = Load()
        CallIn(script)
        Dim plane = Obj("cj_plane_1")
        ' Twenty presses are more than enough to reach either limit: 0.2 is half of the base 0.4
        ' and 0.8 is twice it.
        For Each key In {Keys.S, Keys.W}
            For i = 1 To 20
                Host.Press(script, key)
            Next
            Dim before = plane.Position
            Host.Tick(script)
            Assert.Equal(If(key = Keys.S, 0.2, 0.8), plane.Position.DistanceTo(before), 3)
        Next
    End Sub

    <Fact>
    Sub TheRightButtonCyclesTheWeaponsAndTheNumberKeysPickOneWithItsReticleAndHighlight()
        Dim script = Load()
        CallIn(script)
        ' The right button cycles 105mm, 40mm, 20mm and back. Their reticle and highlight textures
        ' are 3/6, 2/5 and 1/4. D3 picks the 20mm directly. The highlight is the only line at x
        ' 80.8 drawn White.
        For Each expected In {New With {.Key = Keys.RButton, .Reticle = 2, .Weapon = 5}, New With {.Key = Keys.RButton, .Reticle = 1, .Weapon = 4},
                              New With {.Key = Keys.RButton, .Reticle = 3, .Weapon = 6}, New With {.Key = Keys.D3, .Reticle = 1, .Weapon = 4}}
            Host.Press(script, expected.Key)
            Host.Tick(script)
            Assert.Equal(1, Drawn("sprite texture#" & expected.Reticle & " at 969.2 560.3"))
            Assert.StartsWith("sprite texture#" & expected.Weapon & " ", Host.Frame.Single(Function(l) l.Contains(" at 80.8 ") AndAlso l.EndsWith("White")))
        Next
    End Sub
End Class
