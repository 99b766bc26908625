''' <summary>
''' Checks that a jet flown by another driver gets a blip of color 4 and an attached object within
''' 500 ticks. A helicopter that appears later still gets a blip and a radar sprite within 110
''' ticks. Once the jet's health is zero, its blip is gone 320 ticks later.
''' </summary>
Public Class OtherJetsTests
    Inherits ScriptTest

    <Fact>
    Public Sub Another_players_jet_is_tracked_helicopters_are_still_collected_after_it_and_it_is_dropped_three_seconds_after_its_end()
        Spawn("f16", inAir:=True)
        Dim other As Vehicle = World.CreateVehicle("su27", MyJet.Position + New Vector3(30, 60, 0))
        World.CreatePed("m_m_driver", other.Position).WarpIntoVehicle(other, VehicleSeat.Driver)
        Ticks(500)
        Assert.True(Script.Exists(other.Blip))
        Assert.Equal(4, CInt(other.Blip.Color))
        Assert.Contains(World.Objects, Function(o) o.AttachedTo Is other)
        Dim heli As Vehicle = World.CreateVehicle("maverick", MyJet.Position + New Vector3(0, 300, 0))
        Ticks(110)
        Assert.True(Script.Exists(heli.Blip))
        Assert.Contains(Draw(), Function(d) d.StartsWith("sprite 1645 965 57x73 argb 100,200,200,0"))
        other.Health = 0
        Ticks(320)
        Assert.False(Script.Exists(other.Blip))
        AssertNoError()
    End Sub
End Class
