''' <summary>
''' Contract for an object with a read-only ID and an Update method.
''' </summary>
Public Interface IPWLanguage

    Sub Update()
    ReadOnly Property ID() As String

End Interface
