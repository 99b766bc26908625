' Stand-in for the script host's entry points: what the game does to a script. A test or the
' example starts a world, then raises the script's events through these.
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Host
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly HeldGameKeys As New HashSet(Of GameKey)
        ''' <summary>Every native call since the world started, name and arguments.</summary>
        Public Shared ReadOnly Natives As New List(Of String)
        ''' <summary>Every line printed since the world started.</summary>
        Public Shared ReadOnly Printed As New List(Of String)
        Public Shared Output As IO.TextWriter = System.Console.Out

        ''' <summary>A new world with the player on foot at the origin, facing north.</summary>
        Public Shared Sub NewWorld()
            HeldKeys.Clear() : HeldGameKeys.Clear() : Natives.Clear() : Printed.Clear()
            Game.ActiveCamera = Nothing
            Game.TimeScale = 1
            World.Reset()
            For i As Integer = 0 To 9
                World.Player.Character.Variations(i) = 1
            Next
        End Sub

        Friend Shared Sub Print(kind As String, text As String)
            Dim line As String = "[" & kind & "] " & text
            Printed.Add(line)
            Output.WriteLine(line)
        End Sub

        ''' <summary>One world step of the script's Interval, then its Tick.</summary>
        Public Shared Sub Tick(s As Script)
            World.Step(Math.Max(s.Interval, 10))
            Guard(Sub() s.RaiseTick())
        End Sub

        Public Shared Sub KeyDown(s As Script, key As Keys)
            HeldKeys.Add(key)
            Guard(Sub() s.RaiseKey(True, key))
        End Sub

        Public Shared Sub KeyUp(s As Script, key As Keys)
            HeldKeys.Remove(key)
            Guard(Sub() s.RaiseKey(False, key))
        End Sub

        Public Shared Sub SetGameKey(key As GameKey, held As Boolean)
            If held Then HeldGameKeys.Add(key) Else HeldGameKeys.Remove(key)
        End Sub

        Public Shared Function Draw(s As Script) As List(Of String)
            Dim e As New GraphicsEventArgs
            Guard(Sub() s.RaiseDraw(e))
            Return e.Graphics.Drawn
        End Function

        Public Shared Sub ConsoleCommand(s As Script, line As String)
            Guard(Sub() s.RaiseConsole(New ConsoleEventArgs(line)))
        End Sub

        ''' <summary>As the game's console does, an exception that escapes a handler is printed.</summary>
        Private Shared Sub Guard(raise As Action)
            Try
                raise()
            Catch ex As Exception
                Print("error", ex.GetType().Name & ": " & ex.Message)
            End Try
        End Sub
    End Class

End Namespace
