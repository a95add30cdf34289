''' <summary>
''' Read-only oldest and newest time stamps, given separately for the current-state and the
''' history-state data sets.
''' </summary>
Public Interface IPACTwareDiagnosisData2
    ReadOnly Property OldestTimeStampFromCurrentStateDataSet As DateTime
    ReadOnly Property NewestTimeStampFromCurrentStateDataSet As DateTime
    ReadOnly Property OldestTimeStampFromHistoryStateDataSet As DateTime
    ReadOnly Property NewestTimeStampFromHistoryStateDataSet As DateTime
End Interface
