''' <summary>
''' Read-only contract for one log record exposing its Id, TimeStamp, Source descriptor, Description
''' and Typ.
''' </summary>
Public Interface IPACTwareLogDescriptor
    ReadOnly Property Id As String
    ReadOnly Property TimeStamp As DateTime
    ReadOnly Property Source As IPACTwareDescriptor
    ReadOnly Property Description As String
    ReadOnly Property Typ As PACTwareEnumLogTyp
End Interface
