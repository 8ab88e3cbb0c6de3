Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports GTA
Imports Xunit

' Menu, console, internet, ammo, pad and the INI rules they rest on.
Public Class CoreTests
    ' Menu items from the top: 1 Scarf, 2 Internet, 16 Over the shoulder camera, 17 Camera FOV, 21 Close.

    <Fact> Public Sub MenuTogglesAnOptionChangesACameraNumberAndCloses()
        ' Start copies a fresh data folder with its default settings.ini, so the menu begins on
        ' its first entry and camFOV at its default 45.
        Start("player 0 0 0 0")
        Exec("console wd", "run 50")
        Assert.True(MenuOpen())
        ' The cursor opens on "Mod enabled" (item 0, as MenuWrapsAtBothEnds shows), so 16 Downs
        ' land on item 16, the over-the-shoulder camera, and Enter turns bPlayerCamActive from 0
        ' to 1.
        For i = 1 To 16 : Exec("key Down") : Next
        Exec("key Enter")
        Assert.Equal("1", Setting("bPlayerCamActive"))
        ' One more Down reaches item 17, Camera FOV; holding Right for 300 ms must raise it above
        ' the default 45.
        Exec("key Down", "hold Right 300")
        Dim fov = Num(Setting("camFOV"))
        Assert.True(fov > 45, "FOV " & fov)
        ' The Left hold is shorter than the Right one, so the check is only that the FOV fell
        ' below the raised value, not back to 45.
        Exec("hold Left 100")
        Assert.True(Num(Setting("camFOV")) < fov)
        ' Each "run 50" lets a frame draw, because MenuOpen reads the last drawn frame.
        Exec("key Back", "run 50")
        Assert.False(MenuOpen())
        Exec("menu show", "run 50")
        Assert.True(MenuOpen())
        Exec("menu close", "run 50")
        Assert.False(MenuOpen())
        NoErrors()
    End Sub

    <Fact> Public Sub MenuWrapsAtBothEnds()
        Start("player 0 0 0 0")
        ' Up from item 0 wraps to item 21, Close, whose Enter shuts the menu.
        Exec("console wd", "key Up", "key Enter", "run 50")
        Assert.False(MenuOpen()) ' Up from the first item reached Close
        ' The reopened menu keeps its cursor on Close, so one Down wraps to item 0, and Enter
        ' turns bModOn from its default 1 to 0.
        Exec("console wd", "key Down", "key Enter")
        Assert.Equal("0", Setting("bModOn")) ' Down from Close reached "Mod enabled"
        NoErrors()
    End Sub

    <Fact> Public Sub ConsolePrintsHelpAndGunzCreatesPickupsInFront()
        ' The player stands at (10, 20) with heading 0, facing +Y, so every pickup is expected 3
        ' units ahead at (10, 23, 0), within 0.01.
        Start("player 10 20 0 0")
        Exec("console ?", "console gunz")
        Assert.NotEmpty(Printed("console: wd - Show Watch Dogs menu"))
        Dim pickups = Host.Entities.Where(Function(e) e.Kind = "pickup").ToList()
        Assert.Equal(9, pickups.Count)
        Assert.All(pickups, Sub(p) Assert.True(p.Position.DistanceTo(New Vector3(10, 23, 0)) < 0.01, p.Position.ToString()))
        Assert.Contains(pickups, Function(p) p.Model.Name = "pickup_rifle_ak47")
        NoErrors()
    End Sub

    <Fact> Public Sub InternetItemStartsTheComputerScript()
        Start("player 0 0 0 0")
        ' Two Downs from item 0 reach item 2, Internet.
        Exec("console wd", "key Down", "key Down", "key Enter", "run 50")
        Assert.Contains("computermain", Host.ScriptsRunning)
        Assert.NotEmpty(Calls("MARK_SCRIPT_AS_NO_LONGER_NEEDED computermain"))
        Assert.False(MenuOpen())
        NoErrors()
    End Sub

    <Fact> Public Sub NewGunsAmmoIsSavedAndGivenBackAtTheNextStart()
        Start("player 0 0 0 0")
        ' The 400 ms run gives the mod time to write ammo.ini before the file is read.
        Exec("weapon Shotgun_Baretta 30", "run 400")
        Dim ammo = File.ReadAllLines(Path.Combine(ModDir(), "ammo.ini")).ToList()
        ' Each weapon has a section headed by its enum value in brackets, and its ammo line
        ' follows directly below that header.
        Dim at = ammo.IndexOf("[" & CInt(Weapon.Shotgun_Baretta) & "]")
        Assert.True(at >= 0)
        Assert.Equal("ammo=30", ammo(at + 1))
        ' Restart keeps the same data folder, so the next start reads the saved ammo.ini and gives
        ' the 30 rounds back.
        Restart("player 0 0 0 0")
        Assert.Equal(30, Host.LocalPlayer.Character.Weapons(Weapon.Shotgun_Baretta).Ammo)
        NoErrors()
    End Sub

    <Fact> Public Sub PadHacksCancelsAndPicksMenuItems()
        Start("player 0 0 0 0", "object bm_securitycam_01a 0 6 2 180")
        Dim cam = Host.Entities.Single(Function(e) e.Model.Name = "bm_securitycam_01a")
        ' The second of running lets the hack icons appear before the pad button is held.
        Exec("run 1000")
        HoldUntil("pad:14", Function() Not cam.Visible)
        Exec("run 100")
        Assert.False(cam.Visible) ' X hacked it: the view is through the camera
        Exec("hold pad:13 100", "run 50")
        Assert.True(cam.Visible) ' Back returned
        Exec("console wd", "hold pad:9 100", "hold pad:16 100")
        Assert.Equal("1", Setting("scarfMode")) ' DPad Down to Scarf, A picked it
        NoErrors()
    End Sub

    <Fact> Public Sub PadSwitchTurnsPhoneBoothExplosionIntoShock()
        Start("player 0 0 0 0", "object cj_ny_phone_1 0 6 0 180")
        ' DPad Down (pad:9) picks the booth's switch option, then X (pad:14) is held for a second.
        Exec("run 1000", "hold pad:9 100", "hold pad:14 1000")
        Assert.Contains("text: X", Host.Output) ' the target is labelled with the pad's buttons
        Assert.Contains("text: +DPad Down", Host.Output)
        Assert.NotEmpty(Calls("SET_OBJECT_LIGHTS"))
        Assert.Empty(Printed("explosion at"))
        NoErrors()
    End Sub

    <Fact> Public Sub MissingSettingsFileGivesDefaultsAndWritesThem()
        ' The file is deleted before the constructor runs, so every value read here is one the mod
        ' wrote back as a default.
        StartEdited(Sub(d) File.Delete(Path.Combine(d, "settings.ini")), "player 0 0 0 0")
        Assert.Equal("1", Setting("bModOn"))
        Assert.Equal("E", Setting("hkHackItem"))
        Assert.Equal("14", Setting("xhkHackItem"))
        Assert.Equal("45", Setting("camFOV"))
        Assert.Equal("cj_bandana", Setting("sScarfModel"))
        Exec("run 300")
        Assert.Contains(Host.Entities, Function(e) e.Model.Name = "cj_bandana")
        NoErrors()
    End Sub

    <Fact> Public Sub UnreadableSettingsFallBackToDefaultsAndStayAsWritten()
        ' EditSettings replaces the existing hkHackItem and camFOV lines with values the mod
        ' cannot use.
        StartEdited(Sub(d) EditSettings(d, "hkHackItem=NoSuchKey", "camFOV=wide"),
                    "player 0 0 0 0", "object bm_securitycam_01a 0 6 2 180")
        Exec("run 1000", "console wd", "run 50")
        Assert.NotEmpty(Printed("text: E")) ' the target is labelled with the default hack key
        Assert.NotEmpty(Printed("text: 45")) ' the menu shows the default FOV
        ' The mod uses defaults in memory and leaves the unreadable values in the file as they
        ' were written.
        Assert.Equal("NoSuchKey", Setting("hkHackItem"))
        Assert.Equal("wide", Setting("camFOV"))
        NoErrors()
    End Sub

    ' Helpers

    ' The menu's dark title bar over the grey frame.
    Private Shared Function MenuOpen() As Boolean
        ' A red channel below 60 counts as the dark bar; DimGray has a red value of 105, so the
        ' plain background reads as closed.
        Return Host.Frame.GetPixel(270, 80).R < 60
    End Function

    Private Shared Function Num(s As String) As Double
        ' Invariant culture makes decimal points parse the same way on any machine culture.
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function
End Class
