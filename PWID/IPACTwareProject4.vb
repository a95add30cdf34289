''' <summary>
''' Extends IPACTwareProject with verbose overloads; Shadows hides each base name, so calling the
''' two-argument DownloadNode needs a cast to IPACTwareProject.
''' </summary>
Public Interface IPACTwareProject4
    Inherits IPACTwareProject

    Shadows Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean
    Shadows Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean
    Shadows Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean
    Shadows Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean


End Interface
