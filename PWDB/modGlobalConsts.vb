Option Strict Off
Option Explicit On

''' <exclude/>
Module modGlobalConsts

	' Version number of current project file
	Public Const CPROJECTVERSION As String = "3"

	' Constants for file extension
	Public Const CEXT_PW24 As String = "PW"
	''' <summary>
	''' Extensions are kept without the leading dot and in upper case.
	''' </summary>
	Public Const CEXT_PW30 As String = "PW3"
	Public Const CEXT_CURRENT As String = "PW4"

	' Registry path for downlading
	Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 4.0\"

	' Registry path
	Public Const CREGPATH As String = "Software\PACTware\PACTware 4.0\"

	' Name of the default window position description file
	Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"

	'Settings
	Public Const CSETTINGS As String = "Settings"

	' Name of the language key which starts the installation of the device
	' catalogue during the first startup of PACTware
	Public Const CCREATECATALOGUE As String = "##CREATECATALOGUE##"

	''' <summary>
	''' Class identifiers in registry string form, with braces.
	''' </summary>
	Public Const CCLASSID_PWDB As String = "{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}"
	Public Const CCLASSID_DEBUG As String = "{9E402FEB-906A-4daa-9B6A-7443E99730A0}"

End Module
