''' <summary>
''' Reads a plain INI file of [Section] headers and Key=Value lines. Names match without regard to
''' case. A missing file, section or key gives the default.
''' </summary>
Public Class IniFile
    Private m_FileName As String

    Public Sub New(ByVal FileName As String)
        m_FileName = FileName
    End Sub

    Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Not File.Exists(m_FileName) Then
            Return DefaultValue
        End If

        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(m_FileName)
            line = Trim(line)
            Dim pos As Integer = InStr(line, "=")
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(Trim(Mid(line, 2, line.Length - 2)), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso pos > 1 AndAlso String.Equals(Trim(Left(line, pos - 1)), Key, StringComparison.OrdinalIgnoreCase) Then
                Return Trim(Mid(line, pos + 1))
            End If
        Next
        Return DefaultValue
    End Function

    Public Function GetInteger(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Integer) As Integer
        Dim value As Integer
        If Integer.TryParse(GetString(Section, Key, ""), value) Then
            Return value
        End If
        Return DefaultValue
    End Function

End Class
