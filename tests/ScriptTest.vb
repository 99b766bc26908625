Imports System.IO
Imports Microsoft.Xna.Framework.Input

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the real script in a new stand-in world, in a fresh copy of the game folder, and drives
''' it through the host's entry points as the game does.
''' </summary>
Public MustInherit Class ScriptTest
    Protected script As AirCombat_IV
    Protected ReadOnly GameFolder As String = Path.Combine(Path.GetTempPath(), "aircombat-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Scripts"), Path.Combine(GameFolder, "Scripts"))
        Environment.CurrentDirectory = GameFolder
        GamePad.Disconnect()
        Start()
    End Sub

    ''' <summary>A new world and a new script, loaded after its 500 ms.</summary>
    Protected Sub Start()
        Host.Output = TextWriter.Null
        Host.NewWorld()
        script = New AirCombat_IV()
        Ticks(51)
    End Sub

    Private Shared Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Protected Sub Ticks(n As Integer)
        For i As Integer = 1 To n
            Host.Tick(script)
        Next
    End Sub

    Protected Sub Key(k As Keys)
        Host.KeyDown(script, k)
        Host.KeyUp(script, k)
    End Sub

    Protected Sub Hold(k As Keys, ticksHeld As Integer)
        Host.KeyDown(script, k)
        Ticks(ticksHeld)
        Host.KeyUp(script, k)
    End Sub

    Protected Sub Cmd(line As String)
        Host.ConsoleCommand(script, line)
    End Sub

    Protected Function Draw() As List(Of String)
        Return Host.Draw(script)
    End Function

    Protected ReadOnly Property Me_ As Ped
        Get
            Return World.Player.Character
        End Get
    End Property

    Protected ReadOnly Property MyJet As Vehicle
        Get
            Return Me_.CurrentVehicle
        End Get
    End Property

    Protected Function Printed(text As String) As Boolean
        Return Host.Printed.Any(Function(l) l.Contains(text))
    End Function

    Protected Function NativeCalls(name As String) As List(Of String)
        Return Host.Natives.Where(Function(n) n.StartsWith(name & "(")).ToList()
    End Function

    ''' <summary>Spawns the jet of that console command; with Shift held it starts 50 up at speed 100.</summary>
    Protected Sub Spawn(cmdName As String, Optional inAir As Boolean = False)
        If inAir Then Host.KeyDown(script, Keys.ShiftKey)
        Cmd("anyjet " & cmdName)
        If inAir Then Host.KeyUp(script, Keys.ShiftKey)
        Ticks(3)
    End Sub

    ''' <summary>No handler let an exception out and the tick never failed.</summary>
    Protected Sub AssertNoError()
        Assert.DoesNotContain(Host.Printed, Function(l) l.StartsWith("[error]") OrElse l.Contains("An error occurred"))
    End Sub
End Class
