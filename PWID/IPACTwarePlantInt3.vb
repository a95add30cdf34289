''' <summary>
''' Builds plant nodes from a string blob and reports a Boolean result.
''' </summary>
Public Interface IPACTwarePlantInt3
    Function CreatePlantNodeFromBlob(ByVal data As String) As Boolean
End Interface
