Public Class clsRegistry

    ''' <summary>
    ''' Values for the action parameter of RegActionAllowed.
    ''' </summary>
    Public Const REG_READ_ALLOWED As Short = 0
    Public Const REG_WRITE_ALLOWED As Short = 1
    Public Const CREGPATHUSER As String = "Software\PACTware\PACTware 4.0\"

#Region "Globale, nicht generische Routinen"

    ''' <summary>
    ''' Works under HKEY_CURRENT_USER. Section is appended to regpath as a subkey.
    ''' </summary>
    Public Shared Function DeleteSettingExt(ByVal regpath As String, ByVal Section As String, ByVal Key As String) As Boolean
        Return DeleteRegValue(Microsoft.Win32.Registry.CurrentUser, regpath, Section, Key)
    End Function

    ''' <summary>
    ''' Returns the subkey names in a one-based Collection, an empty Collection when there are none,
    ''' and Nothing when the key is missing or cannot be read.
    ''' </summary>
    Public Shared Function EnumerateSections(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal Section As String) As Collection

        Dim Hits() As String
        Dim i As Integer

        Dim key As Microsoft.Win32.RegistryKey
        Dim Res As Collection = Nothing
        Try
            key = hKey.OpenSubKey(Section, False)
            If Not (key Is Nothing) Then
                Res = New Collection
                Hits = key.GetSubKeyNames
                For i = 0 To UBound(Hits)
                    Res.Add(Hits(i))
                Next
                key.Close()
            End If
        Catch ex As Exception
            'nix dehinter
        End Try
        Return Res
    End Function

    Public Shared Function GetSettingExt(ByVal regpath As String, ByVal Section As String, ByVal Key As String, ByVal defval As String) As String

        'retrieves sub key from HKEY_CURRENT_USER
        'registry equivalent of GetSetting
        Return CStr(GetRegValue(Microsoft.Win32.Registry.CurrentUser, regpath, Section, Key, defval))
    End Function

    Public Shared Function SaveSettingExt(ByVal regpath As String, ByVal Section As String, ByVal Key As String, ByVal setting As String) As Boolean

        'saves a key string value to
        'HKEY_CURRENT_USER
        'registry equivalent of SaveSetting
        Return SetRegValue(Microsoft.Win32.Registry.CurrentUser, regpath, Section, Key, setting)
    End Function

#End Region

#Region "Globale, generische Routinen"

    ''' <summary>
    ''' A non-empty subsection is joined to mainsection with a backslash. defval is returned when
    ''' the key or value is missing or any error occurs. The result is untyped, so callers convert
    ''' it.
    ''' </summary>
    Public Shared Function GetRegValue(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal mainsection As String, ByVal subsection As String, ByVal Key As String, ByVal defval As Object) As Object

        'registry equivalent of GetSetting
        Dim result As Object = defval

        Try
            'pick a sub key as target
            If subsection <> "" Then mainsection = mainsection & "\" & subsection
            mainsection = System.Text.RegularExpressions.Regex.Replace(mainsection, "\\+", "\") ' a doubled separator counts once (as on Windows)
            'Tell registry you wish to open a (read only) sub key
            Using k As Microsoft.Win32.RegistryKey = hKey.OpenSubKey(mainsection, False)
                If Not (k Is Nothing) Then
                    result = k.GetValue(Key, defval)
                End If
            End Using
        Catch ex As Exception
            'nix dehinter
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Creates the key when it is missing. Any failure, for example missing write access, returns
    ''' False instead of throwing.
    ''' </summary>
    Public Shared Function SetRegValue(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal mainsection As String, ByVal subsection As String, ByVal Key As String, ByVal value As Object) As Boolean

        'registry equivalent of SaveSetting

        Dim Result As Boolean
        Try
            Result = False
            'pick a sub key as target
            If subsection <> "" Then mainsection = mainsection & "\" & subsection
            mainsection = System.Text.RegularExpressions.Regex.Replace(mainsection, "\\+", "\") ' a doubled separator counts once (as on Windows)

            'Tell registry you wish to open a (read/write) sub key
            Dim k As Microsoft.Win32.RegistryKey = hKey.OpenSubKey(mainsection, True)
            If k Is Nothing Then k = hKey.CreateSubKey(mainsection)
            Try
                k.SetValue(Key, value)
            Finally
                If k IsNot Nothing Then k.Close()
            End Try
            Result = True
        Catch ex As Exception
            'nothing to handle
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns False when the key is missing, and also when the value does not exist, since
    ''' DeleteValue throws in that case.
    ''' </summary>
    Public Shared Function DeleteRegValue(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal mainsection As String, ByVal subsection As String, ByVal Key As String) As Boolean
        Dim Result As Boolean
        Try
            Result = False
            'pick a sub key as target
            If subsection <> "" Then mainsection = mainsection & "\" & subsection
            mainsection = System.Text.RegularExpressions.Regex.Replace(mainsection, "\\+", "\") ' a doubled separator counts once (as on Windows)
            'Tell registry you wish to open a (read/write) sub key
            Using k As Microsoft.Win32.RegistryKey = hKey.OpenSubKey(mainsection, True)
                If Not (k Is Nothing) Then
                    k.DeleteValue(Key)
                    Result = True
                End If
            End Using
        Catch ex As Exception
            'nothing to handle
            Result = False
        End Try
        Return Result

    End Function


    ''' <summary>
    ''' Shows a message box when the key is missing and then returns Nothing, so it needs a user
    ''' interface.
    ''' </summary>
    Public Shared Function GetRegSubKeyNames(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal key As String) As String()

        '----------------------------------------------------------------------------
        'Rueckgabe   : Array mit Namen eines Keys; null bei Fehler
        'Parameter   : hKey   - Registry-Hauptgruppe 
        '           : key    - Key dessen Namen zu lesen sind. Bei 'null' werden die Namen der Hauptgruppe genommen    

        Dim k As Microsoft.Win32.RegistryKey = hKey.OpenSubKey(key, False)
        If Not IsNothing(k) Then
            Dim names As String() = k.GetSubKeyNames()
            k.Close()
            Return names
        Else
            MsgBox("Registry-Eintrag nicht gefunden")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' True means opening raised no exception. Write access is requested only for
    ''' REG_WRITE_ALLOWED. A missing subkey also gives True, because OpenSubKey then returns Nothing
    ''' rather than throwing.
    ''' </summary>
    Public Shared Function RegActionAllowed(ByVal hKey As Microsoft.Win32.RegistryKey, ByVal lpszSubKey As String, ByVal action As Short) As Boolean

        Dim Result As Boolean = False
        Try
            Dim k As Microsoft.Win32.RegistryKey = hKey.OpenSubKey(lpszSubKey, action = clsRegistry.REG_WRITE_ALLOWED)
            If k IsNot Nothing Then k.Close()
            Result = True
        Catch ex As Exception
        End Try
        Return Result
    End Function

#End Region

End Class
