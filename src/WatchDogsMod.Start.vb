Imports GTA
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class WatchDogsMod
    Inherits Script

    ''' <summary>
    ''' The path is relative and ends in a backslash. loadTex, loadSounds and the Directory.GetFiles
    ''' calls append subfolder and file names straight onto it, so every asset is looked up from the
    ''' game's working directory.
    ''' </summary>
    Private Const modFolder As String = ".\scripts\Watch Dogs mod\"

    ''' <summary>
    ''' Work happens in a fixed order: fill the collections, read settings and keys, load assets,
    ''' lay out the HUD, build the menu, then attach handlers. bModOK is set only on the last line,
    ''' so any exception thrown outside the inner Try blocks leaves it False.
    ''' </summary>
    Public Sub New()
        ' t200msTick uses this shared random source to re-roll the radar effect's extra size on
        ' each tick.
        TRandom = New Random()
        myNative = New SomeNativeCalls()
        myControl = New XControls()

        ' Every collection is created before anything can tick. Later code can then Add to and
        ' iterate them without null checks, and each starts empty.
        cameraModels = New List(Of String)
        trafficLModels = New List(Of String)
        burstModels = New List(Of String)
        explodeModels = New List(Of String)
        ATMModels = New List(Of String)
        cellphoneModels = New List(Of String)
        popMachines = New List(Of String)
        lampPoles = New List(Of String)
        helicopters = New List(Of String)
        trainModels = New List(Of Model)
        sodaCanList = New List(Of String)
        roadBlocksPosList = New List(Of Vector3)
        camerasPos = New List(Of Vector3)
        carsAroundPlayer = New List(Of Vehicle)
        BOvehWithBrightLightsList = New List(Of Vehicle)
        victimsList = New List(Of Ped)
        pedsAroundList = New List(Of Ped)
        barrierMovingDownList = New List(Of TMovingBarrier)
        barrierMovingUpList = New List(Of TMovingBarrier)
        idleBarriers = New List(Of GTA.Object)
        texBloodFXList = New List(Of Texture)

        'settings
        Dim ini As CustomIniFile = myNative.mainSettings
        ' Every setting below lives in the "general" section of mainSettings and falls back to the
        ' default shown beside it.
        Const g As String = "general"
        bModOn = ini.SettingsGetBoolean("bModOn", g, True, True)
        ' scarfMode and the pad buttons are read as Int32 and narrowed with CShort. A stored value
        ' outside -32768..32767 makes CShort throw OverflowException, which ends the constructor
        ' before bModOK is set.
        scarfMode = CShort(ini.SettingsGetInt32("scarfMode", g, 0, True))
        bIncreaseCopsAccuracy = ini.SettingsGetBoolean("bIncreaseCopsAccuracy", g, True, True)
        bInfiniteBattery = ini.SettingsGetBoolean("bInfiniteBattery", g, False, True)
        bImproveCopsHandling = ini.SettingsGetBoolean("bImproveCopsHandling", g, True, True)
        bAvoidPlayerSpeech = ini.SettingsGetBoolean("bAvoidPlayerSpeech", g, True, True)
        bAvoidCopSpawnOnFoot = ini.SettingsGetBoolean("bAvoidCopSpawnOnFoot", g, False, True)
        bControlWantedLevel = ini.SettingsGetBoolean("bControlWantedLevel", g, True, True)
        playerDamageFXEnabled = ini.SettingsGetBoolean("playerDamageFXEnabled", g, True, True)
        damageIndicatorEnabled = ini.SettingsGetBoolean("damageIndicatorEnabled", g, True, True)
        bPlayerCamActive = ini.SettingsGetBoolean("bPlayerCamActive", g, False, True)
        ' Only camFOV is narrowed to Single. The other three camera values stay Double, with
        ' defaults 5, 0.1 and 1.
        camFOV = CSng(ini.SettingsGetDouble("camFOV", g, 45, True))
        camRightSideOffset = ini.SettingsGetDouble("camRightSideOffset", g, 5, True)
        camAddHeight = ini.SettingsGetDouble("camAddHeight", g, 0.1, True)
        camDistMultiplier = ini.SettingsGetDouble("camDistMultiplier", g, 1, True)
        hackEnabled = ini.SettingsGetBoolean("hackEnabled", g, True, True)
        bRadarFX = ini.SettingsGetBoolean("bRadarFX", g, True, True)
        bHideHUD = ini.SettingsGetBoolean("bHideHUD", g, False, True)
        bPlayIdleAnim = ini.SettingsGetBoolean("bPlayIdleAnim", g, True, True)
        bPlayHideGunAnim = ini.SettingsGetBoolean("bPlayHideGunAnim", g, True, True)
        bWitnessEnabled = ini.SettingsGetBoolean("bWitnessEnabled", g, True, True)
        timeReloadTargets = ini.SettingsGetDouble("timeReloadTargets", g, 2000, True)
        timeFindTarget = ini.SettingsGetDouble("timeFindTarget", g, 300, True)
        sScarfModel = ini.SettingsGetString("sScarfModel", g, "cj_bandana", True)
        ' The visible and hidden scarf offsets share X 0.02 and Y 0.1 and differ only in Z, where
        ' hidden sits 0.25 lower. Neither has rotation.
        scarfAttachVisible = New Vector3(0.02F, 0.1F, 0)
        scarfAttachHidden = New Vector3(0.02F, 0.1F, -0.25F)
        scarfAttachRotation = New Vector3(0, 0, 0)

        'hotkeys
        hkHackItem = readKey("hkHackItem", Keys.E)
        ' readKey parses the stored name without regard to case, so "x" and "X" both give Keys.X.
        ' A name it cannot parse falls back to the default passed in.
        hkCancel = readKey("hkCancel", Keys.X)
        hkWeaponWheel = readKey("hkWeaponWheel", Keys.Tab)
        hkTakeDown = readKey("hkTakeDown", Keys.G)
        hkSwitchHackOptions = readKey("hkSwitchHackOptions", Keys.Z)
        hkUseRCCarCam = readKey("hkUseRCCarCam", Keys.B)
        ' Pad bindings are numeric button codes, not Keys names. weaponWheelTick passes them to
        ' myControl.isButtonDown, and t200msTick passes them to getButtonName.
        xhkHackItem = CShort(ini.SettingsGetInt32("xhkHackItem", g, 14, True))
        xhkCancel = CShort(ini.SettingsGetInt32("xhkCancel", g, 13, True))
        xhkWeaponWheel = CShort(ini.SettingsGetInt32("xhkWeaponWheel", g, 4, True))
        xhkTakeDown = CShort(ini.SettingsGetInt32("xhkTakeDown", g, 17, True))
        xhkSwitchHackOptions = CShort(ini.SettingsGetInt32("xhkSwitchHackOptions", g, 9, True))
        xhkPreGun = CShort(ini.SettingsGetInt32("xhkPreGun", g, 10, True))
        xhkNextGun = CShort(ini.SettingsGetInt32("xhkNextGun", g, 11, True))
        xhkUseRCCarCam = CShort(ini.SettingsGetInt32("xhkUseRCCarCam", g, 19, True))
        ' These prompt labels start as keyboard key names. t200msTick overwrites them with pad
        ' button names once myControl reports a controller in use.
        hkHackItemString = hkHackItem.ToString
        hkSwitchHackOptionsString = hkSwitchHackOptions.ToString

        'textures
        Try
            ' Each loadTex in this block can throw from File.ReadAllBytes. The first failure jumps
            ' to the Catch, which leaves bTexturesOK False and every later texture in the block
            ' unassigned.
            texCamera = loadTex("camera")
            texCamera_i = loadTex("camera_i")
            texAlarm = loadTex("alarm")
            texAlarm_i = loadTex("alarm_i")
            texBurst = loadTex("burst")
            texBurst_i = loadTex("burst_i")
            texExplode = loadTex("explode")
            texExplode_i = loadTex("explode_i")
            texTrafficl = loadTex("trafficl")
            texTrafficl_i = loadTex("trafficl_i")
            texBlock = loadTex("block")
            texBlock_i = loadTex("block_i")
            texATMFreeMoney = loadTex("atm_freemoney")
            texATM_i = loadTex("atm_i")
            texTrain_go = loadTex("train_go")
            texTrain_stop = loadTex("train_stop")
            texTrain_return = loadTex("train_return")
            texTrain_i = loadTex("train_i")
            texPopMachine = loadTex("popmachine")
            texGeneral_i = loadTex("general_i")
            texHelicopter = loadTex("helicopter")
            ' These six icons come from embedded resources rather than files on disk. bitmapTex
            ' converts them so they use the same Texture constructor as loadTex.
            texCarLock = bitmapTex(My.Resources.car_lock)
            texCarLock_i = bitmapTex(My.Resources.car_lock_i)
            texCarUnLock = bitmapTex(My.Resources.car_unlock)
            texCarUnLock_i = bitmapTex(My.Resources.car_unlock_i)
            texCarRC = bitmapTex(My.Resources.car_rc)
            texCarRC_i = bitmapTex(My.Resources.car_rc_i)
            texElectrocute = bitmapTex(My.Resources.electrocute)
            texElectrocute_i = bitmapTex(My.Resources.electrocute_i)
            texWaypoint = loadTex("waypoint")
            texWitness = loadTex("witness")
            texWitnessAux = loadTex("witness_aux")
            texWitnessArrow = loadTex("witness_arrow")
            texCrosshairCam = loadTex("crosshair_cam")
            texCrosshairGun = loadTex("crosshair_gun")
            texCrosshairGunFixed = loadTex("crosshair_gun_fixed")
            texCrosshairDamage = loadTex("crosshair_damage")
            texDamageIndicator = loadTex("damage_indicator")
            texWantedIn = loadTex("wanted_in")
            texWantedOut = loadTex("wanted_out")
            texWantedBackground = loadTex("wanted_background")
            texWantedPoints = loadTex("wanted_points")
            texWantedIconWanted = loadTex("wanted_icon_wanted")
            texWantedIconCtOS = loadTex("wanted_icon_ctos")
            texWantedIconWitness = loadTex("wanted_icon_witness")
            texWantedIconScan = loadTex("wanted_icon_scan")
            texWantedStarBack = loadTex("wanted_star_back")
            texWantedStar = loadTex("wanted_star")
            texPreWantedStar = loadTex("prewanted_star")
            texScanWantedStar = loadTex("scan_wanted_star")
            texBatteryBack = loadTex("battery_back")
            texBatteryC1 = loadTex("battery_c1")
            texBatteryC2 = loadTex("battery_c2")
            texBatteryC3 = loadTex("battery_c3")
            texWeaponBackG = loadTex("weapon_backg")
            texEnemy = loadTex("enemy")
            texBlackOut = loadTex("blackout")
            ' Every PNG in textures\blood becomes one blood texture. If that folder is missing,
            ' GetFiles throws, which also lands in the Catch.
            For Each f As String In Directory.GetFiles(modFolder & "textures\blood", "*.png")
                texBloodFXList.Add(New Texture(File.ReadAllBytes(f)))
            Next
            ' Even when every named texture loaded, an empty blood folder still leaves bTexturesOK
            ' False.
            bTexturesOK = texBloodFXList.Count > 0
        Catch
            bTexturesOK = False
        End Try
        ' The wheel textures sit in their own Try, so a missing wheel image only keeps
        ' bWheelTexturesOk False and does not touch bTexturesOK.
        Try
            texInnerWheel = loadTex("inner_wheel")
            texOuterWheel = loadTex("outer_wheel")
            texWheelBackground = loadTex("wheel_background")
            texSelArrows = loadTex("sel_arrows")
            texSelArrowsAnim = loadTex("sel_arrows_anim")
            ' This is reached only when all five wheel textures loaded. Otherwise the empty Catch
            ' leaves the flag at its Boolean default of False.
            bWheelTexturesOk = True
        Catch
        End Try

        'sounds
        Try
            ' One flag covers all three wheel sounds. weaponWheelTick and openWeaponWheel test
            ' bWheelSoundsOk before playing any of them.
            weaponWheelInSound = New SomeNativeCalls.NIBSoundPlayer(modFolder & "sounds\wheel_in.wav")
            weaponWheelTickSound = New SomeNativeCalls.NIBSoundPlayer(modFolder & "sounds\wheel_tick.wav")
            weaponWheelTickAuxSound = New SomeNativeCalls.NIBSoundPlayer(modFolder & "sounds\wheel_tick_aux.wav")
            bWheelSoundsOk = True
        Catch
        End Try
        ' No flag guards these two players. If hack.wav fails, neither is assigned by this block;
        ' if only blackout.wav fails, BOSoundStart is left unassigned.
        Try
            soundHack = New SomeNativeCalls.NIBSoundPlayer(modFolder & "sounds\hack.wav")
            BOSoundStart = New SomeNativeCalls.NIBSoundPlayer(modFolder & "sounds\blackout.wav")
        Catch
        End Try
        ' loadSounds returns a list for each folder, empty when the folder or its files cannot be
        ' read, and never Nothing.
        witnessFemaleCalls = loadSounds("witness female")
        witnessMaleCalls = loadSounds("witness male")
        witnessAvoidedCalls = loadSounds("witness avoided")
        witnessScanStar = loadSounds("scan start")
        witnessScanFound = loadSounds("scan found")
        witnessScanFailed = loadSounds("scan failed")

        'fonts
        Dim wc As Single = myNative.getWidthCoef()
        ' The fonts and sizes below scale square items by hc on both axes so icons keep their
        ' shape. Horizontal distances from the screen edge are scaled by wc.
        Dim hc As Single = myNative.getHeightCoef()
        ' Font sizes are pixel heights times hc. For example, with hc = 1.5 the item font is 16 ×
        ' 1.5 = 24 px.
        itemFont = New GTA.Font("Arial", 16 * hc, FontScaling.Pixel)
        itemSubFont = New GTA.Font("Arial", 12 * hc, FontScaling.Pixel)
        scanFont = New GTA.Font("Arial", 16 * hc, FontScaling.Pixel)
        weaponHUDFont = New GTA.Font("Arial", 18 * hc, FontScaling.Pixel)
        wheelFont = New GTA.Font("Arial", 20 * hc, FontScaling.Pixel)
        wayPointFont = New GTA.Font("Arial", 14 * hc, FontScaling.Pixel)

        'HUD layout
        screenSize = New Vector2(Game.Resolution.Width, Game.Resolution.Height)
        ' At 1920x1080 the centre is (960, 540). The crosshair and the weapon wheel both start
        ' there.
        screenCenter = New Vector2(screenSize.X * 0.5F, screenSize.Y * 0.5F)
        crossHairPos2D = screenCenter
        crossHairSize = New Vector2(64 * hc, 64 * hc)
        crossHairAuxSize = New Vector2(80 * hc, 80 * hc)
        crossHairCamSize = New Vector2(256 * hc, 256 * hc)
        weaponHUDSize = New Vector2(240 * hc, 120 * hc)
        ' At 1920x1080 with wc = hc = 1, the weapon HUD sits at (1780, 990). The gun icon is a
        ' further 30 left and 15 up, at (1750, 975).
        weaponHUDPos = New Vector2(screenSize.X - 140 * wc, screenSize.Y - 90 * hc)
        weaponHUDGunSize = New Vector2(100 * hc, 50 * hc)
        weaponHUDGunPos = New Vector2(weaponHUDPos.X - 30 * wc, weaponHUDPos.Y - 15 * hc)
        ' The wanted stars are anchored to the top right, 150·wc in from the right edge and 60·hc
        ' down.
        wantedStarsPos2d = New Vector2(screenSize.X - 150 * wc, 60 * hc)
        wantedStarsBackGSize = New Vector2(256 * hc, 64 * hc)
        wantedStarsIconSize = New Vector2(24 * hc, 24 * hc)
        weaponWheelCenter = screenCenter
        blackOutDarknessDesired = 200
        wantedStarsEffectStep = -10
        batteryAmount = 3
        bRestoreHideHud = True
        bPutScarf = True
        bStartHackAnim = True

        animSetMain = New AnimationSet("watchdogs")
        animsetMove = New AnimationSet("move_player")
        animsetWitness = New AnimationSet("cellphone")
        animsetMeleeHit = New AnimationSet("dam_ko")
        animSetTrainCrawl = New AnimationSet("move_crawl")

        ' Most item keys repeat the ini name of the setting they show. putScarf, internet and
        ' close are keys with no matching setting read above. Each item also carries a title, help
        ' text and the current value.
        mMenu = New Menuz("Watch Dogs mod")
        mMenu.addItem("bModOn", "Mod enabled", "Turns the whole mod on or off", bModOn)
        ' The scarf row shows the text returned by getScarfModeString rather than the raw
        ' scarfMode number.
        mMenu.addItem("putScarf", "Scarf", "Automatic, always visible or always hidden", getScarfModeString())
        mMenu.addItem("internet", "Internet", "Opens the in-game internet", "")
        mMenu.addItem("hackEnabled", "Hacking", "Shows hackable objects", hackEnabled)
        mMenu.addItem("bRadarFX", "Radar effect", "", bRadarFX)
        mMenu.addItem("bHideHUD", "Hide game HUD", "", bHideHUD)
        mMenu.addItem("bPlayIdleAnim", "Idle animation", "", bPlayIdleAnim)
        mMenu.addItem("bPlayHideGunAnim", "Hide gun animation", "", bPlayHideGunAnim)
        mMenu.addItem("bInfiniteBattery", "Infinite battery", "", bInfiniteBattery)
        mMenu.addItem("bIncreaseCopsAccuracy", "Increase cops accuracy", "", bIncreaseCopsAccuracy)
        mMenu.addItem("bImproveCopsHandling", "Improve cops driving", "", bImproveCopsHandling)
        mMenu.addItem("bAvoidPlayerSpeech", "Avoid player speech", "", bAvoidPlayerSpeech)
        mMenu.addItem("bAvoidCopSpawnOnFoot", "Avoid cops on foot", "", bAvoidCopSpawnOnFoot)
        mMenu.addItem("bControlWantedLevel", "Mod controls wanted level", "", bControlWantedLevel)
        mMenu.addItem("playerDamageFXEnabled", "Blood on screen", "", playerDamageFXEnabled)
        mMenu.addItem("damageIndicatorEnabled", "Damage indicator", "", damageIndicatorEnabled)
        mMenu.addItem("bPlayerCamActive", "Over the shoulder camera", "", bPlayerCamActive)
        mMenu.addItem("camFOV", "Camera FOV", "Left/Right to change", camFOV)
        mMenu.addItem("camRightSideOffset", "Camera right side offset", "Left/Right to change", camRightSideOffset)
        mMenu.addItem("camAddHeight", "Camera additional height", "Left/Right to change", camAddHeight)
        mMenu.addItem("camDistMultiplier", "Camera distance multiplier", "Left/Right to change", camDistMultiplier)
        mMenu.addItem("close", "Close", "", "")

        ' Both calls run before any handler is attached. openWeaponWheel and weaponWheelTick
        ' iterate slotsList, so whatever these calls set up is ready before the first tick.
        setWeaponSlots()
        loadAmmo()

        ' general_tick runs at this 10 ms interval. t200msTick's summary says general_tick calls
        ' it only about every 200 ms.
        Interval = 10
        ' Handlers are attached only after every field above is set. No tick, key or draw event
        ' can therefore run against half-built state.
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler ConsoleCommand, AddressOf console_CMD
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        ' Three named script commands route to the menu callbacks. waitForModMenuResponse comes
        ' after the bindings, so a reply can already be dispatched.
        BindScriptCommand("added", AddressOf modMenuAdded)
        BindScriptCommand("show", AddressOf mainMenuShow)
        BindScriptCommand("close", AddressOf mainMenuClose)
        waitForModMenuResponse()

        bModOK = True
    End Sub

    Private Function readKey(ByVal name As String, ByVal defaultKey As Keys) As Keys
        Try
            ' Enum.Parse is called with ignoreCase True and also accepts numeric strings. Any
            ' parse failure is caught, and the default is returned.
            Return [Enum].Parse(GetType(Keys), myNative.mainSettings.SettingsGetString(name, "general", defaultKey.ToString, True), True)
        Catch
            Return defaultKey
        End Try
    End Function

    ''' <summary>
    ''' loadTex has no Try of its own. A missing or unreadable file throws to the caller, which is
    ''' why the constructor wraps each group of loadTex calls.
    ''' </summary>
    Private Function loadTex(ByVal name As String) As Texture
        Return New Texture(File.ReadAllBytes(modFolder & "textures\" & name & ".png"))
    End Function

    ''' <summary>
    ''' The bitmap is re-encoded as PNG into memory so it can use the same Texture(byte())
    ''' constructor as disk files. ToArray copies the bytes out before the stream is disposed.
    ''' </summary>
    Private Function bitmapTex(ByVal bmp As Bitmap) As Texture
        Using ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return New Texture(ms.ToArray())
        End Using
    End Function

    ''' <summary>Every WAV in a folder under sounds; files that fail to load are left out.</summary>
    Private Function loadSounds(ByVal folder As String) As List(Of SomeNativeCalls.NIBSoundPlayer)
        ' There are two levels of Try. The inner one skips a single WAV that fails to load; the
        ' outer one covers a missing folder, in which case the list comes back empty.
        Dim l As New List(Of SomeNativeCalls.NIBSoundPlayer)
        Try
            For Each f As String In Directory.GetFiles(modFolder & "sounds\" & folder, "*.wav")
                Try
                    l.Add(New SomeNativeCalls.NIBSoundPlayer(f))
                Catch
                End Try
            Next
        Catch
        End Try
        Return l
    End Function

End Class
