Option Strict On
Option Explicit On
Imports System.Xml
Imports System
Imports Jigfdt.Fdt100
Imports PWUtil4
Imports PWID

Public Class clsActionAddDevice
    Inherits clsPWBaseAction
    Implements IPACTwareProjectEvents3

    Public Sub New(ByVal uikernel As IPACTwareUIKernel, ByVal parent As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode)
        MyBase.New(uikernel)
        m_Parent = parent
        m_CatalogueNode = cataloguenode
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            If Not m_Project Is Nothing Then
                m_Project.RemoveEventSink3(Me)
            End If
        End If
        m_Project = Nothing
        m_Parent = Nothing
        m_CatalogueNode = Nothing
        m_NewDevice = Nothing

        Return MyBase.Dispose(disposing)
    End Function


    Private m_Parent As IPACTwareProjectNode = Nothing
    Private m_CatalogueNode As IPACTwareCatalogueNode = Nothing
    Private m_NewDevice As IPACTwareProjectNode = Nothing

    Private m_Project As IPACTwareProject3 = Nothing
    Private m_RefId As String = ""

    Public ReadOnly Property NewDevice() As IPACTwareProjectNode
        Get
            Return m_NewDevice
        End Get
    End Property

    Protected Overloads Overrides Sub DoStartAction()
        Dim errFree As Boolean = False

        errFree = True

        'if no catalogue node is set, cancel
        If m_CatalogueNode Is Nothing Then
            SetErrorText("No catalogue node defined")
            SetState(enumPWActionState.DONEERROR)
            errFree = False
        End If

        If errFree Then
            'get projetc collection
            If Not UIKernel Is Nothing Then
                If Not UIKernel.PACTwareKernel Is Nothing Then
                    m_Project = TryCast(UIKernel.PACTwareKernel.Project, IPACTwareProject3)
                End If
            End If
            'failure, if no prject connection could be accessed
            If m_Project Is Nothing Then
                SetErrorText("PACTware Project collection not found")
                SetState(enumPWActionState.DONEERROR)
                errFree = False
            End If
        End If

        If errFree Then
            Dim parentid As String = ""
            'get the parent project
            If Not m_Parent Is Nothing Then
                parentid = CType(m_Parent, IPACTwareDescriptor).id
            End If
            'start project action
            m_RefId = "{" & System.Guid.NewGuid.ToString.ToUpper & "}"
            'Add event sink for project access
            m_Project.AddEventSink3(Me)
            'add project node
            If Not CType(m_Project, IPACTwareProject).AddProjectNode(parentid, "", CType(m_CatalogueNode, IPACTwareDescriptor).id, m_RefId) Then
                'failure: release the project interface
                If Not m_Project Is Nothing Then
                    m_Project.RemoveEventSink3(Me)
                End If
                If Me.State = enumPWActionState.ACTIVE Then
                    SetErrorText("AddProjectNode returned false")
                    SetState(enumPWActionState.DONEERROR)
                End If
            End If
        End If
    End Sub

    Private Sub IPACTwareProjectEvents3_OnAddProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnAddProjectNode
        If refid = m_RefId Then
            'release the project interface
            m_Project.RemoveEventSink3(Me)
            If success Then
                'validate the new project note
                m_NewDevice = CType(m_Project, IPACTwareProject).GetProjectNode(id)
                If m_NewDevice Is Nothing Then
                    'failure, if new device was not found
                    SetErrorText("New device not found")
                    SetState(enumPWActionState.DONEERROR)
                Else
                    'success, if everything went well
                    SetState(enumPWActionState.DONESUCCESS)
                End If
            Else
                SetErrorText("OnAddProjectNode returned false")
                SetState(enumPWActionState.DONEERROR)
            End If

            m_Project = Nothing
        End If
    End Sub

    Private Function IPACTwareProjectEvents3_AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements IPACTwareProjectEvents3.AddProjectNodeValid
        Return True
    End Function

    Private Function IPACTwareProjectEvents3_DisconnectNodeValid(ByVal id As String) As Boolean Implements IPACTwareProjectEvents3.DisconnectNodeValid
        Return True
    End Function

    Private Sub IPACTwareProjectEvents3_OnChanged(ByVal changed As Boolean) Implements IPACTwareProjectEvents3.OnChanged

    End Sub

    Private Sub IPACTwareProjectEvents3_OnConnectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnConnectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnDisconnectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnDisconnectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnDownloadNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnMoveProjectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnProjectNameChanged(ByVal name As String) Implements IPACTwareProjectEvents3.OnProjectNameChanged

    End Sub

    Private Sub IPACTwareProjectEvents3_OnRemoveProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnRemoveProjectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnSaveProjectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnUploadNode

    End Sub

    Private Function IPACTwareProjectEvents3_RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements IPACTwareProjectEvents3.RemoveProjectNodeValid
        Return True
    End Function

    
