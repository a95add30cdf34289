''' <summary>
''' Initialise takes the kernel and Terminate ends the session; Login returns a PACTwareEnumUserRole
''' and, because name is ByRef, can change the caller's variable.
''' </summary>
Public Interface IPACTwareUserAuthentication

    Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean
    Sub Terminate()

    ReadOnly Property UserRole() As PACTwareEnumUserRole
    ReadOnly Property UserName() As String
    Property Language() As Integer
    Function Login(ByRef name As String, Optional ByVal password As String = "", Optional ByVal connect As String = "") As PACTwareEnumUserRole
    ReadOnly Property ExtendedSettings() As String
End Interface
