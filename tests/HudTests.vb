Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers what the HUD draws. The custom 832×506 test shows that positions and sizes scale with the
''' resolution: 420 × 1920/832 = 969.2 and 262.5 × 1080/506 = 560.3.
''' </summary>
Public Class HudTests
    <Fact>
    Sub TheCrosshairSettingSwitchesFromTheReticleToTheRectangleCrosshairAndTextList()
        Dim script = Load()
        CallIn(script)
        ' With the default settings the reticle sprite is drawn and no text at all.
        Assert.Equal(1, Drawn("sprite texture#3 at 969.2 560.3 size 1008.5 614.7 White"))
        Assert.Equal(0, Drawn("text"))

        script = Load("[General]" & vbLf & "bCrosshair=0")
        CallIn(script)
        ' With bCrosshair=0, eight rectangles are drawn in one colour, plus the centre dot. The
        ' dot's 5.8×5.3 is 2.5×2.5 scaled by 1920/832 and 1080/506.
        Assert.Equal(8, Host.Frame.Where(Function(l) l.StartsWith("rectangle") AndAlso l.EndsWith("64ffffff")).Count())
        Assert.Equal(1, Drawn("rectangle at 960 540 size 5.8 5.3 96ff0000"))
        Assert.Equal(1, Drawn("rectangle at 960 432 size 346.2 2.1 64ffffff"))
        ' The selected weapon's line is White and the others Gray, from the bottom up at 771.4,
        ' 744.8 and 720.
        Assert.Equal(1, Drawn("text ""D1 - 105mm"" at 15 771.4 White"))
        Assert.Equal(1, Drawn("text ""D2 - 40mm"" at 15 744.8 Gray"))
        Assert.Equal(1, Drawn("text ""D3 - 20mm"" at 15 720 Gray"))
    End Sub

    <Fact>
    Sub TheHudDrawsTheReticleTraceDotAndWeaponListScaledAndTheAimSpriteWhileAimingInDeadEye()
        Dim script = Load("[General]" & vbLf & "bUseCustomResolution=1" & vbLf & "custom_width=832" & vbLf & "custom_height=506")
        CallIn(script)
        ' Texture#7 fills 840×840 on the call tick only and is gone on the next.
        Assert.Equal(1, Drawn("sprite texture#3 at 420 262.5 size 437 288 White"))
        Assert.Equal(1, Drawn("sprite texture#7 at 420 262.5 size 840 840 White"))
        Assert.Equal(1, Drawn("rectangle at 420 262.5 size 2.5 2.5 96ff0000"))
        Assert.Equal(3, Drawn("sprite texture#") - Drawn("sprite texture#6 at 35 340 size 56.5 24.5 White") - 2)
        Host.Tick(script)
        Assert.Equal(0, Drawn("sprite texture#7"))

        CallIn(script)
        ' Nothing is drawn after leaving, nor in DeadEye before the aim is held. Then texture#8
        ' covers 840×525.
        Assert.Empty(Host.Frame)
        CallIn(script, Keys.F8)
        Assert.Empty(Host.Frame)
        Host.Hold(script, Keys.RButton)
        Host.Tick(script)
        Assert.Equal(1, Drawn("sprite texture#8 at 420 262.5 size 840 525 White"))
        Assert.Equal(4, Drawn("sprite texture#") - 1)
    End Sub

    <Fact>
    Sub AMissingTextureFallsBackToTheRectangleCrosshairAndTextListWithLockedInDeadEye()
        ' withArt:=False runs from an empty temp folder, so no texture loads and the rectangle
        ' crosshair and text list are drawn instead.
        Dim script = Load(withArt:=False)
        CallIn(script)
        Assert.Equal(0, Drawn("sprite"))
        Assert.Equal(1, Drawn("text ""D1 - 105mm"" at 15 771.4 White"))
        Assert.True(Drawn("rectangle") >= 9)

        CallIn(script)
        Host.Spawn("car", New Vector3(0, 30, 1.2F))
        CallIn(script, Keys.F8)
        Host.Hold(script, Keys.RButton)
        Host.Tick(script)
        ' Without textures, DeadEye shows the lock as the text "Locked".
        Assert.Equal(1, Drawn("text ""Locked"""))
    End Sub
End Class
