''' <summary>
''' Handler signature for ShowMessageBoxAllowed; its args carry a writable MessageReturn.
''' </summary>
Public Delegate Sub ShowMessageBoxAllowedEventHandler(ByVal sender As Object, ByVal e As IShowMessageBoxAllowedEventArgs)
