''' <summary>
''' Wraps a single classification string listed through IPACTwareClassificationCollection.
''' </summary>
Public Interface IPACTwareClassification
    ReadOnly Property Classification As String
End Interface
