Imports System.Windows.Forms
Imports GTA
Imports Microsoft.Xna.Framework.Input
Imports Xunit

Public Class PadTests
    ''' <summary>Holds the buttons for a tick, then lets go until the pad takes commands again.</summary>
    Private Sub Push(script As AC130, buttons As Buttons)
        ' Held is cleared before the idle ticks, so the buttons are down for one tick only.
        GamePad.State.Held = buttons
        Host.Tick(script)
        GamePad.State.Held = 0
        Ticks(script, 20)
    End Sub

    <Fact>
    Sub ThePadCallsFiresChangesGunVisionAndCameraZoomsSteersAimsAndLeaves()
        Dim script = Load()
        ' The stub's IsButtonDown gives false unless IsConnected is set.
        GamePad.State.IsConnected = True
        ' LeftStick alone does not call the gunship. It takes LeftTrigger together with LeftStick.
        Push(script, Buttons.LeftStick)
        Assert.Equal(0, Logged("message: Calling AC130..."))
        Push(script, Buttons.LeftTrigger Or Buttons.LeftStick)
        Assert.Equal(1, Logged("message: Our AC130 is on air..."))

        ' A fires the 105mm (one PTFX). B then highlights the 40mm's texture#5, X turns night
        ' vision on, and Y switches to the on-board camera.
        Push(script, Buttons.A)
        Assert.Equal(1, Logged("native: START_PTFX_ON_OBJ("))
        Ticks(script, 30)
        Push(script, Buttons.B)
        Assert.Equal(1, Drawn("sprite texture#5 at 80.8 779.1 size 130.4 52.3 White"))
        Push(script, Buttons.X)
        Assert.Equal(1, Drawn("rectangle at 969.2 560.3 size 1938.5 1120.6 5000ff00"))
        Push(script, Buttons.Y)
        Assert.Equal(1, Logged("message: 105mm Camera on board"))

        Dim camera = Game.CurrentCamera, plane = Obj("cj_plane_1")
        ' Held for 5 ticks, right shoulder and trigger zoom to an FOV of 45. A stick full right
        ' turns the plane by -5.5 (1.1 a tick, the other way from A) and the camera by -2.5.
        GamePad.State.Held = Buttons.RightShoulder Or Buttons.RightTrigger
        GamePad.State.ThumbSticks.Left = New Microsoft.Xna.Framework.Vector2(1, 0)
        Dim heading = plane.Heading, turned = camera.Heading
        Ticks(script, 5)
        Assert.Equal(45, camera.FOV)
        Assert.Equal(heading - 5.5, plane.Heading, 3)
        Assert.InRange(camera.Heading - (turned - 2.5), -0.01, 0.01)
        GamePad.State.ThumbSticks.Left = Nothing

        ' RightStick leaves. LeftTrigger with RightStick enters DeadEye with the plane visible.
        ' Holding LeftTrigger aims, and adding A fires the second PTFX.
        Push(script, Buttons.RightStick)
        Assert.Equal(1, Logged("message: AC130 did his job..."))
        Host.Spawn("car", New Vector3(0, 30, 1.2F))
        Push(script, Buttons.LeftTrigger Or Buttons.RightStick)
        Assert.True(Obj("cj_plane_1").Visible)
        GamePad.State.Held = Buttons.LeftTrigger
        Ticks(script, 2)
        Push(script, Buttons.LeftTrigger Or Buttons.A)
        Assert.Equal(2, Logged("native: START_PTFX_ON_OBJ("))
    End Sub
End Class
