''' <summary>
''' One error entry with an id, a time stamp, a source descriptor and a description.
''' </summary>
Public Interface IPACTwareErrorDescriptor
    ReadOnly Property Id As String
    ReadOnly Property TimeStamp As DateTime
    ReadOnly Property Source As IPACTwareDescriptor
    ReadOnly Property Description As String
End Interface
