' Defines the contents and screen layout of eight weapon slots. Each slot is a TSlot with an
' offset scaled to the resolution, some arrow tweaks, and a list of TWeapon entries whose extras
' depend on the running episode. The file also registers the mod with a separate mods-menu script:
' it sends an "add" script command to that script's GUID and polls for up to a second until the
' "added" reply, handled by modMenuAdded, sets bAddedToModsList. mainMenuShow and mainMenuClose
' are further command handlers that open the menu through showMenu or hide mMenu.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Math

Partial Public Class WatchDogsMod
    Inherits Script

    ''' <summary>
    ''' Builds slots 1 to 8 in order, reusing s for each one. Every offset is a raw number
    ''' multiplied by myNative's width or height coefficient; for example, with a width coefficient
    ''' of 1.5, slot 1's X of -15 becomes -22.5.
    ''' </summary>
    Private Sub setWeaponSlots()
        Dim s As TSlot
        'slot 1
        s = New TSlot(".\scripts\Watch Dogs mod\slot_1")
        ' Slot 1 has the most negative Y of the eight (-236 before scaling) and slot 5 the largest
        ' (210), while slots 3 and 7 sit at Y 0 with mirrored X values of -200 and 200.
        s.offset.X = -15 * myNative.getWidthCoef()
        s.offset.Y = -236 * myNative.getHeightCoef()

        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\glock.png", GTA.Weapon.Handgun_Glock, "Glock", 3))
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\EAGLE.png", GTA.Weapon.Handgun_DesertEagle, "Desert Eagle", 4))
        ' Episode-only weapons are appended after the shared ones, and TBOGT and TLAD receive
        ' different extras. In the base game neither branch runs, so the slot keeps only its
        ' shared entries.
        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\44mag.png", GTA.Weapon.Episodic_9, "Pistol .44", 5))
        ElseIf GTA.Game.CurrentEpisode = GameEpisode.TLAD Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\cz75.png", GTA.Weapon.Episodic_7, "CZ-75 Automatic", 4))
        End If

        'slot 2
        s = New TSlot(".\scripts\Watch Dogs mod\slot_2")
        s.offset.X = -140 * myNative.getWidthCoef()
        s.offset.Y = -135 * myNative.getHeightCoef()
        ' arrowSizeMulti ranges from 0.8 on slot 3 to 1.1 on slot 7. Slot 1 never sets it and
        ' keeps TSlot's default.
        s.arrowSizeMulti = 0.9
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\uzi.png", GTA.Weapon.SMG_Uzi, "Micro Uzi", 3))
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\mp5.png", GTA.Weapon.SMG_MP5, "MP5", 4))
        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\p90.png", GTA.Weapon.Episodic_12, "Assault SMG P90", 5))
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\tbogt_uzi.png", GTA.Weapon.Episodic_13, "Golden Uzi", 5))
        End If

        'slot 3
        s = New TSlot(".\scripts\Watch Dogs mod\slot_3")
        s.offset.X = -200 * myNative.getWidthCoef()
        s.offset.Y = 0
        s.arrowSizeMulti = 0.8
        ' DegreeToRadian turns 2 degrees into about 0.0349, so arrowAddRotation is held in
        ' radians; slot 5 uses 3 degrees, about 0.0524.
        s.arrowAddRotation = GTA.Helper.DegreeToRadian(2)
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\m4.png", GTA.Weapon.Rifle_M4, "M4A1", 5))
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\ak47.png", GTA.Weapon.Rifle_AK47, "AK-47", 5))
        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\m249.png", GTA.Weapon.Episodic_14, "Advanced MG M249", 5))
        End If

        'slot 4
        s = New TSlot(".\scripts\Watch Dogs mod\slot_4")
        s.offset.X = -130 * myNative.getWidthCoef()
        s.offset.Y = 110 * myNative.getHeightCoef()
        s.arrowSizeMulti = 0.87
        s.arrowAddRotation = GTA.Helper.DegreeToRadian(2)
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\SHOTGUNSMALL.png", GTA.Weapon.Shotgun_Basic, "Shotgun", 3))
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\PUMPSHOTGUN.png", GTA.Weapon.Shotgun_Baretta, "Combat Shotgun", 4))
        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\aa12.png", GTA.Weapon.Episodic_11, "Shotgun AA-12", 5))
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\aa12_exp.png", GTA.Weapon.Episodic_10, "Explosive Shotgun AA-12", 5))
        ElseIf GTA.Game.CurrentEpisode = GameEpisode.TLAD Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\sweeper.png", GTA.Weapon.Episodic_2, "Assault Shotgun", 5))
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\sawnoff.png", GTA.Weapon.Episodic_6, "Sawn-Off Shotgun", 4))
        End If

        'slot 5
        s = New TSlot(".\scripts\Watch Dogs mod\slot_5")
        s.offset.X = -20 * myNative.getWidthCoef()
        s.offset.Y = 210 * myNative.getHeightCoef()
        s.arrowSizeMulti = 0.95
        s.arrowAddRotation = GTA.Helper.DegreeToRadian(3)
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\PSG_SNIPER.png", GTA.Weapon.SniperRifle_Basic, "Advanced Sniper Rifle PSG-1", 4))
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\SNIPER_RIFLE.png", GTA.Weapon.SniperRifle_M40A1, "Sniper Rifle", 4))
        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\dsr1_sniper.png", GTA.Weapon.Episodic_15, "Advanced Sniper Rifle DSR-1", 5))
        End If

        'slot 6
        s = New TSlot(".\scripts\Watch Dogs mod\slot_6")
        s.offset.X = 100 * myNative.getWidthCoef()
        s.offset.Y = 120 * myNative.getHeightCoef()
        s.arrowSizeMulti = 1.05
        s.arrowAddRotation = GTA.Helper.DegreeToRadian(2)
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\GRENADE.png", GTA.Weapon.Thrown_Grenade, "Grenade", 3))
        ' Indexing with Count - 1 targets the entry added on the line just before, so each
        ' ammoType assignment must stay directly after its own Add.
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\MOLOTOV.png", GTA.Weapon.Thrown_Molotov, "Molotov", 2))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\rpg.png", GTA.Weapon.Heavy_RocketLauncher, "Rocket Launcher", 4))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\minigun.png", GTA.Weapon.Episodic_24, "Minigun", 5))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.units

        If GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\sticky_bomb.png", GTA.Weapon.Episodic_16, "Sticky Bomb", 3))
            s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
            ' Neither grenade launcher entry gets an ammoType line, so both keep whatever
            ' TWeapon's constructor sets, unlike the other slot 6 entries, which are set to units.
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\grenade_launcher.png", GTA.Weapon.Episodic_1, "Grenade Launcher", 4))
        ElseIf GTA.Game.CurrentEpisode = GameEpisode.TLAD Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\pipebomb.png", GTA.Weapon.Episodic_8, "Pipe Bomb", 3))
            s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
            ' Uses the same icon and Episodic_1 weapon as the TBOGT entry; only the display name
            ' differs.
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\grenade_launcher.png", GTA.Weapon.Episodic_1, "Grenade Launcher TLaD", 4))
        End If

        'slot 7
        s = New TSlot(".\scripts\Watch Dogs mod\slot_7")
        s.offset.X = 200 * myNative.getWidthCoef()
        s.offset.Y = 0
        s.arrowSizeMulti = 1.1
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\BASEBALL.png", GTA.Weapon.Melee_BaseballBat, "Baseball bat", 3))
        ' The melee entries are all marked ammoType.none, including the TLAD-only half pool cue
        ' below.
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.none
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\KNIFE.png", GTA.Weapon.Melee_Knife, "Knife", 2))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.none
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\POOLCUE.png", GTA.Weapon.Melee_PoolCue, "Pool cue", 2))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.none
        If GTA.Game.CurrentEpisode = GameEpisode.TLAD Then
            s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\poolcuehalf.png", GTA.Weapon.Episodic_4, "Half Pool cue", 2))
            s.weapons(s.weapons.Count - 1).ammoType = ammoType.none
        End If

        'slot 8
        s = New TSlot(".\scripts\Watch Dogs mod\slot_8")
        s.offset.X = 110 * myNative.getWidthCoef()
        s.offset.Y = -135 * myNative.getHeightCoef()
        s.arrowSizeMulti = 1.05

        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\FIST.png", GTA.Weapon.Unarmed, "Unarmed", 0))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.none
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\jerrycan.png", GTA.Weapon.Episodic_23, "Jerry can", 4))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.units
        ' BLACKOUT reuses GTA.Weapon.Unarmed, the same weapon as the fist entry above, so only
        ' ammoType.blackout and the name tell these two entries apart.
        s.weapons.Add(New TWeapon(".\scripts\Watch Dogs mod\weapon icons\BLACKOUT.png", GTA.Weapon.Unarmed, "BLACKOUT", 3))
        s.weapons(s.weapons.Count - 1).ammoType = ammoType.blackout

    End Sub

    ''' <summary>
    ''' Tries for about one second to register with the mods-menu script, resending "add" every 100
    ''' ms, which gives roughly ten attempts. modMenuAdded ends the loop early by setting
    ''' bAddedToModsList.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Dim startWaitTime As Date

        ' Must run before the first send. This fixed GUID is passed as the item id in the "add"
        ' command, and it is the address the menu's "added" reply is sent back to.
        GUID = New Guid("f1e8cdfe-4ae3-4c23-a203-f9f1eb6c7d55")

        startWaitTime = Now
        ' The timeout is checked only at the top of each pass. A reply that arrives after the loop
        ' has exited still sets the flag, but by then the failure message below has already been
        ' printed.
        While Not bAddedToModsList AndAlso Now.Subtract(startWaitTime).TotalMilliseconds < 1000
            ' The arguments are this script's GUID string, the display name (which the mods menu
            ' reads as p(1)) and an empty third value.
            SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString(), "Watch Dogs mod", "")

            ' Waiting yields for 100 ms so the queued command and the menu's reply can be handled
            ' before the flag is tested again.
            Wait(100)

        End While
        If Not bAddedToModsList Then GTA.Game.Console.Print(myNative.getScriptName() & " - Failed to add mods menu item...")

    End Sub

    ''' <summary>
    ''' The signature matches ScriptCommandDelegate, so this can be bound with BindScriptCommand.
    ''' Parameter is ignored, so any "added" call counts as confirmation.
    ''' </summary>
    Private Sub modMenuAdded(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
        bAddedToModsList = True
    End Sub

    ''' <summary>
    ''' Ignores Parameter and leaves all menu setup to showMenu.
    ''' </summary>
    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
        showMenu()
    End Sub

    ''' <summary>
    ''' Ignores Parameter and hides mMenu directly, without going through a counterpart of showMenu.
    ''' </summary>
    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
        mMenu.Hide()
    End Sub

End Class