End Class

Public Class clsActionExchangeDevice
    Inherits clsPWBaseAction

    Public Sub New(ByVal uikernel As IPACTwareUIKernel, ByVal node As IPACTwareProjectNode, ByVal catnode As IPACTwareCatalogueNode, ByVal refid As String)
        MyBase.New(uikernel)
        m_Node = node
        m_NodeAddress = CType(node, IPACTwareProjectNode3).Address
        m_NodeTag = node.Tagname
        If m_Node.Parents.Count > 0 Then
            m_ParentNode = m_Node.Parents.Item(1)
            If m_ParentNode.Typ = PACTwareEnumProjectNodeTyp.ID_CHANNEL Then
                m_DeviceParentNode = m_ParentNode.Parents.Item(1)
            Else
                m_DeviceParentNode = m_ParentNode
            End If
        End If
        m_CatalogNode = catnode
        m_RefId = refid
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_Node = Nothing
        m_NewProjectNode = Nothing
        m_CatalogNode = Nothing
        m_ParentNode = Nothing
        m_DeviceParentNode = Nothing

        Return MyBase.Dispose(disposing)
    End Function

    Protected Overrides Sub DoStartAction()

        m_State = enumAddState.Remove
        StateMachine()
    End Sub

    Private Enum enumAddState
        Remove = 1
        Add = 2
        SetData = 3
        Done = 4
    End Enum

    Public ReadOnly Property NewDevice() As IPACTwareProjectNode
        Get
            Return m_NewProjectNode
        End Get
    End Property

    Public ReadOnly Property RefId() As String
        Get
            Return m_RefId
        End Get
    End Property
#Region "Statemachine plattform"

    Private Sub StateMachine()
        Select Case m_State
            Case enumAddState.Remove
                Dim removeaction As New clsActionRemoveDevice(UIKernel, m_Node)
                AddHandler removeaction.StateChanged, AddressOf OnStateChanged
                If Not removeaction.StartAction Then
                    SetErrorText(removeaction.ErrorText)
                    RemoveHandler removeaction.StateChanged, AddressOf OnStateChanged
                    removeaction.Dispose()
                    SetState(enumPWActionState.DONEERROR)
                End If
            Case enumAddState.Add
                Dim addaction As New clsActionAddDevice(UIKernel, m_ParentNode, m_CatalogNode)
                AddHandler addaction.StateChanged, AddressOf OnStateChanged
                If Not m_DeviceParentNode Is Nothing Then
                    FDTContainer.AddNodeToSuppressActiveXList(CType(m_DeviceParentNode, IPACTwareDescriptor).id)
                    modFdtCall.PrivateDialogEnabled(m_DeviceParentNode, m_DeviceParentNode.GetObjectPointer, False, "")
                    m_DeviceParentNode.ReleaseObjectPointer()
                End If
                If Not addaction.StartAction Then
                    If Not m_DeviceParentNode Is Nothing Then
                        FDTContainer.RemoveNodeFromSuppressActiveXList(CType(m_DeviceParentNode, IPACTwareDescriptor).id)
                        modFdtCall.PrivateDialogEnabled(m_DeviceParentNode, m_DeviceParentNode.GetObjectPointer, True, "")
                        m_DeviceParentNode.ReleaseObjectPointer()
                    End If
                    SetErrorText(addaction.ErrorText)
                    RemoveHandler addaction.StateChanged, AddressOf OnStateChanged
                    addaction.Dispose()
                    SetState(enumPWActionState.DONEERROR)
                End If
            Case enumAddState.SetData
                StateMachine_SetData()
        End Select
    End Sub
