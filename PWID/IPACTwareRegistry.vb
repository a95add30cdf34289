''' <summary>
''' Exposes three Microsoft.Win32.RegistryKey values: KeyMain, KeyAddins and KeySettings.
''' </summary>
Public Interface IPACTwareRegistry
    ReadOnly Property KeyMain() As Microsoft.Win32.RegistryKey
    ReadOnly Property KeyAddins() As Microsoft.Win32.RegistryKey
    ReadOnly Property KeySettings() As Microsoft.Win32.RegistryKey
End Interface
