''' <summary>
''' Counted add-in lookup whose Item takes a descriptor id string instead of the Object index the
''' other collections use.
''' </summary>
Public Interface IPACTwareAddinCollection
    ReadOnly Property Count As Integer
    Function Item(descriptorId As String) As IPACTwareDescriptor
End Interface
