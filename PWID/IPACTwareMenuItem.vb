' One menu entry with caption, parent item, enabled and checked flags and an Icon. UiTyp and
' UiTypInfo match the type and typinfo pair that StartApplication and GetUserInterfaceProgId take.
Imports System.Drawing

Public Interface IPACTwareMenuItem
    ReadOnly Property Caption As String
    ReadOnly Property Parent As IPACTwareMenuItem
    ReadOnly Property Enabled As Boolean
    ReadOnly Property [Checked] As Boolean
    ReadOnly Property Icon As Icon
    ReadOnly Property UiTypInfo As String
    ReadOnly Property UiTyp As PACTwareEnumUserinterfaceType
End Interface
