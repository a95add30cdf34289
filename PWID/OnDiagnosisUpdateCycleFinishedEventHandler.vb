''' <summary>
''' Handler signature for a finished diagnosis update cycle, taking a sender and args.
''' </summary>
Public Delegate Sub OnDiagnosisUpdateCycleFinishedEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCycleFinishedEventArgs)
