Option Compare Text

Imports System.IO

''' <summary>
''' The program's settings file, LoadVUE.ini beside the program, as lines of "[section]" and
''' "key=value". Section and key names ignore letter case. Reads give the caller's default when
''' the file, the section or the key is missing; writes create them.
''' </summary>
Public Class LvIniFile
    Public Property Section As String = String.Empty

    Private ReadOnly Property FileName() As String
        Get
            Return Path.Combine(GetAppPath(), "LoadVUE.ini")
        End Get
    End Property

    Public Function GetString(ByVal key As String, ByVal defaultValue As String) As String
        Dim lines As List(Of String) = ReadLines()
        Dim i As Integer = FindKey(lines, key)
        If i < 0 Then Return defaultValue
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim
    End Function

    Public Function GetInteger(ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As Integer
        If Integer.TryParse(GetString(key, String.Empty), value) Then Return value
        Return defaultValue
    End Function

    Public Function GetDouble(ByVal key As String, ByVal defaultValue As Double) As Double
        Dim value As Double
        If Double.TryParse(GetString(key, String.Empty), value) Then Return value
        Return defaultValue
    End Function

    Public Sub WriteInteger(ByVal key As String, ByVal value As Integer)
        WriteString(key, CStr(value))
    End Sub

    Public Sub WriteString(ByVal key As String, ByVal value As String)
        Dim lines As List(Of String) = ReadLines()
        Dim i As Integer = FindKey(lines, key)
        If i >= 0 Then
            lines(i) = key & "=" & value
        Else
            i = FindSection(lines)
            If i < 0 Then
                lines.Add("[" & Section & "]")
                i = lines.Count - 1
            End If
            ' The new key goes after the last key of the section.
            Do While i + 1 < lines.Count AndAlso Not lines(i + 1).TrimStart.StartsWith("[")
                i += 1
            Loop
            lines.Insert(i + 1, key & "=" & value)
        End If
        File.WriteAllLines(FileName, lines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(FileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(FileName))
    End Function

    ' Index of the section's header line, or -1.
    Private Function FindSection(ByVal lines As List(Of String)) As Integer
        For i As Integer = 0 To lines.Count - 1
            If lines(i).Trim = "[" & Section & "]" Then Return i
        Next
        Return -1
    End Function

    ' Index of the key's line within the section, or -1.
    Private Function FindKey(ByVal lines As List(Of String), ByVal key As String) As Integer
        Dim start As Integer = FindSection(lines)
        If start < 0 Then Return -1
        For i As Integer = start + 1 To lines.Count - 1
            If lines(i).TrimStart.StartsWith("[") Then Exit For
            If lines(i).Contains("=") AndAlso lines(i).Substring(0, lines(i).IndexOf("="c)).Trim = key Then Return i
        Next
        Return -1
    End Function
End Class
