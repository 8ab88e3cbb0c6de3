' Stand-in for the game (GTA IV's .NET ScriptHook): enumerations, named as the callers use them.
Namespace GTA

    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat = 1
        Melee_PoolCue = 2
        Melee_Knife = 3
        Thrown_Grenade = 4
        Thrown_Molotov = 5
        Handgun_Glock = 7
        Handgun_DesertEagle = 9
        Shotgun_Basic = 10
        Shotgun_Baretta = 11
        SMG_Uzi = 12
        SMG_MP5 = 13
        Rifle_AK47 = 14
        Rifle_M4 = 15
        SniperRifle_Basic = 16
        SniperRifle_M40A1 = 17
        Heavy_RocketLauncher = 18
        Episodic_1 = 21
        Episodic_2 = 22
        Episodic_4 = 24
        Episodic_6 = 26
        Episodic_7 = 27
        Episodic_8 = 28
        Episodic_9 = 29
        Episodic_10 = 30
        Episodic_11 = 31
        Episodic_12 = 32
        Episodic_13 = 33
        Episodic_14 = 34
        Episodic_15 = 35
        Episodic_16 = 36
        Episodic_23 = 43
        Episodic_24 = 44
        Misc_Object = 45
        Misc_Camera = 46
    End Enum

    <Flags>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown05 = 16
        Unknown09 = 256
        Unknown11 = 1024
    End Enum

    Public Enum GameKey
        MoveForward = 1
        Sprint = 2
        Jump = 3
        Crouch = 4
        Attack = 5
        Aim = 6
        Reload = 7
        Phone = 8
        CellphoneLeft = 9
    End Enum

    Public Enum Bone
        Root = 0
        Head = 1205
        RightHand = 1232
    End Enum

    Public Enum BlipColor
        White = 1
        Red = 2
        Blue = 3
    End Enum

    Public Enum BlipDisplay
        MapOnly = 3
    End Enum

    Public Enum BlipIcon
        Misc_Destination = 8
    End Enum

    Public Enum GameEpisode
        GTAIV = 0
        TLAD = 1
        TBOGT = 2
    End Enum

    Public Enum PedType
        CivMale = 4
        CivFemale = 5
        Cop = 6
    End Enum

    Public Enum Gender
        Male = 0
        Female = 1
    End Enum

    Public Enum RelationshipGroup
        Player = 0
    End Enum

    Public Enum Relationship
        Hate = 5
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum ExplosionType
        [Default] = 0
    End Enum

    Public Enum Weather
        ExtraSunny = 0
        Sunny = 1
        Cloudy = 3
        Raining = 4
    End Enum

    Public Enum FontScaling
        Pixel = 0
    End Enum

    Public Enum TextAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

End Namespace
