''' <summary>
''' Read-only protocol identity: an id and a name.
''' </summary>
Public Interface IPACTwareProtocol
    ReadOnly Property Id() As String
    ReadOnly Property Name() As String
End Interface
