Option Strict Off
Option Explicit On

Imports PWUtil4
Imports PWID

''' <exclude/>
Module modGlobalVariables

	''' <summary>
	''' Shared by all modules of PWDB. ShowData and ShowExeption check PWBOLog and PWBOError for
	''' Nothing before use.
	''' </summary>
	Public PACTware As clsPACTware
	Public MainLanguage As clsLanguage

	' User interface object
	Public PWPOUiKernel As IPACTwareUIKernel

	' Window collection object
	Public PWPOWindowCol As IPACTwareWindowCollection

	' PACTware Business Objects
	Public PWBO As IPACTwareKernel
	Public PWBO3 As IPACTwareKernel3
	Public PWBOInt As IPACTwareKernelInt

	' System business objects
	Public PWBOLog As IPACTwareLog
	Public PWBOError As IPACTwareErrorHandler
End Module
