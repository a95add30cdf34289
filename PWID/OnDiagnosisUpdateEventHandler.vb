''' <summary>
''' Handler signature for a diagnosis update, taking a sender and IOnDiagnosisUpdateEventArgs.
''' </summary>
Public Delegate Sub OnDiagnosisUpdateEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateEventArgs)
