''' <summary>
''' Handler signature shared by the node action events of projects and nodes.
''' </summary>
Public Delegate Sub ProjectNodeActionEventHandler(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs)
