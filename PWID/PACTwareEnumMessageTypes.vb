''' <summary>
''' Values follow Win32 MessageBox MB_ flags. Take at most one member from each group and combine
''' them with Or.
''' </summary>
Public Enum PACTwareEnumMessageTypes
    ID_MSG_OKONLY = &H0                      '    //  OK button only
    ID_MSG_OKCANCEL = &H1                    '    //  OK and Cancel buttons
    ID_MSG_ABORTRETRYIGNORE = &H2            '    //  Abort, Retry, and Ignore buttons
    ID_MSG_YESNOCANCEL = &H3                 '    //  Yes, No, and Cancel buttons
    ID_MSG_YESNO = &H4                       '    //  Yes and No buttons
    ID_MSG_RETRYCANCEL = &H5                 '    //  Retry and Cancel buttons

    ''' <summary>
    ''' The icon sits in its own nibble. For example, ID_MSG_YESNO Or ID_MSG_QUESTION = &amp;H24.
    ''' </summary>
    ID_MSG_CRITICAL = &H10                   '    //  Critical message
    ID_MSG_QUESTION = &H20                   '    //  Warning query
    ID_MSG_EXCLAMATION = &H30                '    //  Warning message
    ID_MSG_INFORMATION = &H40                '    //  Information message

    ''' <summary>
    ''' Members valued zero are defaults; Or-ing them in changes nothing.
    ''' </summary>
    ID_MSG_DEFAULTBUTTON1 = &H0              '    //  First button is default
    ID_MSG_DEFAULTBUTTON2 = &H100            '    //  Second button is default
    ID_MSG_DEFAULTBUTTON3 = &H200            '    //  Third button is default

    ID_MSG_APPLICATIONMODAL = &H0            '    //  Application modal message
    ID_MSG_SYSTEMMODAL = &H1000              '    //  System modal message

    ID_MSG_MSGBOXSETFOREGROUND = &H10000     '    //  same as MB_SETFOREGROUND
    ID_MSG_MSGBOXRIGHT = &H80000             '    //  text is right justified
    ID_MSG_MSGBOXRTLREADING = &H100000       '    //  be displayed using right to left reading order.
End Enum
