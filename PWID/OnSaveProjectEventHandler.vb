''' <summary>
''' Handler signature for project saving, taking a sender and IOnSaveProjectEventArgs.
''' </summary>
Public Delegate Sub OnSaveProjectEventHandler(ByVal sender As Object, ByVal e As IOnSaveProjectEventArgs)
