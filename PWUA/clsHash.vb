Imports PWUtil4

''' <summary>
''' Role password check. HKLM &lt;REG&gt;\PWUA holds, per role, a value named by the role's key
''' (Observer, Operator, Maintenance, Planning, Administrator = index 0-4 of the login combo) with
''' the SHA-256 hash (hex) of its password. A role without a value has no password and is not
''' offered.
''' </summary>
Friend Class clsHash
    Private Shared ReadOnly m_RoleKeys() As String = {"Observer", "Operator", "Maintenance", "Planning", "Administrator"}

    Private Shared Function GetStoredHash(ByVal role As Integer) As String
        If role < 0 OrElse role > 4 Then Return ""
        Return CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryPath, "PWUA", m_RoleKeys(role), ""))
    End Function

    Public Shared Function ComputeHash(ByVal password As String) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password))).Replace("-", "")
        End Using
    End Function

    Public Shared Function PasswordAvailable(ByVal role As Integer) As Boolean
        Return GetStoredHash(role) <> ""
    End Function

    Public Shared Function ValidatePassword(ByVal role As Integer, ByVal password As String) As Boolean
        Dim stored As String = GetStoredHash(role)
        Return stored <> "" AndAlso String.Equals(stored, ComputeHash(password), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
