Imports Microsoft.Xna.Framework.Input

Public Class PadTests
    Inherits ScriptTest

    ''' <summary>
    ''' Sets the pad state and then ticks; callers pass 0 to release every button.
    ''' </summary>
    Private Sub Pad(held As Buttons, Optional ticksHeld As Integer = 1)
        GamePad.SetState(held)
        Ticks(ticksHeld)
    End Sub

    <Fact>
    Public Sub Both_shoulders_open_the_menu_the_dpad_moves_and_A_spawns_in_the_air()
        Pad(0)
        ' Both shoulders held for 21 ticks open the menu. The red line at 70 marks its first
        ' entry.
        Pad(Buttons.LeftShoulder Or Buttons.RightShoulder, 21)
        Pad(0)
        Assert.Contains("line 20 70 500 70 argb 255,255,0,0", Draw())
        ' Holding the d-pad right for 11 ticks moves the selection to the second entry, under the
        ' line at 90.
        Pad(Buttons.DPadRight, 11)
        Assert.Contains("line 20 90 500 90 argb 255,255,0,0", Draw())
        Pad(Buttons.A)
        Assert.Equal("su27", MyJet.Model.Name)
        ' A spawns the selected jet 50 up, as the console spawn with Shift does.
        Assert.Equal(50.0F, MyJet.Position.Z, 0)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub In_a_jet_the_pad_fires_drops_shoots_flares_throttles_brakes_and_ejects()
        Spawn("f16", inAir:=True)
        Pad(0)
        Pad(Buttons.A)
        ' A fires a single rocket, seen as exactly one particle call on an object.
        Assert.Single(NativeCalls("START_PTFX_ON_OBJ"))
        Pad(Buttons.DPadDown)
        Assert.Contains(Host.Natives, Function(n) n.Contains(", bomb_release, "))
        Pad(Buttons.X, 3)
        Assert.NotEmpty(NativeCalls("FIRE_SINGLE_BULLET"))
        ' Flares are the brick objects attached to the jet, and holding Y for 12 ticks releases at
        ' least one.
        Dim flares As List(Of GTA.Object) = World.Objects.Where(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_proc_brick").ToList()
        Pad(Buttons.Y, 12)
        Assert.Contains(flares, Function(f) f.AttachedTo Is Nothing)
        Dim speed As Single = MyJet.Speed
        ' Twenty ticks on either trigger change the speed by more than 5, and B then leaves the
        ' jet.
        Pad(Buttons.RightTrigger, 20)
        Assert.True(MyJet.Speed > speed + 5)
        speed = MyJet.Speed
        Pad(Buttons.LeftTrigger, 20)
        Assert.True(MyJet.Speed < speed - 5)
        Pad(Buttons.B)
        Assert.Null(MyJet)
        AssertNoError()
    End Sub
End Class
