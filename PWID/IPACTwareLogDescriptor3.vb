''' <summary>
''' One log entry with id, time stamp, source and destination descriptors, description and log type.
''' </summary>
Public Interface IPACTwareLogDescriptor3
    ReadOnly Property Id As String
    ReadOnly Property TimeStamp As DateTime
    ReadOnly Property Source As IPACTwareDescriptor
    ReadOnly Property Destination As IPACTwareDescriptor
    ReadOnly Property Description As String
    ReadOnly Property Typ As PACTwareEnumLogTyp
End Interface
