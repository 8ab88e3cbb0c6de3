Imports GTA
Imports System.Drawing
Imports NAudio.Wave

''' <summary>
''' The mod's layer over the game's natives. A ped argument of Nothing means the player.
''' </summary>
Public Class SomeNativeCalls

    ''' <summary>
    ''' Each instance has its own CustomIniFile. The relative path resolves against the process's
    ''' current directory.
    ''' </summary>
    Public mainSettings As New CustomIniFile(".\scripts\Watch Dogs mod\settings.ini")

    ' The HUD is laid out for 1280x720 and scaled per axis.
    Public Function getWidthCoef() As Single
        ' For example, at 1920x1080 both this and getHeightCoef give 1.5.
        Return Game.Resolution.Width / 1280.0F
    End Function

    Public Function getHeightCoef() As Single
        Return Game.Resolution.Height / 720.0F
    End Function

    ''' <summary>Pixel position of a world point through the current camera.</summary>
    Public Function CoordToScreen(ByVal pos As Vector3) As Vector2
        Dim vp As New Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_GAME_VIEWPORT_ID", vp)
        Dim x As New Native.Pointer(GetType(Single))
        Dim y As New Native.Pointer(GetType(Single))
        ' The outputs are multiplied by the resolution, so they are used as 0 to 1 screen
        ' fractions. For example, 0.5, 0.5 at 1280x720 gives pixel 640, 360.
        Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, CInt(vp.Value), x, y)
        Return New Vector2(CSng(x.Value) * Game.Resolution.Width, CSng(y.Value) * Game.Resolution.Height)
    End Function

    ''' <summary>True when a sphere around pos is in view of the current camera (or of the game camera).</summary>
    Public Function isCoordVisible(ByVal pos As Vector3, ByVal radius As Single, ByVal useCurrentCam As Boolean) As Boolean
        Dim cam As Camera = If(useCurrentCam, Game.CurrentCamera, game_camera())
        ' With no camera to test against, the point counts as not visible.
        If cam Is Nothing Then Return False
        Return Native.Function.Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", cam, pos.X, pos.Y, pos.Z, radius)
    End Function

    ' Radar centre and size in pixels (bottom left, round: both sides scale with the height).
    Public ReadOnly Property radarSize As Vector2
        Get
            ' Both sides use the height coefficient, so the radar stays round. At 1920x1080 it is
            ' 277.5 pixels across.
            Return New Vector2(185 * getHeightCoef(), 185 * getHeightCoef())
        End Get
    End Property

    Public ReadOnly Property radarPos As Vector2
        Get
            ' The centre sits 40 scaled pixels from the left edge and 35 above the bottom, each
            ' plus half the size. At 1280x720 that is (132.5, 592.5).
            Return New Vector2(40 * getWidthCoef() + radarSize.X * 0.5F, Game.Resolution.Height - 35 * getHeightCoef() - radarSize.Y * 0.5F)
        End Get
    End Property

    Public Sub NoLongerNeededSafely(ByVal o As Object)
        ' Any other type, including Nothing, does nothing. Errors from the existence checks or the
        ' natives are swallowed, so callers can pass handles that have already gone.
        Try
            If TypeOf o Is Ped Then
                If CType(o, Ped).Exists() Then Native.Function.Call("MARK_CHAR_AS_NO_LONGER_NEEDED", o)
            ElseIf TypeOf o Is Vehicle Then
                If CType(o, Vehicle).Exists() Then Native.Function.Call("MARK_CAR_AS_NO_LONGER_NEEDED", o)
            ElseIf TypeOf o Is GTA.Object Then
                If CType(o, GTA.Object).Exists() Then Native.Function.Call("MARK_OBJECT_AS_NO_LONGER_NEEDED", o)
            End If
        Catch
        End Try
    End Sub

    Private Shared Function pedOrPlayer(ByVal p As Ped) As Ped
        ' Every ped parameter here that goes through this helper treats Nothing as the local
        ' player's character.
        If p Is Nothing Then Return Game.LocalPlayer.Character
        Return p
    End Function

    ''' <summary>True while the animation plays and its progress (0..1) has not passed maxProgress.</summary>
    Public Function isPlayingAnim(ByVal p As Ped, ByVal animSet As String, ByVal animName As String, ByVal maxProgress As Double) As Boolean
        p = pedOrPlayer(p)
        ' The current time is only read for an animation that is actually playing. Otherwise the
        ' result is False straight away.
        If Not Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", p, animSet, animName) Then Return False
        Dim t As New Native.Pointer(GetType(Single))
        Native.Function.Call("GET_CHAR_ANIM_CURRENT_TIME", p, animSet, animName, t)
        ' The takedown loops rely on this. With maxProgress 0.21, a loop keeps waiting until the
        ' animation reaches 21 percent.
        Return CSng(t.Value) < maxProgress
    End Function

    ''' <summary>Loads the animation set (up to 1 s) before playing, so the play is not lost.</summary>
    Public Sub securePlayAnim(ByVal p As Ped, ByVal animSet As AnimationSet, ByVal animName As String, ByVal speed As Single, ByVal flags As AnimationFlags)
        p = pedOrPlayer(p)
        If p Is Nothing OrElse Not p.Exists() Then Return
        Native.Function.Call("REQUEST_ANIMS", animSet.Name)
        Dim start As DateTime = Now
        ' Polls every 10 ms for at most 1000 ms. After the timeout the animation is played whether
        ' or not the set has loaded. waitEx yields, so the game keeps running meanwhile.
        While Not Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", animSet.Name) AndAlso Now.Subtract(start).TotalMilliseconds < 1000
            waitEx(10)
        End While
        p.Animation.Play(animSet, animName, speed, flags)
    End Sub

    Public Sub setAnimSpeed(ByVal p As Ped, ByVal animSet As String, ByVal animName As String, ByVal speed As Single)
        Native.Function.Call("SET_CHAR_ANIM_SPEED", pedOrPlayer(p), animSet, animName, speed)
    End Sub

    Public Sub setAnimPercent(ByVal p As Ped, ByVal animSet As String, ByVal animName As String, ByVal percent As Single)
        Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", pedOrPlayer(p), animSet, animName, percent)
    End Sub

    ''' <summary>Level 0 clears at once; other levels are applied at once when applyNow.</summary>
    Public Sub changeWantedLevel(ByVal level As Short, ByVal applyNow As Boolean)
        Dim id As Integer = Native.Function.Call(Of Integer)("GET_PLAYER_ID")
        ' Level 0 clears straight away, and applyNow is ignored in that case.
        If level = 0 Then
            Native.Function.Call("CLEAR_WANTED_LEVEL", id)
            Return
        End If
        ' Any other level is passed to the native as an Int32. Without applyNow, the call leaves
        ' it to that native when the change takes effect.
        Native.Function.Call("ALTER_WANTED_LEVEL", id, CInt(level))
        If applyNow Then Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", id)
    End Sub

    Public Function getWantedLevel() As Short
        Dim w As New Native.Pointer(GetType(Integer))
        Native.Function.Call("STORE_WANTED_LEVEL", Native.Function.Call(Of Integer)("GET_PLAYER_ID"), w)
        Return CShort(w.Value)
    End Function

    Public Function isGameKeyDown(ByVal key As GameKey) As Boolean
        Return Game.isGameKeyPressed(key)
    End Function

    Public Function attachBlipToCoord(ByVal pos As Vector3) As Blip
        ' The new blip's handle comes back through the pointer rather than as a return value.
        Dim b As New Native.Pointer(GetType(Blip))
        Native.Function.Call("ADD_BLIP_FOR_COORD", pos.X, pos.Y, pos.Z, b)
        Return CType(b.Value, Blip)
    End Function

    ''' <summary>The count nearest peds within radius flee from fleeFrom (Nothing: the player).</summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Single, ByVal count As Short, ByVal fleeFrom As Ped)
        fleeFrom = pedOrPlayer(fleeFrom)
        Dim peds As New List(Of Ped)
        For Each p As Ped In World.GetPeds(pos, radius)
            ' Both the flee target and the player are left out, so neither is ever told to flee.
            If p.Exists() AndAlso p <> fleeFrom AndAlso p <> Game.LocalPlayer.Character Then peds.Add(p)
        Next
        ' Sorting nearest first means count picks the closest peds. Distances are recomputed on
        ' each comparison.
        peds.Sort(Function(a, b) a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos)))
        ' If count is larger than the number found, every found ped flees. A count of zero or less
        ' scares none.
        For i As Integer = 0 To System.Math.Min(CInt(count), peds.Count) - 1
            Native.Function.Call("TASK_SMART_FLEE_CHAR", peds(i), fleeFrom, 100.0F, -1)
        Next
    End Sub

    Public Function getScriptName() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    ''' <summary>The ground under pos (or the water surface above it when considerWater).</summary>
    Public Function getGroundPos(ByVal pos As Vector3, ByVal considerWater As Boolean) As Vector3
        Dim z As New Native.Pointer(GetType(Single))
        Native.Function.Call("GET_GROUND_Z_FOR_3D_COORD", pos.X, pos.Y, pos.Z, z)
        Dim groundZ As Single = CSng(z.Value)
        Dim w As New Native.Pointer(GetType(Single))
        ' Water wins only when the native reports a surface and it is higher than the ground.
        ' Ground 2 and water 5 gives 5, while ground 10 and water 5 gives 10.
        If considerWater AndAlso Native.Function.Call(Of Boolean)("GET_WATER_HEIGHT", pos.X, pos.Y, pos.Z, w) AndAlso CSng(w.Value) > groundZ Then groundZ = CSng(w.Value)
        Return New Vector3(pos.X, pos.Y, groundZ)
    End Function

    Public Function game_camera() As Camera
        Dim c As New Native.Pointer(GetType(Camera))
        Native.Function.Call("GET_GAME_CAM", c)
        Return CType(c.Value, Camera)
    End Function

    ' ---- Shared ----

    Public Shared Sub waitEx(ByVal ms As Integer)
        Game.WaitInCurrentScript(ms)
    End Sub

    ''' <summary>Signed difference h1 - h2 in degrees, within -180..180.</summary>
    Public Shared Function headingDiff(ByVal h1 As Double, ByVal h2 As Double) As Double
        ' VB's Mod keeps the sign of the dividend, so d lies in -360..360 and the two steps fold
        ' it into -180..180. For example, h1 = 10 and h2 = 350 gives -340, which becomes 20.
        ' Swapped, it gives -20.
        Dim d As Double = (h1 - h2) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function

    ''' <summary>A place out of sight (dist below the player) where new things are created before they are placed.</summary>
    Public Shared Function getCreationPos(ByVal dist As Single) As Vector3
        ' The offset is straight down from the player's position. For example, 15 starts a new
        ' object 15 units under the player.
        Return Game.LocalPlayer.Character.Position + Vector3.WorldDown * dist
    End Function

    Public Shared Sub triggerPTFX(ByVal name As String, ByVal pos As Vector3, ByVal rot As Vector3, ByVal scale As Single)
        Native.Function.Call("TRIGGER_PTFX", name, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, scale)
    End Sub

    Public Shared Sub triggerPTFXOnVehicle(ByVal name As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Single)
        Native.Function.Call("TRIGGER_PTFX_ON_VEH", name, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, scale)
    End Sub

    Public Shared Sub triggerPTFXOnPedBone(ByVal name As String, ByVal p As Ped, ByVal b As Bone, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Single)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", name, p, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(b), scale)
    End Sub

    ''' <summary>Starts a looped effect on a ped's bone; returns its id for stopPTFX.</summary>
    Public Shared Function startPTFXOnPedBone(ByVal name As String, ByVal p As Ped, ByVal b As Bone, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Single) As Integer
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", name, p, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(b), scale)
    End Function

    Public Shared Sub stopPTFX(ByVal id As Integer)
        ' -1 means no effect is running, so a stored id can hold -1 and be passed here without a
        ' check.
        If id = -1 Then Return
        Native.Function.Call("STOP_PTFX", id)
    End Sub

    Public Shared Sub playSoundFromObject(ByVal name As String, ByVal obj As GTA.Object, ByVal soundId As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", soundId, name, obj)
    End Sub

    Public Shared Sub playSoundFromPos(ByVal name As String, ByVal pos As Vector3, ByVal soundId As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundId, name, pos.X, pos.Y, pos.Z)
    End Sub

    Public Shared Sub playSoundFromPed(ByVal name As String, ByVal p As Ped, ByVal soundId As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_PED", soundId, name, p)
    End Sub

    Public Shared Sub damageChar(ByVal p As Ped, ByVal amount As Integer, ByVal flag As Integer)
        Native.Function.Call("DAMAGE_CHAR", p, amount, flag)
    End Sub

    ''' <summary>Warps the ped into the car and waits up to timeoutMs for it to be seated.</summary>
    Public Shared Sub warpCharToVeh(ByVal p As Ped, ByVal veh As Vehicle, ByVal timeoutMs As Integer)
        Native.Function.Call("WARP_CHAR_INTO_CAR", p, veh)
        Dim start As DateTime = Now
        ' Returns as soon as the ped is in the car, or after timeoutMs either way. A timeoutMs of
        ' 0 or less does not wait at all.
        While Not Native.Function.Call(Of Boolean)("IS_CHAR_IN_CAR", p, veh) AndAlso Now.Subtract(start).TotalMilliseconds < timeoutMs
            waitEx(10)
        End While
    End Sub

    ''' <summary>A rectangle given by centre and size in screen fractions.</summary>
    Public Shared Sub drawRect(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal c As Color)
        ' Colour channels are passed as integers 0 to 255, alpha last.
        Native.Function.Call("DRAW_RECT", x, y, w, h, CInt(c.R), CInt(c.G), CInt(c.B), CInt(c.A))
    End Sub

    ''' <summary>Mouse movement since the last frame, in pixels (or screen fractions when inPixels is False).</summary>
    Public Shared Function getMouseMovementPixel(ByVal inPixels As Boolean) As Vector2
        Dim x As New Native.Pointer(GetType(Integer))
        Dim y As New Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_MOUSE_INPUT", x, y)
        If inPixels Then Return New Vector2(CInt(x.Value), CInt(y.Value))
        ' For example, a 64-pixel move on a 1280-wide screen gives 0.05.
        Return New Vector2(CInt(x.Value) / CSng(Game.Resolution.Width), CInt(y.Value) / CSng(Game.Resolution.Height))
    End Function

    ''' <summary>A sound file decoded by NAudio; on a machine without a sound device play does nothing.</summary>
    Public Class NIBSoundPlayer
        Private reader As AudioFileReader
        Private output As WaveOutEvent

        Public Sub New(ByVal fileName As String)
            ' The file is opened when the object is built, so a bad path fails here rather than in
            ' play.
            reader = New AudioFileReader(fileName)
        End Sub

        Public Sub play(ByVal fromStart As Boolean)
            ' Without fromStart, play continues from the reader's current position.
            If fromStart Then reader.Position = 0
            Try
                ' The output is created and bound to the reader once, then reused. After a failure
                ' it is set back to Nothing, so the next play tries to create it again.
                If output Is Nothing Then
                    output = New WaveOutEvent()
                    output.Init(reader)
                End If
                output.Play()
            Catch
                ' No sound device.
                output = Nothing
            End Try
        End Sub

        Public Sub stopSound()
            ' Does nothing when no output has been created yet, or after a failed play.
            If output IsNot Nothing Then output.Stop()
        End Sub
    End Class

    ''' <summary>One message on screen at a time, shown for the given milliseconds.</summary>
    Public Class TDisplayMsg
        Private text As String = ""
        ''' <summary>
        ''' MinValue keeps Tick from drawing anything until Display is first called.
        ''' </summary>
        Private endTime As DateTime = DateTime.MinValue
        Private msgFont As GTA.Font

        Public Sub Display(ByVal text As String, ByVal ms As Integer)
            Me.text = text
            ' A new call replaces the current text and restarts the timer, so only the latest
            ' message is shown.
            endTime = Now.AddMilliseconds(ms)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If Now > endTime Then Return
            Dim hc As Single = Game.Resolution.Height / 720.0F
            ' The font is created on the first draw, sized from the resolution at that moment.
            If msgFont Is Nothing Then msgFont = New GTA.Font(24 * hc, FontScaling.Pixel)
            ' The band spans the full screen width and starts 150 scaled pixels above the bottom
            ' edge.
            Dim r As New RectangleF(0, Game.Resolution.Height - 150 * hc, Game.Resolution.Width, 40 * hc)
            e.Graphics.DrawText(text, r, TextAlignment.Center, Color.White, msgFont)
        End Sub
    End Class

End Class
