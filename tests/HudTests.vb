Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports GTA
Imports Xunit

' Weapon wheel, blackout, witness and wanted level, damage, waypoint, police options, enemy markers.
Public Class HudTests
    Private Shared ReadOnly Gray As Color = Color.DimGray

    ' One frame with the mouse wheel turned a notch: the scripts' Interval passes first, so the mod ticks in it.
    Private Shared Sub Notch()
        Threading.Thread.Sleep(Host.Scripts.Max(Function(s) s.Interval))
        Host.Answers("GET_MOUSE_WHEEL") = 1.0
        Host.RunFrame()
        Host.Answers.Remove("GET_MOUSE_WHEEL")
    End Sub

    ' Holds the wheel key (read as held, not as an event), turns one notch, releases.
    Private Shared Sub WheelNextGun()
        Host.HeldKeys.Add(Keys.Tab)
        Exec("run 100")
        Notch()
        Host.HeldKeys.Remove(Keys.Tab)
        Exec("run 100")
    End Sub

    ' Opens the mod's menu, moves down, picks the item and closes the menu.
    Private Shared Sub MenuPick(downs As Integer)
        Exec("console wd")
        For i = 1 To downs
            Exec("key Down")
        Next
        Exec("key Return", "key Back")
    End Sub

    Private Shared Function Px(x As Integer, y As Integer) As Color
        Return Host.Frame.GetPixel(x, y)
    End Function

    Private Shared Function IsWhite(c As Color) As Boolean
        Return c.R > 240 AndAlso c.G > 240 AndAlso c.B > 240
    End Function

    ' Runs frames until the condition holds or ms pass; says whether it held.
    Private Shared Function RunUntil(cond As Func(Of Boolean), ms As Integer) As Boolean
        Dim until = Now.AddMilliseconds(ms)
        While Not cond() AndAlso Now < until
            Host.Run(100)
        End While
        Return cond()
    End Function

    <Fact> Public Sub BlackoutFromWheelOnlyAtNightPutsLightsOutAndHidesPlayer()
        Start("player 0 0 0 0", "object bm_nylamp1 0 40 0", "vehicle sultan 5 5 0 0")
        Exec("run 200")
        ' Fists are in hand, so the wheel opens on their slot; one notch on is the blackout.
        WheelNextGun()
        Assert.NotEmpty(Printed("text: You can't use the Blackout now"))
        Assert.Equal(Weather.ExtraSunny, Host.Weather)
        Assert.False(Ent(1).Deleted)

        Exec("time 23:00")
        WheelNextGun()
        Exec("run 1000")
        Assert.Equal(8, CInt(Host.Weather))
        Assert.Equal(TimeSpan.Zero, Host.DayTime)
        Assert.True(Ent(1).Deleted)
        Assert.NotEmpty(Calls("SET_CAR_LIGHT_MULTIPLIER vehicle 2 10"))
        Assert.True(Host.LocalPlayer.IgnoredByEveryone)
        Assert.True(Px(300, 300).R < Gray.R - 20)

        ' Leaving the hours ends it: weather and lights back, player seen again.
        Exec("time 12:00", "run 200")
        Assert.Equal(Weather.ExtraSunny, Host.Weather)
        Assert.NotEmpty(Calls("SET_CAR_LIGHT_MULTIPLIER vehicle 2 1"))
        Assert.False(Host.LocalPlayer.IgnoredByEveryone)
        NoErrors()
    End Sub

    <Fact> Public Sub WeaponWheelShowsGunsMovingSelectsAndReleaseEquips()
        Start("player 0 0 0 0", "weapon Handgun_Glock 50", "weapon SMG_MP5 60", "weapon SMG_Uzi 120")
        Exec("run 200")
        Host.HeldKeys.Add(Keys.Tab)
        Exec("run 100")
        Assert.NotEmpty(Printed("text: Micro Uzi"))
        Notch()
        Assert.NotEmpty(Printed("text: MP5"))
        ' Up is the pistols' slot.
        Exec("mouse 0 -80", "run 100")
        Assert.NotEmpty(Printed("text: Glock"))
        Assert.Equal(Weapon.SMG_Uzi, Host.LocalPlayer.Character.Weapons.Current.Type)
        Host.HeldKeys.Remove(Keys.Tab)
        Exec("run 100")
        Assert.Equal(Weapon.Handgun_Glock, Host.LocalPlayer.Character.Weapons.Current.Type)
        NoErrors()
    End Sub

    <Fact> Public Sub WitnessWhoSeesArmedPlayerCallsPoliceAndScanGivesWantedLevel()
        Start("player 0 0 0 0", "ped m_y_thief 0 12 0 180", "answer HAS_CHAR_SPOTTED_CHAR_IN_FRONT true")
        ' Unarmed at first: the mod drops its witness list (the lists outlive a script instance).
        Exec("run 300", "weapon Handgun_Glock 50")
        Dim witness = Ent(1)
        Assert.True(RunUntil(Function() Host.Blips.Any(Function(b) b.Name = "Witness"), 14000))
        Assert.True(witness.isRequiredForMission)
        Dim phone = Host.Entities.Last(Function(e) e.Model.Name = "amb_mobile_2")
        Exec("run 100")
        Assert.Same(witness, phone.AttachedTo)
        ' The call completes into a search area (the scan circle and the area).
        Assert.True(RunUntil(Function() Host.Blips.Where(Function(b) b.Scale = 15).Count() = 1, 11000))
        Assert.Equal(2, Host.Blips.Count)
        Assert.Equal(0, Host.WantedLevel)
        Assert.True(RunUntil(Function() Host.WantedLevel > 0, 10000))
        Assert.Equal(1, Host.WantedLevel)
        Assert.Empty(Host.Blips)
        NoErrors()
    End Sub

    <Fact> Public Sub HurtWitnessEndsCallAndLeavingSearchAreaGivesNoWantedLevel()
        Start("player 0 0 0 0", "ped m_y_thief 0 12 0 180", "ped m_y_thief 3 12 0 180", "answer HAS_CHAR_SPOTTED_CHAR_IN_FRONT true")
        Exec("run 300", "weapon Handgun_Glock 50")
        Assert.True(RunUntil(Function() Host.Blips.Any(), 14000))
        Dim first = Host.Blips(0).Entity
        Exec("hurt " & first.Number & " 0 250", "run 300")
        Assert.Empty(Host.Blips)
        ' Had the call gone on, its search area would come before the other ped's call.
        Assert.True(RunUntil(Function() Host.Blips.Any(), 14000))
        Assert.Equal("Witness", Host.Blips(0).Name)
        Assert.NotSame(first, Host.Blips(0).Entity)
        Assert.True(RunUntil(Function() Host.Blips.Count = 2, 11000))
        Exec("player 0 100 0", "run 1500")
        Assert.Empty(Host.Blips)
        Assert.Equal(0, Host.WantedLevel)
        NoErrors()
    End Sub

    <Fact> Public Sub DamageDrawsBloodAndIndicatorPointsAtAttacker()
        Start("player 0 0 0 0", "ped m_y_thief 6 10 0 180 armed")
        Exec("run 1200", "hurt 0 1 30", "run 100")
        Assert.True(IsWhite(Px(100, 100)))
        Assert.NotEmpty(Calls("CLEAR_CHAR_LAST_DAMAGE_ENTITY"))
        ' Without blood the indicator shows on the attacker's side (right) only; the stand-in's
        ' camera is 4 m behind the player, so the attacker is at about (1012, 450) on screen.
        MenuPick(14)
        Assert.Equal("0", Setting("playerDamageFXEnabled"))
        Exec("hurt 0 1 30", "run 100")
        Assert.False(IsWhite(Px(100, 100)))
        Assert.True(IsWhite(Px(806, 305)))
        Assert.False(IsWhite(Px(474, 305)))
        NoErrors()
    End Sub

    <Fact> Public Sub WaypointShowsMarkerAndDistance()
        Start("player 0 0 0 0", "waypoint 0 50 0")
        Exec("run 1200")
        Assert.NotEmpty(Printed("text: 50 m"))
        Assert.True(IsWhite(Px(640, 368)))
        NoErrors()
    End Sub

    <Fact> Public Sub PoliceOptionsAccuracyDrivingNoCopsOnFootWantedControlAndPlayerSpeech()
        Start("player 0 0 0 0", "ped m_y_cop 3 10 0 0 cop", "vehicle police 0 -60 0 0 cop", "vehicle sultan 0 0 0 0")
        Exec("run 1200")
        Assert.Matches("^SET_CHAR_ACCURACY ped 1 (8|9)\d$", Calls("SET_CHAR_ACCURACY").First())
        Assert.NotEmpty(Calls("STOP_CURRENT_PLAYING_AMBIENT_SPEECH ped 0"))
        ' The mod takes away a wanted level it did not give.
        Exec("wanted 2")
        Assert.True(RunUntil(Function() Host.WantedLevel = 0, 2500))
        MenuPick(11)
        Assert.Equal("0", Setting("bAvoidPlayerSpeech"))
        MenuPick(1)
        Assert.NotEmpty(Calls("SET_CREATE_RANDOM_COPS False"))
        Assert.Equal("1", Setting("bAvoidCopSpawnOnFoot"))
        MenuPick(1)
        Assert.Equal("0", Setting("bControlWantedLevel"))
        ' A cop driving while the player drives away gets pushed toward the player.
        Host.NativeLog.Clear()
        Exec("drive 4 10", "wanted 2", "run 2500")
        Assert.Equal(2, Host.WantedLevel)
        Assert.True(Ent(2).Velocity.Length() > 2)
        Assert.Empty(Calls("STOP_CURRENT_PLAYING_AMBIENT_SPEECH"))
        NoErrors()
    End Sub

    <Fact> Public Sub ArmedPedsOnScreenGetEnemyMarker()
        Start("player 0 0 0 0", "ped m_y_thief -4 12 0 180 armed", "ped m_y_thief 4 12 0 180")
        Exec("run 1200")
        ' The peds' heads are at about (423, 425) and (857, 425) on screen.
        Assert.True(IsWhite(Px(423, 425)))
        Assert.False(IsWhite(Px(857, 425)))
        NoErrors()
    End Sub

    <Fact> Public Sub CopSeeingArmedPlayerGivesWantedLevelAndBannerHides()
        Start("player 0 0 0 0", "ped m_y_cop 0 10 0 180 cop", "answer HAS_CHAR_SPOTTED_CHAR_IN_FRONT true")
        Exec("run 300", "weapon Handgun_Glock 50")
        Assert.True(RunUntil(Function() Host.WantedLevel = 1, 2500))
        Exec("run 100")
        ' The banner is below the screen centre.
        Assert.True(IsWhite(Px(520, 440)))
        Exec("run 4300")
        Assert.False(IsWhite(Px(520, 440)))
        Assert.Equal(1, Host.WantedLevel)
        NoErrors()
    End Sub
End Class
