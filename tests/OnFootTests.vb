Imports System.IO

Public Class OnFootTests
    Inherits ScriptTest

    <Fact>
    Public Sub F_beside_a_parked_jet_seats_the_player_in_it_as_its_pilot_and_does_nothing_elsewhere()
        ' The jet 30 away is out of reach, so F changes nothing. The one placed 5 away is close
        ' enough to be boarded.
        Dim far As Vehicle = World.CreateVehicle("f16", New Vector3(0, 30, 0))
        Key(Keys.F)
        Assert.Null(MyJet)
        Assert.Equal("player", Me_.Model.Name)
        Dim parked As Vehicle = World.CreateVehicle("f16", New Vector3(0, 5, 0))
        Key(Keys.F)
        Assert.Same(parked, MyJet)
        Assert.Equal("m_m_pilot", Me_.Model.Name)
        ' Boarding logs the door call on door 0, yet the door reads closed once the player is
        ' seated.
        Assert.Contains("CONTROL_CAR_DOOR(" & parked.ToString() & ", 0, True, 0.698)", Host.Natives)
        Assert.Equal(0.0F, parked.Doors(0))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub F_standing_still_leaves_the_jet_and_F_flying_ejects_up_and_sends_the_enemies_off()
        Spawn("f16")
        Dim jet As Vehicle = MyJet
        Key(Keys.F)
        Assert.Null(MyJet)
        ' Leaving a still jet puts the player 8 units ahead along its direction, dropped to the
        ' ground.
        Assert.True(Me_.Position.DistanceTo((jet.Position + jet.Direction * 8).ToGround()) < 0.1)
        Spawn("su27", inAir:=True)
        jet = MyJet
        Key(Keys.D2)
        ' The enemy pilot is the last ped marked as a jet pilot, taken after D2 so that it exists.
        Dim pilot As Ped = World.Peds.Last(Function(p) p.Metadata.IsJetPilot = True)
        Dim enemy As Vehicle = pilot.CurrentVehicle
        Key(Keys.F)
        Assert.Null(MyJet)
        ' Ejecting in flight lifts the player above the jet with speed up and forward, costs a
        ' little health and grants invincibility, which has ended 26 ticks later.
        Assert.True(Me_.Position.Z > jet.Position.Z)
        Assert.True(Me_.Velocity.Z > 10 AndAlso Me_.Velocity.Y > 50)
        Assert.InRange(Me_.Health, 186, 189)
        Assert.True(Me_.Invincible)
        ' Each enemy is sent toward a point about 1000 ahead of its own jet, allowing 101 of
        ' spread.
        Assert.InRange(pilot.Task.Target.DistanceTo(enemy.Position + enemy.Direction * 1000), 0, 101)
        Ticks(26)
        Assert.False(Me_.Invincible)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Setup_mode_moves_toggles_mirrors_and_saves_the_jets_slots_and_the_next_start_reads_them()
        Cmd("anyjet setup")
        ' Without a jet, setup only prints a hint and changes nothing.
        Assert.True(Printed("Enter in a jet and repeat the command..."))
        Spawn("f16")
        Cmd("anyjet setup")
        Assert.True(Printed("Setup mode ON..."))
        Assert.True(MyJet.FreezePosition)
        ' Setup freezes the jet and raises it to a height of 300 so slots can be moved safely.
        Assert.Equal(300.0F, MyJet.Position.Z)
        Assert.Contains("text 20 20 ""Jet Setup mode""", Draw())
        ' Holding NumPad4 nudges the selected slot's X offset once per tick for as long as the key
        ' is down.
        Hold(Keys.NumPad4, 5)
        Assert.Contains("text 20 310 ""X offset: -1.95""", Draw())
        Key(Keys.Left)
        Assert.Contains("text 20 290 ""Type: Rocket, item: 4, enabled: True, is_bomb: True""", Draw())
        Key(Keys.Right)
        ' From item 4, three presses of Right wrap through items 1 and 2 to 3.
        Key(Keys.Right)
        Key(Keys.Right)
        Key(Keys.Enter)
        Key(Keys.B)
        Assert.Contains("text 20 290 ""Type: Rocket, item: 3, enabled: True, is_bomb: True""", Draw())
        Key(Keys.Left)
        Key(Keys.G)
        ' G on item 2 mirrors it to the opposite side.
        Assert.True(Printed("Oposite rocket generated!"))
        Key(Keys.Down)
        Assert.Contains("text 20 290 ""Type: Cannon, item: 1, enabled: True""", Draw())
        Key(Keys.C)
        Host.SetGameKey(GameKey.MoveForward, True)
        Ticks(4)
        Host.SetGameKey(GameKey.MoveForward, False)
        ' C switches to a free camera that MoveForward moves about 2 in 4 ticks. A second C puts
        ' it back on the default camera.
        Assert.Equal(2, Game.CurrentCamera.Position.DistanceTo(Game.DefaultCamera.Position), 1)
        Key(Keys.C)
        Assert.Equal(0, Game.CurrentCamera.Position.DistanceTo(Game.DefaultCamera.Position), 1)
        Key(Keys.NumPad0)
        Assert.True(Printed("Saved!"))
        Dim ini As String = File.ReadAllText(Path.Combine("Scripts", "JetFiles", "Jets", "f16.ini"))
        ' NumPad0 writes the jet file with LF line ends, one section per slot, flag lines before
        ' the offsets.
        Assert.Contains("[rocket_1]" & vbLf & "enabled=1" & vbLf & "is_bomb=0" & vbLf & "x=-1.95" & vbLf, ini)
        Assert.Contains("[rocket_3]" & vbLf & "enabled=1" & vbLf & "is_bomb=1" & vbLf & "x=-2", ini)
        Assert.Contains("[cannon_3]" & vbLf & "enabled=0" & vbLf & "x=0" & vbLf & "y=3" & vbLf & "z=0" & vbLf & "shootTime=1", ini)
        Assert.Contains("[engine_2]" & vbLf & "enabled=0" & vbLf & "x=1", ini)
        Cmd("anyjet setup")
        Assert.True(Printed("Setup mode OFF..."))
        Assert.False(MyJet.FreezePosition)
        Start()
        Spawn("f16")
        ' After a restart the spawned f16 carries an object at the saved offset, so the next start
        ' reads the file.
        Assert.Contains(World.Objects, Function(o) o.AttachedTo Is MyJet AndAlso o.AttachOffset = New Vector3(-1.95F, 0, -0.5F))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub The_flaps_helper_opens_the_held_door_on_the_fake_jet()
        Cmd("anyjet flaps")
        Assert.True(Printed("enter in an jet and repeat the command..."))
        Spawn("su27")
        Cmd("anyjet setup")
        ' Flaps mode needs setup first and leaves the jet unfrozen.
        Cmd("anyjet flaps")
        Assert.False(MyJet.FreezePosition)
        Assert.Contains("text 10 10 ""*** Flaps helper ***""", Draw())
        Dim fake As Vehicle = World.Vehicles.Single(Function(v) v.AttachedTo Is MyJet)
        Hold(Keys.NumPad3, 2)
        Assert.Contains("open_car_door(" & fake.ToString() & ", 3)", Host.Natives)
        Ticks(1)
        ' Holding NumPad3 for 2 ticks logs a door-open native on the fake jet. One tick after
        ' release, that door reads closed again.
        Assert.Equal(0.0F, fake.Doors(3))
        Host.KeyDown(script, Keys.NumPad5)
        Ticks(1)
        ' With NumPad5 left down, door 5 stays fully open.
        Assert.Equal(1.0F, fake.Doors(5))
    End Sub

    <Fact>
    Public Sub Pos_shows_the_position_every_tick_until_given_again()
        Me_.Position = New Vector3(10, 20, 5)
        Me_.Heading = 90
        Cmd("anyjet pos")
        Ticks(3)
        ' Pos prints every tick in this format. The second command stops it, so the count stays at
        ' 3.
        Assert.Equal(3, Host.Printed.Where(Function(l) l = "[msg] Position: X:10 Y:20 Z:0    heading: 90").Count())
        Cmd("anyjet pos")
        Ticks(3)
        Assert.Equal(3, Host.Printed.Where(Function(l) l.StartsWith("[msg] Position:")).Count())
    End Sub
End Class
