''' <summary>
''' Undo buffer callbacks: Undo and Redo receive a data string and return Boolean, while OnAdd,
''' OnClear, OnUndo and OnRedo only notify.
''' </summary>
Public Interface IPACTwareUndoBufferEvents
    '-------------------------------------------------
    Sub OnAdd(ByVal descriptor As IPACTwareDescriptor)
    Sub OnClear()
    Function Undo(ByVal data As String) As Boolean
    Sub OnUndo(ByVal descriptor As IPACTwareDescriptor)
    Function Redo(ByVal data As String) As Boolean
    Sub OnRedo(ByVal descriptor As IPACTwareDescriptor)

End Interface
