''' <summary>
''' Handler signature for a finished diagnosis update, taking a sender and args.
''' </summary>
Public Delegate Sub OnDiagnosisUpdateFinishedEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateFinishedEventArgs)
