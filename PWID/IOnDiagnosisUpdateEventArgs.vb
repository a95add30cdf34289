''' <summary>
''' Per-node result holding the diagnosis node, a Success flag, a
''' PACTwareEnumProjectNodeDiagnosisState value and a DateTime stamp.
''' </summary>
Public Interface IOnDiagnosisUpdateEventArgs

    ReadOnly Property Node As IPACTwareProjectNodeDiagnosis
    ReadOnly Property Success As Boolean
    ReadOnly Property State As PACTwareEnumProjectNodeDiagnosisState
    ReadOnly Property TimeStamp As DateTime

End Interface
