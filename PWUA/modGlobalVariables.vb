Imports PWUtil4

''' <summary>
''' Globals of the user administration, set by clsPWUA.Initialise.
''' </summary>
Friend Module modGlobalVariables
    Friend PACTware As clsPACTware
    Friend MainLanguage As clsLanguage
End Module
