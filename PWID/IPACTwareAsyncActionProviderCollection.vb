''' <summary>
''' Read-only list of async action providers: a Count and Item by Object index.
''' </summary>
Public Interface IPACTwareAsyncActionProviderCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareAsyncActionProvider
End Interface
