' Plays the game's part for the script, from typed commands (one a line, see README.md): it starts
' a world with the player on foot, creates the real AirCombat_IV and raises its events.
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA
Imports Microsoft.Xna.Framework.Input

Module Program
    ''' <summary>
    ''' Invariant culture, so numbers are parsed and printed with a dot decimal whatever the
    ''' machine's locale.
    ''' </summary>
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Sub Main()
        ' Sets the working directory to the executable's folder, so relative paths resolve there
        ' however the program is launched.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Host.NewWorld()
        Dim script As New AirCombat_IV()
        ' Counts the Host.Natives entries already printed, so "natives" prints only the calls made
        ' since the previous "natives".
        Dim seen As Integer = 0
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim w As String() = line.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Any exception from a command is printed as "bad command" and the loop goes on to the
            ' next line. This covers a missing word, a bad number, an unknown enum name or no
            ' matching vehicle.
            Try
                If w.Length > 0 Then
                    Select Case w(0).ToLowerInvariant()
                        Case "tick"
                            ' With no count one tick runs, so "tick 5" runs five.
                            For i As Integer = 1 To If(w.Length > 1, CInt(w(1)), 1)
                                Host.Tick(script)
                            Next
                        Case "key"
                            ' Down followed at once by up makes a single press.
                            Host.KeyDown(script, ParseKey(w(1)))
                            Host.KeyUp(script, ParseKey(w(1)))
                        Case "down"
                            Host.KeyDown(script, ParseKey(w(1)))
                        Case "up"
                            Host.KeyUp(script, ParseKey(w(1)))
                        Case "gamekey"
                            ' The name is matched ignoring case. Any third word other than "on"
                            ' releases the key.
                            Host.SetGameKey(CType([Enum].Parse(GetType(GameKey), w(1), True), GameKey), w(2) = "on")
                        Case "pad"
                            If w(1) = "off" Then
                                GamePad.Disconnect()
                            Else
                                Dim held As Buttons = 0
                                For Each b As String In w.Skip(1)
                                    ' Button names are OR-ed into one held state, so "pad A B"
                                    ' holds both buttons at once.
                                    held = held Or CType([Enum].Parse(GetType(Buttons), b, True), Buttons)
                                Next
                                GamePad.SetState(held)
                            End If
                        Case "console"
                            ' Substring(7) drops the seven letters of the command word whatever
                            ' their case, and the rest is passed on with its inner spacing kept.
                            Host.ConsoleCommand(script, line.Trim().Substring(7).Trim())
                        Case "draw"
                            For Each d As String In Host.Draw(script)
                                Console.WriteLine(d)
                            Next
                        Case "player"
                            Dim p As Ped = World.Player.Character
                            Dim v As Vehicle = p.CurrentVehicle
                            ' When the player is in a vehicle, the vehicle is moved so the player
                            ' stays inside it.
                            If v IsNot Nothing Then v.Position = Vec(w, 1) Else p.Position = Vec(w, 1)
                        Case "vehicle"
                            Dim v As Vehicle = World.CreateVehicle(w(1), Vec(w, 2))
                            ' An optional sixth word "driver" adds a ped in the driver seat. The
                            ' printed handle can be used later with "health".
                            If w.Length > 5 AndAlso w(5) = "driver" Then World.CreatePed("m_m_driver", v.Position).WarpIntoVehicle(v, VehicleSeat.Driver)
                            Console.WriteLine("vehicle " & v.Handle)
                        Case "ped"
                            Console.WriteLine("ped " & World.CreatePed(w(1), Vec(w, 2)).Handle)
                        Case "health"
                            Dim v As Vehicle = World.Player.Character.CurrentVehicle
                            ' Without a handle the player's current vehicle is used. On foot, that
                            ' is Nothing and the assignment below fails.
                            If w.Length > 2 Then v = World.Vehicles.First(Function(x) x.Handle = Integer.Parse(w(2)))
                            v.Health = Single.Parse(w(1), Inv)
                        Case "state"
                            PrintState()
                        Case "natives"
                            For Each n As String In Host.Natives.Skip(seen)
                                Console.WriteLine(n)
                            Next
                            ' Updated only after printing, so the next "natives" starts where this
                            ' one stopped.
                            seen = Host.Natives.Count
                        Case "quit"
                            Exit While
                        Case Else
                            Console.WriteLine("unknown command: " & w(0))
                    End Select
                End If
            Catch ex As Exception
                Console.WriteLine("bad command: " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
    End Sub

    Private Function ParseKey(name As String) As Keys
        Return CType([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Private Function Vec(w As String(), i As Integer) As Vector3
        ' Reads three words in a row from index i as X, Y, Z. For "vehicle m 1 2 3", i is 2 and
        ' w(2..4) are used.
        Return New Vector3(Single.Parse(w(i), Inv), Single.Parse(w(i + 1), Inv), Single.Parse(w(i + 2), Inv))
    End Function

    Private Function Describe(e As Entity) As String
        Dim s As String = String.Format(Inv, "{0} {1} pos {2} heading {3:0.#} health {4:0}", e, e.Model, e.Position, e.Heading, e.Health)
        If Not e.Visible Then s &= " hidden"
        If e.FreezePosition Then s &= " frozen"
        If Script.Exists(e.Blip) Then s &= " blip " & CInt(e.Blip.Color)
        If e.AttachedTo IsNot Nothing Then s &= " attached to " & e.AttachedTo.ToString()
        Return s
    End Function

    Private Sub PrintState()
        Dim p As Ped = World.Player.Character
        Console.WriteLine("player: " & Describe(p) & If(p.CurrentVehicle Is Nothing, " on foot", " in " & p.CurrentVehicle.ToString()))
        For Each v As Vehicle In World.Vehicles.Where(Function(x) Script.Exists(x))
            ' Each door is printed as key=value with up to two decimals. The doors part is left
            ' out when the vehicle has none.
            Dim doors As String = String.Join(",", v.Doors.Select(Function(d) d.Key & "=" & d.Value.ToString("0.##", Inv)))
            Console.WriteLine(Describe(v) & String.Format(Inv, " speed {0:0.#} livery {1}", v.Speed, v.Livery) & If(doors = "", "", " doors " & doors))
        Next
        ' The player's ped is skipped because the first line already describes it.
        For Each x As Ped In World.Peds.Where(Function(q) Script.Exists(q) AndAlso q IsNot p)
            Console.WriteLine(Describe(x) & If(x.CurrentVehicle Is Nothing, "", " in " & x.CurrentVehicle.ToString()))
        Next
    End Sub
End Module
