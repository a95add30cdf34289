''' <summary>
''' Count and Item by Object index over device variants.
''' </summary>
Public Interface IPACTwareDeviceVariantCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareDeviceVariant
End Interface
