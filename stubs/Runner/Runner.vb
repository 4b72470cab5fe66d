' The runner: the host's part for the stand-in of the game's script hook. It creates AC130 as the
' hook would and reads commands, one a line, from standard input; see the README.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

Module Runner
    Sub Main()
        Host.Echo = True
        Host.Reset()
        Dim script As New AC130()
        Dim line = System.Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Try
                Run(script, line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                System.Console.WriteLine("error: " & ex.Message)
            End Try
            line = System.Console.ReadLine()
        End While
    End Sub

    Private Sub Run(script As AC130, w As String())
        If w.Length = 0 Then Return
        Select Case w(0)
            Case "tick"
                For i = 1 To If(w.Length > 1, Integer.Parse(w(1)), 1)
                    Host.Tick(script)
                Next
            Case "key" : Host.Press(script, ToKey(w(1)))
            Case "hold" : Host.Hold(script, ToKey(w(1)))
            Case "release" : Host.Release(script, ToKey(w(1)))
            Case "mouse" : Host.MouseMovement = New PointF(Number(w(1)), Number(w(2)))
            Case "pad"
                GamePad.State.IsConnected = w.Length = 1 OrElse w(1) <> "off"
                GamePad.State.Held = 0
                For Each name In w.Skip(1).Where(Function(n) n <> "off")
                    GamePad.State.Held = GamePad.State.Held Or DirectCast([Enum].Parse(GetType(Buttons), name, True), Buttons)
                Next
            Case "stick" : GamePad.State.ThumbSticks.Left = New Vector2(Number(w(1)), Number(w(2)))
            Case "spawn" : System.Console.WriteLine("spawned " & Host.Spawn(w(1), New Vector3(Number(w(2)), Number(w(3)), Number(w(4)))).ToString())
            Case "die" : Host.Player.Character.Health = 0
            Case "arrest" : Host.Arrested = True
            Case "episode" : Game.CurrentEpisode = DirectCast([Enum].Parse(GetType(GameEpisode), w(1), True), GameEpisode)
            Case "frame" : Host.Frame.ForEach(AddressOf System.Console.WriteLine)
            Case "state" : PrintState()
            Case Else : System.Console.WriteLine("unknown command: " & w(0))
        End Select
    End Sub

    Private Function ToKey(name As String) As Keys
        Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Private Function Number(text As String) As Single
        Return Single.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Sub PrintState()
        Dim p = Host.Player, c = p.Character, cam = Game.CurrentCamera
        System.Console.WriteLine("player at {0} visible {1} health {2} wanted {3} control {4} proofed {5} collision {6}",
                                 c.Position, c.Visible, c.Health, p.WantedLevel, p.CanControlCharacter, c.Proofs.Contains(True), c.Collision)
        For Each o In Host.Entities.OfType(Of GTA.Object)()
            System.Console.WriteLine("object {0} {1} at {2} visible {3} attached {4}", o, o.Model, o.Position, o.Visible, If(o.AttachedTo?.ToString(), "no"))
        Next
        System.Console.WriteLine("camera {0} at {1} looking {2} FOV {3}", If(cam Is Host.DefaultCamera, "game", "script"), cam.Position, cam.Direction, cam.FOV)
        System.Console.WriteLine("lights on: {0}", Host.Lights.Where(Function(l) l.Enabled).Count())
        System.Console.WriteLine("time-cycle modifier: {0}", If(Host.TimeCycleModifier = "", "none", Host.TimeCycleModifier))
        For Each e In Host.Entities.Where(Function(x) TypeOf x Is Vehicle OrElse (TypeOf x Is Ped AndAlso x IsNot c))
            System.Console.WriteLine("{0} {1} at {2} health {3}", e, If(TypeOf e Is Vehicle, DirectCast(e, Vehicle).Model.Name, "ped"), e.Position, e.Health)
        Next
    End Sub
End Module
