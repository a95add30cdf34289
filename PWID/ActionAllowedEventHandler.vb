''' <summary>
''' Handler shape that receives the sender plus IActionAllowedEventArgs, whose Allowed and Handled
''' flags a handler can set.
''' </summary>
Public Delegate Sub ActionAllowedEventHandler(sender As Object, e As IActionAllowedEventArgs)
