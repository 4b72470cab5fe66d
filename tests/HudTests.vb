Imports System.Windows.Forms
Imports GTA
Imports Xunit

Public Class HudTests
    <Fact>
    Sub TheCrosshairSettingSwitchesFromTheReticleToTheRectangleCrosshairAndTextList()
        Dim script = Load()
        CallIn(script)
        Assert.Equal(1, Drawn("sprite texture#3 at 969.2 560.3 size 1008.5 614.7 White"))
        Assert.Equal(0, Drawn("text"))

        script = Load("[General]" & vbLf & "bCrosshair=0")
        CallIn(script)
        Assert.Equal(8, Host.Frame.Where(Function(l) l.StartsWith("rectangle") AndAlso l.EndsWith("64ffffff")).Count())
        Assert.Equal(1, Drawn("text ""D1 - 105mm"" at 15 771.4 White"))
        Assert.Equal(1, Drawn("text ""D2 - 40mm"" at 15 744.8 Gray"))
        Assert.Equal(1, Drawn("text ""D3 - 20mm"" at 15 720 Gray"))
    End Sub
End Class
