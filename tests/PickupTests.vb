''' <summary>
''' Relies on the points in the copied game folder. After 100 ticks, one f16 stands parked at
''' (100,30,0) with heading 90 and livery 1, and blips mark points at x 100 and -100. Placing the
''' player at (101,1,0) seats them in that parked jet, which stays the only f16 and is not replaced.
''' At the other point the player gets a new su27 at (-100,30,0) facing 180. Standing 4 away, or
''' already sitting in a car, makes nothing.
''' </summary>
Public Class PickupTests
    Inherits ScriptTest

    <Fact>
    Public Sub The_parked_jet_of_an_autoCreateJet_point_waits_at_its_jetPos_and_the_jet_picked_up_there_stays()
        Ticks(100)
        Dim parked As Vehicle = Assert.Single(World.Vehicles.Where(Function(v) Script.Exists(v) AndAlso v.Model.Name = "f16"))
        Assert.Equal(New Vector3(100, 30, 0), parked.Position)
        Assert.Equal(90.0F, parked.Heading)
        Assert.Equal(1, parked.Livery)
        Assert.Equal(2, World.Blips.Where(Function(b) b.Position = New Vector3(100, 0, 0) OrElse b.Position = New Vector3(-100, 0, 0)).Count())
        Me_.Position = New Vector3(101, 1, 0)
        Ticks(5)
        Dim picked As Vehicle = MyJet
        Assert.Equal("f16", picked.Model.Name)
        Ticks(100)
        Assert.Same(picked, MyJet)
        Assert.Single(World.Vehicles.Where(Function(v) Script.Exists(v) AndAlso v.Model.Name = "f16"))
    End Sub

    <Fact>
    Public Sub Walking_into_a_points_checkpoint_seats_the_player_in_a_new_jet_of_its_model()
        Ticks(100)
        Me_.Position = New Vector3(-101, 1, 0)
        Ticks(5)
        Assert.Equal("su27", MyJet.Model.Name)
        Assert.Equal(New Vector3(-100, 30, 0), MyJet.Position)
        Assert.Equal(180.0F, MyJet.Heading)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Outside_the_checkpoint_or_in_a_vehicle_nothing_is_made()
        Ticks(100)
        Me_.Position = New Vector3(-100, 4, 0)
        Ticks(5)
        Assert.Null(MyJet)
        Dim car As Vehicle = World.CreateVehicle("car", New Vector3(-100, 0, 0))
        Me_.WarpIntoVehicle(car, VehicleSeat.Driver)
        Ticks(5)
        Assert.Same(car, MyJet)
    End Sub
End Class
