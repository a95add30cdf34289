Public Class clsGuid
    ''' <summary>A new GUID in braces, upper case.</summary>
    Public Shared Function GetGuid() As String
        Return System.Guid.NewGuid().ToString("B").ToUpperInvariant()
    End Function
End Class
