''' <summary>
''' Runs a delegate, with or without an argument array, either synchronously through Invoke or
''' asynchronously through BeginInvoke.
''' </summary>
Public Interface IPACTwareGUIThreadInvoker
    Function BeginInvoke(dlgt As [Delegate]) As IAsyncResult
    Function BeginInvoke(dlgt As [Delegate], args() As Object) As IAsyncResult
    Function Invoke(dlgt As [Delegate]) As Object
    Function Invoke(dlgt As [Delegate], args() As Object) As Object
End Interface
