Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports GTA
Imports Xunit

Public Class StartTests
    <Fact> Public Sub StartReadsSettingsRestoresAmmoJoinsModsMenuAndTicks()
        StartEdited(
            Sub(d)
                EditSettings(d, "hkHackItem=Q")
                File.WriteAllLines(Path.Combine(d, "settings.ini"), File.ReadAllLines(Path.Combine(d, "settings.ini")).Where(Function(l) Not l.StartsWith("camFOV=")))
                File.WriteAllLines(Path.Combine(d, "ammo.ini"), {"[" & CInt(Weapon.Shotgun_Basic) & "]", "ammo=24", "ammoClip=0"})
                Using b As New Bitmap(8, 8), g = Drawing.Graphics.FromImage(b)
                    g.Clear(Color.Red)
                    b.Save(Path.Combine(d, "weapon icons", "SHOTGUNSMALL.png"), Imaging.ImageFormat.Png)
                End Using
            End Sub, "player 0 0 0 0", "weapon Shotgun_Basic 0", "object bm_securitycam_01a 0 6 2 180")
        Assert.Equal(24, Host.LocalPlayer.Character.Weapons(Weapon.Shotgun_Basic).Ammo) ' ammo.ini restored
        Assert.Equal("45", Setting("camFOV")) ' a missing key is written back
        Exec("run 1000")
        Assert.NotEmpty(Printed("text: Q")) ' ticking: the target is labelled with the hack key from settings.ini
        Assert.NotEmpty(Printed("text: 0 | 24")) ' the weapon HUD shows the slot's gun and its ammo
        Dim px = Host.Frame.GetPixel(1110, 615) ' ... with the slot's icon art
        Assert.True(px.R > 200 AndAlso px.G < 50, px.ToString())
        Assert.NotEmpty(Printed("mods menu: added Watch Dogs mod"))
        Assert.Empty(Printed("Failed to add mods menu item"))
        NoErrors()
    End Sub
End Class
