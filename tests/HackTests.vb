Imports System.Drawing
Imports System.Linq
Imports GTA
Imports Xunit

' The player stands at the origin facing north (+Y): the game camera is at (0, -4, 1.5) looking
' along +Y, so items straight ahead sit on the crosshair. The hack key is E, the switch key Z.
Public Class HackTests

    ' Finds the items (icons hide for 1 s after the start and after any hack), then holds the hack
    ' key until done shows the hack happened, so a hack that keeps its target is not repeated.
    Private Shared Sub Hack(done As Func(Of Boolean), ParamArray first() As String)
        Exec("run 1300")
        Exec(first)
        HoldUntil("E", done)
        Exec("run 100")
    End Sub

    Private Shared Function H(i As Integer) As Integer
        Return Host.Entities(i).Health
    End Function

    ' Whether the last frame has anything drawn where the game camera shows world point p.
    Private Shared Function Lit(x As Single, y As Single, z As Single) As Boolean
        Dim f = 360 / Math.Tan(Math.PI / 8)
        Dim c = Host.Frame.GetPixel(CInt(640 + x / (y + 4) * f), CInt(360 - (z - 1.5) / (y + 4) * f))
        Return c.ToArgb() <> Color.DimGray.ToArgb()
    End Function

    <Fact> Public Sub TargetsGetIconsAndTheOneNearestTheCrosshairShowsTheHackKey()
        Start("player 0 0 0 0", "object bm_securitycam_01a 0 6 2 180", "object cj_ny_phone_1 5 8.7 0 180", "vehicle polmav -8 10 0")
        Exec("run 1300")
        Assert.True(Lit(0, 6.25, 2.2), "camera icon")
        Assert.True(Lit(5, 8.7, 0.9), "phone booth icon")
        Assert.True(Lit(-8, 10, 1), "helicopter icon")
        Assert.False(Lit(-3, 30, 9))
        ' The camera is on the crosshair: its key is drawn, not the booth's option key.
        Assert.NotEmpty(Printed("text: E"))
        Assert.Empty(Printed("text: +Z"))
        ' Turning toward the booth makes it the target.
        Exec("player 0 0 0 -30", "run 500")
        Assert.NotEmpty(Printed("text: +Z"))
        NoErrors()
    End Sub

    <Fact> Public Sub CameraHackViewsThroughTheCameraTurnsWithinLimitsAndCancels()
        Start("player 0 0 0 0", "object bm_securitycam_01a 0 6 2 180")
        Hack(Function() Game.CurrentCamera IsNot Host.GameCamera)
        Dim cam = Game.CurrentCamera
        Assert.NotSame(Host.GameCamera, cam)
        Assert.InRange(cam.Position.DistanceTo(New Vector3(0, 6, 2)), 0, 0.3)
        Assert.False(Host.Entities(1).Visible)
        Assert.NotEmpty(Printed("Press X to cancel."))
        ' The mouse turns it from its start (pitch -20), yaw at most 80 and pitch at most 75 away.
        Exec("mouse 2000 -2000", "run 50")
        Assert.InRange(cam.Direction.DistanceTo(Helper.RotationToDirection(New Vector3(55, 0, -80))), 0, 0.01)
        Exec("mouse -9000 9000", "run 50")
        Assert.InRange(cam.Direction.DistanceTo(Helper.RotationToDirection(New Vector3(-62, 0, 80))), 0, 0.01)
        Exec("key X", "run 50")
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        Assert.True(Host.Entities(1).Visible)
        NoErrors()
    End Sub

    <Fact> Public Sub BurstHackHurtsPedsNearLightsShockingBoothsAndHeldPhones()
        ' A wall light bursts and hurts the ped under it (25 to 45), not one further away.
        Start("player 0 0 0 0", "object bm_wall_light_01 0 6 2 180", "ped a 1 6 0", "ped b 0 12 0")
        Hack(Function() H(2) < 200)
        Assert.NotEmpty(Calls("SET_OBJECT_LIGHTS object 1 0"))
        Assert.InRange(200 - H(2), 25, 45)
        Assert.Equal(200, H(3))
        NoErrors()
        ' The switch key turns a phone booth's explosion into an electric shock (80 to 120, 2.5 m).
        Start("player 0 0 0 0", "object cj_ny_phone_1 0 6 0 180", "ped a 1 6 0", "ped b 3 6 0")
        Hack(Function() H(2) < 200, "key Z")
        Assert.InRange(200 - H(2), 80, 120)
        Assert.Equal(200, H(3))
        Assert.Empty(Printed("explosion"))
        NoErrors()
        ' A phone held by a ped hurts its holder (80 to 120), who runs off.
        Start("player 0 0 0 0", "ped a 0 5 0", "object amb_mobile_1 0 5 0", "ped b 2 5 0")
        Host.Entities(2).AttachedTo = Host.Entities(1)
        Hack(Function() H(1) < 200)
        Assert.InRange(200 - H(1), 80, 120)
        Assert.StartsWith("RunTo", DirectCast(Host.Entities(1), Ped).Task.Current)
        Assert.Equal(200, H(3))
        NoErrors()
    End Sub

    <Fact> Public Sub ExplodeHackBlowsUpBoothAndTicketMachineAndHurtsPedsNearThem()
        Start("player 0 0 0 0", "object cj_ny_phone_1 0 6 0 180", "object bm_ticketpoint 1 6 0 180", "ped a 1 7 0", "ped b 0 14 0")
        Hack(Function() H(3) < 200)
        Assert.NotEmpty(Printed("explosion at 0 6 0.7"))
        Assert.NotEmpty(Printed("explosion at 1 6 0.7"))
        Assert.InRange(200 - H(3), 25, 45)
        Assert.Equal(200, H(4))
        NoErrors()
    End Sub

    <Fact> Public Sub SodaMachineGivesThreeToEightCans()
        Start("player 0 0 0 0", "object bm_vend_soda1 0 6 0 180")
        ' Its icon hides once it is hacked.
        Hack(Function() Not Lit(0, 6, 1.5))
        Exec("run 5500")
        Dim cans = Host.Entities.Where(Function(e) e.Model.Name.StartsWith("cj_j_can")).ToList()
        Assert.InRange(cans.Count, 3, 8)
        For Each c In cans
            Assert.True(c.Visible AndAlso c.AttachedTo Is Nothing AndAlso c.Velocity.Length() > 0)
            Assert.InRange(c.Position.DistanceTo(New Vector3(0, 6, 0)), 0, 1)
        Next
        NoErrors()
    End Sub

    <Fact> Public Sub HelicopterHackRuinsEngineTankAndBody()
        Start("player 0 0 0 0", "vehicle polmav 0 12 0 0 driver")
        Hack(Function() H(1) = -1)
        Dim heli = DirectCast(Host.Entities(1), Vehicle)
        Assert.Equal(-1, heli.Health)
        Assert.Equal(-1.0F, heli.EngineHealth)
        Assert.Equal(-1.0F, heli.PetrolTankHealth)
        Assert.StartsWith("Wait", DirectCast(Host.Entities(2), Ped).Task.Current)
        NoErrors()
    End Sub

    <Fact> Public Sub BatteryIsSpentRechargesStaysFullWhenInfiniteAndHudShowsAmmo()
        Start("player 0 0 0 0", "weapon Handgun_Glock 50", "vehicle polmav 0 12 0", "vehicle maverick 10 14 0", "vehicle tourmav -10 14 0")
        Dim ruined = Function() Enumerable.Range(1, 3).Count(Function(i) H(i) = -1)
        Dim batteryRed = Function() Host.Frame.GetPixel(1240, 670).ToArgb() = Color.Red.ToArgb()
        ' A helicopter costs 2 of the 3 charges; the next one is refused with 1 left (waits let the
        ' 2 s scan drop the ruined one, which nothing else keeps from being the target).
        Hack(Function() ruined() = 1)
        Assert.Equal(1, ruined())
        Exec("run 2300", "hold E 600")
        Assert.Equal(1, ruined())
        Assert.False(batteryRed())
        ' 0.15 a second brings it back to 2, spent again: the HUD shows it empty (red).
        Exec("run 4500")
        Hack(Function() ruined() = 2)
        Assert.Equal(2, ruined())
        Assert.True(batteryRed())
        ' Infinite battery (menu item 9) fills it within a second.
        Exec("console wd")
        Exec(Enumerable.Repeat("key Down", 8).ToArray())
        Exec("key Enter", "key Back", "run 1000")
        Hack(Function() ruined() = 3)
        Assert.Equal(3, ruined())
        Assert.False(batteryRed())
        Assert.NotEmpty(Printed("text: 0 | 50"))
        NoErrors()
    End Sub

    <Fact> Public Sub DiscoverySkipsFarUnseenDamagedLooseAndUnlistedObjects()
        Start("player 0 0 0 0",
              "object bm_securitycam_01a 0 26 2 180",
              "object bm_securitycam_01a 12 4 2 180",
              "object cj_ny_phone_1 -2 6 0 180", "hurt 3 0 500",
              "object amb_mobile_1 1 3 0",
              "object bm_bench 0 8 0")
        Exec("run 1300", "hold E 600")
        Assert.Empty(Printed("text: E"))
        Assert.Empty(Printed("explosion"))
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        ' Walking up brings the far camera within 28 of the game camera.
        Exec("player 0 8 0 0", "run 2200")
        Assert.NotEmpty(Printed("text: E"))
        NoErrors()
    End Sub

    <Fact> Public Sub HackedItemWaitsBeforeItCanBeHackedAgain()
        Start("player 0 0 0 0", "object bm_wall_light_01 0 6 2 180", "object cj_ny_phone_1 4 8 0 180")
        Hack(Function() Calls("SET_OBJECT_LIGHTS").Any())
        Assert.Single(Calls("SET_OBJECT_LIGHTS"))
        ' The light waits 10 s, so the booth is the target now.
        Hack(Function() Printed("explosion at 4").Any())
        Assert.Single(Calls("SET_OBJECT_LIGHTS"))
        Assert.NotEmpty(Printed("explosion at 4 8 0.7"))
        NoErrors()
    End Sub
End Class
