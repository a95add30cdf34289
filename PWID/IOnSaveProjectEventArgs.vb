''' <summary>
''' Describes a save by project name and Success flag, plus the SafeCopy flag that the two-argument
''' SaveProject overload also takes.
''' </summary>
Public Interface IOnSaveProjectEventArgs
    ReadOnly Property Name As String
    ReadOnly Property Success As Boolean
    ReadOnly Property SafeCopy As Boolean
End Interface
