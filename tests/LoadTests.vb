Imports System.IO

''' <summary>
''' The key is rebound in the ini the first start wrote, and Start then reads it again. The last
''' assertion shows the load kept the edited value instead of writing the default back.
''' </summary>
Public Class LoadTests
    Inherits ScriptTest

    <Fact>
    Public Sub Loads_after_its_delay_and_writes_the_default_settings()
        ' The base constructor has already started the script and ticked 51 times, so the load
        ' message and the default ini exist before this body runs.
        Assert.True(Printed("Air Combat IV, load complete..."))
        Dim ini As String = File.ReadAllText(Path.Combine("Scripts", "AirCombat_IV.ini"))
        Assert.Contains("hkSpawnMenu=D0", ini)
        Assert.Contains("st_height_teleport=4000.0", ini)
        AssertNoError()
    End Sub

    <Fact>
    Public Sub Waits_500_ms_before_loading()
        Host.NewWorld()
        script = New AirCombat_IV()
        ' Forty-nine ticks on a fresh script are not enough. The fiftieth tick is the first after
        ' which the load message appears.
        Ticks(49)
        Assert.False(Printed("load complete"))
        Ticks(1)
        Assert.True(Printed("load complete"))
    End Sub

    <Fact>
    Public Sub A_changed_key_takes_effect_on_the_next_start()
        Dim ini As String = Path.Combine("Scripts", "AirCombat_IV.ini")
        File.WriteAllText(ini, File.ReadAllText(ini).Replace("hkSpawnMenu=D0", "hkSpawnMenu=M"))
        Start()
        Key(Keys.D0)
        Assert.Empty(Draw())
        Key(Keys.M)
        Assert.Contains(Draw(), Function(d) d.Contains("Jet spawn menu:"))
        Assert.Contains("hkSpawnMenu=M", File.ReadAllText(ini))
    End Sub
End Class
