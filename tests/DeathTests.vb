Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' After a death or an arrest the gunship switches off. An F7 inside the following wait only shows
''' the reset message with the seconds left.
''' </summary>
Public Class DeathTests
    <Fact>
    Sub DeathSwitchesTheGunshipOffAndANewCallSoonAfterOnlyShowsTheResetMessage()
        Dim script = Load()
        CallIn(script)
        Host.Player.Character.Health = 0
        Ticks(script, 10)
        Assert.Equal(1, Logged("message: AC130 did his job..."))
        Assert.True(Host.Player.CanControlCharacter)

        ' Pressed just after the death, F7 reports a 5 s wait and does not log a second "Calling
        ' AC130...".
        Host.Press(script, Keys.F7)
        Assert.Equal(1, Logged("message: Reseting AC130 script, wait 5 s..."))
        Assert.Equal(1, Logged("message: Calling AC130..."))
    End Sub

    <Fact>
    Sub AfterAnArrestTheGunshipCanBeCalledAgainOnlyOnceFiveSecondsHavePassed()
        Dim script = Load()
        CallIn(script)
        Host.Arrested = True
        Ticks(script, 10)
        Host.Arrested = False
        Assert.Equal(1, Logged("message: AC130 did his job..."))
        ' Counting the ten ticks above, F7 at 505 ticks after the arrest still only resets,
        ' showing 0 s. Five ticks later the call goes through, and the count of 2 includes the
        ' first call.
        Ticks(script, 495)
        Host.Press(script, Keys.F7)
        Assert.Equal(1, Logged("message: Reseting AC130 script, wait 0 s..."))
        Ticks(script, 5)
        Host.Press(script, Keys.F7)
        Assert.Equal(2, Logged("message: Calling AC130..."))
    End Sub
End Class
