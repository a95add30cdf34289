Option Explicit On

Imports fdt = Jigfdt.Fdt100
Imports PWID

Partial Friend Class clsFdtDtm

  ''' <summary>
  ''' Standard functions that GetAdditionalMenu shows; the device menu leaves them out.
  ''' </summary>
  Private Shared ReadOnly CADDEDFUNCTIONS() As String = {"fdtOfflineCompare", "fdtOnlineCompare", "fdtAdjustSetValue", "fdtManagement", "fdtAssetManagement", "fdtAuditTrail"}

  ''' <summary>
  ''' Creates the DTM of the catalogue node's class and brings it up: saved data (dtmdata) is loaded
  ''' through the COM stream or property bag, a new DTM is initialised; then Environment(2) with the
  ''' container, IDtm.InitNew with the device type (new DTM only), language, private dialogs and
  ''' user level. Afterwards its functions and channel nodes are set, and a new or pasted node is
  ''' announced to the parent's communication (ValidateAdd/InformAdd). False leaves the node unloaded.
  ''' </summary>
  Friend Function InstantiateDtm(ByVal parentnode As IPACTwareProjectNode, ByVal channel As String, ByVal dtmdata As Byte(), _
                                 ByVal hasdtmstream As Boolean, ByVal clipboardflag As clsPWDO.CLIPBOARDFLAG, _
                                 ByVal beforedeletepermanent As Boolean) As Boolean
    Dim oProjectNode As clsProjectNode = m_oProjectNode
    Dim errstr As String = ""
    Dim ok As Boolean
    Dim obj As Object
    Dim isnew As Boolean = dtmdata Is Nothing OrElse dtmdata.Length = 0
    Dim fdtcom As fdt.IFdtCommunication
    Dim chcol As fdt.IFdtChannelCollection
    Dim i As Integer

    If oProjectNode Is Nothing Then Return False
    m_Channel = channel
    m_DisplayChannelFlag = (channel <> "")
    m_OperationPhase = FDTEnumOperationPhaseType.engineering

    obj = LoadComObject(m_sClassName, errstr)
    m_FdtDtm = TryCast(obj, fdt.IDtm)
    If m_FdtDtm Is Nothing Then
      ShowData(PROT_ERROR, "DTM <" & m_sClassName & "> not created: " & errstr, oProjectNode)
      Return False
    End If
    Call SetOperationState(PACTwareEnumProjectNodeState.STATE_UP)

    If Not isnew Then
      m_MemoryStream = New IO.MemoryStream(dtmdata)
      m_ComStream = New clsComStream(m_MemoryStream)
      If TypeOf obj Is Jigfdt.COMInterop.UCOMIPersistStreamInit Then
        CType(obj, Jigfdt.COMInterop.UCOMIPersistStreamInit).Load(m_ComStream)
      ElseIf TypeOf obj Is Jigfdt.COMInterop.UCOMIPersistPropertyBag Then
        CType(obj, Jigfdt.COMInterop.UCOMIPersistPropertyBag).Load(m_ComStream, m_ComStream)
      End If
    ElseIf TypeOf obj Is Jigfdt.COMInterop.UCOMIPersistStreamInit Then
      CType(obj, Jigfdt.COMInterop.UCOMIPersistStreamInit).InitNew()
    ElseIf TypeOf obj Is Jigfdt.COMInterop.UCOMIPersistPropertyBag Then
      CType(obj, Jigfdt.COMInterop.UCOMIPersistPropertyBag).InitNew()
    End If

    If TypeOf m_FdtDtm Is fdt.IDtm2 Then
      ok = modFdtCall.Environment2(oProjectNode, CType(m_FdtDtm, fdt.IDtm2), m_SystemTag, FDTContainer, CFDT_ENVIRONMENT_INSTANCE, errstr)
    Else
      ok = modFdtCall.Environment(oProjectNode, m_FdtDtm, m_SystemTag, FDTContainer, errstr)
    End If
    If ok And isnew Then ok = modFdtCall.InitNew(oProjectNode, m_FdtDtm, m_DeviceTypeXml, errstr)
    If Not ok Then
      ShowData(PROT_ERROR, "DTM <" & m_sClassName & "> not started: " & errstr, oProjectNode)
      Return False
    End If
    Call SetLanguage()
    Call modFdtCall.PrivateDialogEnabled(oProjectNode, m_FdtDtm, CType(oProjectNode, IPACTwareProjectNode).PrivateDialogsEnabled)
    If Not modFdtCall.Config(oProjectNode, m_FdtDtm, GetUserInformationXml()) Then ShowData(PROT_ERROR, "IDtm.Config returned false!", oProjectNode)
    Call SetOperationState(PACTwareEnumProjectNodeState.STATE_CONFIGURED)

    chcol = GetChannels(oProjectNode, m_FdtDtm)
    m_SubTopologySupportedFlag = False
    For i = 1 To If(chcol Is Nothing, 0, chcol.Count)
      If TypeOf modFdtCall.Item(oProjectNode, chcol, i) Is fdt.IFdtChannelSubTopology Then m_SubTopologySupportedFlag = True
    Next
    Call SetDtmFunctions()
    ' Pasted and loaded nodes get their channel nodes from their own data.
    If isnew And clipboardflag = clsPWDO.CLIPBOARDFLAG.NONE And Not PWDOInt.CreateNodeFromClipboardActive Then
      Call ValidateNumberOfChannels(Nothing, oProjectNode)
    End If

    If Not beforedeletepermanent And (isnew Or clipboardflag <> clsPWDO.CLIPBOARDFLAG.NONE) Then
      fdtcom = GetCommunication(oProjectNode, m_Channel)
      If fdtcom IsNot Nothing Then
        If isnew Or CType(CType(oProjectNode, IPACTwareProjectNode).CatalogueObject, clsCatalogueNode).DtmBehavior.ClipboardValidateAdd Then
          errstr = ""
          If Not ValidateAdd(fdtcom, errstr, errstr) Then
            ShowData(PROT_ERROR, "Parent refuses DTM <" & m_sClassName & ">: " & errstr, oProjectNode)
            Return False
          End If
        End If
        Call InformAdd(fdtcom)
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' The user level of the kernel's user as FDT user information for IDtm.Config.
  ''' </summary>
  Private Shared Function GetUserInformationXml() As String
    Dim levels() As String = {"observer", "observer", "operator", "maintenance", "planningEngineer", "administrator"}
    Dim role As Integer = Math.Max(0, Math.Min(5, CInt(PWBO.UserRole)))
    Return "<?xml version=""1.0""?>" & vbCrLf & _
           "<FDT xmlns=""x-schema:DTMUserInformationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" & vbCrLf & _
           "<UserInformation userName=""" & PWUtil4.clsStringUtil.AnsiToHtml(PWBO.UserName) & """ fdt:userLevel=""" & levels(role) & """/>" & vbCrLf & _
           "</FDT>"
  End Function

  ''' <summary>
  ''' The channel of a DTM whose name (the channel path after its first "/") is channelname, or
  ''' Nothing.
  ''' </summary>
  Friend Shared Function GetChannel(ByVal projnode As IPACTwareProjectNode, ByVal dtm As Object, ByVal channelname As String) As fdt.IFdtChannel
    Dim chcol As fdt.IFdtChannelCollection = GetChannels(projnode, dtm)
    Dim ch As fdt.IFdtChannel
    Dim i As Integer
    For i = 1 To If(chcol Is Nothing, 0, chcol.Count)
      ch = modFdtCall.Item(projnode, chcol, i)
      If ch IsNot Nothing AndAlso GetChannelName(GetChannelPath(projnode, ch)) = channelname Then Return ch
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' The communication that the device node parentnode offers on its channel named channel (loading
  ''' its DTM), or Nothing.
  ''' </summary>
  Friend Shared Function GetFdtCommunication(ByVal parentnode As IPACTwareProjectNode, ByVal channel As String) As fdt.IFdtCommunication
    Dim wrapper As clsFdtDtm = Nothing
    If TypeOf parentnode Is clsProjectNode Then wrapper = CType(parentnode, clsProjectNode).DTMWrapper
    If wrapper Is Nothing Then Return Nothing
    Return TryCast(GetChannel(parentnode, wrapper.FdtDtm, channel), fdt.IFdtCommunication)
  End Function

  ''' <summary>
  ''' The device menu: the DTM's standard functions without those of GetAdditionalMenu, plus the
  ''' show/hide item of its channel nodes. With a channel name: that channel's functions, their
  ''' typinfo led by the channel name and "##||##".
  ''' </summary>
  Friend Function GetStandardMenu(ByVal channelname As String) As IPACTwareMenu
    Dim oProjectNode As clsProjectNode = m_oProjectNode
    Dim menu As New PWUtil4.clsMenu
    Dim xml As New PWUtil4.clsXml
    Dim oElement As System.Xml.XmlElement
    Dim funcxml As String = m_FdtFunctionsXml
    Dim ch As fdt.IFdtChannel
    Dim node As IPACTwareProjectNode
    Dim hidden As Boolean
    Dim chcount As Integer
    Dim i As Integer

    If m_ShutDownActive Or oProjectNode Is Nothing Then Return Nothing
    If channelname <> "" Then
      ch = GetChannel(oProjectNode, m_FdtDtm, channelname)
      funcxml = ""
      If TypeOf ch Is fdt.IFdtChannelActiveXInformation Then funcxml = GetChannelFunctions(oProjectNode, ch, GetOperationPhaseXml())
    End If

    If funcxml <> "" Then
      xml.XmlStream = funcxml
      oElement = xml.GetFirstElement(CFDT_FUNCTIONS)
      If Not oElement Is Nothing Then oElement = xml.GetFirstChildElement(oElement)
      Do Until oElement Is Nothing
        If channelname <> "" OrElse ((oElement.Name = "StandardFunction" Or oElement.Name = "StandardFunctions") AndAlso _
           Array.IndexOf(CADDEDFUNCTIONS, Trim(xml.GetInformation("appId:ApplicationId/applicationId", oElement))) < 0) Then
          Call InterpretFunction(xml, menu, oElement, Nothing, False, False, channelname)
        End If
        oElement = xml.GetNextElement(oElement)
      Loop
    End If

    If channelname = "" Then
      For i = 1 To CType(oProjectNode, IPACTwareProjectNode).Childs.Count
        node = CType(oProjectNode, IPACTwareProjectNode).Childs.Item(i)
        If TypeOf node Is clsProjectNodeChannel Then
          chcount += 1
          hidden = hidden Or Not node.Visible
        End If
      Next
      If chcount > 0 Then
        menu.Add(New clsMenuItem(If(hidden, ShowChannelsStr, HideChannelsStr), False, True, Nothing, Nothing, _
                                 PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, If(hidden, CCHANNEL_SHOW, CCHANNEL_HIDE)))
      End If
    End If
    Return menu
  End Function

  ''' <summary>
  ''' Makes the channel nodes below the device node match the DTM's channels: a node for each new
  ''' channel (protocols from the channel), and channel nodes without children that the DTM no
  ''' longer has are removed.
  ''' </summary>
  Private Sub ValidateNumberOfChannels(ByVal xml As PWUtil4.clsXml, ByVal projnode As clsProjectNode)
    Dim chcol As fdt.IFdtChannelCollection = GetChannels(projnode, m_FdtDtm)
    Dim names As New Dictionary(Of String, fdt.IFdtChannel)
    Dim childs As IPACTwareProjectNodeCollection
    Dim node As IPACTwareProjectNode
    Dim chnode As clsProjectNodeChannel
    Dim ch As fdt.IFdtChannel
    Dim i As Integer

    If chcol Is Nothing Then Exit Sub
    m_ValidateNumberOfChannelsActive += 1
    Try
      For i = 1 To chcol.Count
        ch = modFdtCall.Item(projnode, chcol, i)
        If ch IsNot Nothing Then names(GetChannelName(GetChannelPath(projnode, ch))) = ch
      Next
      childs = CType(projnode, IPACTwareProjectNode).Childs
      For i = childs.Count To 1 Step -1
        node = childs.Item(i)
        If TypeOf node Is clsProjectNodeChannel Then
          If names.ContainsKey(node.Caption) Then
            names.Remove(node.Caption)
          ElseIf node.Childs.Count = 0 Then
            PWDOInt.DeleteChannelNode(node)
          End If
        End If
      Next
      For Each entry As KeyValuePair(Of String, fdt.IFdtChannel) In names
        chnode = New clsProjectNodeChannel(projnode, "", entry.Key, GetChannelProtocols(projnode, entry.Value), chcol.Count = 1, _
                                           PWDOInt.ChannelVisibleOnCreation, False)
        CType(projnode, IPACTwareProjectNodeTopology).OnAddChild(chnode)
        PWDOInt.DoOnCreateNodeCallback(projnode, chnode, True)
      Next
    Finally
      m_ValidateNumberOfChannelsActive -= 1
    End Try
  End Sub

End Class
