Imports System.IO
Imports System.Linq
Imports GTA
Imports Xunit

''' <summary>
''' These tests cover the takedown, the scarf, the follow camera, riding on train roofs and idle
''' animations, each driven through scenario lines and the harness.
''' </summary>
Public Class PlayerTests
    ''' <summary>
    ''' The mod's own animation set, which holds idle_idle, idle_idle_in, rem_scarf and armed_walk.
    ''' </summary>
    Private Shared ReadOnly main As New AnimationSet("watchdogs")

    ' Like Start, with some settings.ini lines replaced before the constructor reads them.
    Private Function StartWith(settings As String(), ParamArray world() As String) As Script
        ' EditSettings only rewrites lines whose key already exists in settings.ini, so each entry
        ' must be "key=value" for a key the default file has; unknown keys are not added.
        Return StartEdited(Sub(d) EditSettings(d, settings), world)
    End Function

    Private Function Plays(n As Integer, aSet As AnimationSet, anim As String) As Boolean
        ' DirectCast throws unless entity n is a ped.
        Return DirectCast(Ent(n), Ped).Animation.isPlaying(aSet, anim)
    End Function

    Private Function Scarf() As HandleObject
        ' First throws if the mod has not yet created the bandana, so callers let time run before
        ' using it.
        Return Host.Entities.First(Function(e) e.Model.Name = "cj_bandana")
    End Function


    <Fact> Public Sub TakedownKnocksDownThePedBesideThePlayer()
        ' With heading 0 the player faces +Y, so the ped at (0, 1) stands one unit in front.
        Start("player 0 0 0 0", "ped m_y_gang 0 1 0 0")
        Exec("run 300", "hold G 600")
        Assert.True(Ent(1).Health <= 50)
        Assert.NotEmpty(Calls("DAMAGE_CHAR ped 1"))
        Assert.True(Plays(1, New AnimationSet("dam_ko"), "back_upper"))
        Assert.NotEmpty(Calls("TASK_SMART_FLEE_CHAR ped 1 ped 0"))
        Dim hammer = Host.Entities.First(Function(e) e.Model.Name = "amb_clawhammer")
        Assert.False(hammer.Visible)
        Assert.Null(hammer.AttachedTo)
        NoErrors()
    End Sub

    <Fact> Public Sub TakedownNeedsTheKeyHeldAndAPedBesideOnFoot()
        ' The first hold has only a ped 3 units away on foot and a driver in a car 1.5 units to
        ' the side, and nothing is damaged.
        Start("player 0 0 0 0", "ped m_y_gang 0 3 0 0", "vehicle admiral 1.5 0 0 0 driver")
        Exec("run 300", "hold G 500")
        Assert.Empty(Calls("DAMAGE_CHAR"))
        ' A single tap of G, rather than a hold, leaves even a ped one unit ahead unhurt; Last is
        ' that newly added ped.
        Exec("ped m_y_gang 0 1 0 0", "run 300", "key G", "run 300")
        Assert.Empty(Calls("DAMAGE_CHAR"))
        Assert.Equal(200, Host.Entities.Last().Health)
        NoErrors()
    End Sub

    <Fact> Public Sub TakedownOfAnArmedPedFacingThePlayerHitsLowAndScaresNobody()
        ' Heading 180 turns the armed ped toward the player.
        Start("player 0 0 0 0", "ped m_y_gang 0 1 0 180 armed")
        Exec("run 300", "hold G 600")
        Assert.True(Ent(1).Health < 200)
        Assert.True(Plays(1, New AnimationSet("dam_ko"), "back_lower"))
        Assert.Empty(Calls("TASK_SMART_FLEE_CHAR"))
        NoErrors()
    End Sub

    <Fact> Public Sub ScarfGoesOnAfter3sArmedAndOffAfter3sUnarmed()
        Start("player 0 0 0 0", "weapon Handgun_Glock 100")
        ' After 2.5 s with a gun the scarf exists but is still loose; by 4 s it is shown and
        ' attached to the player.
        Exec("run 2500")
        Assert.Null(Scarf().AttachedTo)
        Exec("run 1500")
        Assert.True(Scarf().Visible)
        Assert.Same(Ent(0), Scarf().AttachedTo)
        ' Once unarmed, the removal has not started after 2.5 s, and the scarf is hidden by 4 s.
        Exec("weapon Unarmed 0", "run 2500")
        Assert.False(Plays(0, main, "rem_scarf"))
        Exec("run 1500")
        Assert.False(Scarf().Visible)
        NoErrors()
    End Sub

    <Fact> Public Sub ScarfMenuModesForceItOnAndOff()
        Start("player 0 0 0 0")
        ' One Down reaches item 1, Scarf; Enter sets scarfMode to 1, which wears the scarf even
        ' without a gun.
        Exec("console wd", "key Down", "key Return", "run 1500")
        Assert.True(Scarf().Visible)
        Assert.Equal("1", Setting("scarfMode"))
        ' The menu is still open on Scarf, so Return moves scarfMode to 2, which keeps the scarf
        ' off even while armed for the further 2.5 s.
        Exec("weapon Handgun_Glock 100", "key Return", "run 1500")
        Assert.False(Scarf().Visible)
        Assert.Equal("2", Setting("scarfMode"))
        Exec("run 2500")
        Assert.False(Scarf().Visible)
        NoErrors()
    End Sub

    <Fact> Public Sub PlayerCameraFollowsWithFovAndOffsetsFromSettings()
        StartWith({"bPlayerCamActive=1", "camFOV=60", "camRightSideOffset=10", "camAddHeight=0.5", "camDistMultiplier=2"},
                  "player 0 0 0 0")
        Exec("run 300")
        Dim cam = Game.CurrentCamera
        Assert.NotSame(Host.GameCamera, cam)
        Assert.Equal(60.0F, cam.FOV)
        Assert.NotEmpty(Calls("ATTACH_CAM_TO_PED camera ped 0"))
        Dim offset = cam.Position - Ent(0).Position
        Assert.Equal(0.5, offset.Z, 2)
        ' 2.2 units (the game camera's distance capped) * 0.98 * camDistMultiplier, behind the
        ' player, turned by camRightSideOffset + 2.5 degrees.
        Assert.Equal(2.2 * 0.98 * 2, New Vector3(offset.X, offset.Y, 0).Length(), 2)
        ' The negated offset points from the camera to the player, so its heading is the turn: 10
        ' + 2.5 = 12.5 degrees, and the distance is 2.2 * 0.98 * 2 = 4.312.
        Assert.Equal(12.5, Helper.DirectionToHeading(-offset), 1)
        NoErrors()
    End Sub

    <Fact> Public Sub PlayerCameraIsOffByDefaultForSnipersAimingAndWhenTheMenuTurnsItOff()
        Start("player 0 0 0 0")
        Exec("run 300")
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        ' Six Ups wrap from item 0 to Close (21) and climb back to item 16, turning on the
        ' over-the-shoulder camera.
        Exec("console wd", "key Up", "key Up", "key Up", "key Up", "key Up", "key Up", "key Return", "run 300")
        Assert.Equal("1", Setting("bPlayerCamActive"))
        Assert.NotSame(Host.GameCamera, Game.CurrentCamera)
        ' Aiming a sniper rifle hands the view back to the game camera, and going unarmed brings
        ' the mod's camera back.
        Exec("weapon SniperRifle_M40A1 10", "hold Aim 300")
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        Exec("weapon Unarmed 0", "run 300")
        Assert.NotSame(Host.GameCamera, Game.CurrentCamera)
        ' The cursor is still on item 16, so Return turns the camera off again.
        Exec("key Return", "run 300")
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        Assert.Equal("0", Setting("bPlayerCamActive"))
        NoErrors()
    End Sub

    <Fact> Public Sub StandingOnATrainAttachesAndMovingForwardLetsGo()
        ' The player stands 3.2 units up, 0.3 ahead of the train's centre; the attach offset is
        ' read from that position.
        Start("player 0 10.3 3.2 0", "vehicle subway_hi 0 10 0 0")
        Exec("run 800")
        Assert.Same(Ent(1), Ent(0).AttachedTo)
        Assert.NotEmpty(Calls("ATTACH_PED_TO_CAR ped 0 vehicle 1 False 0 0.3 3.5")) ' ahead of the centre
        Assert.True(DirectCast(Ent(0), Ped).PreventRagdoll)
        Exec("hold MoveForward 500")
        Assert.Null(Ent(0).AttachedTo)
        Assert.NotEmpty(Calls("WARP_CHAR_FROM_CAR_TO_COORD ped 0"))
        NoErrors()
    End Sub

    <Fact> Public Sub TrainRoofNeedsATrainAtRoofHeight()
        ' The bus is under the player at the same height used for trains, and the subway is
        ' reached only at z 1.8, so neither case attaches.
        Start("player 0 2 3.2 0", "vehicle bus 0 0 0 0", "vehicle subway_hi 30 0 0 0")
        Exec("run 800")
        Assert.Null(Ent(0).AttachedTo)
        Exec("player 30 2 1.8", "run 800")
        Assert.Null(Ent(0).AttachedTo)
        Assert.Empty(Calls("ATTACH_PED_TO_CAR"))
        NoErrors()
    End Sub

    <Fact> Public Sub OnAFastTrainCrouchingCrawlsAndMovingForwardKeepsTheTrainsSpeed()
        Start("player 0 -0.3 3.2 0", "vehicle subway_hi 0 0 0 0")
        ' The train moves at 20 along +Y, the player's heading.
        Ent(1).Velocity = New Vector3(0, 20, 0)
        Exec("run 800", "hold Crouch 800")
        Assert.NotEmpty(Calls("ATTACH_PED_TO_CAR ped 0 vehicle 1 False 0 -0.3 3.7")) ' behind the centre
        Assert.True(Plays(0, New AnimationSet("move_crawl"), "crawl_idle"))
        Exec("hold MoveForward 500")
        Assert.Null(Ent(0).AttachedTo)
        ' The train's velocity plus its speed / 10 along the player's heading.
        Assert.Equal(22.0, Ent(0).Velocity.Length(), 1)
        NoErrors()
    End Sub

    <Fact> Public Sub IdleAndHiddenGunAnimationsPlayWhileStandingStill()
        Start("player 0 0 0 0")
        ' After 1.5 s standing still the idle animation plays and the ambient animations are
        ' blocked (flag 1).
        Exec("run 1500")
        Assert.True(Plays(0, main, "idle_idle"))
        Assert.NotEmpty(Calls("BLOCK_CHAR_AMBIENT_ANIMS ped 0 1"))
        ' With a gun drawn, the set's armed_walk replaces the idle within 2.8 s.
        Exec("weapon Handgun_Glock 100", "run 2800")
        Assert.False(Plays(0, main, "idle_idle"))
        Assert.True(Plays(0, main, "armed_walk"))
        NoErrors()
    End Sub

    <Fact> Public Sub IdleAnimationsStopOnMovingAndFollowTheMenuOption()
        Start("player 0 0 0 0")
        ' Sprinting stops the idle and clears the ambient-animation block (flag 0).
        Exec("run 1500", "hold Sprint 300")
        Assert.False(Plays(0, main, "idle_idle"))
        Assert.NotEmpty(Calls("BLOCK_CHAR_AMBIENT_ANIMS ped 0 0"))
        ' Six Downs reach item 6; picking it switches the idle animations off, so neither the idle
        ' loop nor its intro starts during 4.5 s of standing still.
        Exec("console wd", "key Down", "key Down", "key Down", "key Down", "key Down", "key Down", "key Return", "key Back", "run 4500")
        Assert.False(Plays(0, main, "idle_idle"))
        Assert.False(Plays(0, main, "idle_idle_in"))
        NoErrors()
    End Sub
End Class
