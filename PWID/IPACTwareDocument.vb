''' <summary>
''' One device document with label, help text, classification and language id, plus file, URL and
''' executable path strings with executable parameters. LanguageId is an Int64, unlike the Integer
''' Language properties elsewhere.
''' </summary>
Public Interface IPACTwareDocument
    ReadOnly Property Label As String
    ReadOnly Property Help As String
    ReadOnly Property Classification As PACTwareEnumDocumentClassification
    ReadOnly Property LanguageId As Int64
    ReadOnly Property File As String
    ReadOnly Property Url As String
    ReadOnly Property Exe As String
    ReadOnly Property ExeParameter As String
End Interface
