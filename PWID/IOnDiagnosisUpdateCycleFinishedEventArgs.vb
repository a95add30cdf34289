''' <summary>
''' Reports one finished cycle with its node collection, a Success flag, and the initial and really
''' required cycle times as Integers.
''' </summary>
Public Interface IOnDiagnosisUpdateCycleFinishedEventArgs
    ReadOnly Property Nodes As IPACTwareProjectNodeCollection
    ReadOnly Property CycleTimeReallyRequired As Integer
    ReadOnly Property InitialCycleTime As Integer
    ReadOnly Property Success As Boolean
End Interface
