''' <summary>
''' Add-in contract with Initialise taking the UI kernel and a matching Unload, a read-only Typ and
''' a settable Language. GetMenu supplies a menu for a menu type and project node, and
''' StartApplication returns a String while TerminateApplication takes a refid String.
''' </summary>
Public Interface IPACTwareAddinKernel
    Function Initialise(kernel As IPACTwareUIKernel) As Boolean
    Function Unload() As Boolean
    ReadOnly Property Typ As PACTwareEnumAddinTyp
    Property Language As Integer
    Function GetMenu(typ As PACTwareEnumMenuTyp, node As IPACTwareProjectNode) As IPACTwareMenu
    Function StartApplication(typ As PACTwareEnumUserinterfaceType, typinfo As String) As String
    Function TerminateApplication(ByVal refid As String) As Boolean
End Interface
