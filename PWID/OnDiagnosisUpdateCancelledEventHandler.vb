''' <summary>
''' Handler signature for a cancelled diagnosis update, taking a sender and
''' IOnDiagnosisUpdateCancelledEventArgs.
''' </summary>
Public Delegate Sub OnDiagnosisUpdateCancelledEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCancelledEventArgs)
