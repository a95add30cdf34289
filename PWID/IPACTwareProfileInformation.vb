''' <summary>
''' Reads profile information out as a string and writes it back from one.
''' </summary>
Public Interface IPACTwareProfileInformation
    Function GetInformation() As String
    Sub SetInformation(datastream As String)
End Interface
