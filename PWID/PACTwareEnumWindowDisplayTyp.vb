''' <summary>
''' Window display modes numbered 0 to 3; the default value is ID_STANDARD.
''' </summary>
Public Enum PACTwareEnumWindowDisplayTyp
    ID_STANDARD
    ID_MODAL_FIXEDBORDER
    ID_MODAL_SIZINGBORDER
    ID_DOCKABLE
End Enum
