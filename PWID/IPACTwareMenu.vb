''' <summary>
''' Counted menu item list whose Count is an Int64 and whose Item takes an Object index.
''' </summary>
Public Interface IPACTwareMenu
    ReadOnly Property Count As Int64
    Function Item(index As Object) As IPACTwareMenuItem
End Interface
