' Stand-in for the game (GTA IV's .NET ScriptHook): native calls answered from the stand-in's state.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Namespace GTA.Native

    Public Class Pointer
        Public ReadOnly Type As Type
        Public Value As Object

        Public Sub New(t As Type)
            Type = t
            Value = If(t.IsValueType, Activator.CreateInstance(t), Nothing)
        End Sub

        Friend Sub Put(v As Object)
            Value = If(v Is Nothing OrElse Type.IsInstanceOfType(v), v, Convert.ChangeType(v, Type, CultureInfo.InvariantCulture))
        End Sub

        Public Shared Widening Operator CType(p As Pointer) As Integer
            Return Convert.ToInt32(p.Value, CultureInfo.InvariantCulture)
        End Operator
        Public Shared Widening Operator CType(p As Pointer) As Single
            Return Convert.ToSingle(p.Value, CultureInfo.InvariantCulture)
        End Operator
        Public Shared Widening Operator CType(p As Pointer) As Boolean
            Return Convert.ToBoolean(p.Value, CultureInfo.InvariantCulture)
        End Operator
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            Natives.Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args() As Object) As T
            Dim r = Natives.Run(name, args)
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            Return CType(Convert.ChangeType(r, GetType(T), CultureInfo.InvariantCulture), T)
        End Function
    End Class

    Friend NotInheritable Class Natives
        Private Shared ReadOnly lastArgs As New Dictionary(Of String, String)

        Friend Shared Sub Reset()
            lastArgs.Clear()
        End Sub

        Private Shared Function Fmt(a As Object) As String
            If a Is Nothing Then Return "null"
            If TypeOf a Is Pointer Then Return "ptr"
            If TypeOf a Is Blip Then Return "blip" & Host.Blips.IndexOf(DirectCast(a, Blip))
            If TypeOf a Is Camera Then Return "camera"
            If TypeOf a Is Player Then Return "player"
            If TypeOf a Is AnimationSet Then Return DirectCast(a, AnimationSet).Name
            If TypeOf a Is Single OrElse TypeOf a Is Double Then Return CDbl(a).ToString("0.####", CultureInfo.InvariantCulture)
            Return Convert.ToString(a, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsQuery(n As String) As Boolean
            Return n.StartsWith("GET_") OrElse n.StartsWith("IS_") OrElse n.StartsWith("HAS_") OrElse n.StartsWith("ARE_")
        End Function

        Friend Shared Function Run(name As String, args As Object()) As Object
            Dim n = name.ToUpperInvariant()
            Dim shown = String.Join(" ", args.Select(AddressOf Fmt))
            Host.NativeLog.Add((n & " " & shown).TrimEnd())
            If Not IsQuery(n) Then
                Dim prev As String = Nothing
                If Not lastArgs.TryGetValue(n, prev) OrElse prev <> shown Then Host.Out(("native " & n & " " & shown).TrimEnd())
                lastArgs(n) = shown
            End If
            Return Answer(n, args)
        End Function

        Private Shared Function Ent(a As Object) As HandleObject
            If TypeOf a Is HandleObject Then Return DirectCast(a, HandleObject)
            If TypeOf a Is Player Then Return DirectCast(a, Player).Character
            Return Nothing
        End Function

        Private Shared Function P(a As Object) As Ped
            Return DirectCast(Ent(a), Ped)
        End Function

        Private Shared Function F(a As Object) As Single
            Return Convert.ToSingle(a, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function I(a As Object) As Integer
            Return Convert.ToInt32(a, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function V(a As Object(), k As Integer) As Vector3
            Return New Vector3(F(a(k)), F(a(k + 1)), F(a(k + 2)))
        End Function

        Private Shared Function AnimSet(a As Object) As String
            Return If(TypeOf a Is AnimationSet, DirectCast(a, AnimationSet).Name, CStr(a))
        End Function

        Private Shared Sub Put(a As Object(), k As Integer, value As Object)
            DirectCast(a(k), Pointer).Put(value)
        End Sub

        ' Natives that read or change kept state; Nothing lets the caller fall back to `answer`.
        Private Shared Function Answer(n As String, a As Object()) As Object
            Select Case n
                Case "SET_TIME_OF_DAY"
                    Host.DayTime = New TimeSpan(I(a(0)), I(a(1)), 0)
                Case "FORCE_WEATHER_NOW"
                    Host.Weather = CType(I(a(0)), Weather)
                Case "REQUEST_SCRIPT"
                    Host.Loaded.Add("script:" & CStr(a(0)).ToLowerInvariant())
                Case "HAS_SCRIPT_LOADED"
                    Return Host.Loaded.Contains("script:" & CStr(a(0)).ToLowerInvariant())
                Case "REQUEST_ANIMS"
                    Host.Loaded.Add("anims:" & CStr(a(0)).ToLowerInvariant())
                Case "HAVE_ANIMS_LOADED"
                    Return Host.Loaded.Contains("anims:" & CStr(a(0)).ToLowerInvariant())
                Case "START_NEW_SCRIPT"
                    Host.ScriptsRunning.Add(CStr(a(0)).ToLowerInvariant())
                Case "TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME"
                    Host.ScriptsRunning.RemoveAll(Function(s) s = CStr(a(0)).ToLowerInvariant())
                Case "GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT"
                    Return Host.ScriptsRunning.Where(Function(s) s = CStr(a(0)).ToLowerInvariant()).Count()
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    ' The text only goes to the output as a "print:" line, unlike the game, which
                    ' shows it on screen.
                    Host.Out("print: " & CStr(a(1)))
                Case "HAS_CHAR_BEEN_DAMAGED_BY_CHAR"
                    Return Ent(a(0)).LastDamagedBy IsNot Nothing AndAlso Ent(a(0)).LastDamagedBy Is Ent(a(1))
                Case "CLEAR_CHAR_LAST_DAMAGE_ENTITY"
                    Ent(a(0)).LastDamagedBy = Nothing
                Case "DAMAGE_CHAR"
                    Ent(a(0)).Health -= I(a(1))
                Case "GET_OBJECT_FRAGMENT_DAMAGE_HEALTH"
                    Return Ent(a(0)).FragmentHealth
                Case "IS_PED_ATTACHED_TO_ANY_CAR"
                    Return TypeOf Ent(a(0)).AttachedTo Is Vehicle
                Case "IS_PED_FLEEING"
                    Return P(a(0)).Task.Current.StartsWith("FleeFromChar")
                Case "TASK_SMART_FLEE_CHAR"
                    P(a(0)).Task.FleeFromChar(P(a(1)))
                Case "ATTACH_PED_TO_CAR", "ATTACH_OBJECT_TO_OBJECT"
                    Ent(a(0)).AttachTo(Ent(a(1)), V(a, 3))
                Case "ATTACH_OBJECT_TO_PED_PHYSICALLY"
                    Ent(a(0)).AttachTo(Ent(a(1)), V(a, 4))
                Case "WARP_CHAR_INTO_CAR"
                    DirectCast(Ent(a(1)), Vehicle).PutPed(P(a(0)), VehicleSeat.Driver)
                Case "IS_CHAR_IN_CAR"
                    Return P(a(0)).CurrentVehicle Is Ent(a(1))
                Case "WARP_CHAR_FROM_CAR_TO_COORD"
                    P(a(0)).LeaveVehicle()
                    P(a(0)).Position = V(a, 1)
                Case "LOCK_CAR_DOORS"
                    DirectCast(Ent(a(0)), Vehicle).DoorLock = I(a(1))
                Case "IS_CHAR_PLAYING_ANIM"
                    Return P(a(0)).Animation.Matches(AnimSet(a(1)), CStr(a(2)))
                Case "GET_CHAR_ANIM_CURRENT_TIME"
                    Put(a, 3, P(a(0)).Animation.GetTime(AnimSet(a(1)), CStr(a(2))))
                Case "SET_CHAR_ANIM_SPEED"
                    P(a(0)).Animation.SetSpeed(AnimSet(a(1)), CStr(a(2)), F(a(3)))
                Case "SET_CHAR_ANIM_CURRENT_TIME"
                    P(a(0)).Animation.SetTime(AnimSet(a(1)), CStr(a(2)), F(a(3)))
                Case "SET_ANIM_GROUP_FOR_CHAR"
                    P(a(0)).AnimGroup = CStr(a(1))
                Case "GET_PLAYER_ID"
                    Return 0
                Case "STORE_WANTED_LEVEL"
                    Put(a, 1, Host.WantedLevel)
                Case "ALTER_WANTED_LEVEL"
                    Host.PendingWantedLevel = I(a(1))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                    Host.WantedLevel = Host.PendingWantedLevel
                Case "CLEAR_WANTED_LEVEL"
                    Host.WantedLevel = 0 : Host.PendingWantedLevel = 0
                Case "ADD_BLIP_FOR_COORD"
                    Put(a, 3, New Blip(Nothing, V(a, 0)))
                Case "SET_BLIP_COORDINATES"
                    DirectCast(a(0), Blip).Position = V(a, 1)
                Case "CHANGE_BLIP_ALPHA"
                    DirectCast(a(0), Blip).Alpha = I(a(1))
                Case "GET_GAME_CAM"
                    Put(a, 0, Host.GameCamera)
                Case "ATTACH_CAM_TO_VEHICLE", "ATTACH_CAM_TO_PED"
                    DirectCast(a(0), Camera).AttachedTo = Ent(a(1))
                Case "UNATTACH_CAM"
                    DirectCast(a(0), Camera).AttachedTo = Nothing
                Case "SET_CAM_ATTACH_OFFSET_IS_RELATIVE"
                    DirectCast(a(0), Camera).OffsetRelative = I(a(1)) <> 0
                Case "SET_CAM_ATTACH_OFFSET"
                    DirectCast(a(0), Camera).AttachOffset = V(a, 1)
                Case "GET_GAME_VIEWPORT_ID"
                    Put(a, 0, 1)
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Dim sp As Drawing.PointF, depth As Single
                    If Not Game.CurrentCamera.Project(V(a, 0), sp, depth) Then sp = New Drawing.PointF(-1280, -720)
                    Put(a, 4, sp.X / 1280) : Put(a, 5, sp.Y / 720)
                Case "CAM_IS_SPHERE_VISIBLE"
                    Dim sp As Drawing.PointF, depth As Single
                    Dim cam = DirectCast(a(0), Camera)
                    If Not cam.Project(V(a, 1), sp, depth) Then Return False
                    Dim m = F(a(4)) * cam.Focal() / depth
                    Return sp.X >= -m AndAlso sp.X <= 1280 + m AndAlso sp.Y >= -m AndAlso sp.Y <= 720 + m
                Case "GET_GROUND_Z_FOR_3D_COORD"
                    ' The ground height is always written as 0 here, unlike the game, which gives
                    ' the height of the ground under the point.
                    Put(a, 3, 0.0F)
                Case "START_PTFX_ON_PED_BONE"
                    ' No effect is shown here; each call only returns the next number of a counter
                    ' that Reset sets back to 0, unlike the game, which starts a particle effect
                    ' on the ped.
                    Host.EffectCounter += 1
                    Return Host.EffectCounter
                Case "DRAW_RECT"
                    Host.FrameRects.Add(New KeyValuePair(Of Drawing.RectangleF, Drawing.Color)(
                        New Drawing.RectangleF(F(a(0)) * 1280, F(a(1)) * 720, F(a(2)) * 1280, F(a(3)) * 720), Drawing.Color.FromArgb(I(a(7)), I(a(4)), I(a(5)), I(a(6)))))
                Case "GET_MOUSE_INPUT"
                    Put(a, 0, Host.MouseMove.X) : Put(a, 1, Host.MouseMove.Y)
                Case "IS_BUTTON_PRESSED"
                    ' The pad argument a(0) is ignored, and only the button number is looked up
                    ' among the held buttons, unlike the game, which checks the button on the
                    ' given pad.
                    Return Host.HeldButtons.Contains(I(a(1)))
                Case "GET_GAME_TIMER"
                    Put(a, 0, Host.GameTimer)
                Case Else
                    Dim v As Object = Nothing
                    If Host.Answers.TryGetValue(n, v) Then
                        Dim ptr = a.OfType(Of Pointer)().FirstOrDefault()
                        If ptr IsNot Nothing Then ptr.Put(v)
                        Return v
                    End If
                    Return If(IsQuery(n), CObj(0), Nothing)
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
