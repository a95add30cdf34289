''' <summary>
''' Three add-in kinds numbered 0 to 2; the default value is ID_ADDIN_GENERAL.
''' </summary>
Public Enum PACTwareEnumAddinTyp
    ID_ADDIN_GENERAL
    ID_ADDIN_PROJECT
    ID_ADDIN_CATALOGUE
End Enum
