''' <summary>
''' Identity used across these interfaces: an id, a version string and a PACTwareEnumObjectTyp.
''' </summary>
Public Interface IPACTwareDescriptor
    ReadOnly Property id As String
    ReadOnly Property version As String
    ReadOnly Property typ As PACTwareEnumObjectTyp
End Interface
