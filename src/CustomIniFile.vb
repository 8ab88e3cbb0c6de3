Imports System.IO
Imports System.Globalization

''' <summary>
''' An INI file read and written in place. Sections and keys match case-insensitively; every other
''' line is kept. A missing file, section or key gives the default.
''' </summary>
Public Class CustomIniFile
    ''' <summary>
    ''' The path is the only state kept. Every public call reads the whole file again and every
    ''' write rewrites it, so nothing is cached between calls.
    ''' </summary>
    Private ReadOnly path As String

    Public Sub New(ByVal path As String)
        Me.path = path
    End Sub

    Private Function readLines() As List(Of String)
        ' A missing file reads as an empty list. findSection then returns -1 and readers fall back
        ' to their default, and the first WriteINI creates the file.
        If File.Exists(path) Then Return New List(Of String)(File.ReadAllLines(path))
        Return New List(Of String)
    End Function

    ' Index of the section's header line, or -1.
    Private Shared Function findSection(ByVal lines As List(Of String), ByVal section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            ' Only the file line is trimmed, so spaces inside the brackets must match exactly.
            ' When a header appears twice, the first one wins.
            If String.Equals(lines(i).Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ' Index of the key's line in the section whose header is at s, or -1.
    Private Shared Function findKey(ByVal lines As List(Of String), ByVal s As Integer, ByVal key As String) As Integer
        ' The scan stops at the next line that starts with "[" after trimming, or at the end of
        ' the file. Keys under a later duplicate header are never seen.
        For i As Integer = s + 1 To lines.Count - 1
            Dim l As String = lines(i).Trim()
            If l.StartsWith("[") Then Exit For
            Dim eq As Integer = l.IndexOf("="c)
            ' Requiring eq > 0 skips lines with no "=" and lines that start with "=". The name
            ' before the first "=" is trimmed, so "Speed = 5" matches key "speed".
            If eq > 0 AndAlso String.Equals(l.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ' The stored value, or Nothing (then the default is written when writeDefault).
    Private Function readValue(ByVal key As String, ByVal section As String, ByVal defaultValue As String, ByVal writeDefault As Boolean) As String
        Dim lines As List(Of String) = readLines()
        Dim s As Integer = findSection(lines, section)
        ' A missing section skips the key search and is treated the same as a missing key.
        Dim k As Integer = If(s < 0, -1, findKey(lines, s, key))
        If k < 0 Then
            ' Writing the default rereads the file and adds the section or key. The caller still
            ' gets Nothing and returns its own default.
            If writeDefault Then WriteINI(key, section, defaultValue)
            Return Nothing
        End If
        ' Everything after the first "=" is the value, trimmed. So "a = b=c" yields "b=c", and
        ' "key=" yields an empty string rather than Nothing.
        Return lines(k).Substring(lines(k).IndexOf("="c) + 1).Trim()
    End Function

    Public Sub WriteINI(ByVal key As String, ByVal section As String, ByVal value As String)
        Dim lines As List(Of String) = readLines()
        Dim s As Integer = findSection(lines, section)
        If s < 0 Then
            ' A new section goes at the end of the file, with this key as its only line.
            lines.Add("[" & section & "]")
            lines.Add(key & "=" & value)
        Else
            Dim k As Integer = findKey(lines, s, key)
            If k >= 0 Then
                ' Keeps the key's spelling and the spacing around "=".
                Dim eq As Integer = lines(k).IndexOf("="c)
                Dim rest As String = lines(k).Substring(eq + 1)
                ' For example, line "Speed =  5" with value "7": eq is 6, rest is "  5" and its
                ' leading whitespace is "  ", so the line becomes "Speed =  7". Anything after the
                ' old value is replaced as well.
                lines(k) = lines(k).Substring(0, eq + 1) & rest.Substring(0, rest.Length - rest.TrimStart().Length) & value
            Else
                ' After the section's last non-empty line.
                Dim last As Integer = s
                For i As Integer = s + 1 To lines.Count - 1
                    If lines(i).Trim().StartsWith("[") Then Exit For
                    If lines(i).Trim() <> "" Then last = i
                Next
                ' Inserting after the last non-empty line keeps blank separator lines below the
                ' new key. With the header at 0, a key at 1, a blank at 2 and "[Next]" at 3, the
                ' key goes in at 2.
                lines.Insert(last + 1, key & "=" & value)
            End If
        End If
        ' The whole list is written back, so comments and unrelated lines survive unchanged.
        File.WriteAllLines(path, lines)
    End Sub

    Public Function SettingsGetString(ByVal key As String, ByVal section As String, ByVal defaultValue As String, ByVal writeDefault As Boolean) As String
        Dim v As String = readValue(key, section, defaultValue, writeDefault)
        ' A stored empty string is returned as "", not replaced by the default.
        If v Is Nothing Then Return defaultValue
        Return v
    End Function

    Public Function SettingsGetInt32(ByVal key As String, ByVal section As String, ByVal defaultValue As Integer, ByVal writeDefault As Boolean) As Integer
        Dim v As String = readValue(key, section, defaultValue.ToString(CultureInfo.InvariantCulture), writeDefault)
        Dim r As Integer
        ' Text that is not a whole number, or is outside the Int32 range, falls back to the
        ' default. For example, "3.5" and "abc" both do.
        If v IsNot Nothing AndAlso Integer.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, r) Then Return r
        Return defaultValue
    End Function

    ' Stored as "1"/"0".
    Public Function SettingsGetBoolean(ByVal key As String, ByVal section As String, ByVal defaultValue As Boolean, ByVal writeDefault As Boolean) As Boolean
        Dim v As String = readValue(key, section, If(defaultValue, "1", "0"), writeDefault)
        ' A missing key (v is Nothing) matches none of these and falls through to the default, as
        ' does any other text such as "yes".
        If v = "1" OrElse String.Equals(v, "true", StringComparison.OrdinalIgnoreCase) Then Return True
        If v = "0" OrElse String.Equals(v, "false", StringComparison.OrdinalIgnoreCase) Then Return False
        Return defaultValue
    End Function

    ' Invariant culture; values that callers wrote through VB's own conversion (current culture) read too.
    Public Function SettingsGetDouble(ByVal key As String, ByVal section As String, ByVal defaultValue As Double, ByVal writeDefault As Boolean) As Double
        Dim v As String = readValue(key, section, defaultValue.ToString(CultureInfo.InvariantCulture), writeDefault)
        Dim r As Double
        ' The invariant culture is tried first, so "1.5" reads as 1.5 everywhere. Only when that
        ' fails is the current culture tried, so "1,5" becomes 1.5 under a comma-decimal culture.
        If v IsNot Nothing AndAlso (Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, r) OrElse
                                    Double.TryParse(v, NumberStyles.Float, CultureInfo.CurrentCulture, r)) Then Return r
        Return defaultValue
    End Function

End Class
