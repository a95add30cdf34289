''' <summary>
''' Document classes numbered 0 to 3; the default value is ID_HELP.
''' </summary>
Public Enum PACTwareEnumDocumentClassification
    ID_HELP
    ID_TECHNICALDOCUMENTATION
    ID_ORDERINGINFORMATION
    ID_MISCELLANEOUS
End Enum
