Namespace Global.PWCategoryInfo

    ''' <summary>
    ''' The COM component categories as registered (HKCR\CLSID\{clsid}\Implemented Categories\{catid}).
    ''' </summary>
    Public Class clsCategoryInfo

        ''' <summary>
        ''' The ProgIds of the classes registered under the component category catid ("{...}").
        ''' </summary>
        Public Shared Function GetProgIds(ByVal catid As String) As List(Of String)
            ' If HKCR has no CLSID key, the list comes back empty. Otherwise the order follows
            ' GetSubKeyNames.
            Dim res As New List(Of String)
            Using clsidkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID")
                If clsidkey Is Nothing Then Return res
                For Each clsid As String In clsidkey.GetSubKeyNames()
                    ' catid must include its braces to match the subkey name. A class counts only
                    ' if both this subkey and a ProgID subkey exist.
                    Using catkey As Microsoft.Win32.RegistryKey = clsidkey.OpenSubKey(clsid & "\Implemented Categories\" & catid), _
                          progidkey As Microsoft.Win32.RegistryKey = clsidkey.OpenSubKey(clsid & "\ProgID")
                        ' A missing default value reads as "", so the class is skipped. The same
                        ' ProgId under two CLSIDs is added twice.
                        If catkey IsNot Nothing AndAlso progidkey IsNot Nothing AndAlso CStr(progidkey.GetValue("", "")) <> "" Then
                            res.Add(CStr(progidkey.GetValue("")))
                        End If
                    End Using
                Next
            End Using
            Return res
        End Function
    End Class
End Namespace
