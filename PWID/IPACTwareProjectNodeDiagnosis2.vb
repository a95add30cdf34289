''' <summary>
''' Adds a settable diagnosis source and access to an IPACTwareDiagnosisKernel.
''' </summary>
Public Interface IPACTwareProjectNodeDiagnosis2

    Property DiagnosisSource() As PACTwareEnumProjectNodeDiagnosisSource
    '-------------------------
    Function GetDiagnosisKernel() As IPACTwareDiagnosisKernel

End Interface
