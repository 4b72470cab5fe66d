' Stand-in for the game's script hook: not the game's library. The game's and the world's calls
' that src/AC130.vb makes, answered from the host's state (Host.vb).
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA
    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole()
        Public Shared ReadOnly Mouse As New GameMouse()
        Public Shared CurrentEpisode As GameEpisode = GameEpisode.GTAIV

        ''' <summary>
        ''' Fixed at 30 in this stub; the game reports its measured frame rate, which varies.
        ''' </summary>
        Public Shared ReadOnly FPS As Single = 30
        ''' <summary>
        ''' Always 1920 by 1080 here, whatever the game's screen is set to.
        ''' </summary>
        Public Shared ReadOnly Resolution As New Size(1920, 1080)

        ''' <summary>The game's own camera behind the player; the mouse turns it.</summary>
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Return Host.DefaultCamera
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If Host.ActiveCameras.Count > 0 Then Return Host.ActiveCameras(Host.ActiveCameras.Count - 1)
                Return Host.DefaultCamera
            End Get
        End Property

        Public Shared Sub FadeScreenOut(time As Integer, wait As Boolean)
            Host.Write("screen: fade out " & time)
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer)
            Host.Write("screen: fade in " & time)
        End Sub

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Host.Held.Contains(key)
        End Function

        ''' <summary>Aim is the right mouse button.</summary>
        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            ' The key argument is not read: every game key answers with the right mouse button in
            ' this stub, where the game checks the key asked for.
            Return Host.Held.Contains(Keys.RButton)
        End Function
    End Class

    Public Class GameConsole
        Public Sub Print(text As String)
            Host.Write("console: " & text)
        End Sub
    End Class

    Public Class GameMouse
        ''' <summary>This tick's movement.</summary>
        Public Movement As PointF

        Public Function isButtonDown(button As MouseButtons) As Boolean
            Select Case button
                Case MouseButtons.Left : Return Host.Held.Contains(Keys.LButton)
                Case MouseButtons.Right : Return Host.Held.Contains(Keys.RButton)
                Case Else : Return Host.Held.Contains(Keys.MButton)
            End Select
        End Function
    End Class

    Public NotInheritable Class World
        Public Shared Function CreateObject(model As Model, position As Vector3) As [Object]
            Return New [Object](model, position)
        End Function

        Public Shared Function GetAllPeds() As Ped()
            Return Host.Entities.OfType(Of Ped)().ToArray()
        End Function

        Public Shared Function GetAllVehicles() As Vehicle()
            Return Host.Entities.OfType(Of Vehicle)().ToArray()
        End Function

        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Return GetAllPeds().Where(Function(p) p.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return GetAllVehicles().Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        ''' <summary>The ground is Z = 0 everywhere, whatever the kind of look-up.</summary>
        Public Shared Function GetGroundPosition(position As Vector3, type As GroundType) As Vector3
            Return position.ToGround()
        End Function

        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, Optional power As Single = 1, Optional withSound As Boolean = True, Optional invisible As Boolean = False, Optional camShake As Single = 1)
            ' Only logs: nothing is damaged, pushed or shown as in the game; type and power just
            ' appear in the log, and sound, invisibility and shake are ignored.
            Host.Write("explosion: " & type.ToString() & " at " & position.ToString() & " power " & power)
        End Sub
    End Class
End Namespace
