''' <summary>
''' Internal database side: Initialise with the kernel and Terminate, a Language setting, saving or
''' loading data by name, saving one project node, and template save and open.
''' </summary>
Public Interface IPACTwareDatabaseInt
    Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean
    Sub Terminate()
    Property Language As Integer
    Function SaveSingleProjectNode(ByVal node As IPACTwareProjectNode) As Boolean
    Function SaveData(ByVal name As String) As Boolean
    Function LoadData(ByVal name As String) As Boolean
    Function SaveTemplate() As Boolean
    Function OpenTemplate() As Boolean
End Interface
