''' <summary>
''' Stores entries as a descriptor paired with string data. Add, Undo, Redo and Clear report
''' success, and UndoCount and RedoCount let a caller check availability before calling Undo or
''' Redo.
''' </summary>
Public Interface IPACTwareUndoBuffer
    '-------------------------------------------------
    Function AddEventSink(ByVal sink As IPACTwareUndoBufferEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareUndoBufferEvents) As Boolean

    '-------------------------------------------------
    Function Add(ByVal descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean
    Function Undo() As Boolean
    Function Redo() As Boolean
    ReadOnly Property RedoCount() As Integer
    ReadOnly Property UndoCount() As Integer
    Function Clear() As Boolean

End Interface
