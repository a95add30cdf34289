''' <summary>
''' Per-node diagnosis worker: Initialize with one project node and the kernel, then
''' UpdateDeviceDiagnosis, Cancel and Unload, plus a state event.
''' </summary>
Public Interface IPACTwareDiagnosisKernel
    Function Cancel() As Boolean
    Function Initialize(node As IPACTwareProjectNode, kernel As IPACTwareKernel) As Boolean
    Function UpdateDeviceDiagnosis() As Boolean
    Function Unload() As Boolean
    Event OnUpdateDeviceDiagnosisState As OnDiagnosisUpdateEventHandler
End Interface
