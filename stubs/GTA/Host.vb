' Stand-in for the game (GTA IV's .NET ScriptHook): the host's state, its frames and the scenario
' lines that drive it (used by stubs/Runner and by the tests).
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Host
        Public Shared ReadOnly Entities As New List(Of HandleObject)
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared ReadOnly Cameras As New List(Of Camera)
        Public Shared ReadOnly Scripts As New List(Of Script)
        Public Shared ReadOnly Output As New List(Of String)
        Public Shared ReadOnly NativeLog As New List(Of String)
        Public Shared ReadOnly Answers As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly HeldGameKeys As New HashSet(Of GameKey)
        Public Shared ReadOnly HeldButtons As New HashSet(Of Integer)
        Public Shared ReadOnly Loaded As New HashSet(Of String)
        Public Shared ReadOnly ScriptsRunning As New List(Of String)
        Public Shared Echo As Boolean
        Public Shared Frame As Bitmap
        Public Shared LocalPlayer As Player
        Public Shared GameCamera As Camera
        Public Shared Waypoint As Blip
        Public Shared DayTime As TimeSpan
        Public Shared Weather As Weather
        Public Shared WantedLevel, PendingWantedLevel As Integer
        Public Shared GameTimer As Integer
        Friend Shared EffectCounter As Integer
        Friend Shared ReadOnly FrameRects As New List(Of KeyValuePair(Of RectangleF, Color))
        Private Shared started As Date
        Public Shared MouseMove As Point
        Friend Shared ReadOnly Pending As New Queue(Of Action)
        Friend Shared Rnd As Random
        Private Shared pendingMouse As Point
        Private Shared lastTexts As New HashSet(Of String)
        Private Shared menu As ModsMenu
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Shared Sub New()
            Reset()
        End Sub

        Public Shared Sub Reset()
            ' A new world: the old one's entities are gone for scripts still holding them.
            For Each e In Entities
                e.Deleted = True
            Next
            For Each l In New Collections.IList() {Entities, Blips, Cameras, Scripts, Output, NativeLog, ScriptsRunning}
                l.Clear()
            Next
            Answers.Clear() : HeldKeys.Clear() : HeldGameKeys.Clear() : HeldButtons.Clear() : Loaded.Clear() : FrameRects.Clear()
            Pending.Clear() : lastTexts.Clear() : Native.Natives.Reset()
            ' Seeded with 1, so Vector3.Around returns the same points in every run, unlike the
            ' game, where they are random.
            Rnd = New Random(1)
            Waypoint = Nothing : DayTime = New TimeSpan(12, 0, 0) : Weather = Weather.ExtraSunny : WantedLevel = 0 : PendingWantedLevel = 0 : EffectCounter = 0
            started = Now : GameTimer = 0
            MouseMove = Point.Empty : pendingMouse = Point.Empty
            ' The frame is a fixed 1280 by 720 whatever the display, and the viewport and
            ' DRAW_RECT natives scale by these same numbers, whereas the game works at the real
            ' screen size.
            Frame = New Bitmap(1280, 720)
            LocalPlayer = New Player()
            Dim p As New Ped(New Model("player"), Vector3.Zero, 0)
            GameCamera = New Camera(True)
            menu = New ModsMenu()
        End Sub

        Public Shared Function StartScript(t As Type) As Script
            Try
                Dim s = DirectCast(Activator.CreateInstance(t), Script)
                Pump()
                Return s
            Catch ex As Reflection.TargetInvocationException
                Out("error: " & t.Name & " constructor: " & ex.InnerException.ToString())
                Return Nothing
            End Try
        End Function

        Friend Shared Sub Out(s As String)
            Output.Add(s)
            If Echo Then System.Console.WriteLine(s)
        End Sub

        ' Delivers pending script commands (and those they send in turn).
        Friend Shared Sub Pump()
            While Pending.Count > 0
                Pending.Dequeue()()
            End While
        End Sub

        Friend Shared Sub Wait(ms As Integer)
            Dim until = Now.AddMilliseconds(ms)
            Do
                Pump()
                GameTimer = CInt(Now.Subtract(started).TotalMilliseconds)
                Dim rest = until.Subtract(Now).TotalMilliseconds
                If rest > 0 Then Threading.Thread.Sleep(CInt(System.Math.Min(rest, 5)))
            Loop While Now < until
            Pump()
        End Sub

        Private Shared Function Live() As List(Of Script)
            Return Scripts.Where(Function(s) Not s.Stopped).ToList()
        End Function

        Private Shared Sub Guard(s As Script, a As Action)
            Try
                a()
            Catch ex As Exception
                Out("error: " & s.GetType().Name & ": " & ex.ToString())
                s.Stopped = True
            End Try
        End Sub

        ' One frame: ticks that are due, then the per-frame drawing onto a fresh bitmap.
        Public Shared Sub RunFrame()
            ' A mouse move waits for a frame in which every script ticks.
            MouseMove = pendingMouse
            GameTimer = CInt(Now.Subtract(started).TotalMilliseconds)
            Pump()
            Dim skipped = False
            For Each s In Live()
                If Now.Subtract(s.LastTick).TotalMilliseconds >= s.Interval Then Guard(s, AddressOf s.DoTick) Else skipped = True
            Next
            If Not skipped Then pendingMouse = Point.Empty
            Using gr = Drawing.Graphics.FromImage(Frame)
                gr.Clear(Color.DimGray)
            End Using
            Dim g As New Graphics(Frame)
            For Each r In FrameRects
                g.DrawRectangle(r.Key.X, r.Key.Y, r.Key.Width, r.Key.Height, r.Value)
            Next
            FrameRects.Clear()
            For Each s In Live()
                Guard(s, Sub() s.DoDraw(g))
            Next
            g.Finish()
            For Each t In g.Texts.Distinct()
                If Not lastTexts.Contains(t) Then Out("text: " & t)
            Next
            lastTexts = New HashSet(Of String)(g.Texts)
            MouseMove = Point.Empty
        End Sub

        ' Runs frames in real time for ms milliseconds, one per script Interval (at least 10 ms).
        Public Shared Sub Run(ms As Integer)
            Dim until = Now.AddMilliseconds(ms)
            Do
                Dim start = Now
                RunFrame()
                Dim period = System.Math.Max(10, If(Scripts.Count > 0, Scripts.Max(Function(s) s.Interval), 0))
                Dim rest = System.Math.Min(period - Now.Subtract(start).TotalMilliseconds, until.Subtract(Now).TotalMilliseconds)
                If rest > 0 Then Threading.Thread.Sleep(CInt(rest))
            Loop While Now < until
        End Sub

        Private Shared Function Num(s As String) As Single
            Return Single.Parse(s, Inv)
        End Function

        Private Shared Function Pos(w As String(), i As Integer) As Vector3
            Return New Vector3(Num(w(i)), Num(w(i + 1)), Num(w(i + 2)))
        End Function

        Private Shared Function Heading(w As String(), i As Integer) As Single
            Dim h As Single
            If w.Length > i AndAlso Single.TryParse(w(i), NumberStyles.Float, Inv, h) Then Return h
            Return 0
        End Function

        Private Shared Sub Key(down As Boolean, k As Keys)
            If down Then HeldKeys.Add(k) Else HeldKeys.Remove(k)
            For Each s In Live()
                Guard(s, Sub() s.DoKey(down, k))
            Next
        End Sub

        ' One scenario line (the README lists the grammar).
        Public Shared Sub Exec(line As String)
            Dim w = line.Trim().Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 OrElse w(0).StartsWith("#") Then Return
            Dim flags = New HashSet(Of String)(w.Skip(1), StringComparer.OrdinalIgnoreCase)
            Select Case w(0).ToLowerInvariant()
                Case "player"
                    Dim p = LocalPlayer.Character
                    p.Position = Pos(w, 1) : p.Heading = Heading(w, 4) : p.Health = 200
                Case "weapon"
                    Dim wp = DirectCast([Enum].Parse(GetType(Weapon), w(1), True), Weapon)
                    LocalPlayer.Character.Weapons(wp).Ammo = CInt(w(2))
                    LocalPlayer.Character.Weapons(wp).Select()
                Case "ped"
                    Dim p As New Ped(New Model(w(1)), Pos(w, 2), Heading(w, 5))
                    If flags.Contains("cop") Then p.PedType = PedType.Cop
                    If flags.Contains("female") Then p.Gender = Gender.Female : If p.PedType <> PedType.Cop Then p.PedType = PedType.CivFemale
                    If flags.Contains("armed") Then p.Weapons(Weapon.Handgun_Glock).Ammo = 100 : p.Weapons(Weapon.Handgun_Glock).Select()
                Case "vehicle"
                    Dim v As New Vehicle(New Model(w(1)), Pos(w, 2), Heading(w, 5))
                    If flags.Contains("driver") OrElse flags.Contains("cop") Then
                        Dim d As New Ped(New Model(If(flags.Contains("cop"), "m_y_cop", "m_y_driver")), v.Position, v.Heading)
                        If flags.Contains("cop") Then d.PedType = PedType.Cop
                        v.PutPed(d, VehicleSeat.Driver)
                    End If
                    v.EngineRunning = flags.Contains("engine")
                Case "drive"
                    Dim v = DirectCast(Entities(CInt(w(1))), Vehicle)
                    v.PutPed(LocalPlayer.Character, VehicleSeat.Driver)
                    If w.Length > 2 Then v.Speed = Num(w(2))
                Case "wanted"
                    WantedLevel = CInt(w(1)) : PendingWantedLevel = WantedLevel
                Case "object"
                    Dim o As New [Object](New Model(w(1)), Pos(w, 2), Heading(w, 5))
                Case "time"
                    DayTime = TimeSpan.Parse(w(1), Inv)
                Case "waypoint"
                    Waypoint = New Blip(Nothing, Pos(w, 1))
                Case "answer"
                    Dim b As Boolean
                    Answers(w(1)) = If(Boolean.TryParse(w(2), b), CObj(b), CObj(Double.Parse(w(2), Inv)))
                Case "hurt"
                    Dim e = Entities(CInt(w(1)))
                    e.Health -= CInt(w(3))
                    e.LastDamagedBy = Entities(CInt(w(2)))
                    If TypeOf e Is [Object] Then e.FragmentHealth = System.Math.Max(0, e.Health / 1000.0F)
                Case "key"
                    Dim k = DirectCast([Enum].Parse(GetType(Keys), w(1), True), Keys)
                    Key(True, k) : RunFrame() : Key(False, k)
                Case "hold"
                    Dim name = w(1)
                    Dim gk As GameKey
                    If name.StartsWith("pad:", StringComparison.OrdinalIgnoreCase) Then
                        Dim b = CInt(name.Substring(4))
                        HeldButtons.Add(b) : Run(CInt(w(2))) : HeldButtons.Remove(b)
                    ElseIf [Enum].TryParse(name, True, gk) Then
                        HeldGameKeys.Add(gk) : Run(CInt(w(2))) : HeldGameKeys.Remove(gk)
                    Else
                        Dim k = DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
                        Key(True, k) : Run(CInt(w(2))) : Key(False, k)
                    End If
                Case "mouse"
                    pendingMouse = New Point(CInt(Num(w(1))), CInt(Num(w(2))))
                Case "console"
                    If w.Length < 2 Then Return
                    For Each s In Live()
                        Guard(s, Sub() s.DoConsole(w(1), w.Skip(2).ToArray()))
                    Next
                Case "menu"
                    If menu.Registered Is Nothing Then
                        Out("menu: no script registered")
                    Else
                        menu.SendScriptCommand(menu.Registered.GUID.ToString(), w(1).ToLowerInvariant())
                        Pump()
                    End If
                Case "run"
                    Run(CInt(w(1)))
                Case "shot"
                    Frame.Save(w(1), Imaging.ImageFormat.Png)
                Case "state"
                    For Each e In Entities
                        Out(String.Format(Inv, "{0} {1} {2} pos {3} heading {4:0.##} health {5} speed {6:0.##} visible {7} attached {8} deleted {9}",
                            e.Number, e.Kind, e.Model.Name, e.Position, e.Heading, e.Health, e.Velocity.Length(), e.Visible,
                            If(e.AttachedTo Is Nothing, "-", e.AttachedTo.Number.ToString(Inv)), e.Deleted))
                    Next
                Case Else
                    Out("unknown scenario line: " & line)
            End Select
        End Sub
    End Class

End Namespace
