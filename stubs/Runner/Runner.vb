' Stand-in for the game: loads WatchDogsMod as the game does and drives it with a scenario
' (the README's grammar) read from the file named as the argument, or from standard input.
Imports System.Globalization
Imports System.IO
Imports System.Linq

Module Runner
    Private ReadOnly worldLines As String() = {"player", "weapon", "ped", "vehicle", "object", "time", "waypoint", "answer", "#"}

    Function Main(args As String()) As Integer
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
        Dim lines = If(args.Length > 0, File.ReadAllLines(args(0)), Console.In.ReadToEnd().Split({vbLf}, StringSplitOptions.None))
        ' The game's folder: it holds the mod's scripts data folder.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        GTA.Host.Output.ForEach(AddressOf Console.WriteLine)
        GTA.Host.Echo = True
        Dim started = False
        For Each line In lines.Select(Function(l) l.Trim())
            Dim word = line.Split(" "c)(0).ToLowerInvariant()
            If Not started AndAlso line <> "" AndAlso Not worldLines.Any(Function(w) word.StartsWith(w)) Then
                started = True
                GTA.Host.StartScript(GetType(WatchDogsMod))
            End If
            GTA.Host.Exec(line)
        Next
        If Not started Then GTA.Host.StartScript(GetType(WatchDogsMod))
        Return 0
    End Function
End Module
