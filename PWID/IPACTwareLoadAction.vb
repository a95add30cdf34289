''' <summary>
''' Registers and removes async action providers, each call returning a Boolean.
''' </summary>
Public Interface IPACTwareLoadAction
    Function AddActionProvider(provider As IPACTwareAsyncActionProvider) As Boolean
    Function RemoveActionProvider(provider As IPACTwareAsyncActionProvider) As Boolean
End Interface
