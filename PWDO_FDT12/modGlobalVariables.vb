Option Explicit On 
Imports PWID

''' <summary>
''' Shared instances live here as module-level fields, so every file in the project reads the same
''' references, and each stays Nothing until some code assigns it.
''' </summary>
Module modGlobalVariables

    'gemeinsam genutzte Klasse-Instanzen
    Public PACTware As PWUtil4.clsPACTware
    Public MainLanguage As PWUtil4.clsLanguage

    Public PWDB As PWID.IPACTwareDatabase
    Public PWPOUiKernel As PWID.IPACTwareUIKernel
    Public PWPOWindowCol As PWID.IPACTwareWindowCollection

    Public PWBO As PWID.IPACTwareKernel
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOLog3 As PWID.IPACTwareLog3
    Public PWBOError As PWID.IPACTwareErrorHandler

    Public PWDO As PWID.IPACTwareDevice
    ''' <summary>
    ''' Typed as the concrete clsPWDO class, unlike PWDO, which holds the PWID interface.
    ''' </summary>
    Public PWDOInt As clsPWDO

    Public FDTContainer As clsFDTContainer

    Public DtmBehaviorCol As PWUtil4.clsCollection

End Module
