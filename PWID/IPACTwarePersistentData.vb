''' <summary>
''' Node data held as a string, with lock and unlock calls, a Changed flag and a ParentNode
''' descriptor.
''' </summary>
Public Interface IPACTwarePersistentData
    ReadOnly Property Changed As Boolean
    Function LockData() As Boolean
    Function UnlockData() As Boolean
    Function [GetData]() As String
    Sub [SetData](ByVal data As String)
    ReadOnly Property ParentNode As IPACTwareDescriptor
End Interface
