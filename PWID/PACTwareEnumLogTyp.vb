''' <summary>
''' Log kinds numbered 0 to 4, from ID_LOG_TRACE to ID_LOG_ERROR.
''' </summary>
Public Enum PACTwareEnumLogTyp
    ID_LOG_TRACE
    ID_LOG_COM
    ID_LOG_DEBUG
    ID_LOG_WARNING
    ID_LOG_ERROR
End Enum
