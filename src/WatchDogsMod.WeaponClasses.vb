' Defines the data classes behind the mod's hack visuals and weapon selection. A TPostHackFX takes
' the world points of a hack link from a Ped, an optional TItem or object, and random midpoints,
' then stores them as screen coordinates stamped with the creation time. TWeapon holds one
' weapon's icon texture, ammo counts and rating. TSlot groups weapons and loads its own border and
' background textures. Each new TSlot registers itself in the shared slotsList.
Imports GTA
Imports GTA.Native
Imports System.Math
Imports System.Windows.Forms
Imports System.IO
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Dmo

Partial Public Class WatchDogsMod
    Inherits Script


    ''' <summary>
    ''' Classifies how a weapon's ammunition is counted. The default for TWeapon is bullets.
    ''' </summary>
    Public Enum ammoType
        bullets     'rifles, pistols
        units       'launchers, bombs, molotovs
        none        'melee, non-lethals, mometar
        blackout    'gases
    End Enum
    Partial Private Class TPostHackFX
        Public base As Vector3
        Public hacker As Vector3
        Public posMedL As Vector3
        Public posMedR As Vector3
        Public width As Double = 2


        Public timeFX As DateTime

        ''' <summary>
        ''' The target is chosen in order: the item's object, then the item's vehicle, then the
        ''' given object, and otherwise a point 20 units along the camera direction from bone 1219.
        ''' Any exception is swallowed, so fields set before the failure keep their values.
        ''' </summary>
        Public Sub New(ByVal p As Ped, ByVal o As TItem, ByVal obj As GTA.Object)
            Try
                Dim v As Vector3, dist As Double
                If (o IsNot Nothing) Then
                    If (o.obj IsNot Nothing) Then
                        base = o.obj.GetOffsetPosition(o.iconOffset)
                    ElseIf (o.veh IsNot Nothing) Then
                        base = o.veh.GetOffsetPosition(o.iconOffset)
                    Else
                        base = p.GetBonePosition(CType(1219, Bone)) + Game.CurrentCamera.Direction * 20.0F
                    End If
                Else
                    If (obj IsNot Nothing) Then
                        base = obj.GetOffsetPosition(GTA.Vector3.WorldUp)
                    Else
                        base = p.GetBonePosition(CType(1219, Bone)) + Game.CurrentCamera.Direction * 20.0F
                    End If
                End If
                hacker = p.GetBonePosition(CType(1219, Bone))

                v = GTA.Vector3.Normalize(base - hacker)
                dist = base.DistanceTo(hacker)
                ' Each midpoint lies 0.3 plus a random 0.08 to 0.48 of the distance along the
                ' line, then gets a random scatter of up to 2. For example, with dist 10 and a
                ' random value of 0.5, it sits 0.3 + 10·0.7·0.4 = 3.1 units out.
                posMedL = (hacker + (v * 0.3F) + ((v * CSng(dist)) * CSng((TRandom.NextDouble + 0.2)) * 0.4F)).Around(CSng(2 * TRandom.NextDouble))
                posMedR = (hacker + (v * 0.3F) + ((v * CSng(dist)) * CSng((TRandom.NextDouble + 0.2)) * 0.4F)).Around(CSng(2 * TRandom.NextDouble))

                ' Only X and Y are replaced with screen coordinates, so Z still holds the world
                ' height.
                Dim pp As Vector2
                pp = myNative.CoordToScreen(base)
                base.X = pp.X
                base.Y = pp.Y
                pp = myNative.CoordToScreen(hacker)
                hacker.X = pp.X
                hacker.Y = pp.Y
                pp = myNative.CoordToScreen(posMedL)
                posMedL.X = pp.X
                posMedL.Y = pp.Y
                pp = myNative.CoordToScreen(posMedR)
                posMedR.X = pp.X
                posMedR.Y = pp.Y

                ' The upper bound of Next is exclusive, so the width is 2 to 5.
                width = TRandom.Next(2, 6)

                timeFX = Now
            Catch
            End Try
        End Sub
    End Class
    Private Class TWeapon
        Public weaponID As Weapon
        Public texImage As Texture
        Public sImage As String
        Public ammoTotal As Short
        Public ammoClip As Short
        Public ammoType As ammoType = ammoType.bullets
        Public bTextureOk As Boolean = False

        Public name As String
        Public stars As Short

        Public Sub New(ByVal sIcon As String, ByVal id As Weapon, ByVal sName As String, ByVal iStars As Short)
            Try
                name = sName
                stars = iStars
                sImage = sIcon
                texImage = New Texture(File.ReadAllBytes(sImage))
                bTextureOk = True
            Catch
            End Try
            ' This is set outside the Try, so weaponID is stored even when the icon file fails to
            ' load.
            weaponID = id
        End Sub
    End Class
    Private Class TSlot
        Public weapons As List(Of TWeapon) = New List(Of TWeapon)
        Public offset As Vector2
        Public weaponIndex As Short = -1
        Public texBorder As Texture
        Public texBackground As Texture
        Public sImage As String
        Public bTextureOk As Boolean = False
        Public heading As Double = -666
        Public arrowAddRotation As Double = 0
        Public arrowSizeMulti As Double = 1
        Public equippedGuns As Short = 0

        Public Sub New(ByVal sIcon As String)
            Try
                sImage = sIcon
                texBorder = New Texture(File.ReadAllBytes(sImage + "_border.png"))
                texBackground = New Texture(File.ReadAllBytes(sImage + "_backg.png"))
                bTextureOk = True
            Catch
            End Try
            ' The slot is registered even if texture loading failed, and then bTextureOk stays
            ' False.
            slotsList.Add(Me)
        End Sub
    End Class
End Class
