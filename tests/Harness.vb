Imports System.IO
Imports System.Linq
Imports GTA

' Starts the mod as the game does: a fresh world from scenario lines, a fresh copy of the mod's
' data folder as the working directory, then the constructor. Later lines drive it.
Public Module Harness
    Public DataDir As String

    Public Function Start(ParamArray world() As String) As Script
        DataDir = Path.Combine(Path.GetTempPath(), "wdm-" & Guid.NewGuid().ToString("N"))
        Dim source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts")
        For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(DataDir, "scripts", f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Environment.CurrentDirectory = DataDir
        Host.Reset()
        Exec(world)
        Return Host.StartScript(GetType(WatchDogsMod))
    End Function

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
        Dim line = File.ReadAllLines(Path.Combine(DataDir, "scripts", "Watch Dogs mod", "settings.ini")).
            FirstOrDefault(Function(l) l.StartsWith(key & "="))
        Return line?.Substring(key.Length + 1)
    End Function
End Module
