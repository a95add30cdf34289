''' <summary>
''' Notifies with the command line of a reloaded single instance.
''' </summary>
Public Interface IPACTwareUIKernelEvents4
    Sub OnSingleInstanceReloaded(ByVal instancecmdline As String)

End Interface
