' Stand-in for the game (GTA IV's .NET ScriptHook): Game, World and cameras.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class GameConsole
        Public Sub Print(s As String)
            ' Print only writes a "console: " line through Host.Out, whereas the game shows the
            ' text in the ScriptHook in-game console.
            Host.Out("console: " & s)
        End Sub
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole()
        Public Shared CurrentEpisode As GameEpisode = GameEpisode.GTAIV

        Public Shared ReadOnly Property Resolution As Drawing.Size
            Get
                ' Resolution is fixed at 1280x720 in this stub, whereas the game reports its
                ' actual screen resolution.
                Return New Drawing.Size(1280, 720)
            End Get
        End Property

        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return Host.LocalPlayer
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Dim c = Host.Cameras.FindLast(Function(x) x.isActive AndAlso x.Exists())
                Return If(c, Host.GameCamera)
            End Get
        End Property

        Public Shared Function isGameKeyPressed(k As GameKey) As Boolean
            Return Host.HeldGameKeys.Contains(k)
        End Function

        Public Shared Function isKeyPressed(k As Keys) As Boolean
            Return Host.HeldKeys.Contains(k)
        End Function

        Public Shared Function GetWaypoint() As Blip
            Return If(Host.Waypoint IsNot Nothing AndAlso Host.Waypoint.Exists(), Host.Waypoint, Nothing)
        End Function

        Public Shared Sub WaitInCurrentScript(ms As Integer)
            Host.Wait(ms)
        End Sub
    End Class

    Public NotInheritable Class World
        Public Shared Property CurrentDayTime As TimeSpan
            Get
                Return Host.DayTime
            End Get
            Set(value As TimeSpan)
                Host.DayTime = value
            End Set
        End Property

        Public Shared Property Weather As Weather
            Get
                Return Host.Weather
            End Get
            Set(value As Weather)
                Host.Weather = value
            End Set
        End Property

        Public Shared Function CreatePed(m As Model, pos As Vector3) As Ped
            Return New Ped(m, pos, 0)
        End Function

        Public Shared Function CreateObject(m As Model, pos As Vector3) As [Object]
            Return New [Object](m, pos, 0)
        End Function

        Private Shared Function Alive(Of T As HandleObject)() As IEnumerable(Of T)
            Return Host.Entities.OfType(Of T)().Where(Function(e) e.Exists())
        End Function

        Public Shared Function GetAllObjects(m As Model) As [Object]()
            Return Alive(Of [Object])().Where(Function(o) o.Model = m).ToArray()
        End Function

        Public Shared Function GetPeds(pos As Vector3, radius As Single) As Ped()
            Return Alive(Of Ped)().Where(Function(p) p.Position.DistanceTo(pos) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(pos As Vector3, radius As Single, Optional m As Model = Nothing) As Vehicle()
            Return Alive(Of Vehicle)().Where(Function(v) v.Position.DistanceTo(pos) <= radius AndAlso (m Is Nothing OrElse v.Model = m)).ToArray()
        End Function

        ' The stand-in has no road map: the street and the pavement are the ground below a point.
        Public Shared Function GetNextPositionOnStreet(pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function

        Public Shared Function GetNextPositionOnPavement(pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function

        Public Shared Sub AddExplosion(pos As Vector3, type As ExplosionType, power As Single, playSound As Boolean, noVisual As Boolean, cameraShake As Single)
            ' AddExplosion only logs the position and power. Type, sound, visuals and camera shake
            ' are ignored and nothing in the world is damaged, unlike the game, which creates a
            ' real explosion.
            Host.Out(String.Format(Globalization.CultureInfo.InvariantCulture, "explosion at {0} power {1}", pos, power))
        End Sub
    End Class

    ' The game camera follows the player; script cameras become current when activated.
    Public Class Camera
        Public FOV As Single = 45
        Public Roll As Single
        Private rot As Vector3
        Public isActive As Boolean
        Friend AttachedTo As HandleObject
        Friend AttachOffset As Vector3
        Friend OffsetRelative As Boolean
        Friend ReadOnly IsGame As Boolean
        Private pos As Vector3
        Private deleted As Boolean

        Public Sub New()
            Host.Cameras.Add(Me)
        End Sub

        Friend Sub New(gameCamera As Boolean)
            IsGame = gameCamera
        End Sub

        Public Property Position As Vector3
            Get
                If IsGame Then
                    Dim p = Host.LocalPlayer.Character
                    Return p.Position - Helper.HeadingToDirection(p.Heading) * 4 + Vector3.WorldUp * 1.5F
                End If
                If AttachedTo IsNot Nothing Then
                    Return If(OffsetRelative, AttachedTo.GetOffsetPosition(AttachOffset), AttachedTo.Position + AttachOffset)
                End If
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property

        Public Property Rotation As Vector3
            Get
                If IsGame Then Return New Vector3(0, 0, Host.LocalPlayer.Character.Heading)
                Return rot
            End Get
            Set(value As Vector3)
                rot = value
            End Set
        End Property

        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, Roll)
            End Set
        End Property

        Public Sub Activate()
            isActive = True
        End Sub

        Public Sub Deactivate()
            isActive = False
        End Sub

        Public Sub Delete()
            deleted = True : isActive = False
            Host.Cameras.Remove(Me)
        End Sub

        Public Function Exists() As Boolean
            Return Not deleted
        End Function

        ' Pinhole projection onto the 1280x720 screen; False when the point is behind the camera.
        Friend Function Focal() As Single
            Return CSng(360 / System.Math.Tan(Helper.DegreeToRadian(FOV) / 2))
        End Function

        Friend Function Project(p As Vector3, ByRef screen As Drawing.PointF, ByRef depth As Single) As Boolean
            Dim f = Vector3.Normalize(Direction)
            Dim r = Vector3.Normalize(New Vector3(f.Y, -f.X, 0))
            If r.Length() = 0 Then r = New Vector3(1, 0, 0)
            Dim u = New Vector3(r.Y * f.Z - r.Z * f.Y, r.Z * f.X - r.X * f.Z, r.X * f.Y - r.Y * f.X)
            Dim d = p - Position
            depth = d.X * f.X + d.Y * f.Y + d.Z * f.Z
            If depth <= 0.05 Then Return False
            Dim focal = Me.Focal()
            screen = New Drawing.PointF(CSng(640 + (d.X * r.X + d.Y * r.Y + d.Z * r.Z) / depth * focal), CSng(360 - (d.X * u.X + d.Y * u.Y + d.Z * u.Z) / depth * focal))
            Return True
        End Function
    End Class

End Namespace
