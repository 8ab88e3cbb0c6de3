' Holds the state of a script class built on the GTA scripting library's Script base, plus two
' routines that carry the player's ammunition between sessions in a per-weapon ini file. Instance
' fields keep per-run timers, flags, textures, fonts and sounds, while the Shared fields at the
' end of the declarations are created once for the type and seen by every instance. saveAmmo
' writes an "ammo" and an "ammoClip" entry for each element of the shared playerWeapons list,
' keyed by weapon id. loadAmmo reads the "ammo" entries back for weapon indices 0 to 44 and
' applies them to the player's character. Both routines open the ini through a relative path, so
' it resolves against the process's current directory.
Imports GTA

Imports System.Windows.Forms
Imports System.Drawing
Imports NAudio
Imports System.IO
Imports NAudio.Wave
Imports System.Timers

Imports System.Collections.Generic
Imports Microsoft.VisualBasic

Imports System.Security.Cryptography

Imports System.Runtime.InteropServices


Partial Public Class WatchDogsMod
    Inherits Script


#Region "Declarations"
    Private camAux As Camera
    Private targetItem As TItem
    Private timeSearchTarget As Date
    Private camRotation, inititalCamRotation As Vector3
    Private fakeCamera As Boolean
    Private bModOK As Boolean
    ''' <summary>
    ''' Shared and declared without an initializer, so a single field serves every instance and
    ''' stays Nothing until some code assigns it; the same holds for myNative and myControl below.
    ''' </summary>
    Private Shared TRandom As Random
    Private Shared myNative As SomeNativeCalls
    Private Shared myControl As XControls
    Private hkHackItemString, hkSwitchHackOptionsString As String
    ''' <summary>
    ''' Each Keys binding here has an x-prefixed Short field with a matching name on the next line,
    ''' but the Short set has two more names, xhkPreGun and xhkNextGun, which have no Keys
    ''' counterpart.
    ''' </summary>
    Private hkHackItem, hkCancel, hkWeaponWheel, hkTakeDown, hkSwitchHackOptions, hkUseRCCarCam As Keys
    Private xhkHackItem, xhkCancel, xhkWeaponWheel, xhkTakeDown, xhkSwitchHackOptions, xhkPreGun, xhkNextGun, xhkUseRCCarCam As Short
    Private bPlayerCamActive As Boolean
    Private sAnimGroup, sAnimGroupWind As String
    Private mMenu As Menuz
    Private texBackgroundCam As Integer
    Private bIncreaseCopsAccuracy, bImproveCopsHandling, bAvoidPlayerSpeech As Boolean
    Private sScarfModel As String
    Private scarfObject As GTA.Object
    Private scarfAttach, scarfAttachVisible, scarfAttachRotation, scarfAttachHidden As Vector3
    Private scarfObjectOnFace, bPlayIdleAnim, bPlayHideGunAnim As Boolean
    Private wantedStarsPos2d As Vector2
    Private wantedStarsBackGSize, wantedStarsIconSize As Vector2
    Private wantedStarsEffectStep, preWantedLevel As Double
    Private timeSinceLastKill As Date
    Private bHideHUD, bAddedToModsList As Boolean
    Private ignoreObjects As List(Of GTA.Object)
    Private timeFindItens As Date

    Private cameraModels, trafficLModels, burstModels, explodeModels, ATMModels, cellphoneModels As List(Of String)
    Private popMachines, lampPoles, helicopters As List(Of String)
    Private trainModels As List(Of Model)
    Private sodaCanList As List(Of String)

    Private hackEnabled As Boolean
    Private timeReloadTargets As Double
    Private roadBlocksPosList As List(Of Vector3)
    Private camerasPos As List(Of Vector3)
    Private carsAroundPlayer As List(Of Vehicle)
    Private bBlackoutRunning As Boolean
    Private blackOutTimer As Date
    Private BOprevWeather As Weather
    Private BOprevHour As Short
    Private BOprevMin As Short
    Private BOvehWithBrightLightsList As List(Of Vehicle)
    Private BOtimeInBlackOut As Date
    Private BOTimePlayerVisible As Date
    Private BOSoundStart As SomeNativeCalls.NIBSoundPlayer
    Private timeFindTarget As Double
    Private bModOn As Boolean
    Private hackingLoad As Short
    Private bStartUptCamera As Boolean
    Private timer200Ms As Date
    Private camFOV As Single
    Private camRightSideOffset As Double
    Private camDistMultiplier As Double
    Private camAddHeight As Double
    Private speedDist As Double
    Private camXPercChange As Double
    Private camAddDirection As Vector3
    Private camDist As Double
    Private camDir As Vector3
    Private camDirAux As Vector3
    Private animsetWitness As AnimationSet
    Private bWitnessEnabled As Boolean
    Private witnessFemaleCalls As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessMaleCalls As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessAvoidedCalls As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessScanStar As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessScanFound As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessScanFailed As List(Of SomeNativeCalls.NIBSoundPlayer)
    Private witnessNotOnScreen As Boolean
    Private witnessArrowRot As Double
    Private witnessIconEffectStep As Short
    Private witnessShouldFlee As Boolean
    Private witnessShouldGoToPl As Boolean
    Private lastWitnessCall As SomeNativeCalls.NIBSoundPlayer
    Private wantedLevel As Short
    Private timer1Sec As Date
    Private timerWitnessCallingCops As Date
    Private aWitness As Ped
    Private witness2dPos As Vector2
    Private witnessCallProgress As Double
    Private witnessCallTime As Double
    Private bDrawWitnessIcon As Boolean
    Private witnessPhone As GTA.Object
    Private bResetWitnessPhone As Boolean
    Private witnessBlip As Blip
    Private mouseFakePos As Vector2
    Private actualSlot As TSlot
    Private actualWeaponSlot As TSlot
    Private weaponToKeep As Weapon
    Private wheelInFX As Double
    Private wheelSelectFXStep As Short
    Private timeNotShowingWheel As Date
    Private bWasWheelActive As Boolean
    Private lastFastToggleWeapon As Weapon
    Private timerWithGun As Date
    Private timerWithoutGun As Date
    Private bPutScarf As Boolean
    Private bPutScarInProgress As Boolean
    Private bScarfOn As Boolean
    Private bResetHidingGunAnim As Boolean
    Private bResetTstAnim As Boolean
    Private scarfAnim As String
    Private scarfAnimTime As Double
    Private scarfObjectAttachTimeCoef As Double
    Private animSetMain As AnimationSet
    Private animsetMove As AnimationSet
    Private lastPlayerWeapon As Weapon
    Private timerJumping As Date
    Private timerIdle As Date
    Private bStartIdleIdleAnim As Boolean
    Private scarfMode As Short
    Private bCancelUpperBodyAnim As Boolean
    Private timerReloading As Date
    Private bPlayerWithSmallGun As Boolean
    Private bAiming As Boolean
    Private bShooting As Boolean
    Private bPlayerSprinting As Boolean
    Private bPlayerCrouching As Boolean
    Private bMoveForward As Boolean
    Private bPlayerOk As Boolean
    Private playerVehicle As Vehicle
    Private victimsList As List(Of Ped)
    Private bRadarFX As Boolean
    Private takeDownPed As Ped
    Private timerTakeDown As Date
    Private animsetMeleeHit As AnimationSet
    Private takeDownBat As GTA.Object
    Private wayPoint2dPos As Vector2
    Private wayPointText2dPos As Vector2
    Private wayPointVisible As Boolean
    Private wayPointDist As String
    Private wayPointFont As GTA.Font
    Private waypoint As Blip
    Private wayPointLastPos As Vector3
    Private bPlayerOverTrain As Boolean
    Private trainBelowPlayer As Vehicle
    Private bDetachFromTrain As Boolean
    Private restoreRagdoll As Boolean
    Private walkTrainObjectColision As GTA.Object
    Private startupWalkOnTrainObjectCol As Boolean
    Private bStopTrainCrawlAnim As Boolean
    Private animSetTrainCrawl As AnimationSet
    Private timeWalkingOnTrain As Date
    Private playerDamageFXEnabled As Boolean
    ''' <summary>
    ''' Shared, unlike lastPlayerHealth below, so every instance reads and writes the same health
    ''' value.
    ''' </summary>
    Private Shared playerHealth As Integer
    Private lastPlayerHealth As Integer
    Private damageIndicatorEnabled As Boolean
    Private damageIndicatorPos As Vector2
    Private damageIndicatorRot As Double
    Private damageIndicatorCount As Short
    Private lastPedAttackedPlayer As Ped
    Private pedsAroundList As List(Of Ped)
    Private playerWithSniper As Boolean
    Private targetedCar As Vehicle
    Private targetedCarItem As TItem
    Private beingArrested As Boolean
    Private bControlWantedLevel As Boolean
    Private wantedLevelDesired As Short
    Private timeInRagdoll As Date
    Private isRagdoll As Boolean
    Private bPlayerInControl As Boolean
    Private bAvoidCopSpawnOnFoot As Boolean
    Private timeScarePeds As Date
    Private bDead As Boolean
    Private timeDead As Date
    Private bInfiniteBattery As Boolean
    Private timeUsingGamePhone As Date
    Private bGamePhoneOnScreen As Boolean
    Private scanInProgress As Boolean
    Private searchAreaCenter As Vector3
    Private searchAreaSize As Double
    Private searchAreaBlip As Blip
    Private searchAreaScanProgress As Double
    Private searchAreaScanBlip As Blip
    Private searchAreaPercent As Double
    Private bClearWantedLevel As Boolean
    Private bDrawWanted As Boolean
    Private drawWantedTimer As Date
    Private wantedTexture As Texture
    Private bWasHandlingScarf As Boolean
    Private bRestoreHideHud As Boolean
    Private tmpHideHUD As Boolean
    Private soundHack As SomeNativeCalls.NIBSoundPlayer
    Private hackPhone As GTA.Object
    Private hideHackPhone As Boolean
    Private lastTargetItem As TItem
    Private bHackIn As Boolean
    Private bHackOut As Boolean
    Private bStartHackAnim As Boolean
    Private hackedTrain As Vehicle
    Private hackedTrainSpeed As Double
    Private hackedTrainDesiredSpeed As Double
    Private timerReleaseSoda As Date
    Private sodasReleased As Short
    Private sodasToRelease As Short
    Private popMachineActive As GTA.Object
    Private RCDriver As Ped
    Private bHideRCDriver As Boolean
    Private bStartupRCCamera As Boolean
    Private bDeactivateRCCam As Boolean
    Private lastRCCarPos As Vector3
    Private bDrawRCSignal As Boolean
    Private RCSignal As String
    Private RCCamMode As Short
    Private RCCamOffset As Vector3
    Private barrierMovingDownList As List(Of TMovingBarrier)
    Private barrierMovingUpList As List(Of TMovingBarrier)
    Private idleBarriers As List(Of GTA.Object)
    Private bDrawCameraCrosshair As Boolean
    Private bTexturesOK As Boolean
    Private texCamera As Texture
    Private texCamera_i As Texture
    Private texAlarm As Texture
    Private texAlarm_i As Texture
    Private texBurst As Texture
    Private texBurst_i As Texture
    Private texExplode As Texture
    Private texExplode_i As Texture
    Private texElectrocute As Texture
    Private texElectrocute_i As Texture
    Private texTrafficl As Texture
    Private texTrafficl_i As Texture
    Private texBlock As Texture
    Private texBlock_i As Texture
    Private texATMFreeMoney As Texture
    Private texATM_i As Texture
    Private texTrain_go As Texture
    Private texTrain_stop As Texture
    Private texTrain_return As Texture
    Private texTrain_i As Texture
    Private texPopMachine As Texture
    Private texGeneral_i As Texture
    Private texHelicopter As Texture
    Private texCarLock As Texture
    Private texCarLock_i As Texture
    Private texCarUnLock As Texture
    Private texCarUnLock_i As Texture
    Private texCarRC As Texture
    Private texCarRC_i As Texture
    Private texWaypoint As Texture
    Private texWitness As Texture
    Private texWitnessAux As Texture
    Private texWitnessArrow As Texture
    Private texCrosshairCam As Texture
    Private texCrosshairGun As Texture
    Private texCrosshairGunFixed As Texture
    Private texCrosshairDamage As Texture
    Private texSelection As Texture
    Private texDamageIndicator As Texture
    Private texBloodFXList As List(Of Texture)
    Private texWantedIn As Texture
    Private texWantedOut As Texture
    Private texWantedBackground As Texture
    Private texWantedPoints As Texture
    Private texWantedIconWanted As Texture
    Private texWantedIconCtOS As Texture
    Private texWantedIconWitness As Texture
    Private texWantedIconScan As Texture
    Private texWantedStarBack As Texture
    Private texWantedStar As Texture
    Private texPreWantedStar As Texture
    Private texScanWantedStar As Texture
    Private texBatteryBack As Texture
    Private texBatteryC1 As Texture
    Private texBatteryC2 As Texture
    Private texBatteryC3 As Texture
    Private texWeaponBackG As Texture
    Private texEnemy As Texture
    Private texBlackOut As Texture
    Private crosshairGunFade As Short
    Private crosshairDamageFade As Short
    Private bDrawCrosshairDamage As Boolean
    Private crossHairPos2D As Vector2
    Private crossHairSize As Vector2
    Private crossHairAuxSize As Vector2
    Private crossHairCamSize As Vector2
    Private itemFont As GTA.Font
    Private itemSubFont As GTA.Font
    Private playerPos2D As Vector2
    Private bDrawHackLink As Boolean
    Private timeSinceLastHack As Date
    Private RadarFXtmpX As Double
    Private RadarFXtmpX2 As Double
    Private RadarFXtmpY As Double
    Private RadarFXtmpY2 As Double
    Private RadarFXtmpExtraSize As Double
    Private screenCenter As Vector2
    Private screenSize As Vector2
    Private scanFont As GTA.Font
    Private weaponHUDPos As Vector2
    Private weaponHUDSize As Vector2
    Private weaponHUDGunPos As Vector2
    Private weaponHUDGunSize As Vector2
    Private batteryAmount As Double
    Private weaponHUDFont As GTA.Font
    Private blackOutDarkness As Short
    Private blackOutDarknessDesired As Integer
    Private hide3dPosHUDItens As Boolean
    Private weaponWheelCenter As Vector2
    Private weaponWheelTempOffset As Vector2
    Private weaponWheelTempOffsetDesired As Vector2
    Private weaponWheelInnerWheelOffset As Vector2
    Private weaponWheelSlotsOffset As Vector2
    Private weaponWheelSlotsOffsetDesired As Vector2
    Private texInnerWheel As Texture
    Private texOuterWheel As Texture
    Private texWheelBackground As Texture
    Private texSelArrows As Texture
    Private texSelArrowsAnim As Texture
    Private bWheelTexturesOk As Boolean
    Private bWheelSoundsOk As Boolean
    Private weaponWheelSpin As Double
    Private weaponWheelSpinDesired As Double
    Private weaponWheelArrowStep As Short
    Private weaponWheelInSound As SomeNativeCalls.NIBSoundPlayer
    Private weaponWheelTickSound As SomeNativeCalls.NIBSoundPlayer
    Private weaponWheelTickAuxSound As SomeNativeCalls.NIBSoundPlayer
    Private wheelFont As GTA.Font
    ''' <summary>
    ''' The Shared fields from here on all carry initializers, so they exist once the type is first
    ''' used and outlive any single instance; every list starts empty rather than Nothing and can be
    ''' added to without a null check, while actualCamera, RCCar and postHackFX start as Nothing.
    ''' </summary>
    Private Shared actualCamera As GTA.Object = Nothing
    Private Shared DisplayMessage As New SomeNativeCalls.TDisplayMsg()
    Private Shared itensCounter As Integer = 0
    Private Shared itensList As New List(Of TItem)
    Private Shared witnessList As New List(Of TWitness)
    ''' <summary>
    ''' Source for saveAmmo: each entry's id, ammo and ammoClip become one pair of ini entries, and
    ''' because the list is Shared it holds whatever any instance has added.
    ''' </summary>
    Private Shared playerWeapons As New List(Of TPlayerWeapon)
    Private Shared moneyFromATMList As New List(Of GTA.Object)
    Private Shared bloodFX As New List(Of TBloodFX)
    Private Shared copDrivers As New List(Of TCopDriver)
    Private Shared enemyList As New List(Of TEnemy)
    ''' <summary>
    ''' Set to Now once, when the type is initialized, not each time an instance is created.
    ''' </summary>
    Private Shared timerSinceLastHack As Date = Now
    Private Shared hackedTraffickList As New List(Of TTrafficHackedSpot)
    Private Shared freeMoneyList As New List(Of TFreeMoneyFX)
    Private Shared crazy4MoneyPeds As New List(Of TCrazy4MoneyPeople)
    Private Shared RCCar As Vehicle = Nothing
    Private Shared electrocutedPeds As New List(Of TElectrocutedPeds)
    Private Shared crazyDriversList As New List(Of TCrazyDrivers)
    Private Shared postHackFX As TPostHackFX = Nothing
    Private Shared slotsList As New List(Of TSlot)
    Private Shared bShowWeaponWheel As Boolean = False

#End Region


    ''' <summary>
    ''' Restores saved ammo counts onto the player's weapons, then puts the weapon that was in hand
    ''' before loading back into the player's hands; it has no exception handling, so a failed read
    ''' or weapon access propagates to the caller.
    ''' </summary>
    Private Sub loadAmmo()
        ' A relative path, resolved against the current directory; saveAmmo uses the same path, so
        ' the two stay in step only while that directory does not change.
        Dim ammoIniFile As New CustomIniFile(".\scripts\Watch Dogs mod\ammo.ini")
        ' Captured before the loop so the same weapon can be selected again at the end.
        Dim lastWeapon As Weapon = Player.Character.Weapons.Current

        ' Covers 45 indices, 0 through 44 inclusive; any index outside this range is never read,
        ' even if saveAmmo wrote it.
        For i As Short = 0 To 44
            ' An index whose stored ammo is 0, negative or absent (read as the default 0) is
            ' skipped, so that weapon keeps whatever ammo it already had; for example, a stored
            ' value of 0 for index 7 leaves weapon 7 untouched.
            If ammoIniFile.SettingsGetInt32("ammo", i, 0, True) > 0 Then
                ' The clip count is read only into this object; the character receives just the
                ' total ammo on the next line.
                Dim auxWeaponLoad As New TPlayerWeapon(i, ammoIniFile.SettingsGetInt32("ammo", i, 0, True), ammoIniFile.SettingsGetInt32("ammoClip", i, 0, True)) 'the last true means "assign default value", so adds a default value if not present
                ' Reads the same "ammo" key a third time instead of reusing the value tested
                ' above; the character's weapon is addressed by the loop index, so an ini key must
                ' equal the weapon index to reach the right weapon.
                Player.Character.Weapons(i).Ammo = (ammoIniFile.SettingsGetInt32("ammo", i, 0, True))
            End If
        Next
        ' Waits one second through waitEx before selecting, then selects the weapon captured at
        ' the start, so the player ends up holding what they held before the loop ran.
        SomeNativeCalls.waitEx(1000)
        Player.Character.Weapons(lastWeapon).Select()
    End Sub


    ''' <summary>
    ''' Rewrites ammo.ini from playerWeapons, first moving the current file aside as ammo.ini.old so
    ''' a failed write can be rolled back in the Catch block.
    ''' </summary>
    Private Sub saveAmmo()
        Try
            ' An earlier backup is removed first because File.Copy without an overwrite argument
            ' throws when the destination already exists.
            If File.Exists(".\scripts\Watch Dogs mod\ammo.ini.old") Then
                File.Delete(".\scripts\Watch Dogs mod\ammo.ini.old")
            End If
            ' The current file becomes the backup and is then deleted, so the new file starts
            ' empty and holds only the weapons now in playerWeapons; any weapon missing from the
            ' list loses its stored values.
            If File.Exists(".\scripts\Watch Dogs mod\ammo.ini") Then
                File.Copy(".\scripts\Watch Dogs mod\ammo.ini", ".\scripts\Watch Dogs mod\ammo.ini.old") 'copy the existing
                File.Delete(".\scripts\Watch Dogs mod\ammo.ini")
            End If
            ' Opening the settings object on a path that no longer exists relies on CustomIniFile
            ' to create the file on the first write.
            Dim ammoIniFile As New CustomIniFile(".\scripts\Watch Dogs mod\ammo.ini")
            ' Each entry writes two keys under separate sections, keyed by id; an entry with id 3,
            ' ammo 60 and ammoClip 12 writes 60 under "ammo" and 12 under "ammoClip" for key 3,
            ' and loadAmmo later reads the 60 back for index 3.
            For Each auxPW As TPlayerWeapon In playerWeapons
                ' An empty playerWeapons list writes nothing, leaving a new, empty ammo.ini.
                ammoIniFile.WriteINI("ammo", auxPW.id, auxPW.ammo)
                ammoIniFile.WriteINI("ammoClip", auxPW.id, auxPW.ammoClip)
            Next

        Catch
            ' If no ammo.ini existed when saving began, no backup was made and nothing is
            ' restored.
            If File.Exists(".\scripts\Watch Dogs mod\ammo.ini.old") Then 'if the above save method crashes, get back to last saved
                ' The partly written file is deleted first because File.Copy would otherwise throw
                ' on the existing destination; the backup is copied rather than moved, so
                ' ammo.ini.old remains afterwards.
                If File.Exists(".\scripts\Watch Dogs mod\ammo.ini") Then File.Delete(".\scripts\Watch Dogs mod\ammo.ini")
                File.Copy(".\scripts\Watch Dogs mod\ammo.ini.old", ".\scripts\Watch Dogs mod\ammo.ini")
            End If
        End Try
    End Sub


End Class
