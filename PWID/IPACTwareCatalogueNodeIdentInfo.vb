''' <summary>
''' Returns identification information as a string for the protocol id passed in.
''' </summary>
Public Interface IPACTwareCatalogueNodeIdentInfo
    Function GetIdentificationInformation(protocollid As String) As String
End Interface
