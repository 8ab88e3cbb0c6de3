Imports System.IO
Imports GTA
Imports Xunit

Public Class StartTests
    <Fact> Public Sub StartReadsSettingsRestoresAmmoJoinsModsMenuAndTicks()
        Dim s = Start("player 0 0 0")
        Assert.NotNull(s)
        Assert.Empty(Printed("error"))
        Assert.Empty(Printed("Failed to add mods menu item"))
        Exec("run 300")
        Assert.Empty(Printed("error"))
    End Sub
End Class
