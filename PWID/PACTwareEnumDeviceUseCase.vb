''' <summary>
''' Device use cases numbered from 0; ID_DOWNLOAD is 0 and ID_IS_GENERIC is 8.
''' </summary>
Public Enum PACTwareEnumDeviceUseCase
    ID_DOWNLOAD
    ID_UPLOAD
    ID_CONNECT
    ID_DELETE
    ID_VISIBLE
    ID_FRAMECOMMUNICTION
    ID_EXCHANGENODE
    ID_SCAN_UPLOAD
    ID_IS_GENERIC
End Enum
