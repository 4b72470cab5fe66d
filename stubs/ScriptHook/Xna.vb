' Stand-in for the pad's input library (Microsoft.Xna.Framework): not the library. The pad's state
' is what the runner (or a test) sets in GamePad.State; no pad is connected unless it does.
Namespace Microsoft.Xna.Framework
    Public Enum PlayerIndex
        One
    End Enum

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure
End Namespace

Namespace Microsoft.Xna.Framework.Input
    <Flags>
    Public Enum Buttons
        A = 1
        B = 2
        X = 4
        Y = 8
        LeftShoulder = 16
        RightShoulder = 32
        LeftTrigger = 64
        RightTrigger = 128
        LeftStick = 256
        RightStick = 512
    End Enum

    Public Structure GamePadThumbSticks
        Public Left As Vector2
    End Structure

    Public Structure GamePadState
        Public IsConnected As Boolean
        Public Held As Buttons
        Public ThumbSticks As GamePadThumbSticks

        Public Function IsButtonDown(button As Buttons) As Boolean
            Return IsConnected AndAlso (Held And button) = button
        End Function
    End Structure

    Public NotInheritable Class GamePad
        Public Shared State As GamePadState

        Public Shared Function GetState(index As PlayerIndex) As GamePadState
            Return State
        End Function
    End Class
End Namespace
