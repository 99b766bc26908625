' Stand-in for Microsoft.Xna.Framework's GamePad (a device): a pad is disconnected until the host
' sets one; a set pad reports its buttons, triggers and sticks, with a new PacketNumber at each change.
Namespace Microsoft.Xna.Framework

    Public Enum PlayerIndex
        One
        Two
        Three
        Four
    End Enum

    Public Structure Vector2
        Public X As Single
        Public Y As Single
    End Structure

End Namespace

Namespace Microsoft.Xna.Framework.Input

    <Flags>
    Public Enum Buttons
        DPadUp = 1
        DPadDown = 2
        DPadLeft = 4
        DPadRight = 8
        Start = 16
        Back = 32
        LeftShoulder = 256
        RightShoulder = 512
        A = 4096
        B = 8192
        X = 16384
        Y = 32768
        LeftTrigger = 8388608
        RightTrigger = 4194304
        LeftThumbstickLeft = 2097152
        LeftThumbstickRight = 1073741824
        LeftThumbstickUp = 268435456
        LeftThumbstickDown = 536870912
    End Enum

    Public Structure GamePadTriggers
        Public Left As Single
        Public Right As Single
    End Structure

    Public Structure GamePadThumbSticks
        Public Left As Vector2
        Public Right As Vector2
    End Structure

    Public Structure GamePadState
        Public IsConnected As Boolean
        Public PacketNumber As Integer
        Public Triggers As GamePadTriggers
        Public ThumbSticks As GamePadThumbSticks
        Friend Held As Buttons

        Public Function IsButtonDown(button As Buttons) As Boolean
            Return (Held And button) = button
        End Function
    End Structure

    Public NotInheritable Class GamePad
        Private Shared state As GamePadState

        Public Shared Function GetState(index As PlayerIndex) As GamePadState
            ' Only PlayerIndex.One can be connected here, whereas XNA reads each of the four
            ' controllers.
            If index <> PlayerIndex.One Then Return New GamePadState
            Return state
        End Function

        ''' <summary>The host connects the pad with these held (triggers and the left stick as buttons).</summary>
        Public Shared Sub SetState(held As Buttons)
            Dim s As New GamePadState With {.IsConnected = True, .Held = held, .PacketNumber = state.PacketNumber + 1}
            ' Triggers and the left stick here are only 0 or ±1, taken from the held flags, where
            ' XNA reports analog positions.
            s.Triggers.Left = If(s.IsButtonDown(Buttons.LeftTrigger), 1, 0)
            s.Triggers.Right = If(s.IsButtonDown(Buttons.RightTrigger), 1, 0)
            s.ThumbSticks.Left.X = If(s.IsButtonDown(Buttons.LeftThumbstickLeft), -1, If(s.IsButtonDown(Buttons.LeftThumbstickRight), 1, 0))
            s.ThumbSticks.Left.Y = If(s.IsButtonDown(Buttons.LeftThumbstickDown), -1, If(s.IsButtonDown(Buttons.LeftThumbstickUp), 1, 0))
            state = s
        End Sub

        Public Shared Sub Disconnect()
            state = New GamePadState With {.PacketNumber = state.PacketNumber + 1}
        End Sub
    End Class

End Namespace
