''' <summary>
''' Reads an INI file: the names of its sections, and a key's value in a section, with a default
''' for a missing key. Section and key names match regardless of case.
''' </summary>
Public Class IniReader
    Private Sections As New ArrayList
    Private Values As New Hashtable(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal FileName As String)
        Dim Section As String = ""
        If Not IO.File.Exists(FileName) Then Exit Sub
        For Each Line As String In IO.File.ReadAllLines(FileName)
            Line = Trim(Line)
            If Line.StartsWith("[") And Line.EndsWith("]") Then
                Section = Mid(Line, 2, Len(Line) - 2)
                Sections.Add(Section)
            ElseIf InStr(Line, "=") > 1 And Not Line.StartsWith(";") Then
                Values(Section & "]" & Trim(Left(Line, InStr(Line, "=") - 1))) = Trim(Mid(Line, InStr(Line, "=") + 1))
            End If
        Next
    End Sub

    Public Function GetSectionNames() As ArrayList
        Return Sections
    End Function

    Public Function ReadString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Values.ContainsKey(Section & "]" & Key) Then Return Values(Section & "]" & Key)
        Return DefaultValue
    End Function
End Class
