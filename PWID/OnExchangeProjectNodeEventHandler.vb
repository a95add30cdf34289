''' <summary>
''' Handler signature for node exchange, used by the project and UI kernel action events.
''' </summary>
Public Delegate Sub OnExchangeProjectNodeEventHandler(ByVal sender As Object, ByVal e As IOnExchangeProjectNodeEventArgs)
