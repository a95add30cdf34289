''' <summary>
''' Diagnosis sources 0, 1, 2 and 4, declared without a Flags attribute.
''' </summary>
Public Enum PACTwareEnumProjectNodeDiagnosisSource
    NOT_AVAILABLE = 0
    IDTM_SINGLE_DEVICE_DATA_ACCESS = 1
    PROTOCOL = 2
    DEVICE = 4
End Enum
