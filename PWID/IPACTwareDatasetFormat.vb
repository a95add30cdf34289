''' <summary>
''' One dataset format with an Id, a Description and a FullySupported flag.
''' </summary>
Public Interface IPACTwareDatasetFormat
    ReadOnly Property Id As String
    ReadOnly Property Description As String
    ReadOnly Property FullySupported As Boolean
End Interface
