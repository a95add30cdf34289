''' <summary>
''' Menu and toolbar ids: the first six run 0 to 5, and ID_MENU_DEVICE_PRINT is 12.
''' </summary>
Public Enum PACTwareEnumMenuTyp
    ID_MENU_FILE
    ID_MENU_VIEW
    ID_MENU_DEVICE
    ID_MENU_PROJECT
    ID_MENU_EXTRAS
    ID_MENU_HELP
    ID_MENU_DEVICE_ADDITIONAL = 11
    ID_MENU_DEVICE_PRINT
    '=============================================================================
    ID_MENU_MAIN_TOOLBAR = 20
    ID_TOOLBAR_PROJECT = 22
    ''' <summary>
    ''' Equals ID_MENU_DEVICE_MAIN at 10, as the two names at 21 are equal too, so a value check
    ''' matches both names.
    ''' </summary>
    ID_TOOLBAR_DEVICE = 10
    ID_MENU_DEVICE_MAIN = 10 'Oberfunktionen
    ID_TOOLBAR_VIEW = 23
    ID_TOOLBAR_SPECIFIC = 21
    ID_MENU_TOOLBAR = 21 'Toolbar menu
    ID_MENU_EPA = 24
End Enum
