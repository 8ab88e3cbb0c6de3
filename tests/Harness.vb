Imports System.IO
Imports System.Linq
Imports GTA

' Starts the mod as the game does: a fresh world from scenario lines, a fresh copy of the mod's
' data folder as the working directory, then the constructor. Later lines drive it.
Public Module Harness
    Public DataDir As String

    Public Function Start(ParamArray world() As String) As Script
        Return StartEdited(Sub(d)
                           End Sub, world)
    End Function

    ' Start with an edit of the fresh data folder (given the mod's folder) before the constructor.
    Public Function StartEdited(edit As Action(Of String), ParamArray world() As String) As Script
        DataDir = Path.Combine(Path.GetTempPath(), "wdm-" & Guid.NewGuid().ToString("N"))
        Dim source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts")
        For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(DataDir, "scripts", f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        edit(ModDir())
        Environment.CurrentDirectory = DataDir
        Return Restart(world)
    End Function

    ' A new world and a new start over the same data folder.
    ' The mod keeps lists in Shared fields, which the game renews by loading the script afresh;
    ' here the type's initializer renews them.
    Public Function Restart(ParamArray world() As String) As Script
        GetType(WatchDogsMod).TypeInitializer.Invoke(Nothing, Nothing)
        Host.Reset()
        Exec(world)
        Return Host.StartScript(GetType(WatchDogsMod))
    End Function

    Public Function ModDir() As String
        Return Path.Combine(DataDir, "scripts", "Watch Dogs mod")
    End Function

    ' Replaces settings.ini lines "key=value" by key.
    Public Sub EditSettings(modFolder As String, ParamArray lines() As String)
        Dim ini = Path.Combine(modFolder, "settings.ini")
        File.WriteAllLines(ini, File.ReadAllLines(ini).Select(
            Function(l) If(lines.FirstOrDefault(Function(n) n.Split("="c)(0) = l.Split("="c)(0)), l)))
    End Sub

    ' Holds a key (named as the scenario's hold names it) in 100 ms steps until done, at most 1.2 s:
    ' a hack that keeps its target fires again while the key stays down.
    Public Sub HoldUntil(key As String, done As Func(Of Boolean))
        For i = 1 To 12
            Exec("hold " & key & " 100")
            If done() Then Exit For
        Next
    End Sub

    Public Function Ent(n As Integer) As HandleObject
        Return Host.Entities(n)
    End Function

    Public Sub NoErrors()
        Xunit.Assert.Empty(Printed("error:"))
    End Sub

    Public Sub Exec(ParamArray lines() As String)
        For Each l In lines
            Host.Exec(l)
        Next
    End Sub

    ' The lines the runner printed that contain text.
    Public Function Printed(text As String) As String()
        Return Host.Output.Where(Function(l) l.Contains(text)).ToArray()
    End Function

    ' Every logged call of a native, with its arguments.
    Public Function Calls(native As String) As String()
        Return Host.NativeLog.Where(Function(l) l = native OrElse l.StartsWith(native & " ")).ToArray()
    End Function

    Public Function Setting(key As String) As String
        Dim line = File.ReadAllLines(Path.Combine(ModDir(), "settings.ini")).
            FirstOrDefault(Function(l) l.StartsWith(key & "="))
        Return line?.Substring(key.Length + 1)
    End Function
End Module
