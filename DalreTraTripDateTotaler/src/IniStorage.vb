''' <summary>
''' Reads keys from an INI file such as Trip.ini. Section and key names are matched
''' case-insensitively; a missing section or key reads as an empty string.
''' </summary>
Public Class IniStorage

    Private _path As String

    Public Sub New(ByVal path As String)
        _path = path
    End Sub

    Public Function Read(ByVal section As String, ByVal key As String) As String
        Dim inSection As Boolean = False
        Dim line As String
        For Each line In System.IO.File.ReadAllLines(_path)
            line = line.Trim()
            If line.StartsWith("[") Then
                inSection = String.Compare(line, "[" & section & "]", True) = 0
            ElseIf inSection AndAlso line.IndexOf("=") > 0 Then
                If String.Compare(line.Substring(0, line.IndexOf("=")).Trim(), key, True) = 0 Then
                    Return line.Substring(line.IndexOf("=") + 1).Trim()
                End If
            End If
        Next
        Return ""
    End Function

End Class
