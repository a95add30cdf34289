''' <summary>
''' Item-list, read and cancel requests, each keyed by an invokeId string.
''' </summary>
Public Interface IPACTwareProjectNodeDiagnosisFdt

    Function ItemListRequest(ByVal invokeId As String) As Boolean
    Function ReadRequest(ByVal itemSelectionList As String, ByVal invokeId As String) As Boolean
    Function CancelRequest(ByVal invokeId As String) As Boolean

End Interface
