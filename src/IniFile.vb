''' <summary>
''' Reads values from a plain ini file: "[section]" lines, then "key=value" lines. Only the first
''' "=" splits a line, so Base64 padding stays in the value. A missing file, section or key gives "".
''' </summary>
Public Class IniFile
    Private ReadOnly FileName As String

    Public Sub New(ByVal FileName As String)
        Me.FileName = FileName
    End Sub

    Public Function ReadValue(ByVal Section As String, ByVal Key As String) As String
        If Not System.IO.File.Exists(FileName) Then Return ""
        Dim CurrentSection As String = ""
        For Each Line As String In System.IO.File.ReadAllLines(FileName)
            Line = Line.Trim
            If Line.StartsWith("[") And Line.EndsWith("]") Then
                CurrentSection = Line.Substring(1, Line.Length - 2).Trim
            ElseIf String.Equals(CurrentSection, Section, StringComparison.OrdinalIgnoreCase) And Line.Contains("=") Then
                Dim Parts() As String = Line.Split(New Char() {"="c}, 2)
                If String.Equals(Parts(0).Trim, Key, StringComparison.OrdinalIgnoreCase) Then Return Parts(1).Trim
            End If
        Next
        Return ""
    End Function
End Class
