Namespace Global.PWFdtConnector

    ''' <summary>
    ''' A parent node kind that hosts FDT devices (an FDT connector): it adds to the device's menu,
    ''' caption and user interfaces and hands over the communication for its children.
    ''' </summary>
    Public Interface IPWFDTConnector
        Function GetMenu(ByVal node As PWID.IPACTwareProjectNode, ByVal typ As PWID.PACTwareEnumMenuTyp) As PWID.IPACTwareMenu
        Function GetCaption(ByVal node As PWID.IPACTwareProjectNode, ByVal caption As String) As String
        Function GetCommunicationParent(ByVal node As PWID.IPACTwareProjectNode) As Object
        Function GetUserInterfaceProgId(ByVal node As PWID.IPACTwareProjectNode, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    End Interface
End Namespace