#End Region

    Private Sub StateMachine_SetData()
        Dim success As Boolean = False
        Dim pn3 As IPACTwareProjectNode3 = TryCast(m_NewProjectNode, IPACTwareProjectNode3)
        If Not pn3 Is Nothing Then
            pn3.SetTagname(m_NodeTag)
        End If
        '1. Set Address     
        If m_NodeAddress <> "" Then
            Dim addressSetted As Boolean = False
            If m_DeviceParentNode IsNot Nothing Then
                Dim ChannelColl As IFdtChannelCollection
                Dim ChannelChannel As IFdtChannel
                Dim subtopoChannel As IFdtChannelSubTopology2
                Dim ChannelPath, returnedDeviceList As String
                Dim ChannelParentPath, ChannelRetPath As String
                Dim objTemp As Object
                Dim dtm As IDtmChannel
                Dim i As Integer

                ChannelParentPath = ""
                objTemp = Nothing
                dtm = Nothing
                ChannelParentPath = m_ParentNode.Caption
                objTemp = m_DeviceParentNode.GetObjectPointer
                dtm = TryCast(objTemp, IDtmChannel)
                If Not dtm Is Nothing Then
                    ChannelColl = modFdtCall.GetChannels(m_DeviceParentNode, dtm, "")

                    If Not ChannelColl Is Nothing Then
                        subtopoChannel = Nothing
                        ChannelChannel = Nothing
                        ChannelPath = ""
                        ChannelRetPath = ""
                        For i = 1 To ChannelColl.Count
                            ChannelChannel = modFdtCall.Item(m_DeviceParentNode, ChannelColl, i, "")
                            If Not ChannelChannel Is Nothing Then
                                ChannelPath = modFdtCall.GetChannelPath(m_DeviceParentNode, ChannelChannel, "")
                                clsStringUtil.NextString(ChannelPath, "/", ChannelRetPath, True)
                                If ChannelPath = ChannelParentPath Then
                                    subtopoChannel = TryCast(ChannelChannel, IFdtChannelSubTopology2)
                                    Exit For
                                End If
                            End If
                        Next i


                        If subtopoChannel IsNot Nothing Then
                            Dim brainXml As XmlElement = Nothing
                            Dim brainStr As String = ""
                            addressSetted = True

                            'copy the new address information into the brain-out-string
                            brainStr = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbCrLf + "<FDT xmlns=""x-schema:DTMDeviceListSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" + vbCrLf + "<DeviceList>" + vbCrLf + "<Device fdt:systemTag=""" + CType(m_NewProjectNode, IPACTwareDescriptor).id + """>" + vbCrLf + "<BusAddressList>" + vbCrLf + "<BusAddress fdt:busAddress=""" + m_NodeAddress + """/>" + vbCrLf + "</BusAddressList>" + vbCrLf + "</Device>" + vbCrLf + "</DeviceList>" + vbCrLf + "</FDT>"

                            'set parameter
                            'get the new brain xml
                            returnedDeviceList = modFdtCall.SetChildrenAddresses(m_DeviceParentNode, subtopoChannel, brainStr, "")
                            'reset the address
                            If returnedDeviceList <> "" Then
                                Dim xmlutil As New clsXml("devList", "x-schema:DTMDeviceListSchema.xml")
                                xmlutil.XmlStream = returnedDeviceList
                                brainXml = xmlutil.GetFirstElement("devList:FDT/devList:DeviceList", Nothing)
                                If Not brainXml Is Nothing Then
                                    'if errorInfo attribute exists, use it as sucess flag
                                    If brainXml.HasAttribute("errorInfo") Then
                                        success = (brainXml.Attributes("errorInfo").Value = "ok")
                                    Else
                                        'get the first device, if not found, treat as success
                                        brainXml = xmlutil.GetFirstElement("devList:FDT/devList:DeviceList/devList:Device", Nothing)
                                        If brainXml IsNot Nothing AndAlso brainXml.HasAttribute("errorInfo") Then
                                            success = (brainXml.Attributes("errorInfo").Value = "ok")
                                        Else
                                            success = True
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
                m_DeviceParentNode.ReleaseObjectPointer()
            End If

            If Not addressSetted Then
                Dim d As IDtm

                d = TryCast(m_NewProjectNode.GetObjectPointer(), IDtm)
                If Not d Is Nothing Then
                    'must work with a XML Document
                    Dim strInXml As String = modFdtCall.GetParameters(m_NewProjectNode, d, "FDT", "")
                    If strInXml <> "" Then
                        Dim xml As New clsXml
                        Dim xmlElement As XmlElement = Nothing
                        xml.XmlStream = strInXml
                        xmlElement = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus", xmlElement)
                        If xmlElement IsNot Nothing Then
                            If xmlElement.HasAttribute("busAddress") Then
                                xmlElement.Attributes("busAddress").Value = m_NodeAddress
                            Else
                                xmlElement = Nothing
                            End If
                        End If
                        If xmlElement Is Nothing Then
                            xmlElement = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress", xmlElement)
                            If xmlElement IsNot Nothing Then
                                If xmlElement.HasAttribute("slaveAddress") Then
                                    xmlElement.Attributes("slaveAddress").Value = m_NodeAddress
                                Else
                                    xmlElement = Nothing
                                End If
                            End If
                        End If

                        If xmlElement IsNot Nothing Then
                            success = modFdtCall.SetParameters(m_NewProjectNode, d, "FDT", CType(xml, XmlNode).OuterXml, "")
                        End If
                    End If
                End If
                m_NewProjectNode.ReleaseObjectPointer()
            End If
        Else
            success = True
        End If

        If Not success Then
            SetErrorText("Error settig device address")
            SetState(enumPWActionState.DONEERROR)
        Else
            SetState(enumPWActionState.DONESUCCESS)
        End If
    End Sub

    Private Sub OnStateChanged(ByVal sender As Object, ByVal newstate As enumPWActionState)
        Dim subaction As clsPWBaseAction = TryCast(sender, clsPWBaseAction)
        Select Case newstate
            Case enumPWActionState.DONESUCCESS
                Dim nextState As enumAddState = CType(m_State + 1, enumAddState)
                RemoveHandler subaction.StateChanged, AddressOf OnStateChanged
                Select Case nextState
                    Case enumAddState.Add
                        m_State = nextState
                        StateMachine()
                    Case enumAddState.SetData
                        If Not m_DeviceParentNode Is Nothing Then
                            FDTContainer.RemoveNodeFromSuppressActiveXList(CType(m_DeviceParentNode, IPACTwareDescriptor).id)
                            modFdtCall.PrivateDialogEnabled(m_DeviceParentNode, m_DeviceParentNode.GetObjectPointer, True, "")
                            m_DeviceParentNode.ReleaseObjectPointer()
                        End If
                        m_NewProjectNode = CType(subaction, clsActionAddDevice).NewDevice
                        m_State = nextState
                        StateMachine()

                    Case enumAddState.Done
                        SetState(enumPWActionState.DONESUCCESS)
                End Select
                subaction.Dispose()

            Case enumPWActionState.DONECANCEL, enumPWActionState.DONEERROR
                RemoveHandler subaction.StateChanged, AddressOf OnStateChanged
                SetErrorText(subaction.ErrorText)
                subaction.Dispose()
                SetState(enumPWActionState.DONEERROR)

        End Select
    End Sub


    Private m_Node As IPACTwareProjectNode = Nothing
    Private m_NodeAddress As String
    Private m_NodeTag As String
    Private m_State As enumAddState
    Private m_ParentNode As IPACTwareProjectNode = Nothing
    Private m_DeviceParentNode As IPACTwareProjectNode = Nothing
    Private m_NewProjectNode As IPACTwareProjectNode = Nothing
    Private m_CatalogNode As IPACTwareCatalogueNode = Nothing
    Private m_RefId As String
End Class

Public Class clsActionRemoveDevice
    Inherits clsPWBaseAction
    Implements IPACTwareProjectEvents3

#Region " Initialize / Dispose "
    Public Sub New(ByVal uikernel As IPACTwareUIKernel, ByVal prjnode As IPACTwareProjectNode)
        MyBase.New(uikernel)
        m_ProjectNode = prjnode
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            If Not m_Project Is Nothing Then
                m_Project.RemoveEventSink3(Me)
            End If
        End If
        m_Project = Nothing
        m_ProjectNode = Nothing

        Return MyBase.Dispose(disposing)
    End Function

#End Region

    Private Delegate Sub DelegateStartNextAction()

    Private m_Project As IPACTwareProject3 = Nothing
    Private m_RefId As String = ""
    Private m_ProjectNode As IPACTwareProjectNode = Nothing

#Region "Mandatory Sub/Function"
    Protected Overloads Overrides Sub DoStartAction()
        Dim errFree As Boolean = False

        errFree = True

        'if no project node is set, cancel
        If m_ProjectNode Is Nothing Then
            SetErrorText("No device defined")
            SetState(enumPWActionState.DONEERROR)
            errFree = False
        End If

        If errFree Then
            'get projetc collection
            If Not UIKernel Is Nothing Then
                If Not UIKernel.PACTwareKernel Is Nothing Then
                    m_Project = TryCast(UIKernel.PACTwareKernel.Project, IPACTwareProject3)
                End If
            End If
            'failure, if no prject connection could be accessed
            If m_Project Is Nothing Then
                SetErrorText("PACTware Project collection not found")
                SetState(enumPWActionState.DONEERROR)
                errFree = False
            End If
        End If

        If errFree Then
            'get the node
            Dim nodeid As String = CType(m_ProjectNode, IPACTwareDescriptor).id
            'start project action
            'Add event sink for project access
            m_Project.AddEventSink3(Me)
            'create a guid for filtering
            m_RefId = clsGuid.GetGuid
            'remove project node
            If Not CType(m_Project, IPACTwareProject).RemoveProjectNode(nodeid, m_RefId) Then
                'failure: release the project interface
                m_Project.RemoveEventSink3(Me)
                SetErrorText("RemoveProjectNode returned false")
                SetState(enumPWActionState.DONEERROR)
                m_Project = Nothing
            End If
        End If

    End Sub

#End Region

    Private Sub IPACTwareProjectEvents3_OnRemoveProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnRemoveProjectNode
        If refid = m_RefId Then
            'release the project interface
            m_Project.RemoveEventSink3(Me)

            If Not success Then
                SetErrorText("Remove device failed")
                SetState(enumPWActionState.DONEERROR)
            Else
                'release the project interface
                m_Project.RemoveEventSink3(Me)
                'success, if everything went well
                SetState(enumPWActionState.DONESUCCESS)
            End If
        End If
    End Sub

    Private Sub IPACTwareProjectEvents3_OnAddProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnAddProjectNode

    End Sub

    Private Function IPACTwareProjectEvents3_AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements IPACTwareProjectEvents3.AddProjectNodeValid
        Return True
    End Function

    Private Function IPACTwareProjectEvents3_DisconnectNodeValid(ByVal id As String) As Boolean Implements IPACTwareProjectEvents3.DisconnectNodeValid
        Return True
    End Function

    Private Sub IPACTwareProjectEvents3_OnChanged(ByVal changed As Boolean) Implements IPACTwareProjectEvents3.OnChanged

    End Sub

    Private Sub IPACTwareProjectEvents3_OnConnectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnConnectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnDisconnectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnDisconnectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnDownloadNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnMoveProjectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnProjectNameChanged(ByVal name As String) Implements IPACTwareProjectEvents3.OnProjectNameChanged

    End Sub

    Private Sub IPACTwareProjectEvents3_OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnSaveProjectNode

    End Sub

    Private Sub IPACTwareProjectEvents3_OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents3.OnUploadNode

    End Sub

    Private Function IPACTwareProjectEvents3_RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements IPACTwareProjectEvents3.RemoveProjectNodeValid
        Return True
    End Function

End Class
