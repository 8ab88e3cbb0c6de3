' Stand-in for the game (GTA IV's .NET ScriptHook): the script base class and its event arguments.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Public ReadOnly Parameters As String()
        Public Sub New(command As String, parameters As String())
            Me.Command = command : Me.Parameters = parameters
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public Sub New(g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

        Public Property Interval As Integer
        Public Property GUID As Guid = Guid.NewGuid()
        Friend ReadOnly Commands As New Dictionary(Of String, ScriptCommandDelegate)(StringComparer.OrdinalIgnoreCase)
        Friend Stopped As Boolean
        Friend LastTick As Date

        Public Sub New()
            Host.Scripts.Add(Me)
        End Sub

        Public Sub Wait(ms As Integer)
            Host.Wait(ms)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.LocalPlayer
            End Get
        End Property

        Public Function Exists(o As Object) As Boolean
            If o Is Nothing Then Return False
            If TypeOf o Is HandleObject Then Return DirectCast(o, HandleObject).Exists()
            If TypeOf o Is Blip Then Return DirectCast(o, Blip).Exists()
            If TypeOf o Is Camera Then Return DirectCast(o, Camera).Exists()
            Return True
        End Function

        Public Function isKeyPressed(k As Keys) As Boolean
            Return Host.HeldKeys.Contains(k)
        End Function

        Public Sub BindScriptCommand(name As String, handler As ScriptCommandDelegate)
            Commands(name) = handler
        End Sub

        Public Sub SendScriptCommand(scriptGuid As String, command As String, ParamArray args() As Object)
            Dim target = Host.Scripts.Find(Function(s) String.Equals(s.GUID.ToString(), scriptGuid, StringComparison.OrdinalIgnoreCase))
            If target Is Nothing Then Return
            Dim p As New ObjectCollection()
            p.AddRange(args)
            Host.Pending.Enqueue(Sub() target.Receive(Me, command, p))
        End Sub

        Friend Overridable Sub Receive(sender As Script, command As String, p As ObjectCollection)
            Dim h As ScriptCommandDelegate = Nothing
            If Commands.TryGetValue(command, h) Then h(sender, p)
        End Sub

        Friend Sub DoTick()
            LastTick = Now
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub DoKey(down As Boolean, k As Keys)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(k)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(k))
        End Sub

        Friend Sub DoConsole(command As String, parameters As String())
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(command, parameters))
        End Sub

        Friend Sub DoDraw(g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
    End Class

    ' The mods menu: another script that lists mods; it answers "add" with "added".
    Friend Class ModsMenu
        Inherits Script
        Friend Registered As Script

        Public Sub New()
            GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
        End Sub

        Friend Overrides Sub Receive(sender As Script, command As String, p As ObjectCollection)
            If command = "add" Then
                Host.Out("mods menu: added " & CStr(p(1)))
                Registered = sender
                SendScriptCommand(sender.GUID.ToString(), "added")
            End If
        End Sub
    End Class

End Namespace
