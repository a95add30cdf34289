''' <summary>
''' Shared constants: registry subkeys (REG_PACTWARE and CREGPATH hold the same path), data folder
''' paths, a window-position file name, a settings name, a catalogue marker, two class-ID GUIDs and
''' a command-line keyword.
''' </summary>
Module modGlobalConsts

    Public Const REG_PACTWARE_CORE As String = "Software\PACTware\"
    Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 4.0\"

    Public Const CREGPATH As String = "Software\PACTware\PACTware 4.0\"
    Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings"
    Public Const CCREATECATALOGUE As String = "##CREATECATALOGUE##"

    Public Const PACTWARE_ROOTPATH As String = "PACTware Consortium e.V\"
    Public Const PACTWARE_DATAPATH As String = "PACTware Consortium e.V\PACTware 4.0\"

    Public Const CCLASSID_DEBUG As String = "{014E0071-2B69-4970-AB2E-34726133179A}"
    Public Const CCLASSID_BASE_CONTROL As String = "{74616422-71AA-4072-A281-2CD6D25C0DBA}"


    Public Const CCMDLINE_PROJECT As String = "PROJECT"

End Module
