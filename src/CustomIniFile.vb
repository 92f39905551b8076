Imports System.Windows.Forms

''' <summary>
''' A plain text INI file ([section], key=value lines), read and written by the class itself. Section and key
''' names are matched without regard to case. Arguments come in the order key, section.
''' </summary>
Public Class CustomIniFile
    Private ReadOnly iniPath As String

    ''' <summary>
    ''' An empty name means the script's own settings, scripts\&lt;assembly name&gt;.ini.
    ''' </summary>
    Public Sub New(ByVal sFile As String)
        If sFile = "" Then sFile = ".\scripts\" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".ini"
        iniPath = sFile
    End Sub

    Private Function readLines() As List(Of String)
        If Not IO.File.Exists(iniPath) Then Return New List(Of String)
        Return IO.File.ReadAllLines(iniPath).ToList()
    End Function

    Private Shared Function isSection(ByVal line As String) As Boolean
        Return line.Trim().StartsWith("[")
    End Function

    ''' <summary>
    ''' Line index of the key inside the section, or -1. sectionEnd is where a new key of the section goes,
    ''' or -1 when the file has no such section.
    ''' </summary>
    Private Function findKey(ByVal lines As List(Of String), ByVal key As String, ByVal section As String, ByRef sectionEnd As Integer) As Integer
        sectionEnd = -1
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If isSection(line) Then
                inSection = String.Equals(line, "[" & section & "]", StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection Then
                If line <> "" Then sectionEnd = i + 1
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    Private Function readValue(ByVal key As String, ByVal section As String) As String
        Dim lines As List(Of String) = readLines()
        Dim i As Integer = findKey(lines, key, section, 0)
        If i = -1 Then Return Nothing
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>
    ''' Sets the key, adding it (and its section) when missing; a missing file is created.
    ''' </summary>
    Public Sub WriteINI(ByVal key As String, ByVal section As String, ByVal value As String)
        Dim lines As List(Of String) = readLines()
        Dim sectionEnd As Integer
        Dim i As Integer = findKey(lines, key, section, sectionEnd)

        If i <> -1 Then
            lines(i) = key & "=" & value
        ElseIf sectionEnd <> -1 Then
            lines.Insert(sectionEnd, key & "=" & value)
        Else
            lines.Add("[" & section & "]")
            lines.Add(key & "=" & value)
        End If
        IO.File.WriteAllLines(iniPath, lines)
    End Sub

    ''' <summary>
    ''' Written as 1 or 0.
    ''' </summary>
    Public Sub WriteINIBool(ByVal key As String, ByVal section As String, ByVal value As Boolean)
        WriteINI(key, section, If(value, "1", "0"))
    End Sub

    ''' <summary>
    ''' The key's value, or sDefault when it is missing (then written too with bWriteIfMissing).
    ''' </summary>
    Public Function settingsGetString(ByVal key As String, ByVal section As String, ByVal sDefault As String, ByVal bWriteIfMissing As Boolean) As String
        Dim value As String = readValue(key, section)
        If value IsNot Nothing Then Return value
        If bWriteIfMissing Then WriteINI(key, section, sDefault)
        Return sDefault
    End Function

    ''' <summary>
    ''' As settingsGetString; a value that is not a number gives the default.
    ''' </summary>
    Public Function settingsGetDouble(ByVal key As String, ByVal section As String, ByVal dDefault As Double, ByVal bWriteIfMissing As Boolean) As Double
        Dim result As Double
        If Double.TryParse(settingsGetString(key, section, CStr(dDefault), bWriteIfMissing), result) Then Return result
        Return dDefault
    End Function

    ''' <summary>
    ''' A key stored by its name (T, NumPad5); an unknown name gives the default.
    ''' </summary>
    Public Function settingsGetKey(ByVal key As String, ByVal section As String, ByVal kDefault As Keys, ByVal bWriteIfMissing As Boolean) As Keys
        Dim result As Keys
        If [Enum].TryParse(settingsGetString(key, section, kDefault.ToString(), bWriteIfMissing), True, result) Then Return result
        Return kDefault
    End Function

End Class
