''' <summary>
''' Handler shape for exchange checks; its args extend IActionAllowedEventArgs with the exchange
''' node and the catalogue node.
''' </summary>
Public Delegate Sub ExchangeProjectNodeAllowedEventHandler(sender As Object, e As IExchangeProjectNodeAllowedEventArgs)
