''' <summary>
''' Exposes a single read-only collection of the project nodes involved in a cancelled diagnosis
''' update.
''' </summary>
Public Interface IOnDiagnosisUpdateCancelledEventArgs
    ReadOnly Property Nodes As IPACTwareProjectNodeCollection
End Interface
