''' <summary>
''' The descriptor passed as source of trace and error entries.
''' </summary>
Public Class clsDebug
    Inherits clsPWBaseNoDispose

    Public Sub New()
        MyBase.New(CCLASSID_DEBUG)
    End Sub
End Class
