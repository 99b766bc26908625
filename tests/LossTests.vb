''' <summary>
''' Damages a spawned jet by setting its Health directly, one tick per step, and reads the particle
''' natives logged against that jet. Steam has started after the steps from 850 down to 450, and
''' fire only after 300 and 150. At zero the jet explodes, the player dies, time runs at 0.2 and the
''' camera stays within 40 of the wreck; 310 ticks later the player is back, visible, with the
''' ordinary model and normal time. The second test loses the jet at once two ways: below zero
''' height, or in one fall to 700, which the stepped test passed through safely.
''' </summary>
Public Class LossTests
    Inherits ScriptTest

    <Fact>
    Public Sub A_damaged_jet_smokes_then_burns_then_explodes_and_the_player_comes_back_as_before()
        Spawn("f16", inAir:=True)
        Key(Keys.D2)
        Dim jet As Vehicle = MyJet
        For Each h As Single In {850, 700, 550, 450}
            jet.Health = h
            Ticks(1)
        Next
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("START_PTFX_ON_VEH(ambient_steam_vent_oblong, " & jet.ToString()))
        Assert.DoesNotContain(Host.Natives, Function(n) n.StartsWith("START_PTFX_ON_VEH(ambient_fire_generic, " & jet.ToString()))
        For Each h As Single In {300, 150}
            jet.Health = h
            Ticks(1)
        Next
        Assert.Contains(Host.Natives, Function(n) n.StartsWith("START_PTFX_ON_VEH(ambient_fire_generic, " & jet.ToString()))
        jet.Health = 0
        Ticks(2)
        Assert.True(jet.Exploded)
        Assert.False(Me_.isAlive)
        Assert.Equal(0.2F, Game.TimeScale)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(jet.Position) < 40)
        Ticks(310)
        Assert.True(Me_.isAlive)
        Assert.Equal("player", Me_.Model.Name)
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.True(Me_.Visible)
        Assert.DoesNotContain(World.Blips, Function(b) Script.Exists(b) AndAlso CInt(b.Color) = 9)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Water_at_speed_or_a_big_hit_at_once_destroys_the_jet()
        Spawn("f16", inAir:=True)
        Dim jet As Vehicle = MyJet
        jet.Position = New Vector3(0, 0, -1)
        Ticks(2)
        Assert.True(jet.Exploded)
        Start()
        Spawn("f16", inAir:=True)
        jet = MyJet
        jet.Health = 700
        Ticks(2)
        Assert.True(jet.Exploded)
    End Sub
End Class
