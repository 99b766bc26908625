Imports System.IO

Public Class SpawnTests
    Inherits ScriptTest

    <Fact>
    Public Sub Spawn_menu_lists_the_jets_and_Enter_seats_the_player_in_the_selected_one()
        Key(Keys.D0)
        Dim menu As List(Of String) = Draw()
        Assert.Contains("text 20 50 ""F-16 Falcon""", menu)
        Assert.Contains("text 20 70 ""Su-27 Flanker""", menu)
        Assert.Contains("line 20 70 500 70 argb 255,255,0,0", menu)
        Key(Keys.Right)
        Key(Keys.Enter)
        ' Right selects the Su-27, and the two ticks after Enter let the spawn finish and the menu
        ' close.
        Ticks(2)
        Assert.Equal("su27", MyJet.Model.Name)
        Assert.Equal("m_m_pilot", Me_.Model.Name)
        Assert.DoesNotContain(Draw(), Function(d) d.Contains("Jet spawn menu:"))
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Spawn_menu_wraps_from_the_first_entry_to_the_last()
        Key(Keys.D0)
        ' With two entries, Left from the first wraps to the last, underlined at 90, and Right
        ' wraps back.
        Key(Keys.Left)
        Assert.Contains("line 20 90 500 90 argb 255,255,0,0", Draw())
        Key(Keys.Right)
        Assert.Contains("line 20 70 500 70 argb 255,255,0,0", Draw())
    End Sub

    <Fact>
    Public Sub With_no_jet_files_the_menu_says_so_and_stays_closed()
        ' The jet list is read at load, so the files are deleted before Start runs the script
        ' again.
        For Each f As String In Directory.GetFiles(Path.Combine("Scripts", "JetFiles", "Jets"), "*.ini")
            File.Delete(f)
        Next
        Start()
        Key(Keys.D0)
        Assert.True(Printed("There is no jets installed..."))
        Assert.Empty(Draw())
        ' Enter with the menu closed spawns nothing.
        Key(Keys.Enter)
        Assert.Null(MyJet)
    End Sub

    <Fact>
    Public Sub Console_spawn_makes_the_named_jet_and_ignores_an_unknown_name()
        ' An unknown name leaves the player on foot, and the final check shows no error was
        ' printed.
        Cmd("anyjet nojet")
        Assert.Null(MyJet)
        Cmd("anyjet f16")
        Ticks(2)
        Assert.Equal("f16", MyJet.Model.Name)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub A_jet_files_slots_land_on_the_jet_and_its_HUD()
        Spawn("f16")
        ' Rockets are told apart from other attachments by their model name.
        Dim rockets As List(Of GTA.Object) = World.Objects.Where(Function(o) o.AttachedTo Is MyJet AndAlso o.Model.Name = "cj_rpg_rocket").ToList()
        Assert.Equal(4, rockets.Count)
        Assert.Equal(New Vector3(2, 0, -0.5F), rockets(1).AttachOffset)
        Dim hud As List(Of String) = Draw()
        ' The HUD draws 15x58 sprites at x 1665 and 1645, none at 1625, and a wider one at 1575. A
        ' console spawn keeps livery 0, unlike a point's parked jet.
        Assert.Contains("sprite 1665 35 15x58 argb 255,255,255,255", hud)
        Assert.Contains("sprite 1645 35 15x58 argb 255,255,255,255", hud)
        Assert.DoesNotContain(hud, Function(d) d.StartsWith("sprite 1625 35"))
        Assert.Contains("sprite 1575 35 30x58 argb 255,255,255,255", hud)
        Assert.Equal(0, MyJet.Livery)
    End Sub
End Class
