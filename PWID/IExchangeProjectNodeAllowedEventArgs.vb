''' <summary>
''' Adds to the Allowed and Handled args the project node to exchange, the catalogue node and a
''' RefId string.
''' </summary>
Public Interface IExchangeProjectNodeAllowedEventArgs
    Inherits IActionAllowedEventArgs

    ReadOnly Property ExchangeNode As IPACTwareProjectNode
    ReadOnly Property CatalogueNode As IPACTwareCatalogueNode
    ReadOnly Property RefId As String
End Interface
