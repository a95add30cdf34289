''' <summary>
''' Handler signature for ShowWindowAllowed and ShowModalWindowAllowed requests.
''' </summary>
Public Delegate Sub ShowWindowAllowedEventHandler(ByVal sender As Object, ByVal e As IShowWindowAllowedEventArgs)
