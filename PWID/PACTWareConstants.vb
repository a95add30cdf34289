''' <summary>
''' typinfo strings of the kernel's own modal dialogs (ShowModalWindow, GetUserInterfaceProgId).
''' </summary>
Public NotInheritable Class PACTWareConstants
    Public Const SAVEDIALOG As String = "######SAVEDIALOG#######"
    Public Const PROGRESSDIALOG As String = "######PROGRESSDIALOG#######"
End Class
