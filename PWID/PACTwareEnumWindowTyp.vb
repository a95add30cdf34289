''' <summary>
''' Window kinds 0 to 3, as returned by IPACTwareWindow.Typ.
''' </summary>
Public Enum PACTwareEnumWindowTyp
    ID_WINDOW_MDI
    ID_WINDOW_MODAL
    ID_WINDOW_APPLICATION
    ID_WINDOW_PROGRESS
End Enum
