''' <summary>
''' Reads INI files ([Section] and Key=Value lines; names compared without case; ";" starts a comment).
''' </summary>
Public Class clsInifile
    ''' <summary>
    ''' Returns the trimmed value of the first matching key inside the matching section. For
    ''' example, "[Main]" followed by " Port = 5 " gives "5" for section "main" and key "PORT". A
    ''' missing file or no match gives defvalue.
    ''' </summary>
    Public Shared Function GetSettingIni(ByVal file As String, ByVal section As String, ByVal key As String, ByVal defvalue As String) As String
        If Not System.IO.File.Exists(file) Then Return defvalue
        Dim insection As Boolean = False
        For Each line As String In System.IO.File.ReadAllLines(file, System.Text.Encoding.Default)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                ' Every header line recomputes this flag, so a section that appears twice is
                ' searched in both places.
                insection = String.Compare(line.Substring(1, line.Length - 2).Trim(), section, True) = 0
            ElseIf insection AndAlso Not line.StartsWith(";") Then
                Dim pos As Integer = line.IndexOf("="c)
                ' The check pos > 0 skips lines that have no "=" and lines whose key is empty.
                If pos > 0 AndAlso String.Compare(line.Substring(0, pos).Trim(), key, True) = 0 Then
                    Return line.Substring(pos + 1).Trim()
                End If
            End If
        Next
        Return defvalue
    End Function
End Class
