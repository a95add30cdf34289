''' <summary>
''' Holds the node collection and one overall Success flag, without the cycle times that the
''' cycle-finished args add.
''' </summary>
Public Interface IOnDiagnosisUpdateFinishedEventArgs
    ReadOnly Property Nodes As IPACTwareProjectNodeCollection
    ReadOnly Property Success As Boolean
End Interface
