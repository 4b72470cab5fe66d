' Stand-in for the game and its script hook: not the game. The host's part: the world's state, the
' log, and the calls through which the runner (or a test) ticks a script, presses keys and places
' peds and vehicles. What it logs it keeps in Log and, with Echo, prints.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA
    Public NotInheritable Class Host
        Public Shared ReadOnly Log As New List(Of String)
        ''' <summary>The draws of the last frame.</summary>
        Public Shared ReadOnly Frame As New List(Of String)
        Public Shared Echo As Boolean
        Public Shared ReadOnly Entities As New List(Of Entity)
        Public Shared ReadOnly Lights As New List(Of Light)
        Public Shared ReadOnly ActiveCameras As New List(Of Camera)
        Public Shared ReadOnly Held As New HashSet(Of Keys)
        Public Shared Player As Player
        Public Shared DefaultCamera As Camera
        Public Shared MouseMovement As PointF
        Public Shared Arrested As Boolean
        Public Shared TimeCycleModifier As String = ""
        Friend Shared lastHandle As Integer
        Friend Shared lastTexture As Integer

        ''' <summary>A new world: the player at (0, 0, 1) facing north, nothing else.</summary>
        Public Shared Sub Reset()
            Log.Clear()
            Frame.Clear()
            Entities.Clear()
            Lights.Clear()
            ActiveCameras.Clear()
            Held.Clear()
            MouseMovement = PointF.Empty
            Arrested = False
            TimeCycleModifier = ""
            lastHandle = 0
            lastTexture = 0
            Game.CurrentEpisode = GameEpisode.GTAIV
            Microsoft.Xna.Framework.Input.GamePad.State = New Microsoft.Xna.Framework.Input.GamePadState()
            Player = New Player()
            DefaultCamera = New Camera()
            FollowPlayer(0, 0)
        End Sub

        Public Shared Sub Write(line As String)
            Log.Add(line)
            If Echo Then System.Console.WriteLine(line)
        End Sub

        ''' <summary>One frame: the mouse's movement, Tick, the free entities move, PerFrameDrawing.</summary>
        Public Shared Sub Tick(script As Script)
            Game.Mouse.Movement = MouseMovement
            MouseMovement = PointF.Empty
            FollowPlayer(-Game.Mouse.Movement.X * 20, -Game.Mouse.Movement.Y * 20)
            script.RaiseTick()
            MoveEntities()
            Frame.Clear()
            script.RaisePerFrameDrawing(New GraphicsEventArgs())
            Game.Mouse.Movement = PointF.Empty
        End Sub

        Public Shared Sub Press(script As Script, key As Keys)
            script.RaiseKeyDown(key)
            script.RaiseKeyUp(key)
        End Sub

        Public Shared Sub Hold(script As Script, key As Keys)
            script.RaiseKeyDown(key)
            Held.Add(key)
        End Sub

        Public Shared Sub Release(script As Script, key As Keys)
            Held.Remove(key)
            script.RaiseKeyUp(key)
        End Sub

        ''' <summary>Puts a ped, or a vehicle of the model "car", "heli" or "train", into the world.</summary>
        Public Shared Function Spawn(kind As String, position As Vector3) As Entity
            If kind = "ped" Then Return New Ped(position)
            Return New Vehicle(kind, position)
        End Function

        ''' <summary>The game's camera turns by the degrees given and stays 4 behind the player's head.</summary>
        Private Shared Sub FollowPlayer(turn As Single, tilt As Single)
            Dim rotation = DefaultCamera.Rotation
            rotation.Z += turn
            rotation.X = Math.Max(-89, Math.Min(89, rotation.X + tilt))
            DefaultCamera.Direction = Vector3.Rotate(New Vector3(0, 1, 0), rotation)
            DefaultCamera.Position = Player.Character.GetBonePosition(Bone.Head) - DefaultCamera.Direction * 4
        End Sub

        ''' <summary>
        ''' Each entity that is neither attached nor frozen moves by its velocity (per second, at the
        ''' game's frame rate, no gravity) and stops on the ground; attached ones follow their parent.
        ''' </summary>
        Private Shared Sub MoveEntities()
            For Each e In Entities.Where(Function(x) x.AttachedTo Is Nothing AndAlso Not x.FreezePosition)
                Dim target = e.Position + e.Velocity / Game.FPS
                If target.Z < 0 AndAlso e.Position.Z >= 0 Then
                    target = e.Position + (target - e.Position) * (e.Position.Z / (e.Position.Z - target.Z))
                    e.Velocity = Vector3.Zero
                End If
                e.Position = target
            Next
            For Each e In Entities.Where(Function(x) x.AttachedTo IsNot Nothing)
                e.Position = e.AttachedTo.GetOffsetPosition(e.AttachOffset)
            Next
        End Sub
    End Class
End Namespace
