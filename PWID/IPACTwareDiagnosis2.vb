''' <summary>
''' Adds one event that passes the project node concerned before a diagnosis update starts.
''' </summary>
Public Interface IPACTwareDiagnosis2
    Event BeforeStartDiagnosisUpdate As BeforeStartDiagnosisUpdateEventHandler
End Interface
