''' <summary>
''' Handler signature for ShowNonModalProgressWindowAllowed, whose args carry the title.
''' </summary>
Public Delegate Sub ShowNonModalProgressWindowEventHandler(ByVal sender As Object, ByVal e As IShowNonModalProgressWindowEventArgs)
