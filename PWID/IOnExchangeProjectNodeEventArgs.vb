''' <summary>
''' Exchange outcome with the new node, a RefId like the one ExchangeProjectNode takes, a
''' PACTwareEnumSuccess value rather than a Boolean, and ErrorReason text.
''' </summary>
Public Interface IOnExchangeProjectNodeEventArgs
    ReadOnly Property NewProjectNode As IPACTwareProjectNode
    ReadOnly Property RefId As String
    ReadOnly Property Success As PACTwareEnumSuccess
    ReadOnly Property ErrorReason As String
End Interface
