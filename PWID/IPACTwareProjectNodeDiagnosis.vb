''' <summary>
''' Diagnosis state with a settable timestamp, and a read-only icon and text.
''' </summary>
Public Interface IPACTwareProjectNodeDiagnosis

    Property State() As PACTwareEnumProjectNodeDiagnosisState
    ReadOnly Property Icon() As System.Drawing.Icon
    Property TimeStamp() As Date
    ReadOnly Property StateText() As String

End Interface
