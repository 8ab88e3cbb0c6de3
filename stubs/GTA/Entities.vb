' Stand-in for the game (GTA IV's .NET ScriptHook): the world's numbered entities, models, blips.
Imports System.Collections.Generic
Imports System.Linq

Namespace GTA

    Public Class HandleObject
        Public ReadOnly Number As Integer
        Public ReadOnly Kind As String
        Public Model As Model
        Public Deleted As Boolean
        Public Health As Integer
        Public Velocity As Vector3
        Public Visible As Boolean = True
        Public FreezePosition As Boolean
        Public CurrentRoom As Integer
        Public Rotation As Vector3
        Public AttachedTo As HandleObject
        Public AttachOffset As Vector3
        Public LastDamagedBy As HandleObject
        Public Collision As Boolean = True
        Friend FragmentHealth As Single = 1
        Private pos As Vector3

        Friend Sub New(kind As String, model As Model, position As Vector3, heading As Single, health As Integer)
            Me.Kind = kind : Me.Model = model : pos = position : Rotation.Z = heading : Me.Health = health
            Number = Host.Entities.Count
            Host.Entities.Add(Me)
            Host.Out(String.Format("created {0} {1} {2} at {3}", Number, kind, model.Name, position))
        End Sub

        Public Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Heading
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation.Z = value
            End Set
        End Property

        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(New Vector3(Rotation.X, 0, Heading))
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, Rotation.Y)
            End Set
        End Property

        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim f = Helper.HeadingToDirection(Heading)
            Dim r = New Vector3(f.Y, -f.X, 0)
            Return Position + r * offset.X + f * offset.Y + Vector3.WorldUp * offset.Z
        End Function

        Public Function Exists() As Boolean
            Return Not Deleted
        End Function

        Public Sub Delete()
            If Deleted Then Return
            Deleted = True
            Host.Out(String.Format("deleted {0} {1} {2}", Number, Kind, Model.Name))
        End Sub

        ''' <summary>
        ''' NoLongerNeeded does nothing in this stub, while in the real library it gives up the
        ''' script's hold on the entity so the game can clean it up later.
        ''' </summary>
        Public Sub NoLongerNeeded()
        End Sub

        ''' <summary>
        ''' This stub ignores the rotation argument and only adds the force to Velocity, while the
        ''' real call passes both force and rotation to the game's physics.
        ''' </summary>
        Public Sub ApplyForce(force As Vector3, Optional rotation As Vector3 = Nothing)
            If Not FreezePosition Then Velocity += force
        End Sub

        Public Sub ApplyForceRelative(force As Vector3, Optional rotation As Vector3 = Nothing)
            ApplyForce(GetOffsetPosition(force) - Position)
        End Sub

        Public Sub Detach()
            pos = Position
            AttachedTo = Nothing
        End Sub

        Friend Sub AttachTo(parent As HandleObject, offset As Vector3)
            pos = Position
            AttachedTo = parent : AttachOffset = offset
        End Sub

        Public Function AttachBlip() As Blip
            Return New Blip(Me, Position)
        End Function

        Public isRequiredForMission As Boolean

        Public ReadOnly Property isOnScreen As Boolean
            Get
                Dim sp As Drawing.PointF, depth As Single
                Return Visible AndAlso Game.CurrentCamera.Project(Position, sp, depth) AndAlso sp.X >= 0 AndAlso sp.X <= 1280 AndAlso sp.Y >= 0 AndAlso sp.Y <= 720
            End Get
        End Property

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' MakeProofTo has an empty body in this stub, so no proofs are set, while the real call
        ''' makes the entity immune to the chosen kinds of damage.
        ''' </summary>
        Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, collisions As Boolean, melee As Boolean)
        End Sub

        Public Shared Operator =(a As HandleObject, b As HandleObject) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As HandleObject, b As HandleObject) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return Kind & " " & Number
        End Function
    End Class

    Public Class Ped
        Inherits HandleObject
        Public PedType As PedType = PedType.CivMale
        Public Gender As Gender = Gender.Male
        Public RelationshipGroup As RelationshipGroup
        Public PreventRagdoll As Boolean
        Public WillFlyThroughWindscreen As Boolean = True
        Public ReadOnly Weapons As WeaponCollection
        Public ReadOnly Task As PedTasks
        Public ReadOnly Animation As PedAnimation
        Public ReadOnly Euphoria As Euphoria
        Public CurrentVehicle As Vehicle
        Friend RagdollUntil As Date
        Friend AnimGroup As String

        Friend Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New("ped", model, position, heading, 200)
            Weapons = New WeaponCollection(Me)
            Task = New PedTasks(Me)
            Animation = New PedAnimation(Me)
            Euphoria = New Euphoria(Me)
        End Sub

        ''' <summary>
        ''' This stub gives bone positions as fixed offsets above Position, while the real library
        ''' reads each bone's position from the ped's skeleton in the game.
        ''' </summary>
        Public Function GetBonePosition(b As Bone) As Vector3
            Select Case b
                Case Bone.Head : Return Position + Vector3.WorldUp * 0.7F
                Case Bone.Root : Return Position
                Case Else : Return Position + Vector3.WorldUp * 0.3F
            End Select
        End Function

        Friend Sub LeaveVehicle()
            If CurrentVehicle IsNot Nothing Then
                For Each k In CurrentVehicle.Seats.Where(Function(x) x.Value Is Me).Select(Function(x) x.Key).ToList()
                    CurrentVehicle.Seats.Remove(k)
                Next
            End If
            CurrentVehicle = Nothing
            Detach()
        End Sub

        ''' <summary>
        ''' ChangeRelationship does nothing in this stub, while the real method sets the ped's
        ''' relationship toward the group.
        ''' </summary>
        Public Sub ChangeRelationship(group As RelationshipGroup, level As Relationship)
        End Sub

        Public Property isRagdoll As Boolean
            Get
                Return Now < RagdollUntil
            End Get
            Set(value As Boolean)
                RagdollUntil = If(value AndAlso Not PreventRagdoll, Date.MaxValue, Date.MinValue)
            End Set
        End Property
        Public ReadOnly Property isInAir As Boolean
            Get
                Return Position.Z > 0.5F AndAlso CurrentVehicle Is Nothing AndAlso AttachedTo Is Nothing
            End Get
        End Property
        ''' <summary>
        ''' isInWater is always False in this stub, and so is isInMeleeCombat below, while the real
        ''' properties ask the game for the ped's current state.
        ''' </summary>
        Public ReadOnly Property isInWater As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property isInMeleeCombat As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property isSittingInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Vehicle
        Inherits HandleObject
        Public EngineRunning As Boolean
        Public EngineHealth As Single = 1000
        Public PetrolTankHealth As Single = 1000
        Public DoorLock As Integer
        Friend ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)

        Friend Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New("vehicle", model, position, heading, 1000)
        End Sub

        ' A train's speed is signed: negative while it runs backwards along its track.
        Public Property Speed As Single
            Get
                If Model.isTrain Then Return Velocity.X * Direction.X + Velocity.Y * Direction.Y + Velocity.Z * Direction.Z
                Return Velocity.Length()
            End Get
            Set(value As Single)
                Velocity = Direction * value
            End Set
        End Property

        ''' <summary>
        ''' This stub only checks the height, while the real property asks the game whether every
        ''' wheel is touching the ground.
        ''' </summary>
        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                Return Position.Z <= 0.5F
            End Get
        End Property

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            If Seats.TryGetValue(seat, p) AndAlso p.Exists() AndAlso p.CurrentVehicle Is Me Then Return p
            Return Nothing
        End Function

        Public ReadOnly Property Driver As Ped
            Get
                Return GetPedOnSeat(VehicleSeat.Driver)
            End Get
        End Property

        Friend Sub PutPed(p As Ped, seat As VehicleSeat)
            p.LeaveVehicle()
            Seats(seat) = p
            p.CurrentVehicle = Me
            p.AttachTo(Me, Vector3.Zero)
        End Sub
    End Class

    Public Class [Object]
        Inherits HandleObject

        Friend Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New("object", model, position, heading, 1000)
        End Sub

        Friend Sub New(kind As String, model As Model, position As Vector3)
            MyBase.New(kind, model, position, 0, 1000)
        End Sub

        Public Sub AttachToPed(p As Ped, b As Bone, offset As Vector3, rotation As Vector3)
            AttachTo(p, p.GetBonePosition(b) - p.Position + offset)
        End Sub
    End Class

    ' A pickup lies in the world as an object (money as a cash pile).
    Public Class Pickup
        Inherits [Object]

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New("pickup", model, position)
        End Sub

        ''' <summary>
        ''' This stub ignores the ammo argument, while the real weapon pickup carries that much
        ''' ammo.
        ''' </summary>
        Public Shared Function CreateWeaponPickup(pos As Vector3, w As Weapon, ammo As Integer) As Pickup
            Return New Pickup(New Model("pickup_" & w.ToString().ToLowerInvariant()), pos)
        End Function

        ''' <summary>
        ''' This stub ignores the amount, so every money pickup is the same cash pile, while the
        ''' real pickup gives that sum of money.
        ''' </summary>
        Public Shared Function CreateMoneyPickup(pos As Vector3, amount As Integer) As Pickup
            Return New Pickup(New Model("cj_cash_pile_1"), pos)
        End Function
    End Class

    Public Class Model
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ' The game's model hash: Jenkins one-at-a-time over the lower-case name.
        Public ReadOnly Property Hash As Integer
            Get
                Dim h As UInteger = 0
                For Each c In Name.ToLowerInvariant()
                    h = CUInt((h + AscW(c)) And UInteger.MaxValue)
                    h = CUInt((h + (CULng(h) << 10)) And UInteger.MaxValue)
                    h = h Xor (h >> 6)
                Next
                h = CUInt((h + (CULng(h) << 3)) And UInteger.MaxValue)
                h = h Xor (h >> 11)
                h = CUInt((h + (CULng(h) << 15)) And UInteger.MaxValue)
                Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
            End Get
        End Property

        Public ReadOnly Property isTrain As Boolean
            Get
                Return Name.ToLowerInvariant().StartsWith("subway") OrElse Name.ToLowerInvariant() = "cablecar"
            End Get
        End Property

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return {"annihilator", "maverick", "polmav", "tourmav", "buzzard", "swift", "skylift"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property

        Public ReadOnly Property isBoat As Boolean
            Get
                Return {"dinghy", "jetmax", "marquis", "predator", "reefer", "squalo", "tropic", "tuga"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property

        Public ReadOnly Property isBike As Boolean
            Get
                Return {"bobber", "faggio", "hellfury", "nrg900", "pcj", "sanchez", "zombieb"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property

        ''' <summary>
        ''' GetDimensions always gives 1 by 1 by 1 in this stub, while the real call returns the
        ''' model's actual size.
        ''' </summary>
        Public Function GetDimensions() As Vector3
            Return New Vector3(1, 1, 1)
        End Function

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return String.Equals(a?.Name, b?.Name, StringComparison.OrdinalIgnoreCase)
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Player
        Public CanControlCharacter As Boolean = True
        Public IgnoredByEveryone As Boolean

        Public ReadOnly Property Character As Ped
            Get
                Return DirectCast(Host.Entities(0), Ped)
            End Get
        End Property
    End Class

    Public Class Blip
        Public Color As BlipColor
        Public Icon As BlipIcon
        Public Scale As Single = 1
        Public Name As String
        Public Display As BlipDisplay
        Public Alpha As Integer = 255
        Public ReadOnly Entity As HandleObject
        Private deleted As Boolean
        Private pos As Vector3

        Friend Sub New(entity As HandleObject, position As Vector3)
            Me.Entity = entity : pos = position
            Host.Blips.Add(Me)
        End Sub

        Public Property Position As Vector3
            Get
                Return If(Entity Is Nothing, pos, Entity.Position)
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property

        Public Function Exists() As Boolean
            Return Not deleted AndAlso (Entity Is Nothing OrElse Entity.Exists())
        End Function

        Public Sub Delete()
            deleted = True
            Host.Blips.Remove(Me)
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Euphoria
        Public ReadOnly BeingShot As EuphoriaMove
        Public ReadOnly PedalLegs As EuphoriaMove

        Friend Sub New(p As Ped)
            BeingShot = New EuphoriaMove(p)
            PedalLegs = New EuphoriaMove(p)
        End Sub
    End Class

    Public Class EuphoriaMove
        Private ReadOnly ped As Ped

        Friend Sub New(p As Ped)
            ped = p
        End Sub

        Public Sub Start(Optional ms As Integer = 1000)
            If Not ped.PreventRagdoll Then ped.RagdollUntil = Now.AddMilliseconds(ms)
        End Sub
    End Class

    ' Tasks are kept as the name of the last one given.
    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public Current As String = ""
        Public AlwaysKeepTask As Boolean

        Friend Sub New(p As Ped)
            ped = p
        End Sub

        Public Sub ClearAll()
            Current = ""
        End Sub

        ' Also pulls the ped out of its vehicle at once.
        Public Sub ClearAllImmediately()
            Current = ""
            ped.LeaveVehicle()
            ped.Animation.Clear()
        End Sub

        Public Sub RunTo(target As Vector3, Optional ignorePaths As Boolean = False)
            Current = "RunTo " & target.ToString()
        End Sub

        Public Sub FleeFromChar(p As Ped)
            Current = "FleeFromChar " & p.Number
        End Sub

        Public Sub CruiseWithVehicle(v As Vehicle, speed As Single, obeyTrafficLaws As Boolean)
            Current = "CruiseWithVehicle " & v.Number
        End Sub

        Public Sub DriveTo(target As Vector3, speed As Single, obeyTrafficLaws As Boolean)
            Current = "DriveTo " & target.ToString()
        End Sub

        Public Sub Wait(ms As Integer)
            Current = "Wait " & ms
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly ped As Ped
        Friend ReadOnly Ammo As New Dictionary(Of Weapon, Integer)
        Friend ReadOnly Clip As New Dictionary(Of Weapon, Integer)
        Friend Selected As Weapon = Weapon.Unarmed

        Friend Sub New(p As Ped)
            ped = p
        End Sub

        Default Public ReadOnly Property Item(w As Weapon) As WeaponInfo
            Get
                Return New WeaponInfo(Me, w)
            End Get
        End Property

        Public ReadOnly Property Current As WeaponInfo
            Get
                Return Item(Selected)
            End Get
        End Property
    End Class

    Public Class WeaponInfo
        Private ReadOnly owner As WeaponCollection
        Public ReadOnly Type As Weapon

        Friend Sub New(owner As WeaponCollection, w As Weapon)
            Me.owner = owner : Type = w
        End Sub

        Public Property Ammo As Integer
            Get
                Dim a As Integer
                owner.Ammo.TryGetValue(Type, a)
                Return a
            End Get
            Set(value As Integer)
                owner.Ammo(Type) = value
            End Set
        End Property

        Public Property AmmoInClip As Integer
            Get
                Dim a As Integer
                owner.Clip.TryGetValue(Type, a)
                Return a
            End Get
            Set(value As Integer)
                owner.Clip(Type) = value
            End Set
        End Property

        Public Sub [Select]()
            owner.Selected = Type
        End Sub

        Public Shared Widening Operator CType(w As WeaponInfo) As Weapon
            Return w.Type
        End Operator
        Public Shared Operator =(a As WeaponInfo, b As Weapon) As Boolean
            Return a.Type = b
        End Operator
        Public Shared Operator <>(a As WeaponInfo, b As Weapon) As Boolean
            Return a.Type <> b
        End Operator
        Public Shared Operator =(a As Weapon, b As WeaponInfo) As Boolean
            Return a = b.Type
        End Operator
        Public Shared Operator <>(a As Weapon, b As WeaponInfo) As Boolean
            Return a <> b.Type
        End Operator
    End Class

    ' A ped plays one animation at a time; it lasts one second at speed 1 (time runs from 0 to 1).
    ' Flag Unknown01 loops it, Unknown05 holds its last frame.
    Public Class PedAnimation
        Private ReadOnly ped As Ped
        Friend SetName As String, Name As String
        Friend Flags As AnimationFlags
        Private baseTime As Date, basePhase, speed As Double

        Friend Sub New(p As Ped)
            ped = p
        End Sub

        Public Sub Play(aSet As AnimationSet, animName As String, blendSpeed As Single, Optional flags As AnimationFlags = 0)
            Clear()
            If String.IsNullOrEmpty(animName) Then Return
            SetName = aSet.Name : Name = animName : Me.Flags = flags
            baseTime = Now : basePhase = 0 : speed = 1
        End Sub

        Friend Sub Clear()
            SetName = Nothing : Name = Nothing
        End Sub

        Friend Function Phase() As Double
            If Name Is Nothing Then Return -1
            Dim p = basePhase + Now.Subtract(baseTime).TotalSeconds * speed
            If p >= 1 Then
                If (Flags And AnimationFlags.Unknown01) <> 0 Then Return p - System.Math.Floor(p)
                If (Flags And AnimationFlags.Unknown05) <> 0 Then Return 1
                Clear()
                Return -1
            End If
            Return p
        End Function

        ' The move group's "idle" plays underneath whenever the ped stands still on foot.
        Friend Function Matches(setName As String, animName As String) As Boolean
            If String.Equals(animName, "idle", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(setName, If(ped.AnimGroup, "move_player"), StringComparison.OrdinalIgnoreCase) Then
                Return ped.CurrentVehicle Is Nothing AndAlso ped.Velocity.Length() < 0.5F
            End If
            Return Phase() >= 0 AndAlso String.Equals(setName, Me.SetName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(animName, Name, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function isPlaying(aSet As AnimationSet, animName As String) As Boolean
            Return Matches(aSet.Name, animName)
        End Function

        Public Function GetCurrentAnimationTime(aSet As AnimationSet, animName As String) As Single
            Return CSng(If(Matches(aSet.Name, animName), Phase(), 0))
        End Function

        Friend Sub SetSpeed(setName As String, animName As String, newSpeed As Double)
            If Not Matches(setName, animName) Then Return
            basePhase = Phase() : baseTime = Now : speed = newSpeed
        End Sub

        Friend Sub SetTime(setName As String, animName As String, t As Double)
            If Not Matches(setName, animName) Then Return
            basePhase = t : baseTime = Now
        End Sub

        Friend Function GetTime(setName As String, animName As String) As Double
            Return If(Matches(setName, animName), Phase(), 0)
        End Function
    End Class

End Namespace
