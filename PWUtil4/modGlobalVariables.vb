''' <summary>
''' Shared kernel, log and error-handler references, which modDebug checks before use.
''' </summary>
Public Module modGlobalVariables

    Public PWBO As PWID.IPACTwareKernel
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOError As PWID.IPACTwareErrorHandler
End Module
