''' <summary>
''' Dataset format, raw persistent bytes, and GetData, which takes a resetchangeflag Boolean
''' alongside its string result.
''' </summary>
Public Interface IPACTwarePersistentDataInfo
    ReadOnly Property DataSetFormat As IPACTwareDatasetFormat
    ReadOnly Property DevicePersistentData As Byte()
    Function GetData(resetchangeflag As Boolean) As String
End Interface
