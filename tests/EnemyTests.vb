Public Class EnemyTests
    Inherits ScriptTest

    Private Function Enemies() As List(Of Vehicle)
        ' Script.Exists leaves out deleted vehicles, so an enemy the script has removed no longer
        ' counts, and MyJet is excluded so that only other jets are returned.
        Return World.Vehicles.Where(Function(v) Script.Exists(v) AndAlso v IsNot MyJet AndAlso v.Metadata.isAnJet = True).ToList()
    End Function

    ''' <summary>Holds the player's jet still and puts the enemy at that offset from it, still too.</summary>
    Private Function Hold(enemy As Vehicle, offset As Vector3) As Vehicle
        ' Both jets must be frozen because World.Step moves every unfrozen vehicle by its
        ' velocity, so without this the offset would drift between ticks; a zero rotation is
        ' heading 0, which Helper.DirectionToRotation treats as north (+Y).
        MyJet.FreezePosition = True
        enemy.Position = MyJet.Position + offset
        enemy.Rotation = Vector3.Zero
        enemy.FreezePosition = True
        Return enemy
    End Function

    <Fact>
    Public Sub D2_makes_a_hunter_that_locks_on_and_fires_rockets_and_cannon_at_the_player()
        Spawn("f16", inAir:=True)
        Key(Keys.D2)
        ' Assert.Single also fails if D2 made no jet or more than one.
        Dim hunter As Vehicle = Assert.Single(Enemies())
        Assert.Equal("m_m_fbi", hunter.GetPedOnSeat(VehicleSeat.Driver).Model.Name)
        Assert.Equal(9, CInt(hunter.Blip.Color))
        Assert.Equal(2, World.Objects.Where(Function(o) o.AttachedTo Is hunter AndAlso o.Model.Name = "cj_rpg_rocket").Count())
        Assert.Equal(5, World.Objects.Where(Function(o) o.AttachedTo Is hunter AndAlso o.Model.Name = "cj_proc_brick").Count())
        ' 200 south of the player's jet, held there while 200 ticks run for the lock and the
        ' shots.
        Hold(hunter, New Vector3(0, -200, 0))
        Ticks(200)
        Assert.Contains(Draw(), Function(d) d.EndsWith("""locked"""))
        ' The native stub records each argument with ToString, so the hunter's own ToString text
        ' picks out the calls made on it.
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("START_PTFX_ON_VEH(muz_machine, " & hunter.ToString()))
        Assert.NotEmpty(NativeCalls("FIRE_SINGLE_BULLET"))
        Ticks(100)
        ' Damage from the hunter over the next 100 ticks must leave the player's jet between 700
        ' and 800 health.
        Assert.InRange(MyJet.Health, 700, 800)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub D3_makes_a_fugitive_that_escapes_past_2000_and_D2_on_foot_does_nothing()
        ' Pressed before Spawn, while the player is on foot, D2 must add no enemy.
        Key(Keys.D2)
        Assert.Empty(Enemies())
        Spawn("f16", inAir:=True)
        Key(Keys.D3)
        Dim fugitive As Vehicle = Assert.Single(Enemies())
        Assert.Equal(5, CInt(fugitive.Blip.Color))
        ' 2100 north is past the 2000 named in the test, so after 110 ticks the escape is printed
        ' and the blip is gone (Script.Exists is False for a deleted blip).
        Hold(fugitive, New Vector3(0, 2100, 0))
        Ticks(110)
        Assert.True(Printed("Fugitive has escaped..."))
        Assert.False(Script.Exists(fugitive.Blip))
    End Sub

    <Fact>
    Public Sub A_jet_kept_ahead_is_locked_and_locked_rockets_home_damage_and_destroy_it()
        Spawn("f16", inAir:=True)
        Key(Keys.D2)
        ' Kept 200 north of the player, where 150 ticks bring up the lock sprite and a
        ' DRAW_CHECKPOINT call.
        Dim hunter As Vehicle = Hold(Enemies().Single(), New Vector3(0, 200, 0))
        Ticks(150)
        Dim hud As List(Of String) = Draw()
        Assert.Contains("sprite 840 85 300x60 argb 255,255,255,255", hud)
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("DRAW_CHECKPOINT("))
        ' The first rocket must bring the hunter to 401–500 health, and the second must explode
        ' it.
        Key(Keys.Space)
        Ticks(60)
        Assert.InRange(hunter.Health, 401, 500)
        Key(Keys.Space)
        Ticks(60)
        Assert.True(hunter.Exploded)
        ' The blip of the exploded hunter must be gone within 420 more ticks.
        Ticks(420)
        Assert.False(Script.Exists(hunter.Blip))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Helicopters_are_collected_locked_dropped_when_destroyed_and_deadly_to_touch()
        Spawn("f16", inAir:=True)
        MyJet.FreezePosition = True
        ' Spawned 5000 north, the helicopter must get a blip and come within 700 of the frozen jet
        ' within 500 ticks.
        Dim heli As Vehicle = World.CreateVehicle("maverick", New Vector3(0, 5000, 0))
        Ticks(500)
        Assert.True(Script.Exists(heli.Blip))
        Assert.True(heli.Position.DistanceTo(MyJet.Position) < 700)
        heli.Position = MyJet.Position + New Vector3(0, 300, 0)
        heli.FreezePosition = True
        Ticks(150)
        Assert.Contains("sprite 840 85 300x60 argb 255,255,255,255", Draw())
        ' Health 0 counts as destroyed, and 51 ticks later its blip must be gone.
        heli.Health = 0
        Ticks(51)
        Assert.False(Script.Exists(heli.Blip))
        Dim other As Vehicle = World.CreateVehicle("polmav", New Vector3(0, 5000, 0))
        Ticks(100)
        ' A second helicopter moved onto the jet must destroy it (or leave MyJet as Nothing) and
        ' kill the player within two ticks.
        other.Position = MyJet.Position
        Ticks(2)
        Assert.True(MyJet Is Nothing OrElse MyJet.Exploded)
        Assert.False(Me_.isAlive)
    End Sub
End Class
