Public Class FlyingTests
    Inherits ScriptTest

    Private Function Speeds() As List(Of Single)
        ' A recorded call reads like "SET_CAR_FORWARD_SPEED(jet, 123.4)". The part after the first
        ' ", ", with ")" trimmed, is the speed, parsed in the invariant culture it was written in.
        Return NativeCalls("SET_CAR_FORWARD_SPEED").Select(Function(c) Single.Parse(c.Split({", "}, StringSplitOptions.None)(1).TrimEnd(")"c), Globalization.CultureInfo.InvariantCulture)).ToList()
    End Function

    <Fact>
    Public Sub Throttle_brake_and_the_control_keys_fly_the_jet_and_move_its_parts()
        Spawn("f16", inAir:=True)
        ' Kept as text because every recorded native names the jet by its ToString.
        Dim jet As String = MyJet.ToString()
        Host.SetGameKey(GameKey.VehicleFlyThrottleUp, True)
        Ticks(30)
        Host.SetGameKey(GameKey.VehicleFlyThrottleUp, False)
        Dim fast As Single = Speeds().Last()
        ' Passing fast as the message shows the speed that was reached if the check fails.
        Assert.True(fast > 110, fast.ToString())
        Host.SetGameKey(GameKey.VehicleFlyThrottleDown, True)
        Ticks(20)
        Host.SetGameKey(GameKey.VehicleFlyThrottleDown, False)
        Assert.True(Speeds().Last() < fast - 10)
        ' The stub writes SET_CAR_FORWARD_SPEED into Vehicle.Speed, so the last recorded speed
        ' must equal MyJet.Speed to one decimal place.
        Assert.Equal(Speeds().Last(), MyJet.Speed, 1)
        Hold(Keys.NumPad7, 3)
        Hold(Keys.NumPad4, 3)
        Hold(Keys.NumPad5, 3)
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("ApplyForceRelative(" & jet & ", X:0 Y:0.33 Z:0, X:"))
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("ApplyForceRelative(" & jet & ", X:0 Y:0 Z:0.1, X:"))
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("ApplyForceRelative(" & jet & ", X:0 Y:1 Z:0, X:0 Y:0 Z:-"))
        ' These exact texts rely on the "0.###" formatting. The same calls also set the jet's
        ' Doors(3), Doors(2) and Doors(1) to 0.349, 0.087 and 1.57 in the stub.
        Assert.Contains("CONTROL_CAR_DOOR(" & jet & ", 3, True, 0.349)", Host.Natives)
        Assert.Contains("CONTROL_CAR_DOOR(" & jet & ", 2, True, 0.087)", Host.Natives)
        Assert.Contains("CONTROL_CAR_DOOR(" & jet & ", 1, True, 1.57)", Host.Natives)
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("START_PTFX_ON_VEH(muz_pistol_large, " & jet & ", 0, -6, 0"))
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("PLAY_SOUND_FROM_object(") AndAlso n.Contains(", jet_idle, "))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub A_fake_jet_carries_the_moving_parts_and_the_look()
        Spawn("su27", inAir:=True)
        ' The su27 is flown through a second vehicle attached to MyJet, and Single fails unless
        ' there is exactly one.
        Dim fake As Vehicle = World.Vehicles.Single(Function(v) v.AttachedTo Is MyJet)
        Assert.False(MyJet.Visible)
        Assert.True(fake.Visible)
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("CONTROL_CAR_DOOR(" & fake.ToString() & ", 2, True, "))
        ' MyJet.Doors stays empty, so every door native went to the fake.
        Assert.Empty(MyJet.Doors)
    End Sub

    <Fact>
    Public Sub The_weapon_key_steps_through_rocket_cannon_and_bomb()
        Spawn("f16")
        Key(Keys.RButton)
        Key(Keys.RButton)
        Key(Keys.RButton)
        ' The lines come from PRINT_STRING_WITH_LITERAL_STRING_NOW, which the stub passes to
        ' Host.Print under "msg". Filtering to the three names checks their order: Cannon, Bomb,
        ' then back to Rocket.
        Assert.Equal({"[msg] Cannon", "[msg] Bomb", "[msg] Rocket"}, Host.Printed.Where(Function(l) l = "[msg] Cannon" OrElse l = "[msg] Bomb" OrElse l = "[msg] Rocket"))
    End Sub

    <Fact>
    Public Sub A_rocket_flies_ahead_hits_pushes_what_is_near_calls_enemies_in_and_comes_back()
        Spawn("f16", inAir:=True)
        ' Y is the front in the relative frame (RelativeFront is 0,1,0), so the car lies 150 ahead
        ' of the jet and the ped 5 east of the car, both near where the rocket lands.
        Dim car As Vehicle = World.CreateVehicle("car", MyJet.GetOffsetPosition(New Vector3(-2, 150, -0.5F)))
        Dim man As Ped = World.CreatePed("m_y_man", car.Position + New Vector3(5, 0, 0))
        Dim rocket As GTA.Object = World.Objects.First(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_rpg_rocket")
        Key(Keys.Space)
        ' Launching detaches the rocket at once, before any tick runs.
        Assert.Null(rocket.AttachedTo)
        Ticks(10)
        Assert.True(rocket.Position.Y > MyJet.Position.Y + 15)
        Ticks(40)
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("AddExplosion("))
        ' The stub's AddExplosion moves nothing, so a velocity on both shows that the script
        ' itself pushed what was near the hit.
        Assert.True(car.Velocity.Length() > 0 AndAlso man.Velocity.Length() > 0)
        Assert.Contains(World.Vehicles, Function(v) Script.Exists(v) AndAlso v.Metadata.isAnJet = True AndAlso v IsNot MyJet AndAlso v.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing)
        Ticks(25)
        ' 25 ticks later the same rocket object must be attached to the jet again.
        Assert.Same(MyJet, rocket.AttachedTo)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub With_every_rocket_out_Space_launches_nothing()
        Spawn("f16", inAir:=True)
        Key(Keys.Space)
        Key(Keys.Space)
        Key(Keys.Space)
        ' Three presses give two START_PTFX_ON_OBJ calls: with every rocket already out, the third
        ' press adds none.
        Assert.Equal(2, NativeCalls("START_PTFX_ON_OBJ").Count)
    End Sub

    <Fact>
    Public Sub A_bomb_drops_in_the_air_and_explodes_on_the_ground_but_not_from_the_ground()
        Spawn("f16")
        ' From the ground, Q must drop nothing, seen as no PLAY_SOUND_FROM_vehicle call.
        Ticks(2)
        Key(Keys.Q)
        Assert.Empty(NativeCalls("PLAY_SOUND_FROM_vehicle"))
        Spawn("su27", inAir:=True)
        Ticks(2)
        ' The bomb is the third cj_rpg_rocket attached to the su27 (index 2), so it shares the
        ' rocket model.
        Dim bomb As GTA.Object = World.Objects.Where(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_rpg_rocket").ElementAt(2)
        Key(Keys.Q)
        Assert.Null(bomb.AttachedTo)
        Ticks(5)
        Assert.True(bomb.Position.Z < 50)
        Ticks(120)
        ' The stub records the position as "X:.. Y:.. Z:..", rounded to "0.##", so " Z:0," or "
        ' Z:-" means the bomb went off at or below the ground.
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("AddExplosion(") AndAlso (n.Contains(" Z:0,") OrElse n.Contains(" Z:-")))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Holding_the_cannon_key_fires_three_bullets_from_each_cannon_of_a_group_groups_in_turn()
        Spawn("f16", inAir:=True)
        ' KeyDown with no KeyUp keeps NumPad0 held through the 8 ticks.
        Host.KeyDown(script, Keys.NumPad0)
        Ticks(8)
        ' Substring(19) skips "FIRE_SINGLE_BULLET(" (19 characters), leaving the first argument of
        ' each shot.
        Dim fromX As List(Of String) = NativeCalls("FIRE_SINGLE_BULLET").Select(Function(c) c.Substring(19).Split(","c)(0)).ToList()
        ' Three shots at -1, three at 1, then -1 again: the groups take turns, and no shot has 0
        ' there.
        Assert.Equal({"-1", "-1", "-1", "1", "1", "1", "-1", "-1", "-1"}, fromX.Take(9))
        Assert.DoesNotContain("0", fromX)
        ' The last argument of the first shot must be 10.
        Assert.EndsWith(", 10)", NativeCalls("FIRE_SINGLE_BULLET").First())
    End Sub

    <Fact>
    Public Sub A_tap_of_E_fans_out_every_flare_they_come_back_and_E_waits_3_seconds()
        Spawn("f16", inAir:=True)
        Dim flares As List(Of GTA.Object) = World.Objects.Where(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_proc_brick").ToList()
        Assert.Equal(5, flares.Count)
        ' One tap frees all five flares, each with its own velocity (five distinct texts).
        Key(Keys.E)
        Assert.All(flares, Sub(f) Assert.Null(f.AttachedTo))
        Assert.Equal(5, flares.Select(Function(f) f.Velocity.ToString()).Distinct().Count())
        Ticks(100)
        Dim v As Vector3 = flares(0).Velocity
        ' 100 ticks after the tap, E must do nothing: the first flare keeps its velocity.
        Key(Keys.E)
        Assert.Equal(v, flares(0).Velocity)
        ' After 400 more ticks, all five are back on the jet and E frees them again.
        Ticks(400)
        Assert.All(flares, Sub(f) Assert.Same(MyJet, f.AttachedTo))
        Key(Keys.E)
        Assert.Null(flares(0).AttachedTo)
    End Sub

    <Fact>
    Public Sub Holding_E_releases_the_flares_one_at_a_time()
        Spawn("f16", inAir:=True)
        Dim flares As List(Of GTA.Object) = World.Objects.Where(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_proc_brick").ToList()
        Host.KeyDown(script, Keys.E)
        ' With E held, one flare is out after 11 ticks and three after 17, and letting go of the
        ' key frees no more.
        Ticks(11)
        Assert.Equal(1, flares.Where(Function(f) f.AttachedTo Is Nothing).Count())
        Ticks(6)
        Assert.Equal(3, flares.Where(Function(f) f.AttachedTo Is Nothing).Count())
        Host.KeyUp(script, Keys.E)
        Assert.Equal(3, flares.Where(Function(f) f.AttachedTo Is Nothing).Count())
    End Sub

    <Fact>
    Public Sub X_steps_the_camera_modes_and_the_rocket_camera_follows_a_rocket()
        Spawn("f16", inAir:=True)
        Key(Keys.X)
        Ticks(1)
        ' The first X press puts the camera at the jet's position plus (0, 2, -1).
        Assert.True(Game.CurrentCamera.Position.DistanceTo(MyJet.Position + New Vector3(0, 2, -1)) < 0.01)
        ' Presses 2 to 4 bring a mode within 2 of the jet; presses 5 and 6 bring the view 5 behind
        ' along Direction and 2 up.
        For i As Integer = 2 To 4
            Key(Keys.X)
        Next
        Ticks(1)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(MyJet.Position) < 2)
        Key(Keys.X)
        Key(Keys.X)
        Ticks(1)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(MyJet.Position - MyJet.Direction * 5 + Vector3.WorldUp * 2) < 0.01)
        Key(Keys.Space)
        ' With game key 87 held, the camera sits exactly on the rocket in flight, and on release
        ' it goes back to the view behind the jet.
        Host.SetGameKey(CType(87, GameKey), True)
        Ticks(5)
        Dim rocket As GTA.Object = World.Objects.First(Function(o) o.Model.Name = "cj_rpg_rocket" AndAlso o.AttachedTo Is Nothing)
        Assert.Equal(rocket.Position, Game.CurrentCamera.Position)
        Host.SetGameKey(CType(87, GameKey), False)
        Ticks(1)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(MyJet.Position - MyJet.Direction * 5 + Vector3.WorldUp * 2) < 0.01)
    End Sub

    <Fact>
    Public Sub Minus_steps_the_livery_of_a_jet_with_skins()
        Spawn("f16")
        Key(Keys.Subtract)
        ' The first press sets livery 1 and prints "Skin: 2"; two more wrap back to 0, so the f16
        ' cycles through three liveries. The su27 stays at 0.
        Assert.Equal(1, MyJet.Livery)
        Assert.True(Printed("Skin: 2"))
        Key(Keys.Subtract)
        Key(Keys.Subtract)
        Assert.Equal(0, MyJet.Livery)
        Spawn("su27")
        Key(Keys.Subtract)
        Assert.Equal(0, MyJet.Livery)
    End Sub

    <Fact>
    Public Sub Climbing_past_the_height_goes_to_space_and_coming_down_goes_back()
        Spawn("f16", inAir:=True)
        ' Z 4100 is past the climb height: within 101 ticks the jet must be within 200 of (400,
        ' 220, 20000), and at 19000 it must come back near (400, 220, 3000).
        MyJet.Position = New Vector3(0, 0, 4100)
        Ticks(101)
        Assert.True(MyJet.Position.DistanceTo(New Vector3(400, 220, 20000)) < 200)
        MyJet.Position = New Vector3(400, 220, 19000)
        Ticks(101)
        Assert.True(MyJet.Position.DistanceTo(New Vector3(400, 220, 3000)) < 200)
    End Sub

    <Fact>
    Public Sub The_HUD_shows_the_height_and_draws_a_launched_rocket_grey_until_it_is_back()
        Spawn("f16", inAir:=True)
        Ticks(2)
        Dim hud As List(Of String) = Draw()
        ' Right after the in-air spawn, the HUD text at 1625,330 must read 50.
        Assert.Contains("text 1625 330 ""50""", hud)
        Assert.Contains("sprite 1641 416 75x75 argb 255,255,255,255", hud)
        Assert.Contains(hud, Function(d) d.StartsWith("line 1660 155 1660 80"))
        Key(Keys.Space)
        ' Just after launch the rocket sprite is grey (argb 255,100,100,100); 330 ticks later,
        ' with the rocket back, it is white.
        Assert.Contains("sprite 1665 35 15x58 argb 255,100,100,100", Draw())
        Ticks(330)
        Assert.Contains("sprite 1665 35 15x58 argb 255,255,255,255", Draw())
    End Sub
End Class
