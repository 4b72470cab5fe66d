Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers loading: the ini defaults, the banner, the pooled objects and a failed load.
''' </summary>
Public Class LoadTests
    <Fact>
    Sub LoadWritesTheMissingDefaultsKeepsTheUsersHotkeyAndPrintsTheBanner()
        ' Only the user's hkActivate1=F9 is given. Every other entry must be written with its
        ' default, and F9 must then call the gunship.
        Dim script = Load("[hotkeys]" & vbLf & "hkActivate1=F9")

        Dim ini = File.ReadAllText("Scripts/AC130.ini")
        For Each entry In {"bCrosshair=1", "maxDistFindTargets=200", "bForceThermalVision=0", "bUseCustomResolution=0",
                           "custom_width=1920", "custom_height=1080", "hkActivate1=F9", "hkActivate2=F8", "hkShoot=LButton",
                           "hkChangeGun=RButton", "hkNightvision=N", "hkCameraMode=C", "hkSwTo105mm=D1", "hkSwTo40mm=D2",
                           "hkSwTo20mm=D3", "hkSpeedUp=W", "hkSpeedDown=S"}
            Assert.Contains(entry, ini)
        Next
        ' The banner takes two console lines.
        Assert.Equal(2, Logged("console: "))
        Assert.Equal(10, Host.Entities.OfType(Of GTA.Object)().Where(Function(o) o.Model.Name = "w_grenade").Count())
        Dim hidden = Host.Entities.OfType(Of GTA.Object)().Where(Function(o) Not o.Visible).Select(Function(o) o.Model.Name)
        ' OrderBy sorts the names, so the expected list must be in name order: the plane, the
        ' rocket, then the ten grenades.
        Assert.Equal({"cj_plane_1", "cj_rpg_rocket"}.Concat(Enumerable.Repeat("w_grenade", 10)), hidden.OrderBy(Function(n) n))

        Host.Press(script, Keys.F9)
        Assert.Contains("message: Calling AC130...", Host.Log)
    End Sub

    <Fact>
    Sub ANonNumericCustomWidthMakesTheLoadFailAndTheErrorReachesTheHost()
        ' A width that Single cannot parse throws a FormatException, which the host logs as an
        ' error. No object has been spawned by then.
        Load("[General]" & vbLf & "custom_width=wide")
        Assert.Equal(1, Logged("error: FormatException"))
        Assert.Empty(Host.Entities.OfType(Of GTA.Object)())
    End Sub
End Class
