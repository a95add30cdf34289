''' <summary>
''' File name helpers. Paths may use "\" or "/" as separator (XPaths such as "x:A/x:B/attr" too).
''' </summary>
Public Class clsFile

    Private Shared ReadOnly m_Separators() As Char = {"\"c, "/"c}

    Public Shared Function AddDirSep(ByVal path As String) As String
        If path Is Nothing Then path = ""
        If path.EndsWith("\") OrElse path.EndsWith("/") Then Return path
        Return path & "\"
    End Function

    ''' <summary>The file name without its folder.</summary>
    Public Shared Function StripPath(ByVal path As String) As String
        If path Is Nothing Then Return ""
        Return Mid(path, path.LastIndexOfAny(m_Separators) + 2)
    End Function

    ''' <summary>The folder with its trailing separator, "" without one.</summary>
    Public Shared Function GetPath(ByVal path As String) As String
        If path Is Nothing Then Return ""
        Return Left(path, path.LastIndexOfAny(m_Separators) + 1)
    End Function

    ''' <summary>The extension without the dot, "" without one.</summary>
    Public Shared Function GetExtension(ByVal path As String) As String
        Dim name As String = StripPath(path)
        Dim pos As Integer = name.LastIndexOf("."c)
        If pos < 0 Then Return ""
        Return name.Substring(pos + 1)
    End Function

    Public Shared Function FileExist(ByVal path As String) As Boolean
        Return path <> "" AndAlso System.IO.File.Exists(path)
    End Function
End Class
