''' <summary>
''' Runs diagnosis updates for project nodes, once or cyclically with a minimum cycle time, and can
''' cancel them. IsActive is a read-only flag and PWDiagnosisData exposes the diagnosis data object.
''' Listeners follow progress through four events: per-node update, finished, cancelled and cycle
''' finished.
''' </summary>
Public Interface IPACTwareDiagnosis
    Function CancelDiagnosisUpdate() As Boolean
    ReadOnly Property PWDiagnosisData As IPACTwareDiagnosisData
    ReadOnly Property IsActive As Boolean
    Function StartDiagnosisUpdate(nodes As IPACTwareProjectNodeCollection, cyclicUpdate As Boolean, minCycleTime As Integer) As Boolean
    ''' <summary>
    ''' Array overload of the collection-based start; both take the same cyclicUpdate flag and
    ''' minCycleTime.
    ''' </summary>
    Function StartDiagnosisUpdate(nodes() As IPACTwareProjectNode, cyclicUpdate As Boolean, minCycleTime As Integer) As Boolean

    Event OnDiagnosisUpdate As OnDiagnosisUpdateEventHandler
    Event OnDiagnosisUpdateFinished As OnDiagnosisUpdateFinishedEventHandler
    Event OnDiagnosisUpdateCancelled As OnDiagnosisUpdateCancelledEventHandler
    Event OnDiagnosisUpdateCycleFinished As OnDiagnosisUpdateCycleFinishedEventHandler
End Interface
