''' <summary>
''' Reads and writes the keys of an ini file ([Section] lines followed by Key=Value lines).
''' Sections and keys match without regard to case; a missing file, section or key reads as "".
''' </summary>
Public Class Class_Ini
    Public FileName As String = ""

    Public Function GetINIValue(ByVal Section As String, ByVal Key As String) As String
        Dim sLines As List(Of String) = ReadLines()
        Dim SecEnd As Integer
        Dim i As Integer = FindKey(sLines, Section, Key, SecEnd)
        If i < 0 Then Return ""
        Return sLines(i).Substring(sLines(i).IndexOf("=") + 1).Trim()
    End Function

    ''' <summary>
    ''' Sets the key in place; a missing key is added at the end of its section, and a missing
    ''' section at the end of the file. All other lines are kept as they are.
    ''' </summary>
    Public Sub WriteINIValue(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim sLines As List(Of String) = ReadLines()
        Dim SecEnd As Integer
        Dim i As Integer = FindKey(sLines, Section, Key, SecEnd)
        If i >= 0 Then
            sLines(i) = Key & "=" & Value
        ElseIf SecEnd >= 0 Then
            sLines.Insert(SecEnd, Key & "=" & Value)
        Else
            sLines.Add("[" & Section & "]")
            sLines.Add(Key & "=" & Value)
        End If
        IO.File.WriteAllLines(FileName, sLines)
    End Sub

    Private Function ReadLines() As List(Of String)
        Dim sLines As New List(Of String)
        If IO.File.Exists(FileName) Then sLines.AddRange(IO.File.ReadAllLines(FileName))
        Return sLines
    End Function

    ''' <summary>
    ''' Returns the line of Key inside Section, or -1. SecEnd gets the line after the section's
    ''' last non-empty line, or -1 when the section is missing.
    ''' </summary>
    Private Function FindKey(ByVal sLines As List(Of String), ByVal Section As String, ByVal Key As String, ByRef SecEnd As Integer) As Integer
        Dim bIn As Boolean = False
        Dim s As String
        Dim i As Integer
        SecEnd = -1
        For i = 0 To sLines.Count - 1
            s = sLines(i).Trim()
            If s.StartsWith("[") Then
                bIn = String.Compare(s, "[" & Section & "]", True) = 0
                If bIn Then SecEnd = i + 1
            ElseIf bIn And s <> "" Then
                SecEnd = i + 1
                If s.Contains("=") AndAlso String.Compare(s.Substring(0, s.IndexOf("=")).Trim(), Key, True) = 0 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
End Class
