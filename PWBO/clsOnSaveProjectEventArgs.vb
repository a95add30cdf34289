Imports PWID

''' <summary>
''' Arguments of IPACTwareAction.OnSaveProject: the file written, whether it worked, and whether it was a safe copy.
''' </summary>
Public Class clsOnSaveProjectEventArgs
    Inherits PWUtil4.clsBase
    Implements IOnSaveProjectEventArgs

    Public Sub New(ByVal name As String, ByVal success As Boolean, ByVal safecopy As Boolean)
        Me.Name = name
        Me.Success = success
        Me.SafeCopy = safecopy
    End Sub

    Public ReadOnly Property Name As String Implements IOnSaveProjectEventArgs.Name
    Public ReadOnly Property Success As Boolean Implements IOnSaveProjectEventArgs.Success
    Public ReadOnly Property SafeCopy As Boolean Implements IOnSaveProjectEventArgs.SafeCopy
End Class
