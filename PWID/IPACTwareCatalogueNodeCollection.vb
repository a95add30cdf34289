''' <summary>
''' Counted catalogue node list with Item taking an Object index; IPACTwareKernel.Catalogue returns
''' this type.
''' </summary>
Public Interface IPACTwareCatalogueNodeCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareCatalogueNode
End Interface
