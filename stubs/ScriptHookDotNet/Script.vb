' Stand-in for the script host's Script base class and its settings file.
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public Delegate Sub KeyEventHandler(sender As Object, e As KeyEventArgs)
    Public Delegate Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs)
    Public Delegate Sub ConsoleEventHandler(sender As Object, e As ConsoleEventArgs)

    Public MustInherit Class Script
        Public Interval As Integer = 0
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event PerFrameDrawing As GraphicsEventHandler
        Public Event ConsoleCommand As ConsoleEventHandler
        Private settingsFile As SettingsFile

        ''' <summary>Settings live in Scripts\ClassName.ini under the game folder.</summary>
        Public ReadOnly Property Settings As SettingsFile
            Get
                If settingsFile Is Nothing Then settingsFile = New SettingsFile(Path.Combine("Scripts", Me.GetType().Name & ".ini"))
                Return settingsFile
            End Get
        End Property

        Public ReadOnly Property Player As Player
            Get
                Return World.Player
            End Get
        End Property

        Public Shared Function Exists(o As Object) As Boolean
            If o Is Nothing Then Return False
            If TypeOf o Is Entity Then Return Not DirectCast(o, Entity).Deleted
            If TypeOf o Is Blip Then Return Not DirectCast(o, Blip).Deleted
            Return True
        End Function

        ''' <summary>The world goes on for ms without a Tick being raised.</summary>
        Public Sub Wait(ms As Integer)
            ' Time moves in whole steps of Interval, at least 10 ms, with at least one step:
            ' Wait(25) at Interval 0 runs two 10 ms steps (20 ms), and Wait(0) still runs one. The
            ' real host pauses the script while the game keeps its own clock.
            Dim stepMs As Integer = Math.Max(Interval, 10)
            For i As Integer = 1 To Math.Max(1, ms \ stepMs)
                World.Step(stepMs)
            Next
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseKey(down As Boolean, key As Keys)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub
        Friend Sub RaiseDraw(e As GraphicsEventArgs)
            RaiseEvent PerFrameDrawing(Me, e)
        End Sub
        Friend Sub RaiseConsole(e As ConsoleEventArgs)
            RaiseEvent ConsoleCommand(Me, e)
        End Sub
    End Class

    ''' <summary>An INI file: [section] then name=value lines.</summary>
    Public Class SettingsFile
        Public ReadOnly FileName As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(fileName As String)
            Me.FileName = fileName
            If Not File.Exists(fileName) Then Return
            Dim section As String = ""
            For Each raw As String In File.ReadAllLines(fileName)
                Dim line As String = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), section, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Private Function GetText(name As String, section As String) As String
            Dim s As Dictionary(Of String, String) = Nothing
            Dim v As String = Nothing
            If values.TryGetValue(section, s) AndAlso s.TryGetValue(name, v) Then Return v
            Return Nothing
        End Function

        Public Function GetValueString(name As String, section As String, defaultValue As String) As String
            Return If(GetText(name, section), defaultValue)
        End Function

        Public Function GetValueKey(name As String, section As String, defaultValue As Keys) As Keys
            Dim k As Keys
            If [Enum].TryParse(GetText(name, section), True, k) Then Return k
            Return defaultValue
        End Function

        Public Function GetValueFloat(name As String, section As String, defaultValue As Single) As Single
            Dim f As Single
            If Single.TryParse(GetText(name, section), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, f) Then Return f
            Return defaultValue
        End Function

        Public Function GetValueInteger(name As String, section As String, defaultValue As Integer) As Integer
            Dim i As Integer
            If Integer.TryParse(GetText(name, section), i) Then Return i
            Return defaultValue
        End Function

        Public Sub SetValue(name As String, section As String, value As Object)
            If Not values.ContainsKey(section) Then values(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(section)(name) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each s As KeyValuePair(Of String, Dictionary(Of String, String)) In values
                lines.Add("[" & s.Key & "]")
                lines.AddRange(s.Value.Select(Function(kv) kv.Key & "=" & kv.Value))
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)))
            File.WriteAllLines(FileName, lines)
        End Sub
    End Class

End Namespace
