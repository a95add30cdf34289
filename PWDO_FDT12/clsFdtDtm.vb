' Wraps one FDT DTM COM object for a single project node and keeps its operation state,
' communication state, open user interfaces and pending asynchronous requests in step with that
' node. Connect obtains communication from the parent node or connector and passes it to the DTM.
' Disconnect asks the DTM to prepare the release, and ReleaseCommunication completes it. Deletion
' runs PrepareToDelete, then optionally Disconnect, then PrepareToDeleteDisconnectedDtm,
' PrepareToRelease and OnPreparedToRelease, and m_ShutDownActive suppresses menus, parameter
' callbacks and re-entry while that chain runs. TriggerParameterVariables reads the DTM parameter
' XML to derive caption, tag, address, icon and change states and reports changes to the node.
' Context, print and editor menus are built from the function XML that SetDtmFunctions caches.
Option Explicit On
Imports System.Windows.Forms
Imports System.ComponentModel

Imports fdt = Jigfdt.Fdt100

Imports PWID




Partial Friend Class clsFdtDtm
  Inherits PWUtil4.clsPWBase

  Private Const COEMSERVICE As String = "OemService"
  Private Const CADMINISTRATOR As String = "Administrator"

  Private Const CMD_EXIT As Long = 1
  Private Const CMD_INSTANTIATE As Long = 2

  ''' <summary>
  ''' Values of m_CommunicationState. CCOM_SET follows a successful SetCommunication.
  ''' CCOM_PREPARETORELEASE is set by Disconnect before it asks the DTM, and ReleaseCommunication
  ''' calls the DTM only in that state. CCOM_NOTHING follows a completed release.
  ''' </summary>
  Private Const CCOM_NOTHING As Integer = 0
  Private Const CCOM_SET As Integer = 1
  Private Const CCOM_PREPARETORELEASE As Integer = 2


  Private m_CommunicationState As Integer
  Private m_sClassName As String
  Private m_oProjectNode As clsProjectNode

  ''' <summary>
  ''' Changed only through SetOperationState, so the project node is told about each real
  ''' transition; the loaded-state checks elsewhere all read this field.
  ''' </summary>
  Private m_OperationState As PACTwareEnumProjectNodeState
  Private m_OperationPhase As Integer


  ''' <summary>
  ''' The DTM COM object. Capabilities are tested with TypeOf against FDT interfaces (IDtmParameter,
  ''' IDtmOnlineParameter, IDtm2, IDtmDocumentation, IDtmSingleDeviceDataAccess) before each
  ''' specific call.
  ''' </summary>
  Private m_FdtDtm As fdt.IDtm = Nothing
  Private m_MemoryStream As System.IO.MemoryStream = Nothing
  Private m_ComStream As clsComStream = Nothing


  ''' <summary>
  ''' Open applications as clsApplicationDataSet entries keyed by application id; AddApplication and
  ''' RemoveApplication keep it in step with the FDTContainer UI registry, and a non-empty
  ''' collection blocks garbage unload.
  ''' </summary>
  Private m_ApplicationCol As PWUtil4.clsCollection

  Private m_Caption As String
  Private m_DeviceName As String
  Private m_Tagname As String
  ''' <summary>
  ''' Last tag name reported to the node; TriggerParameterVariables compares m_Tagname against it so
  ''' DoOnSetTagname fires only when the value really changes.
  ''' </summary>
  Private m_TagnameCallbackDone As String
  Private m_Address As String
  ''' <summary>
  ''' Last address reported to the node, used in the same way as m_TagnameCallbackDone for
  ''' DoOnAddress.
  ''' </summary>
  Private m_AddressCallbackDone As String
  ''' <summary>
  ''' Starts with the catalogue icon path; TriggerParameterVariables replaces it only with a
  ''' non-empty path that differs ignoring case.
  ''' </summary>
  Private m_IconPath As String = ""

  ''' <summary>
  ''' Set by Connect and cleared by ReleaseCommunication; PrepareToDelete uses it to decide whether
  ''' a disconnect must come first.
  ''' </summary>
  Private m_Connected As Boolean
  Private m_Online As Boolean

  ''' <summary>
  ''' Function XML cached by SetDtmFunctions; an empty string makes GetEditUi, GetPrintMenu and the
  ''' function part of GetAdditionalMenu produce nothing.
  ''' </summary>
  Private m_FdtFunctionsXml As String
  ''' <summary>
  ''' When set, the caption is prefixed with the channel in square brackets, for example "[2] ".
  ''' </summary>
  Private m_DisplayChannelFlag As Boolean
  Private m_SubTopologySupportedFlag As Boolean

  Private m_FdtDtmFactory As PACTwareHelper.clsDtmFactory

  Private m_SystemTag As String
  Private m_DeviceTypeXml As String
  Private m_Channel As String

  ''' <summary>
  ''' True while Connect or Disconnect runs; GarbageUnloadPossible refuses unloading during either.
  ''' </summary>
  Private m_ConnectActive As Boolean
  Private m_DisconnectActive As Boolean

  ''' <summary>
  ''' Window id of the progress window opened by OnProgress; empty when none is shown.
  ''' </summary>
  Private m_ProgressWindowId As String
  ''' <summary>
  ''' Invoke ids of the pending download and upload. At most one of the two is set, because each
  ''' start checks both, and each is cleared by its On...Finished handler or by Cancel.
  ''' </summary>
  Private m_DownloadId As String
  Private m_UploadId As String

  Private m_FdtAccessCount As Integer 'indicates if there is runtime activity at the DTM (IDtmOnline/podo call)

  ''' <summary>
  ''' Set together by PrepareToDelete. m_GarbageCollectionFlag marks an automatic unload rather than
  ''' a user delete, and m_DeletePermanent decides whether the DTM and the parent are asked to
  ''' delete.
  ''' </summary>
  Private m_GarbageCollectionFlag As Boolean
  Private m_DeletePermanent As Boolean
  Private m_ShutDownActive As Boolean
  Private m_UiInitActive As Boolean

  ''' <summary>
  ''' True only while the DTM PrepareToRelease call or PrepareToRelaseCloseAllUIs runs;
  ''' TriggerParameterVariables skips channel validation during either.
  ''' </summary>
  Private m_PrepareToReleaseActive As Boolean = False
  Private m_PrepareToReleaseCloseAllUIsActive As Boolean = False

  ''' <summary>
  ''' The single pending diagnosis request id, stored without braces and in upper case so that
  ''' response ids can be compared exactly.
  ''' </summary>
  Private m_DiagnosisRequestId As String

  Private m_ParameterChannelListCount As Integer = 0 '* for optimze query of getting parameter xml

  ''' <summary>
  ''' Once m_ChannelDeleteActive is set, TriggerParameterVariables stops calling
  ''' ValidateNumberOfChannels; SetChannelDeleteActive sets it only while
  ''' m_ValidateNumberOfChannelsActive is zero.
  ''' </summary>
  Private m_ChannelDeleteActive As Boolean = False
  Private m_ValidateNumberOfChannelsActive As Integer = 0

  Friend Sub SetChannelDeleteActive() 'infom dtmloader
    If m_ValidateNumberOfChannelsActive = 0 Then
      m_ChannelDeleteActive = True
    End If
  End Sub

  ''' <summary>
  ''' Same capability test that StartDownload and StartUpload make before they create a request id.
  ''' </summary>
  Friend ReadOnly Property UploadDownloadSupported() As Boolean
    Get
      Return TypeOf m_FdtDtm Is fdt.IDtmOnlineParameter
    End Get
  End Property

  ''' <summary>
  ''' Returns early when the state does not change, so the node callback sees only real transitions.
  ''' The old value is captured before the assignment so the callback receives both the old and the
  ''' new state. Before the constructor sets m_oProjectNode no callback is made.
  ''' </summary>
  Friend Sub SetOperationState(ByVal newstate As PACTwareEnumProjectNodeState)
    Dim oProjectNode As clsProjectNode
    Dim oldstate As PACTwareEnumProjectNodeState

    If m_OperationState = newstate Then Exit Sub

    oProjectNode = m_oProjectNode
    oldstate = m_OperationState
    m_OperationState = newstate

    If oProjectNode IsNot Nothing Then oProjectNode.CallbackDtmWrapper_OnProjectNodeState(oldstate, m_OperationState)
  End Sub


  Friend ReadOnly Property PrepareToReleaseActive() As Boolean
    Get
      Return m_PrepareToReleaseActive
    End Get
  End Property

  Friend ReadOnly Property OperationState() As PACTwareEnumProjectNodeState
    Get
      Return m_OperationState
    End Get
  End Property

  Friend ReadOnly Property DeletePermanet() As Boolean
    Get
      Return m_DeletePermanent
    End Get
  End Property

  Friend ReadOnly Property ShutdownActive() As Boolean
    Get
      Return m_ShutDownActive
    End Get
  End Property
  ''' <summary>
  ''' Set by the caller before a user interface is initialised and cleared again by AddApplication
  ''' once the UI registers, so garbage unload waits in between.
  ''' </summary>
  Friend WriteOnly Property UiInitActive() As Boolean
    Set(ByVal value As Boolean)
      m_UiInitActive = value
    End Set
  End Property

  ''' <summary>
  ''' Counts DTM runtime calls in progress, paired with AccessDec; the new count is returned so
  ''' callers can tell when activity ends.
  ''' </summary>
  Friend Function AccessInc() As Integer
    m_FdtAccessCount = m_FdtAccessCount + 1
    Return m_FdtAccessCount
  End Function

  ''' <summary>
  ''' Clamps at zero, so an unmatched decrement cannot leave a negative count that would later hide
  ''' a real increment; from 0, AccessDec returns 0.
  ''' </summary>
  Friend Function AccessDec() As Integer
    m_FdtAccessCount = m_FdtAccessCount - 1
    If m_FdtAccessCount < 0 Then m_FdtAccessCount = 0
    Return m_FdtAccessCount
  End Function

  ''' <summary>
  ''' Each check is an independent veto; unloading is allowed only when no shutdown, runtime call,
  ''' connect, disconnect, UI initialisation, open application, progress window or online session is
  ''' present.
  ''' </summary>
  Friend Function GarbageUnloadPossible() As Boolean

    If m_ShutDownActive Then Return False
    If m_FdtAccessCount > 0 Then Return False 'active runtiem operations which can cause a mem violation
    If m_ConnectActive Then Return False 'connect is active
    If m_DisconnectActive Then Return False 'disconnect is active
    If m_UiInitActive Then Return False 'init ui is active
    If m_ApplicationCol.Count > 0 Then Return False 'ui is active
    If m_ProgressWindowId <> "" Then Return False 'progress window open
    If m_Online Then Return False 'dtm online

    Return True
  End Function

  Friend WriteOnly Property Channel() As String
    Set(ByVal value As String)
      m_Channel = value
    End Set
  End Property

  ''' <summary>
  ''' Tells the parent sub-topology that this DTM, identified by its system tag, was added under the
  ''' parent; PrepareToDeleteDisconnectedDtm uses it to undo a removal when deletion fails.
  ''' </summary>
  Friend Sub InformAdd(ByVal fdtcom As Object, Optional ByRef protstr As String = "")
    Call OnAddChild(m_oProjectNode, fdtcom, m_SystemTag, protstr)
  End Sub

  ''' <summary>
  ''' Asks the parent only when its communication object implements IFdtChannelSubTopology;
  ''' otherwise the add is accepted. A refusal without error text gets a generic protocol message in
  ''' protstr.
  ''' </summary>
  Friend Function ValidateAdd(ByVal fdtcom As Object, Optional ByRef errorstr As String = "", Optional ByRef protstr As String = "") As Boolean
    Dim result As Boolean

    result = True
    If TypeOf fdtcom Is fdt.IFdtChannelSubTopology Then
      result = ValidateAddChild(m_oProjectNode, fdtcom, SystemTag, errorstr)
      If Not result And errorstr = "" Then protstr = "Parent ValidateAddChild failed."
    End If
    Return result
  End Function

  ''' <summary>
  ''' Notifies the parent sub-topology that a child goes away, but only for permanent deletion and
  ''' only when the owning device node is loaded. The child is identified by its descriptor id.
  ''' </summary>
  Friend Shared Sub RemoveFromParent(ByVal projnode As IPACTwareProjectNode, ByVal parentnode As IPACTwareProjectNode, ByVal deletepermanent As Boolean)

    Dim checkparentnode As IPACTwareProjectNode
    Dim oProjectNode As clsProjectNode
    Dim channel As String
    Dim fdtcom As Object

    'Appended to parent connector
    checkparentnode = parentnode
    ' A channel node is replaced by its first parent, the device that owns the channel; a channel
    ' with no parents is checked as it is.
    If TypeOf checkparentnode Is clsProjectNodeChannel Then
      If checkparentnode.Parents IsNot Nothing AndAlso checkparentnode.Parents.Count > 0 Then checkparentnode = checkparentnode.Parents.Item(1)
    End If
    '**

    If Not checkparentnode Is Nothing Then
      If deletepermanent And checkparentnode.Loaded Then
        oProjectNode = projnode
        channel = CType(projnode, clsProjectNode).Channel

        ' GetCommunication resolves the channel parent again by itself, so the adjusted node above
        ' serves only the Loaded check.
        fdtcom = GetCommunication(oProjectNode, channel)
        If TypeOf fdtcom Is fdt.IFdtChannelSubTopology Then
          OnRemoveChild(projnode, fdtcom, CType(projnode, IPACTwareDescriptor).id, "")
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Raises the delete-node callback with True and then disposes the node through its base class. A
  ''' Nothing node skips both steps and the result is still True.
  ''' </summary>
  Friend Shared Function ReleaseProjectNode(ByVal projnode As IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean
    Dim ok As Boolean

    ok = False

    ok = True

    If Not projnode Is Nothing Then
      PWDOInt.DoOnDeleteNodeCallback(projnode, True)

      'PWTreeUnload
      CType(CType(projnode, clsProjectNode), PWUtil4.clsBase).Dispose()
    End If

    Return ok
  End Function

  ''' <summary>
  ''' Changes the device tag by round-tripping the parameter XML. It reads the parameters, replaces
  ''' the fdt:tag attribute of DtmDevice, writes the XML back with SetParameters and refreshes the
  ''' derived values. The result is False when the DTM lacks IDtmParameter, is not in a loaded
  ''' state, or the XML lacks the element or attribute.
  ''' </summary>
  Friend Function SetTagname(ByVal tagname As String, ByRef oldtagname As String) As Boolean
    Dim xml As PWUtil4.clsXml
    Dim newstream As String
    Dim deviceelement As System.Xml.XmlElement
    Dim tagelement As System.Xml.XmlAttribute
    Dim errstr As String
    Dim brc As Boolean = False

    newstream = ""
    xml = Nothing
    deviceelement = Nothing
    tagelement = Nothing

    ' Parameters are read only in the communication-set, configured and online states; in any
    ' other state newstream stays empty and nothing is written.
    If TypeOf Me.FdtDtm Is fdt.IDtmParameter Then
      Select Case m_OperationState
        Case PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET, PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
        PACTwareEnumProjectNodeState.STATE_ONLINE, PACTwareEnumProjectNodeState.STATE_ONLINE, _
        PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET
          errstr = ""
          newstream = GetParameters(m_oProjectNode, m_FdtDtm, "FDT", errstr)
        Case Else
          newstream = ""
      End Select
    End If

    If newstream <> "" Then
      xml = New PWUtil4.clsXml
      With xml
        .XmlStream = newstream
        newstream = ""

        'Set data
        deviceelement = .GetFirstElement("x:FDT/x:DtmDevice")
        ' Leaving here returns False and leaves oldtagname unchanged; oldtagname is set only once
        ' the attribute has been found.
        If deviceelement Is Nothing Then Exit Function
        tagelement = deviceelement.GetAttributeNode("fdt:tag")
        If tagelement Is Nothing Then Exit Function

        oldtagname = tagelement.Value
        tagelement.Value = tagname

        newstream = xml.OuterXml
      End With
    End If

    If newstream <> "" Then
      errstr = ""
      brc = SetParameters(m_oProjectNode, m_FdtDtm, "FDT", newstream, errstr)
    End If
    ' Refreshing after a successful write makes the node's tag, address and caption callbacks
    ' reflect the new tag at once.
    If brc Then Call TriggerParameterVariables(True)
    Return brc
  End Function

  ''' <summary>
  ''' Chooses the function XML for the default editor. A default function id in the function XML
  ''' wins: the matching element is returned, or the function-call template with the id filled in.
  ''' Without such an id the standard editors are tried in an order that depends on the online
  ''' state. An empty string comes back when there is no node, no function XML or no usable editor.
  ''' </summary>
  Friend Function GetEditUi() As String
    Dim funcid As String
    Dim index As Integer
    Dim xml As PWUtil4.clsXml
    Dim doc As System.Xml.XmlElement
    Dim oProjectNode As clsProjectNode

    GetEditUi = ""
    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      If m_FdtFunctionsXml <> "" Then
        xml = New PWUtil4.clsXml
        xml.XmlStream = m_FdtFunctionsXml

        funcid = xml.GetInformation(CFDT_DEFAULTFUNCTION)
        If funcid <> "" Then
          ' Any element with a matching functionId attribute qualifies, wherever it sits in the
          ' function tree.
          doc = xml.GetFirstElement("//*[@functionId='" + funcid + "']")
          If Not doc Is Nothing Then
            GetEditUi = doc.OuterXml
          Else
            ' With no element for the default id, the call is still made by id through the
            ' instance template.
            GetEditUi = CFDT_FUNCTIONCALL_INSTANCE.Replace(CFDT_FUNCID_PLACEHOLDER, funcid)
          End If
        End If

        If GetEditUi = "" Then
          ' When online the online editor is tried first; otherwise the offline one is.
          ' Configuration is the last resort in both cases.
          If CType(oProjectNode, IPACTwareProjectNode).OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Then
            GetEditUi = Me.TryInterface(xml, "fdtOnlineParameterize")
            If GetEditUi = "" Then GetEditUi = Me.TryInterface(xml, "fdtOfflineParameterize")
            If GetEditUi = "" Then GetEditUi = Me.TryInterface(xml, "fdtConfiguration")
          Else
            GetEditUi = Me.TryInterface(xml, "fdtOfflineParameterize")
            If GetEditUi = "" Then GetEditUi = Me.TryInterface(xml, "fdtOnlineParameterize")
            If GetEditUi = "" Then GetEditUi = Me.TryInterface(xml, "fdtConfiguration")
          End If

          ' Counts how many of the three standard editors the DTM lists, whether enabled or not.
          If GetEditUi <> "" Then
            index = 0
            If Me.InterfaceVisible(xml, "fdtConfiguration") Then index = index + 1
            If Me.InterfaceVisible(xml, "fdtOfflineParameterize") Then index = index + 1
            If Me.InterfaceVisible(xml, "fdtOnlineParameterize") Then index = index + 1

            ' Only one editor is listed, so the result is marked as parameter-only. For example,
            ' only fdtOfflineParameterize gives index 1 and the prefix; offline and online both
            ' listed give 2 and no prefix.
            If index = 1 Then
              GetEditUi = CPARAMETERONLY & GetEditUi
            End If
          End If
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Builds the device context menu in a fixed order: the six added standard functions, the scan
  ''' list entry, a separator with the DTM's own function tree, and finally items copied from a
  ''' parent connector. Returns Nothing during shutdown, without a node, or when there is neither
  ''' function XML nor a connector menu.
  ''' </summary>
  Friend Function GetAdditionalMenu() As IPACTwareMenu
    Dim oProjectNode As clsProjectNode
    Dim xml As PWUtil4.clsXml
    Dim menuitem As clsMenuItem
    Dim menu As PWUtil4.clsMenu = Nothing
    Dim sFunctionId As String
    Dim oElement As System.Xml.XmlElement
    Dim index As Integer
    Dim appid As String
    Dim uityp As PACTwareEnumUserinterfaceType
    Dim oCatNode As IPACTwareCatalogueNode
    Dim checkedflag As Boolean
    Dim enflag As Boolean
    Dim hiddenflag As Boolean
    Dim brc As Boolean
    Dim i As Integer
    Dim oPWFDTConnector As PWFDTCONNECTOR.IPWFDTConnector
    Dim parentmenu As IPACTwareMenu
    Dim parentmi As IPACTwareMenuItem
    Dim parentnode As IPACTwareProjectNode
    Dim printableflag As Boolean


    'Scan list
    Dim showscanlist As Boolean
    Dim separatoradded As Boolean
    '*

    oProjectNode = m_oProjectNode
    ' During shutdown no menu is built at all.
    If m_ShutDownActive Then oProjectNode = Nothing
    If Not oProjectNode Is Nothing Then
      ' Six slots are filled from index 1, matching the loop below, which also starts at 1.
      Dim addedfunc(6) As String

      'added functions (according to PACTware Interface Spec.)
      sFunctionId = ""
      oCatNode = CType(oProjectNode, IPACTwareProjectNode).CatalogueObject
      addedfunc(1) = "fdtOfflineCompare"
      addedfunc(2) = "fdtOnlineCompare"
      addedfunc(3) = "fdtAdjustSetValue"
      addedfunc(4) = "fdtManagement"
      addedfunc(5) = "fdtAssetManagement"
      addedfunc(6) = "fdtAuditTrail"

      If m_FdtFunctionsXml <> "" Then
        xml = New PWUtil4.clsXml
        xml.XmlStream = m_FdtFunctionsXml

        'Create added functions
        menu = New PWUtil4.clsMenu
        ' For each added function the first StandardFunction or StandardFunctions child with a
        ' matching applicationId is used; later matches are ignored.
        For index = 1 To UBound(addedfunc)
          If addedfunc(index) = "-" Then
            menuitem = New clsMenuItem("-", False, True, Nothing, Nothing, Nothing, "")
            menu.Add(menuitem)
          Else
            oElement = xml.GetFirstElement(CFDT_FUNCTIONS)
            If Not oElement Is Nothing Then
              ' Reset for each added function so the placeholder check below sees only an item
              ' created for this index.
              menuitem = Nothing
              oElement = xml.GetFirstChildElement(oElement)
              Do Until oElement Is Nothing
                If oElement.Name = "StandardFunction" Or oElement.Name = "StandardFunctions" Then
                  appid = Trim(xml.GetInformation("appId:ApplicationId/applicationId", oElement))
                  If appid = addedfunc(index) Then
                    'unavoidable cast of option to boolean
                    brc = False
                    ' brc fills the showonlyprintables slot, so False requests normal menu
                    ' evaluation rather than print filtering.
                    GetStatusFlags(xml, oElement, brc, oElement.Name, sFunctionId, enflag, checkedflag, printableflag, hiddenflag)
                    ' A function flagged hidden by GetStatusFlags gets no item of its own. For
                    ' indices 1..3 the disabled placeholder below is added instead.
                    If hiddenflag Then
                      '*** added function not enabled (for what reason ever)
                      Exit Do
                    End If

                    uityp = GetUserInterfaceType(appid)

                    menuitem = New clsMenuItem(GetStdAppLabel(addedfunc(index)), _
                                               checkedflag, enflag, _
                                               Nothing, Nothing, uityp, _
                                               oElement.OuterXml)
                    menu.Add(menuitem)
                    ' Child functions are attached under the new item only when it is enabled, so
                    ' a disabled entry shows no submenu.
                    If enflag Then Call InterpretFunction(xml, menu, oElement, menuitem, True)
                    Exit Do
                  End If
                End If
                oElement = xml.GetNextElement(oElement)
              Loop
              '*** target function not supported by DTM ***
              If (index <= 3 And menuitem Is Nothing) Then ' function not supported by DTM => reset menuitem
                uityp = GetUserInterfaceType(addedfunc(index))
                menuitem = New clsMenuItem(GetStdAppLabel(addedfunc(index)), False, False, _
                                           Nothing, Nothing, uityp, "")
                menu.Add(menuitem)
              End If
            End If
          End If
        Next

        '//////////////
        ' scan list
        '//////////////
        If CType(oCatNode, clsCatalogueNode).DtmBehavior.ScanList Then
          ' The scan list needs both the catalogue behaviour flag and sub-topology support on this
          ' DTM.
          showscanlist = True
          If showscanlist Then showscanlist = m_SubTopologySupportedFlag
          If showscanlist Then
            menuitem = New clsMenuItem(ScanMenueStr, False, True, _
                                       Nothing, Nothing, Nothing, _
                                       CSCANLIST)
            menu.Add(menuitem)
          End If
        End If
        '******

        'Create functions to be interpreted
        separatoradded = False
        ' One separator goes in front of the first non-standard function; if every child is a
        ' standard function, no separator appears.
        oElement = xml.GetFirstElement(CFDT_FUNCTIONS)
        If Not oElement Is Nothing Then
          oElement = xml.GetFirstChildElement(oElement)
          Do Until oElement Is Nothing
            If oElement.Name <> "StandardFunction" And oElement.Name <> "StandardFunctions" Then
              If Not separatoradded Then
                menuitem = New clsMenuItem("-", False, True, _
                                           Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, _
                                           "")
                menu.Add(menuitem)
                separatoradded = True
              End If
              ' addrootfunctions lets a top-level Functions group become a menu item even though
              ' it has no parent item.
              Call InterpretFunction(xml, menu, oElement, Nothing, False, False, "", True)
            End If
            oElement = xml.GetNextElement(oElement)
          Loop

        End If
        xml = Nothing
      End If

      ' Items from a parent connector are copied with caption, checked, enabled, icon and UI info,
      ' but without a parent item or UI type.
      If CType(oProjectNode, IPACTwareProjectNode).Parents.Count > 0 Then
        parentnode = CType(oProjectNode, IPACTwareProjectNode).Parents.Item(1)
        If TypeOf parentnode Is PWFDTCONNECTOR.IPWFDTConnector Then

          oPWFDTConnector = parentnode
          parentmenu = oPWFDTConnector.GetMenu(oProjectNode, PACTwareEnumMenuTyp.ID_MENU_DEVICE)
          If Not parentmenu Is Nothing Then

            If menu Is Nothing Then menu = New PWUtil4.clsMenu
            For i = 1 To parentmenu.Count
              parentmi = parentmenu.Item(i)
              With parentmi
                menuitem = New clsMenuItem(.Caption, .Checked, .Enabled, .Icon, _
                                              Nothing, Nothing, .UiTypInfo)
              End With
              menu.Add(menuitem)
            Next
          End If
        End If
      End If
    End If

    Return menu
  End Function

  ''' <summary>
  ''' Returns Nothing during shutdown, when the DTM lacks IDtmDocumentation or when no function XML
  ''' is cached. Otherwise the whole function tree is interpreted in print mode into a scratch menu,
  ''' and only enabled items are kept. In that mode an item is enabled when it is printable or is an
  ''' ancestor of a printable item.
  ''' </summary>
  Friend Function GetPrintMenu() As IPACTwareMenu
    Dim oProjectNode As clsProjectNode
    Dim menu As PWUtil4.clsMenu = Nothing
    Dim oElement As System.Xml.XmlElement
    Dim xml As PWUtil4.clsXml
    Dim xmlmenu As PWUtil4.clsMenu
    Dim menuitem As clsMenuItem
    Dim index As Integer


    oProjectNode = m_oProjectNode
    If m_ShutDownActive Then
      oProjectNode = Nothing
    ElseIf Not TypeOf m_FdtDtm Is fdt.IDtmDocumentation Then
      oProjectNode = Nothing
    ElseIf FdtFunctionsXml = "" Then
      oProjectNode = Nothing
    End If
    If oProjectNode Is Nothing Then Return menu


    menu = New PWUtil4.clsMenu()

    '--> Printable Functions are translated in printable Contexts
    xml = New PWUtil4.clsXml
    xml.XmlStream = FdtFunctionsXml

    xmlmenu = New PWUtil4.clsMenu
    oElement = xml.GetFirstElement(CFDT_FUNCTIONS)
    Call InterpretFunction(xml, xmlmenu, oElement, Nothing, False, True)

    For index = 1 To xmlmenu.Count
      menuitem = xmlmenu.Item(index)
      If menuitem.Enabled Then menu.Add(menuitem)
    Next

    xml = Nothing
    xmlmenu = Nothing

    Return menu
  End Function

  ''' <summary>
  ''' Starts an asynchronous download, allowing only one transfer at a time, so a pending upload
  ''' blocks it too. The new invoke id is a GUID without braces in upper case. It is registered with
  ''' FDTContainer before the request, so the completion callback can be matched against it.
  ''' </summary>
  Friend Function StartDownload() As Boolean
    Dim oProjectNode As clsProjectNode
    Dim id As String = ""
    Dim brc As Boolean = False

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      If m_DownloadId = "" And m_UploadId = "" Then
        If TypeOf Me.FdtDtm Is fdt.IDtmOnlineParameter Then
          id = RemoveBraces(PWUtil4.clsGuid.GetGuid).ToUpper
          m_DownloadId = id
          FDTContainer.AddUpDownload(m_SystemTag, m_DownloadId)
          brc = DownloadRequest(oProjectNode, m_FdtDtm, m_DownloadId, "FDT")
        Else
          PWBOError.Add(oProjectNode, "DTM does not support IDtmOnlineParameter! Download not possible.")
        End If
      Else
        PWBOError.Add(oProjectNode, "DTM download still active! Download not possible.")
      End If

      ' On failure the cleanup depends on how far the start got: a created id goes through
      ' OnDownloadFinished, which also unregisters it, and otherwise the node is told directly
      ' that the download failed.
      If Not brc Then
        If id <> "" Then
          OnDownloadFinished(id, False)
        Else
          oProjectNode.DoOnDownload(False)
        End If
      End If
    End If

    Return brc
  End Function

  ''' <summary>
  ''' Ignores ids other than the pending one. Parameters are refreshed before the node is notified,
  ''' so its callbacks see post-download values, and the id is cleared last so a new transfer can
  ''' start.
  ''' </summary>
  Friend Sub OnDownloadFinished(ByVal invokeid As String, ByVal success As Boolean)
    Dim oProjectNode As clsProjectNode

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      If invokeid = m_DownloadId Then
        Call TriggerParameterVariables(True)
        oProjectNode.DoOnDownload(success)
        PWDOInt.DoGarbageCollection()
        FDTContainer.RemoveUpDownload(invokeid)
        m_DownloadId = ""
      End If
    End If
  End Sub

  ''' <summary>
  ''' Mirrors StartDownload for uploads, except that garbage collection runs right after the request
  ''' whenever no transfer was pending, even if the DTM lacks IDtmOnlineParameter.
  ''' </summary>
  Friend Function StartUpload() As Boolean
    Dim oProjectNode As clsProjectNode
    Dim id As String = ""
    Dim brc As Boolean = False

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      If m_UploadId = "" And m_DownloadId = "" Then
        If TypeOf Me.FdtDtm Is fdt.IDtmOnlineParameter Then
          id = RemoveBraces(PWUtil4.clsGuid.GetGuid).ToUpper
          m_UploadId = id
          FDTContainer.AddUpDownload(m_SystemTag, m_UploadId)
          brc = UploadRequest(oProjectNode, m_FdtDtm, m_UploadId, "FDT")
        Else
          PWBOError.Add(oProjectNode, "DTM does not support IDtmOnlineParameter! Upload not possible.")
        End If
        PWDOInt.DoGarbageCollection()
      Else
        PWBOError.Add(oProjectNode, "DTM Upload still active! Upload not possible.")
      End If

      If Not brc Then
        If id <> "" Then
          OnUploadFinished(id, False)
        Else
          oProjectNode.DoOnUpload(False)
        End If
      End If
    End If

    Return brc
  End Function

  ''' <summary>
  ''' Handles upload completion in the same way and order as OnDownloadFinished does for downloads.
  ''' </summary>
  Friend Sub OnUploadFinished(ByVal invokeid As String, ByVal success As Boolean)
    Dim oProjectNode As clsProjectNode

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      If invokeid = m_UploadId Then
        Call TriggerParameterVariables(True)
        oProjectNode.DoOnUpload(success)
        PWDOInt.DoGarbageCollection()
        FDTContainer.RemoveUpDownload(invokeid)
        m_UploadId = ""
      End If
    End If
  End Sub

  ''' <summary>
  ''' Shows, updates or closes this DTM's single progress window. A failed window lookup counts as
  ''' no window. With showflag True a missing window is opened first, and if none can be obtained
  ''' the id is cleared and nothing is shown. With showflag False the id is cleared and the window
  ''' unloaded.
  ''' </summary>
  Friend Sub OnProgress(ByVal title As String, ByVal percent As Short, ByVal showflag As Boolean)
    Dim vwindow As PWID.IPACTwareWindow = Nothing

    If Me.m_ProgressWindowId <> "" Then
      Try
        vwindow = PWPOWindowCol.Item(m_ProgressWindowId)
      Catch
        vwindow = Nothing
      End Try
    End If

    If showflag And vwindow Is Nothing Then
      Me.m_ProgressWindowId = PWPOUiKernel.ShowNonModalProgressWindow(m_oProjectNode, Me.Caption)
      Try
        vwindow = PWPOWindowCol.Item(m_ProgressWindowId)
      Catch
        vwindow = Nothing
      End Try
    End If

    If vwindow Is Nothing Then
      Me.m_ProgressWindowId = ""
      Return
    End If

    If showflag Then
      ' Clamps to the valid range, for example 130 becomes 100 and -5 becomes 0.
      If percent < 0 Then percent = 0
      If percent > 100 Then percent = 100
      vwindow.OnProgress(percent, title)
      Return
    End If

    Me.m_ProgressWindowId = ""
    vwindow.Unload()
  End Sub

  ''' <summary>
  ''' Closes every open application before release and stops at the first one that cannot be closed.
  ''' Entries are first copied into a local collection, because closing removes entries from
  ''' m_ApplicationCol while the loop still needs stable indices.
  ''' </summary>
  Friend Function PrepareToRelaseCloseAllUIs(ByVal deletepermanent As Boolean) As Boolean
    Dim ok As Boolean
    Dim col As PWUtil4.clsCollection
    Dim index As Integer
    Dim vapplicationdataset As clsApplicationDataSet
    Dim vwindow As PWID.IPACTwareWindow
    Dim t1 As Date

    ok = False

    m_PrepareToReleaseCloseAllUIsActive = True

    If Me.m_ProgressWindowId <> "" Then
      vwindow = PWPOWindowCol.Item(m_ProgressWindowId)
      If Not vwindow Is Nothing Then vwindow.Unload()
    End If

    col = New PWUtil4.clsCollection()
    For index = 1 To Me.m_ApplicationCol.Count
      col.Add(Me.m_ApplicationCol.Item(index))
    Next

    ok = True
    For index = 1 To col.Count

      vapplicationdataset = col.Item(index)
      If vapplicationdataset.IsUi Then
        vwindow = PWPOWindowCol.Item(vapplicationdataset.Id)
        If vwindow IsNot Nothing Then
          ok = vwindow.Unload
          ' On the thread held by PWDOInt.Thread the Unload result is taken as is; any other
          ' thread polls until the entry has left m_ApplicationCol.
          If PWDOInt.Thread IsNot Threading.Thread.CurrentThread Then
            If ok Then
              t1 = Now
              ' The wait ends when the entry is gone or when the Seconds component of the elapsed
              ' time reaches 30; the close counts as successful only if the entry is gone.
              Do
                System.Threading.Thread.Sleep(0)
                vapplicationdataset = m_ApplicationCol.Item(vapplicationdataset.Id)
              Loop While vapplicationdataset IsNot Nothing AndAlso Now.Subtract(t1).Seconds < 30
              ok = vapplicationdataset Is Nothing
            End If
          End If
        Else
          ' A UI whose window no longer exists is only removed from the bookkeeping and counted as
          ' closed.
          Call RemoveApplication(vapplicationdataset.Id)
          ok = True
        End If
      Else
        ' Non-UI applications are ended through the DTM; a refusal blocks the release only for
        ' permanent deletion.
        ok = ExitApplication(m_oProjectNode, m_FdtDtm, vapplicationdataset.Id)
        If ok = False AndAlso deletepermanent = False Then
          ok = True
        End If
      End If
      If ok = False Then Exit For
    Next

    m_PrepareToReleaseCloseAllUIsActive = False

    Return ok
  End Function

  ''' <summary>
  ''' Removes the application from both the local collection and the FDTContainer UI registry so the
  ''' two stay in step.
  ''' </summary>
  Friend Sub RemoveApplication(ByVal id As String)
    m_ApplicationCol.Remove(id)
    FDTContainer.RemoveUi(id)
  End Sub

  ''' <summary>
  ''' Registers an application under its id and under the node's descriptor id in FDTContainer, and
  ''' ends the UI-initialisation phase. Without a node nothing is recorded.
  ''' </summary>
  Friend Sub AddApplication(ByVal id As String, ByVal isui As Boolean, ByVal ctrl As System.Windows.Forms.Control)
    Dim oProjectNode As clsProjectNode
    Dim vapplicationdataset As clsApplicationDataSet

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then
      vapplicationdataset = New clsApplicationDataSet(id, isui, ctrl)
      Call m_ApplicationCol.Add(vapplicationdataset, id)
      Call FDTContainer.AddUi(CType(oProjectNode, IPACTwareDescriptor).id, id)
      m_UiInitActive = False
    End If
  End Sub

  ''' <summary>
  ''' Second half of a disconnect. Only in CCOM_PREPARETORELEASE is the DTM released. A failure
  ''' there is accepted when force is set or when the user confirms during project shutdown;
  ''' otherwise it is logged. Either way, the state then drops to configured and offline and the
  ''' node learns the result. Afterwards the deletion chain continues during shutdown, or garbage
  ''' collection runs.
  ''' </summary>
  Friend Sub ReleaseCommunication(ByVal force As Boolean)
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String
    Dim brc As Boolean
    Dim oProjectNodeParent As clsProjectNode
    Dim ok As Boolean

    Try
      Call TraceIn(Nothing)

      oProjectNode = m_oProjectNode
      If Not oProjectNode Is Nothing Then

        errorstr = ""

        Call ShowData(, "CommunicationState = " & m_CommunicationState.ToString)

        ' Only a disconnect prepared by Disconnect gets this far. Any other
        ' state leaves the DTM alone and only runs the shutdown or garbage-collection step further
        ' down.
        If m_CommunicationState = CCOM_PREPARETORELEASE Then
          brc = modFdtCall.ReleaseCommunication(oProjectNode, m_FdtDtm, errorstr)
          If Not brc Then
            If force Then
              brc = True
            Else
              ' The user is asked only while the project is shutting down; at other times a
              ' refusal is just logged and reported.
              If PWDOInt.ProjectShutdownActive Then
                ok = ShowMessage(MSG_FORCE_DISCONNECT, PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_QUESTION, , oProjectNode.Caption) = PACTwareEnumMessageReturn.ID_MSGRC_YES
                If ok Then
                  brc = True
                  errorstr = ""
                End If
              End If

              If brc = False And errorstr = "" Then errorstr = "Dtm.ReleaseCommunication returned false!"

              If errorstr <> "" Then
                Call PWBOError.Add(oProjectNode, errorstr)
                Call ShowData(PROT_ERROR, errorstr, oProjectNode)
              End If
            End If
          End If

          ' Only a successful release lets the parent device be garbage-collected again; Connect
          ' blocked it.
          If brc Then
            oProjectNodeParent = Nothing
            ' GetCommunication is called here only to learn the parent project node through its
            ' ByRef argument.
            Call GetCommunication(oProjectNode, m_Channel, oProjectNodeParent)
            If Not oProjectNodeParent Is Nothing Then oProjectNodeParent.GarbageCollectionBlocked = False
          End If

          Call SetOperationState(PACTwareEnumProjectNodeState.STATE_CONFIGURED)

          m_CommunicationState = CCOM_NOTHING
          m_Connected = False
          m_Online = False

          ' The node may already be disposed at this point, in which case the state and disconnect
          ' callbacks are skipped.
          If Not CType(oProjectNode, PWUtil4.clsBase).IsDisposed Then oProjectNode.UpdateOnlineState()
          If Not CType(oProjectNode, PWUtil4.clsBase).IsDisposed Then oProjectNode.DoOnDisconnect(brc)
        End If

        ' During shutdown the deletion started by PrepareToDelete through Disconnect(True) resumes
        ' here once communication is released.
        If m_ShutDownActive Then
          PrepareToDeleteDisconnectedDtm()
        Else
          PWDOInt.DoGarbageCollection()
        End If

        m_DisconnectActive = False
      End If

      Call TraceOut()
    Catch ex As Exception
      Call ShowExeption(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True at once when already connected. Otherwise the communication comes from the parent
  ''' device or connector. Before SetCommunication is called, the parent project node is blocked
  ''' from garbage collection. Success moves the state to communication-set.
  ''' </summary>
  Friend Function Connect() As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim com As fdt.IFdtCommunication
    Dim oProjectNodeParent As clsProjectNode
    Dim inputok As Boolean
    Dim oCatNode As clsCatalogueNode

    Try
      Call TraceIn(Nothing)

      ok = False

      oProjectNode = m_oProjectNode
      If Not oProjectNode Is Nothing Then

        oProjectNodeParent = Nothing

        m_ConnectActive = True

        ok = m_Connected
        If Not ok Then

          com = GetCommunication(oProjectNode, m_Channel, oProjectNodeParent)
          inputok = com IsNot Nothing
          ' A DTM of FDT 1.2.0 or later is connected even without parent communication, receiving
          ' Nothing. Older DTMs without it count as connected without any DTM call.
          If Not inputok Then
            oCatNode = CType(oProjectNode, IPACTwareProjectNode).CatalogueObject
            If oCatNode.FDTVersion >= FDT_VERSION.FDT_1_2_0 Then inputok = True
          End If

          If inputok Then
            If oProjectNodeParent IsNot Nothing Then oProjectNodeParent.GarbageCollectionBlocked = True
            ok = SetCommunication(oProjectNode, m_FdtDtm, com, "")
            If ok Then
              Call SetOperationState(PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET)
              m_CommunicationState = CCOM_SET
            End If
          Else
            'Case: Menu item GatewayCommunication
            ok = True
          End If
          m_Connected = ok
        End If
        m_ConnectActive = False
      End If

      Call TraceOut()
    Catch ex As Exception
      ' Clearing the flag on an exception keeps garbage unload from staying blocked.
      m_ConnectActive = False
      Call ShowExeption(ex)
    End Try

    Return ok
  End Function

  ''' <summary>
  ''' Starts a disconnect by asking the DTM to prepare the release. A successful prepare leaves
  ''' inputok True, so the release itself is left to a later ReleaseCommunication call, as Cancel
  ''' makes while m_DisconnectActive is set. Every path that ends with inputok False calls
  ''' ReleaseCommunication here directly.
  ''' </summary>
  Friend Function Disconnect(Optional ByVal force As Boolean = False) As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String
    Dim showstr As String
    Dim com As fdt.IFdtCommunication
    Dim inputok As Boolean
    Dim oCatNode As clsCatalogueNode

    Try
      Call TraceIn(Nothing)

      ok = False

      oProjectNode = m_oProjectNode
      If oProjectNode IsNot Nothing Then

        errorstr = ""
        showstr = "" 'Used for consolidated message window popup

        ' check if already disconnected
        ok = Not m_Connected
        ' When already disconnected, inputok stays False, so the ReleaseCommunication call below
        ' still runs; with no prepared release it performs only the shutdown continuation or the
        ' garbage-collection step.
        If ok = False Then

          m_DisconnectActive = True

          com = GetCommunication(oProjectNode, m_Channel, Nothing)
          inputok = Not com Is Nothing
          If inputok = False Then
            oCatNode = CType(oProjectNode, IPACTwareProjectNode).CatalogueObject
            If oCatNode.FDTVersion >= FDT_VERSION.FDT_1_2_0 Then inputok = True
          End If


          ' Set before the DTM is asked. An FDT DTM older than 1.2.0 without parent communication
          ' skips the prepare, and ReleaseCommunication then releases it directly.
          m_CommunicationState = CCOM_PREPARETORELEASE
          If inputok Then
            ' A refusal with error text still counts as handled: the error is logged and ok
            ' becomes True.
            ok = PrepareToReleaseCommunication(oProjectNode, m_FdtDtm, errorstr)
            If ok = False Then
              m_CommunicationState = CCOM_SET
              If errorstr <> "" Then
                Call PWBOError.Add(oProjectNode, errorstr)
                showstr = errorstr
                inputok = False
                ok = True
              Else
                showstr = "Dtm.PrepareToReleaseCommunication returned FALSE!"
              End If

              ' force accepts the refusal without asking; during project shutdown the user may
              ' accept it, which restores CCOM_PREPARETORELEASE so ReleaseCommunication will
              ' really release the DTM.
              If force Then
                inputok = False
                ok = True
              Else
                If PWDOInt.ProjectShutdownActive Then
                  If ShowMessage(MSG_FORCE_DISCONNECT, PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_QUESTION, , oProjectNode.Caption) = PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                    inputok = False
                    ok = True
                    showstr = ""
                    force = True

                    m_CommunicationState = CCOM_PREPARETORELEASE
                  End If
                End If
              End If
            End If
          End If

          If showstr <> "" Then Call ShowData(PROT_ERROR, showstr, oProjectNode)

        End If
        If Not inputok Then Call ReleaseCommunication(force)
      End If

      Call TraceOut()
    Catch ex As Exception
      Call ShowExeption(ex)
    End Try

    Disconnect = ok
  End Function

  ''' <summary>
  ''' Recomputes the caption, device name, tag, address, icon and change states from the DTM
  ''' parameter XML and reports what changed to the node. For example, with channel display on,
  ''' channel "2", device "Sensor", address "5" and tag "TT101", the caption becomes
  ''' "&lt;5,TT101&gt;[2] Sensor". The return value is the persistence state; a nested or
  ''' non-parameter call returns ID_PSTATE_PERSISTENTMODIFIED.
  ''' </summary>
  Friend Function TriggerParameterVariables(Optional ByVal performcallbacks As Boolean = True, _
                                            Optional ByVal forceupdate As Boolean = False, _
                                            Optional ByVal performcaptioncallback As Boolean = False _
                                            ) As PACTwareEnumNodeChangeState

    ' Re-entry guard. A nested call, for example from a callback raised further down, skips all
    ' work and returns ID_PSTATE_PERSISTENTMODIFIED. The flag is a Static local in an instance
    ' method, so each wrapper object has its own copy.
    Static s_selfcall As Boolean = False
    Dim statechange As PACTwareEnumNodeChangeState

    statechange = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED

    If Not s_selfcall Then

      s_selfcall = True

      Dim oProjectNode As clsProjectNode
      Dim params As String
      Dim newcaption As String
      Dim newtagname As String
      Dim captiontag As String
      Dim newaddress As String
      Dim newdevicename As String
      Dim newiconpath As String
      Dim statestr As String
      Dim statusstr As String
      Dim oCatNode As PWID.IPACTwareCatalogueNode
      Dim guilabelxml As String
      Dim xml As PWUtil4.clsXml
      Dim textnode As System.Xml.XmlNode
      Dim eElement As System.Xml.XmlElement
      Dim oElement As System.Xml.XmlElement
      Dim vxmlout As PWUtil4.clsXml
      Dim modifiedflag As Boolean
      Dim oldtagname As String
      Dim oldaddress As String
      Dim name As String
      Dim vDeviceState As PACTwareEnumDeviceChangeState
      Dim caption_devname As String

      Try
        Call TraceIn(Nothing)

        oProjectNode = m_oProjectNode
        If m_ShutDownActive Then oProjectNode = Nothing

        If Not oProjectNode Is Nothing Then

          newiconpath = ""
          newcaption = ""
          newtagname = ""
          newaddress = ""

          ' The channel prefix is kept in caption_devname so the caption can be rebuilt if the
          ' parameter XML reports a different device name.
          If m_DisplayChannelFlag Then
            newcaption = m_Channel
            If newcaption <> "" Then newcaption = "[" & newcaption & "] "
          End If

          oCatNode = CType(oProjectNode, IPACTwareProjectNode).CatalogueObject
          caption_devname = newcaption
          newdevicename = oCatNode.Name
          newcaption = newcaption & newdevicename

          If TypeOf Me.FdtDtm Is fdt.IDtmParameter Then
            Select Case m_OperationState
              Case PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET, PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
              PACTwareEnumProjectNodeState.STATE_ONLINE, PACTwareEnumProjectNodeState.STATE_ONLINE, _
              PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET
                params = GetParameters(oProjectNode, m_FdtDtm, "FDT")
              Case Else
                params = ""
            End Select

            ' With IDtmParameter the defaults become ID_PSTATE_PERSISTENTLOADED and
            ' ID_DSTATE_UNCHANGED. These are overridden only
            ' by state fields actually present in the parameter XML.
            statechange = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED
            vDeviceState = PACTwareEnumDeviceChangeState.ID_DSTATE_UNCHANGED
            If params <> "" And Not params Is Nothing Then

              xml = New PWUtil4.clsXml
              With xml

                .XmlStream = params

                captiontag = ""

                ' A non-empty version-information name replaces the catalogue name, and the
                ' caption is rebuilt from the channel prefix and that name.
                name = .GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/name")
                ' * name is possible empty *
                If name <> "" And name <> newdevicename Then
                  newdevicename = name
                  newcaption = caption_devname & newdevicename
                End If

                ' The address is taken from the first source that yields one: the master-slave bus
                ' address, then the slave address, then a recognised child of UserDefinedBus.
                newaddress = .GetInformation("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus/busAddress")
                If newaddress = "" Then newaddress = .GetInformation("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress/slaveAddress")
                If newaddress = "" Then
                  eElement = .GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:UserDefinedBus")
                  If eElement IsNot Nothing Then
                    oElement = Nothing
                    ' The first recognised UserDefinedBus child ends the loop even when it
                    ' provides no address, so later children are never examined.
                    For Each textnode In eElement.ChildNodes
                      If TypeOf textnode Is System.Xml.XmlElement Then
                        Select Case textnode.LocalName
                          Case "ListOfH1NmaVfds"
                            oElement = textnode
                            If oElement.OuterXml = "" Then Exit For
                            vxmlout = New PWUtil4.clsXml
                            vxmlout.XmlStream = oElement.OuterXml
                            newaddress = vxmlout.GetInformation("x:ListOfH1NmaVfds/x:H1NmaVfd/fftypes:nodeId")
                            Exit For
                          Case "ModbusTCP"
                            oElement = textnode
                            If oElement.HasAttribute("tcpAddress") = False Then Exit For
                            newaddress = oElement.Attributes("tcpAddress").Value
                            Exit For
                          Case "ModbusSerial"
                            oElement = textnode
                            If oElement.HasAttribute("slaveAddress") = False Then Exit For
                            newaddress = oElement.Attributes("slaveAddress").Value
                            Exit For
                        End Select
                      End If
                    Next
                  End If
                End If

                ' The angle-bracket prefix lists the address before the tag, separated by a comma;
                ' if both are empty the caption gets no prefix.
                If newaddress <> "" Then captiontag = captiontag & IIf(captiontag <> "", ",", "") & newaddress

                newtagname = Trim(.GetInformation("x:FDT/x:DtmDevice/fdt:tag"))
                If newtagname <> "" Then captiontag = captiontag & IIf(captiontag <> "", ",", "") & newtagname

                If captiontag <> "" Then newcaption = "<" & captiontag & ">" & newcaption

                'Set Icon
                newiconpath = Trim(.GetInformation("x:FDT/fdt:DtmDeviceType/fdt:DeviceIcon/path"))

                modifiedflag = False
                vDeviceState = PACTwareEnumDeviceChangeState.ID_DSTATE_UNCHANGED
                statestr = .GetInformation("x:FDT/fdt:modifiedInDevice")
                If statestr <> "" Then
                  modifiedflag = True
                  ' Any value present marks the device as changed: the numeric non-zero branch
                  ' and the zero or non-numeric branch both set ID_DSTATE_CHANGED.
                  If Val(statestr) <> 0 Then
                    vDeviceState = PACTwareEnumDeviceChangeState.ID_DSTATE_CHANGED
                  Else
                    vDeviceState = PACTwareEnumDeviceChangeState.ID_DSTATE_CHANGED
                  End If
                End If

                ' The persistence state changes only when both storageState and dataSetState are
                ' present. "default" maps to ID_PSTATE_DEFAULTVALUE. Any other data set state maps
                ' to ID_PSTATE_TRANSIENTLOADED for a "persistent" storage state and to
                ' ID_PSTATE_PERSISTENTMODIFIED otherwise.
                statusstr = .GetInformation("x:FDT/fdt:storageState")
                statestr = .GetInformation("x:FDT/fdt:dataSetState")
                If statestr <> "" And statusstr <> "" Then
                  If statestr = "default" Then
                    statechange = PACTwareEnumNodeChangeState.ID_PSTATE_DEFAULTVALUE
                  ElseIf statestr = "allDataLoaded" Then
                    If statusstr = "persistent" Then
                      statechange = PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTLOADED
                    Else
                      statechange = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
                    End If
                  Else
                    If statusstr = "persistent" Then
                      statechange = PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTLOADED
                    Else
                      statechange = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
                    End If
                  End If
                End If

                'ChannelDelete by solution in FDT COM (needless channel deletevalidation)
                If Not m_PrepareToReleaseActive AndAlso Not m_PrepareToReleaseCloseAllUIsActive AndAlso Not m_ShutDownActive _
                   AndAlso Not m_ChannelDeleteActive AndAlso Not PWDOInt.CreateNodeFromClipboardActive Then
                  ' Channel validation is skipped during any release, shutdown or channel delete,
                  ' and while nodes are being created from the clipboard.
                  Call ValidateNumberOfChannels(xml, oProjectNode)
                End If

              End With
            End If
          End If

          ' A connector parent may rewrite the caption built so far.
          If oProjectNode.ParentNode Is Nothing Then
          ElseIf TypeOf oProjectNode.ParentNode Is PWFDTCONNECTOR.IPWFDTConnector Then
            newcaption = CType(oProjectNode.ParentNode, PWFDTCONNECTOR.IPWFDTConnector).GetCaption(oProjectNode, newcaption)
          End If

          ' Stored even when performcallbacks is False, which lets Address(True) refresh the value
          ' without notifying the node.
          m_Tagname = newtagname
          m_Address = newaddress

          If performcallbacks Then

            '## ADDRESS ##
            If m_Address <> m_AddressCallbackDone Then
              ' The done-value is updated before the callback, so a nested refresh raised by the
              ' callback does not report the same change twice.
              oldaddress = m_AddressCallbackDone
              m_AddressCallbackDone = m_Address
              Call oProjectNode.DoOnAddress(oldaddress, m_Address)
            End If

            '## TAGNAME ##
            If m_Tagname <> m_TagnameCallbackDone Then
              ' Same pattern as for the address: record first, then notify the node with the old
              ' and the new tag.
              oldtagname = m_TagnameCallbackDone
              m_TagnameCallbackDone = m_Tagname
              Call oProjectNode.DoOnSetTagname(oldtagname, m_Tagname, True)
            End If

          End If

          ' Caption work runs only when the caption changed or forceupdate is set; the DTM's GUI
          ' label and the device-name callback depend on this branch.
          If newcaption <> m_Caption Or forceupdate = True Then

            Dim brc As Boolean
            brc = False

            m_Caption = newcaption

            ' The caption is pushed to the DTM through IDtm2.SetSystemGuiLabel, HTML-escaped into
            ' the label template, and only in the up, configured, communication-set and online
            ' states.
            If TypeOf m_FdtDtm Is fdt.IDtm2 Then
              Select Case m_OperationState
                Case _
                PACTwareEnumProjectNodeState.STATE_UP, _
                PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
                PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
                PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET, _
                PACTwareEnumProjectNodeState.STATE_ONLINE, _
                PACTwareEnumProjectNodeState.STATE_ONLINE, _
                PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET

                  guilabelxml = CFDT_SYSTEMGUILABEL_INSTANCE

                  guilabelxml = guilabelxml.Replace(CFDT_SYSTEMGUILABEL_PLACEHOLDER, PWUtil4.clsStringUtil.AnsiToHtml(newcaption))
                  If Not SetSystemGuiLabel(oProjectNode, CType(m_FdtDtm, fdt.IDtm2), guilabelxml) Then
                    Call ShowData(PROT_ERROR, "IDtm2.SetSystemGuiLabel returned false!", oProjectNode)
                  End If

                Case Else

              End Select
            End If

            If m_DeviceName <> newdevicename Then
              m_DeviceName = newdevicename
              oProjectNode.CallbackDtmWrapper_OnDeviceName(newdevicename)
            End If

            ' performcaptioncallback lets a caller get the caption callback while suppressing the
            ' other callbacks.
            If performcallbacks Or performcaptioncallback = True Then oProjectNode.CallbackDtmWrapper_OnCaption(newcaption)
          End If


          '## CUSTOMMODIFY ##
          If performcallbacks Then
            ' The icon is reported only for a non-empty path that differs from the stored one
            ' ignoring case.
            If newiconpath <> "" And (String.Compare(newiconpath, m_IconPath, True) <> 0) Then
              m_IconPath = newiconpath
              oProjectNode.CallbackDtmWrapper_OnIcon(newiconpath)
            End If

            'OnProjectNodeChangeState
            oProjectNode.ChangeState = statechange

            ' Both change states are written to the node on every call with performcallbacks,
            ' whether or not they changed.
            oProjectNode.DeviceChangeState = vDeviceState
          End If
        End If

        Call TraceOut()
      Catch ex As Exception
        Call ShowExeption(ex)
      End Try

      ' Reset outside the Try block, so an exception inside it still releases the re-entry guard.
      s_selfcall = False
    End If

    Return statechange
  End Function

  ''' <summary>
  ''' Final step of deletion or unload. It marks the wrapper destroyed and, for a user delete,
  ''' releases the project node; a garbage-collection unload keeps the node and disposes only this
  ''' wrapper. It raises DtmDeleted on success and ends the shutdown phase.
  ''' </summary>
  Friend Function OnPreparedToRelease() As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode

    ok = False

    oProjectNode = m_oProjectNode
    If oProjectNode IsNot Nothing Then

      Call SetOperationState(PACTwareEnumProjectNodeState.STATE_DESTROYED)

      ShowData(PROT_TRACE, "Shutdown Dtm: " & Me.m_SystemTag & " (" & Me.m_sClassName & ")", oProjectNode)

      If Not m_GarbageCollectionFlag Then
        ok = ReleaseProjectNode(oProjectNode, m_DeletePermanent)
      Else
        ok = True
      End If

      If ok Then oProjectNode.CallbackDtmWrapper_DtmDeleted(m_GarbageCollectionFlag)

      If m_GarbageCollectionFlag Then Call Dispose()

      m_ShutDownActive = False

    End If

    Return ok
  End Function

  ''' <summary>
  ''' Asks the DTM to release itself when it is up or a zombie; other states count as released at
  ''' once. A refusal with error text is accepted. A refusal without text is accepted only when the
  ''' user agrees to kill the DTM, and this is offered only for non-permanent deletes. After an
  ''' accepted refusal or a skipped call, OnPreparedToRelease runs immediately; after a normal
  ''' acceptance it is left to a later call, such as from Cancel.
  ''' </summary>
  Friend Function PrepareToRelease() As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String
    Dim showstr As String
    Dim calldtm As Boolean

    ok = False

    oProjectNode = m_oProjectNode
    If oProjectNode IsNot Nothing Then

      errorstr = ""
      showstr = ""
      ' STATE_ZOMBIE is tested on its own next to the range check against STATE_UP.
      If m_OperationState >= PACTwareEnumProjectNodeState.STATE_UP Or m_OperationState = PACTwareEnumProjectNodeState.STATE_ZOMBIE Then
        calldtm = False
        m_PrepareToReleaseActive = True
        ok = modFdtCall.PrepareToRelease(oProjectNode, m_FdtDtm, errorstr)
        m_PrepareToReleaseActive = False
        If ok = False Then
          If errorstr = "" Then
            showstr = "Dtm.PrepareToRelease returned FALSE!"
            If m_DeletePermanent = False Then
              If ShowMessage(MSG_KILL_DTM, PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_QUESTION, , oProjectNode.Caption) = PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                ok = True
                calldtm = True
              End If
            End If
          Else
            ok = True
            calldtm = True
          End If
        End If

        If errorstr <> "" Then
          Call PWBOError.Add(oProjectNode, errorstr)
          showstr = errorstr
        End If

        If showstr <> "" Then Call ShowData(PROT_ERROR, showstr, oProjectNode)
      Else
        ok = True
        calldtm = True
      End If

      If ok = True And calldtm = True Then ok = OnPreparedToRelease()

    End If

    Return ok
  End Function

  ''' <summary>
  ''' Ends whatever is in progress, in order: a pending disconnect, then a pending shutdown, then
  ''' the download and finally the upload request. Each cancel runs only while the previous steps
  ''' succeeded. A transfer id is cleared only when the DTM accepts the cancel, and the last result
  ''' is returned.
  ''' </summary>
  Friend Function Cancel() As Boolean
    Dim oProjectNode As clsProjectNode
    Dim fdtcancelid As String
    Dim errorstr As String
    Dim brc As Boolean

    brc = False

    'Observer / Silent application
    brc = True

    'Disconnect
    If m_DisconnectActive Then Call ReleaseCommunication(False)

    'Shutdown
    If m_ShutDownActive Then brc = OnPreparedToRelease()

    'Cancel Action
    If brc And m_DownloadId <> "" Then

      oProjectNode = m_oProjectNode
      fdtcancelid = m_DownloadId
      errorstr = ""
      ' The cancel is sent with the stored invoke id, and only on success is that id removed from
      ' FDTContainer and from this wrapper.
      brc = CancelAction(oProjectNode, m_FdtDtm, fdtcancelid, errorstr)
      If brc Then
        FDTContainer.RemoveUpDownload(m_DownloadId)
        m_DownloadId = ""
      End If
    End If

    If brc And m_UploadId <> "" Then

      oProjectNode = m_oProjectNode
      fdtcancelid = m_UploadId
      errorstr = ""
      brc = CancelAction(oProjectNode, m_FdtDtm, fdtcancelid, errorstr)
      If brc Then
        FDTContainer.RemoveUpDownload(m_UploadId)
        m_UploadId = ""
      End If
    End If

    Return brc
  End Function

  ''' <summary>
  ''' Asks the parent sub-topology whether this DTM may be removed. Only a refusal without error
  ''' text blocks the removal. If error text is present it is logged and shown, but the result
  ''' becomes True. Without a sub-topology parent the removal is allowed.
  ''' </summary>
  Friend Function ValidateRemove() As Boolean
    Dim brc As Boolean
    Dim errorstr As String
    Dim oProjectNode As clsProjectNode
    Dim showstr As String
    Dim fdtcom As fdt.IFdtCommunication

    brc = True

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then

      errorstr = ""
      showstr = ""

      fdtcom = GetCommunication(oProjectNode, m_Channel)
      If TypeOf fdtcom Is fdt.IFdtChannelSubTopology Then
        brc = ValidateRemoveChild(oProjectNode, fdtcom, m_SystemTag, errorstr)
        If brc = False And errorstr = "" Then
          showstr = "Parent.ValidateRemoveChild returned FALSE!"
        Else
          brc = True
        End If

        If errorstr <> "" Then
          Call PWBOError.Add(oProjectNode, errorstr)
          showstr = errorstr
        End If

        If showstr <> "" Then Call ShowData(PROT_ERROR, showstr, oProjectNode)
      End If
    End If

    Return brc
  End Function


  ''' <summary>
  ''' Entry point for deleting or unloading this DTM. A call while a shutdown is already active
  ''' returns True without doing anything. A connected DTM is disconnected with force, and
  ''' ReleaseCommunication continues the deletion afterwards; otherwise the deletion continues
  ''' directly. An immediate failure ends the shutdown phase again.
  ''' </summary>
  Public Function PrepareToDelete(ByVal deletepermanent As Boolean, Optional ByVal garbagecollectionflag As Boolean = False) As Boolean
    Dim brc As Boolean

    brc = False

    If m_ShutDownActive = False Then

      m_ShutDownActive = True
      m_GarbageCollectionFlag = garbagecollectionflag
      m_DeletePermanent = deletepermanent

      ' The trace line shows whether the unload was automatic ("DYN") or requested by the user
      ' ("USER").
      Call ShowData(PROT_TRACE, "DTMLOADER UNLOAD" & IIf(garbagecollectionflag, " DYN", " USER") & " " & m_SystemTag)

      If m_Connected Then
        brc = Disconnect(True)
      Else
        brc = PrepareToDeleteDisconnectedDtm()
      End If

      ' Clearing the flag on failure lets a later PrepareToDelete call start over.
      If brc = False Then m_ShutDownActive = False
    Else
      brc = True
    End If

    Return brc
  End Function

  ''' <summary>
  ''' Carries out deletion once no communication is active. A permanent user delete is validated
  ''' with the parent and the node is detached from the parent. The DTM is asked to delete its data,
  ''' which turns it into a zombie, and is then released. On any failure the node is re-attached to
  ''' the parent and the shutdown phase ends.
  ''' </summary>
  Private Function PrepareToDeleteDisconnectedDtm() As Boolean
    Dim brc As Boolean
    Dim errorstr As String
    Dim oProjectNode As clsProjectNode
    Dim showstr As String
    Dim parentnode As IPACTwareProjectNode
    Dim appendstate As Boolean

    brc = False

    oProjectNode = m_oProjectNode
    If Not oProjectNode Is Nothing Then

      errorstr = ""
      showstr = ""
      If CType(oProjectNode, IPACTwareProjectNode).Parents.Count > 0 Then
        parentnode = CType(oProjectNode, IPACTwareProjectNode).Parents.Item(1)
      Else
        parentnode = Nothing
      End If
      brc = True
      appendstate = False

      ' Darf vor Prepare to Release passieren
      If m_GarbageCollectionFlag = False And m_OperationState > PACTwareEnumProjectNodeState.STATE_UP Then
        ' Only a permanent user deletion of a DTM above STATE_UP asks the parent for permission; a
        ' refusal stops the whole deletion before anything changes.
        If m_DeletePermanent Then

          brc = ValidateRemove()

        End If
      End If

      If m_GarbageCollectionFlag = False And m_OperationState >= PACTwareEnumProjectNodeState.STATE_UP Then
        If brc Then
          If Not parentnode Is Nothing Then

            ' The node is listed as deleted only while the parent is notified, and appendstate
            ' records the detachment so the rollback below can undo it.
            FDTContainer.AddDeletedNode(CType(oProjectNode, IPACTwareDescriptor).id)
            Call RemoveFromParent(oProjectNode, parentnode, m_DeletePermanent)
            appendstate = True
            FDTContainer.RemoveDeletedNode(CType(oProjectNode, IPACTwareDescriptor).id)

          End If
        End If
      End If

      ' The DTM deletes its data only for permanent deletion. A refusal with error text still
      ' counts as success, and success turns the DTM into a zombie, which the release check below
      ' accepts.
      If m_OperationState > PACTwareEnumProjectNodeState.STATE_UP And brc = True And m_DeletePermanent = True Then

        errorstr = ""
        showstr = ""

        brc = modFdtCall.PrepareToDelete(oProjectNode, m_FdtDtm, errorstr)
        If brc = False Then
          If errorstr <> "" Then
            'PACTware Exeption (parent)
            brc = True
          Else
            showstr = "Dtm.PrepareToDelete returned FALSE!"
          End If
        End If

        If errorstr <> "" Then
          Call PWBOError.Add(oProjectNode, errorstr)
          showstr = errorstr
        End If
        If showstr <> "" Then Call ShowData(PROT_ERROR, showstr, oProjectNode)

        If brc = True Then
          Call SetOperationState(PACTwareEnumProjectNodeState.STATE_ZOMBIE)
        End If
      End If


      ' ZOMBIE is accepted here alongside the loaded states, so a DTM that has just deleted its
      ' data is still released.
      If brc = True And (m_OperationState >= PACTwareEnumProjectNodeState.STATE_UP Or m_OperationState = PACTwareEnumProjectNodeState.STATE_ZOMBIE) Then
        brc = PrepareToRelease()
      End If

      If brc = False Then

        ' Rollback. The parent sub-topology and the parent node are told again that the child
        ' exists, undoing RemoveFromParent.
        If appendstate And Not parentnode Is Nothing Then

          Dim fdtcom As Object
          fdtcom = GetCommunication(oProjectNode, oProjectNode.Channel)

          If TypeOf fdtcom Is fdt.IFdtChannelSubTopology Then InformAdd(fdtcom)
          CType(parentnode, IPACTwareProjectNodeTopology).OnAddChild(oProjectNode)
        End If

        ' Ending the shutdown phase makes menus and parameter callbacks available again for the
        ' surviving node.
        m_ShutDownActive = False

        ' Nested calls possible
        Call PWDOInt.DoOnDeleteNodeCallback(oProjectNode, False)

      End If

    End If
    Return brc
  End Function

  ''' <summary>
  ''' Finds the communication object that serves this node. A channel node as parent is replaced by
  ''' the device that owns it. A project node parent is loaded first if needed, returned through
  ''' parentprojnode and asked for the communication of the channel. A connector parent supplies its
  ''' own, and any other parent gives Nothing.
  ''' </summary>
  Private Shared Function GetCommunication(ByVal projnode As clsProjectNode, ByVal channel As String, Optional ByRef parentprojnode As clsProjectNode = Nothing) As fdt.IFdtCommunication
    Dim retobject
    Dim compcom As fdt.IFdtCommunication = Nothing
    Dim parentnode As PWID.IPACTwareProjectNode

    parentprojnode = Nothing
    parentnode = projnode.ParentNode

    ' A channel node without parents gives Nothing, so no communication is found.
    If TypeOf parentnode Is clsProjectNodeChannel Then
      If parentnode.Parents IsNot Nothing AndAlso parentnode.Parents.Count > 0 Then
        parentnode = parentnode.Parents.Item(1)
      Else
        parentnode = Nothing
      End If
    End If


    If TypeOf parentnode Is clsProjectNode Then
      If parentnode.Loaded = False Then parentnode.ForceLoad()
      parentprojnode = parentnode
      compcom = GetFdtCommunication(parentnode, channel)
    ElseIf TypeOf parentnode Is PWFDTCONNECTOR.IPWFDTConnector Then
      retobject = CType(parentnode, PWFDTCONNECTOR.IPWFDTConnector).GetCommunicationParent(projnode)
      If Not retobject Is Nothing Then
        If TypeOf retobject Is fdt.IFdtCommunication Then compcom = retobject
      End If
    End If

    Return compcom
  End Function


  ''' <summary>
  ''' Fills the operation-phase template with the phase name. The template is read from file once
  ''' and then kept in a Static local, and an unmatched phase value substitutes an empty name.
  ''' </summary>
  Private Function GetOperationPhaseXml() As String
    Static _xml As String
    Dim phasevalue As String = ""

    If _xml = "" Then _xml = LoadXmlFile(COPERATIONPHASETEMPLATE, False, True)

    Select Case m_OperationPhase
      Case FDTEnumOperationPhaseType.notSupported
        phasevalue = "notSupported"
      Case FDTEnumOperationPhaseType.engineering
        phasevalue = "engineering"
      Case FDTEnumOperationPhaseType.commissioning
        phasevalue = "commissioning"
      Case FDTEnumOperationPhaseType.runtime
        phasevalue = "runtime"
    End Select

    GetOperationPhaseXml = PWUtil4.clsStringUtil.ResolveString(_xml, "$(OperationPhase)", phasevalue)

  End Function

  ''' <summary>
  ''' Returns the UI info for one standard function, or an empty string when it is absent or
  ''' disabled. A function without child items yields its own element XML. Otherwise the first
  ''' enabled item that is not the parent of another item is used.
  ''' </summary>
  Private Function TryInterface(ByRef xml As PWUtil4.clsXml, ByRef fdtappid As String) As String
    Dim enabled As Boolean
    Dim haschild As Boolean
    Dim info As String
    Dim oElement As System.Xml.XmlElement
    Dim xmlmenu As PWUtil4.clsMenu
    Dim vmenu As IPACTwareMenu
    Dim menuitem As IPACTwareMenuItem
    Dim index1 As Integer
    Dim index2 As Integer

    TryInterface = ""
    With xml
      oElement = .GetFirstElement(CFDT_FUNCTIONS)
      If Not oElement Is Nothing Then
        oElement = .GetFirstChildElement(oElement)
        Do Until oElement Is Nothing
          If oElement.Name = "StandardFunction" Or oElement.Name = "StandardFunctions" Then
            info = Trim(.GetInformation("appId:ApplicationId/applicationId", oElement))
            If info = fdtappid Then
              'Not enabled => mark
              info = xml.GetInformation("x:Status/enabled", oElement)
              ' Only an explicit "0" disables the function; a missing Status element counts as
              ' enabled.
              enabled = info <> "0"
              If enabled = False Then
                Exit Do
              End If

              'Check child functions
              xmlmenu = New PWUtil4.clsMenu
              vmenu = xmlmenu
              ' Called with interpretchilds True, so only the function's children become items,
              ' with the function itself as the implicit root.
              Call InterpretFunction(xml, xmlmenu, oElement, Nothing, True)
              If vmenu.Count = 0 Then
                TryInterface = oElement.OuterXml
              Else
                For index1 = 1 To vmenu.Count
                  menuitem = vmenu.Item(index1)
                  If menuitem.Enabled Then
                    For index2 = 1 To vmenu.Count
                      ' An item that is the parent of any other item is a submenu, not a callable
                      ' function, so it is skipped.
                      haschild = vmenu.Item(index2).Parent Is menuitem
                      If haschild Then
                        menuitem = Nothing
                        Exit For
                      End If
                    Next

                    If Not menuitem Is Nothing Then
                      TryInterface = menuitem.UiTypInfo
                      Exit For
                    End If
                  End If
                Next
              End If
              Exit Do
            End If
          End If
          oElement = xml.GetNextElement(oElement)
        Loop
      End If
    End With

  End Function

  ''' <summary>
  ''' Reports only whether the application id is listed; a disabled function still counts as
  ''' visible.
  ''' </summary>
  Private Function InterfaceVisible(ByRef xml As PWUtil4.clsXml, ByRef fdtappid As String) As Boolean
    Dim oElement As System.Xml.XmlElement
    Dim appid As String

    InterfaceVisible = False
    With xml
      oElement = .GetFirstElement(CFDT_FUNCTIONS)
      If Not oElement Is Nothing Then
        oElement = .GetFirstChildElement(oElement)
        Do Until oElement Is Nothing
          If oElement.Name = "StandardFunction" Or oElement.Name = "StandardFunctions" Then
            appid = Trim(.GetInformation("appId:ApplicationId/applicationId", oElement))
            If appid = fdtappid Then
              InterfaceVisible = True
              Exit Do
            End If
          End If
          oElement = xml.GetNextElement(oElement)
        Loop
      End If
    End With
  End Function

  ''' <summary>
  ''' Recursively turns one function-XML element and its subtree into menu items.
  ''' StandardFunction(s), Document, Function and Functions elements become items whose UI type
  ''' comes from the parent item, or a parameter form at the root. Elements that are skipped but
  ''' still evaluated pass their children up to the current parent, so the tree is flattened there.
  ''' With interpretchilds the element itself creates no item and only its children are walked.
  ''' </summary>
  Private Sub InterpretFunction(ByRef xml As PWUtil4.clsXml, _
                                ByRef pmenus As PWUtil4.clsMenu, _
                                ByVal element As System.Xml.XmlElement, _
                                ByVal oParent As clsMenuItem, _
                                Optional ByVal interpretchilds As Boolean = False, _
                                Optional ByVal showonlyprintables As Boolean = False, _
                                Optional ByVal channelname As String = "", _
                                Optional ByVal addrootfunctions As Boolean = False _
                                )

    Dim iteminfo As String

    Dim evaluatefunction As Boolean
    Dim checkedflag As Boolean
    Dim menuitem As clsMenuItem = Nothing

    Dim functionid As String
    Dim label As String
    Dim uicontext As PACTwareEnumUserinterfaceType
    Dim hiddenflag As Boolean
    Dim enflag As Boolean
    Dim brc As Boolean
    Dim oParentMenuItem As clsMenuItem
    Dim printableflag As Boolean
    Dim fdtuiinfo As String

    evaluatefunction = True
    oParentMenuItem = oParent

    If interpretchilds = False Then
      printableflag = False
      label = element.Name
      Select Case label
        Case "StandardFunction", "StandardFunctions"
          brc = True
          ' A StandardFunctions group at the root of a normal menu gets no item of its own, but
          ' evaluatefunction stays True, so its children are added at root level.
          If label = "StandardFunctions" And oParent Is Nothing And showonlyprintables = False Then
            brc = False
          End If

          If brc Then

            functionid = xml.GetInformation("appId:ApplicationId/applicationId", element)
            iteminfo = GetStdAppLabel(functionid)

            ' A standard function whose application id has no label is dropped together with its
            ' whole subtree.
            If iteminfo <> "" Then

              'unavoidable cast of option to boolean
              GetStatusFlags(xml, element, showonlyprintables, label, iteminfo, enflag, checkedflag, printableflag, hiddenflag)

              If hiddenflag = False Then

                If oParent Is Nothing Then
                  uicontext = PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
                Else
                  uicontext = oParent.UiTyp
                End If

                fdtuiinfo = element.OuterXml

                ' A channel name is prefixed to the element XML with a separator string, so
                ' whoever handles the item can tell which channel it belongs to.
                If channelname <> "" Then fdtuiinfo = channelname & "##||##" & fdtuiinfo

                menuitem = New clsMenuItem(iteminfo, _
                                   checkedflag, _
                                   enflag, _
                                   Nothing, _
                                   oParent, _
                                   uicontext, _
                                   fdtuiinfo)

                pmenus.Add(menuitem)
                oParentMenuItem = menuitem

              Else
                evaluatefunction = False
              End If
            Else
              evaluatefunction = False
            End If

          End If
        ' Document entries are always enabled and unchecked, and no status flags are read for
        ' them.
        Case "Document"
          iteminfo = xml.GetInformation("label", element)
          If oParent Is Nothing Then
            uicontext = PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
          Else
            uicontext = oParent.UiTyp
          End If

          fdtuiinfo = element.OuterXml

          If channelname <> "" Then fdtuiinfo = channelname & "##||##" & fdtuiinfo

          menuitem = New clsMenuItem(iteminfo, _
                           False, _
                           True, _
                           Nothing, _
                           oParent, _
                           uicontext, _
                           fdtuiinfo)

          pmenus.Add(menuitem)
          oParentMenuItem = menuitem

        Case "Function"
          iteminfo = xml.GetInformation("label", element)

          GetStatusFlags(xml, element, showonlyprintables, label, iteminfo, enflag, checkedflag, printableflag, hiddenflag)

          If hiddenflag = False Then

            functionid = xml.GetInformation(CFDT_FUNCTIONNAME, element)

            If oParent Is Nothing Then
              uicontext = PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
            Else
              uicontext = oParent.UiTyp
            End If

            fdtuiinfo = element.OuterXml

            If channelname <> "" Then fdtuiinfo = channelname & "##||##" & fdtuiinfo

            menuitem = New clsMenuItem(iteminfo, _
                             checkedflag, _
                             enflag, _
                             Nothing, _
                             oParent, _
                             uicontext, _
                             fdtuiinfo)

            pmenus.Add(menuitem)
            oParentMenuItem = menuitem

          End If
        Case "Functions"

          ' A Functions group becomes an item only below a parent or when addrootfunctions is set;
          ' otherwise its children are still walked and attach directly to the root.
          If Not oParent Is Nothing Or addrootfunctions Then

            iteminfo = xml.GetInformation("label", element)

            GetStatusFlags(xml, element, showonlyprintables, label, iteminfo, enflag, checkedflag, printableflag, hiddenflag)

            If hiddenflag = False Then

              functionid = xml.GetInformation(CFDT_FUNCTIONNAME, element)

              If oParent Is Nothing Then
                uicontext = PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
              Else
                uicontext = oParent.UiTyp
              End If

              fdtuiinfo = element.OuterXml

              If channelname <> "" Then fdtuiinfo = channelname & "##||##" & fdtuiinfo

              menuitem = New clsMenuItem(iteminfo, _
                               checkedflag, _
                               enflag, _
                               Nothing, _
                               oParent, _
                               uicontext, _
                               fdtuiinfo)

              pmenus.Add(menuitem)
              oParentMenuItem = menuitem
            Else
              evaluatefunction = False
            End If
          End If
        ' Any other element, such as status or application-id data, ends evaluation for that
        ' element and its subtree.
        Case Else
          evaluatefunction = False
      End Select

      'Just for printing() set enabled
      If Not menuitem Is Nothing And showonlyprintables = True Then
        ' In print mode the enabled state means printable. A printable item enables every ancestor
        ' up the chain, found by descriptor id, so the path to it stays reachable.
        menuitem.SetEnabled(printableflag)

        If printableflag And Not menuitem.Parent Is Nothing Then
          Dim ancestor As clsMenuItem
          ancestor = pmenus.Item(CType(menuitem.Parent, IPACTwareDescriptor).id)
          Do
            ancestor.SetEnabled(True)
            If ancestor.Parent Is Nothing Then Exit Do
            ancestor = pmenus.Item(CType(ancestor.Parent, IPACTwareDescriptor).id)
          Loop
        End If
      End If
    End If

    ' oParentMenuItem is the new item when one was created and otherwise the incoming parent,
    ' which is how skipped elements pass their children up.
    If evaluatefunction Then
      element = xml.GetFirstChildElement(element)
      Do Until element Is Nothing
        ' addrootfunctions is not passed on, so below a skipped root a nested Functions group
        ' without a parent also gets no item of its own.
        Call InterpretFunction(xml, pmenus, element, oParentMenuItem, False, showonlyprintables, channelname)
        element = xml.GetNextElement(element)
      Loop
    End If

  End Sub

  ''' <summary>
  ''' Builds a menu id from a function element. "#" marks standard functions and functions with
  ''' hasGUI "1", and "*" marks the other functions. A document gets "+" followed by program, MIME
  ''' type and path, each ending in "?". For example, a document without a program, with MIME
  ''' "application/pdf" and path "a.pdf", gives "+?application/pdf?a.pdf?".
  ''' </summary>
  Private Function GetFunctionId(ByRef oXml As PWUtil4.clsXml, ByVal oElement As System.Xml.XmlElement) As String
    Dim isuicontext As Boolean
    Dim functionid As String
    Dim viewcontext As String
    Dim mimetype As String = ""

    Const CMENUITEM_STDAPP As String = "#"
    Const CMENUITEM_DASHBOARD As String = "+"
    Const CMENUITEM_FDTAPP As String = "*"

    GetFunctionId = ""

    functionid = oXml.GetInformation("functionId", oElement)

    If oElement.Name = "StandardFunction" Then
      isuicontext = True
      functionid = CMENUITEM_STDAPP & functionid

    ElseIf oElement.Name = "Document" Then
      isuicontext = False
      functionid = CMENUITEM_DASHBOARD
      Dim resource As String
      resource = oXml.GetInformationByElement(oElement, "path")

      viewcontext = oXml.GetInformation("OpenWith/programName", oElement)
      ' The MIME type is read only when no program is named, so one of the first two fields is
      ' always empty.
      If viewcontext = "" Then mimetype = oXml.GetInformation("MimeType/mime-type", oElement)

      functionid = functionid & viewcontext & "?" & mimetype & "?" & resource & "?"
    Else
      isuicontext = (oXml.GetInformationByElement(oElement, "hasGUI", "0") = "1")
      If isuicontext Then
        functionid = CMENUITEM_STDAPP & functionid
      Else
        functionid = CMENUITEM_FDTAPP & functionid
      End If
    End If

    GetFunctionId = functionid

  End Function

  ''' <summary>
  ''' Maps a standard application id to its form type; any unknown id falls back to the parameter
  ''' form.
  ''' </summary>
  Private Function GetUserInterfaceType(ByVal sType As String) As PACTwareEnumUserinterfaceType

    Select Case sType
      Case "fdtOfflineParameterize"
        Return PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
      Case "fdtOnlineParameterize"
        Return PACTwareEnumUserinterfaceType.PW_FRM_ONLINE
      Case "fdtConfiguration"
        Return PACTwareEnumUserinterfaceType.PW_FRM_CONFIGURATION
      Case "fdtObserve"
        Return PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT
      Case "fdtForce"
        Return PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE
      Case "fdtDiagnosis"
        Return PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS
      Case "fdtOfflineCompare"
        Return PACTwareEnumUserinterfaceType.PW_FRM_OFFLINE_COMPARE
      Case "fdtOnlineCompare"
        Return PACTwareEnumUserinterfaceType.PW_FRM_ONLINE_COMPARE
      Case "fdtAdjustSetValue"
        Return PACTwareEnumUserinterfaceType.PW_FRM_SETVALUE
      Case "fdtManagement"
        Return PACTwareEnumUserinterfaceType.PW_FRM_MANAGEMENT
      Case "fdtAssetManagement"
        Return PACTwareEnumUserinterfaceType.PW_FRM_ASSET_MANAGEMENT
      Case "fdtAuditTrail"
        Return PACTwareEnumUserinterfaceType.PW_FRM_AUDIT_TRAIL
      Case Else
        Return PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
    End Select
  End Function

  ''' <summary>
  ''' The function list is fetched only in loaded states and for the current operation phase; any
  ''' other state empties the cache, which empties the menus. Without a DTM the cache is left
  ''' unchanged.
  ''' </summary>
  Friend Sub SetDtmFunctions()
    If m_FdtDtm Is Nothing Then Return

    Select Case m_OperationState
      Case _
      PACTwareEnumProjectNodeState.STATE_ONLINE, _
      PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
      PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
      PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET, _
      PACTwareEnumProjectNodeState.STATE_ONLINE, _
      PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET

        m_FdtFunctionsXml = GetFunctions(m_oProjectNode, m_FdtDtm, GetOperationPhaseXml())

      Case Else
        m_FdtFunctionsXml = ""
    End Select

  End Sub

  ''' <summary>
  ''' Runs from the constructor before m_oProjectNode is set, so setting the initial state raises no
  ''' node callback.
  ''' </summary>
  Private Sub InitiateMembers()

    m_CommunicationState = CCOM_NOTHING
    Call SetOperationState(PACTwareEnumProjectNodeState.STATE_NOTLOADED)

    m_DeviceTypeXml = ""
    m_ApplicationCol = New PWUtil4.clsCollection
    m_FdtDtmFactory = New PACTwareHelper.clsDtmFactoryClass

    m_Channel = ""

  End Sub

  Friend ReadOnly Property FdtDtmFactory() As PACTwareHelper.clsDtmFactory
    Get
      Return Me.m_FdtDtmFactory
    End Get
  End Property

  Friend ReadOnly Property Connected() As Boolean
    Get
      Return m_Connected
    End Get
  End Property

  ''' <summary>
  ''' Setting the value refreshes the node's online display; going offline also runs garbage
  ''' collection, because an online DTM blocks unloading.
  ''' </summary>
  Friend Property Online() As Boolean
    Set(ByVal value As Boolean)
      Dim oProjectNode As clsProjectNode

      oProjectNode = m_oProjectNode
      m_Online = value

      If oProjectNode IsNot Nothing Then
        oProjectNode.UpdateOnlineState()
        If Not m_Online Then PWDOInt.DoGarbageCollection()
      End If
    End Set
    Get
      Return m_Online
    End Get
  End Property

  Friend ReadOnly Property SubTopologySupportedFlag() As Boolean
    Get
      Return m_SubTopologySupportedFlag
    End Get
  End Property

  Friend ReadOnly Property FdtFunctionsXml() As String
    Get
      Return m_FdtFunctionsXml
    End Get
  End Property

  Friend ReadOnly Property SystemTag() As String
    Get
      Return m_SystemTag
    End Get
  End Property

  Friend ReadOnly Property Caption() As String
    Get
      Return m_Caption
    End Get
  End Property

  Friend ReadOnly Property Tagname() As String
    Get
      Return m_Tagname
    End Get
  End Property

  ''' <summary>
  ''' With refresh, the parameters are re-read without callbacks, so the returned address is current
  ''' while the node receives no notifications.
  ''' </summary>
  Friend ReadOnly Property Address(Optional ByVal refresh As Boolean = False) As String
    Get
      If refresh = True Then
        Call TriggerParameterVariables(False)
      End If
      Return m_Address
    End Get
  End Property

  Friend ReadOnly Property ApplicationCol() As PWUtil4.clsCollection
    Get
      Return m_ApplicationCol
    End Get
  End Property

  Friend ReadOnly Property FdtDtm() As fdt.IDtm
    Get
      Return m_FdtDtm
    End Get
  End Property

  Friend ReadOnly Property ClassName() As String
    Get
      Return m_sClassName
    End Get
  End Property


#Region "Languages"
  Friend Sub SetLanguage()
    modFdtCall.SetLanguage(m_oProjectNode, m_FdtDtm, MainLanguage.SelectedLCID)
  End Sub
#End Region
#Region "Printing"
  ''' <summary>
  ''' Requests printable documentation for one function. typinfo is either an FDT document, whose
  ''' first child supplies func:functionId, or a bare function element that carries functionId
  ''' itself. The function-call template is loaded once into a Static local, filled with the id and
  ''' passed to IDtmDocumentation.GetDocumentation, so the DTM must support that interface, as
  ''' GetPrintMenu checks.
  ''' </summary>
  Friend Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Static s_FunctionCallTemplate As String

    Dim docstr As String = ""
    Dim dtmdocumentation As fdt.IDtmDocumentation
    Dim oElement As System.Xml.XmlElement
    Dim functionid As String
    Dim xml As PWUtil4.clsXml
    Dim xmlstreameditable As String

    xml = New PWUtil4.clsXml
    xml.XmlStream = typinfo

    oElement = xml.DocumentElement
    If oElement.Name = "FDT" Then
      oElement = xml.GetFirstChildElement(oElement)
      functionid = xml.GetInformation("func:functionId", oElement).Trim
    Else
      functionid = xml.GetInformation("functionId").Trim
    End If

    If s_FunctionCallTemplate = "" Then
      s_FunctionCallTemplate = LoadXmlFile("PWFunctionCall.xml", False, True)
    End If

    xmlstreameditable = s_FunctionCallTemplate

    xmlstreameditable = PWUtil4.clsStringUtil.ResolveString(xmlstreameditable, CFDT_FUNCID_PLACEHOLDER, functionid)

    dtmdocumentation = CType(m_FdtDtm, fdt.IDtmDocumentation)
    docstr = dtmdocumentation.GetDocumentation(xmlstreameditable)

    Return docstr

  End Function

#End Region

#Region "DiagnosisFdt"
  ''' <summary>
  ''' Item list and read requests share one id slot, so a new request replaces the id of an older
  ''' one. The id is normalised and registered before the DTM call and unregistered again if the DTM
  ''' refuses.
  ''' </summary>
  Friend Function DiagnosisFdt_ItemListRequest(ByVal invokeId As String) As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String = ""

    ok = False

    oProjectNode = m_oProjectNode
    If oProjectNode IsNot Nothing Then

      If TypeOf Me.FdtDtm Is fdt.IDtmSingleDeviceDataAccess Then

        m_DiagnosisRequestId = RemoveBraces(invokeId).ToUpper
        FDTContainer.AddDiagnosisRequest(m_SystemTag, m_DiagnosisRequestId)
        ok = ItemListRequest(oProjectNode, m_FdtDtm, m_DiagnosisRequestId, errorstr)
        If ok = False Then
          Call FDTContainer.RemoveDiagnosisRequest(m_DiagnosisRequestId)
          m_DiagnosisRequestId = ""
        End If
      Else
        Call PWBOError.Add(oProjectNode, "DTM does not support IDtmSingleDeviceDataAccess! ItemListRequest not possible.")
      End If
    End If

    Return ok
  End Function

  ''' <summary>
  ''' The id is compared exactly, so it must arrive in the normalised form stored at request time;
  ''' any other id leaves the pending request in place.
  ''' </summary>
  Friend Function DiagnosisFdt_OnItemListResponse(ByVal invokeId As String) As Boolean

    If invokeId = m_DiagnosisRequestId Then
      Call FDTContainer.RemoveDiagnosisRequest(invokeId)
      m_DiagnosisRequestId = ""
    End If
  End Function

  ''' <summary>
  ''' Starts a diagnosis read for the given item selection, with the same id handling as
  ''' DiagnosisFdt_ItemListRequest.
  ''' </summary>
  Friend Function DiagnosisFdt_ReadRequest(ByVal itemSelectionList As String, ByVal invokeId As String) As Boolean
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String = ""

    ok = False

    oProjectNode = m_oProjectNode
    If oProjectNode IsNot Nothing Then

      If TypeOf Me.FdtDtm Is fdt.IDtmSingleDeviceDataAccess Then

        m_DiagnosisRequestId = RemoveBraces(invokeId).ToUpper
        FDTContainer.AddDiagnosisRequest(m_SystemTag, m_DiagnosisRequestId)
        ok = ReadRequest(oProjectNode, m_FdtDtm, m_DiagnosisRequestId, itemSelectionList, errorstr)
        If ok = False Then
          Call FDTContainer.RemoveDiagnosisRequest(m_DiagnosisRequestId)
          m_DiagnosisRequestId = ""
        End If
      Else
        Call PWBOError.Add(oProjectNode, "DTM does not support IDtmSingleDeviceDataAccess! ReadRequest not possible.")
      End If
    End If

    Return ok
  End Function

  Friend Sub DiagnosisFdt_OnReadResponse(ByVal invokeId As String)

    If invokeId = m_DiagnosisRequestId Then
      Call FDTContainer.RemoveDiagnosisRequest(invokeId)
      m_DiagnosisRequestId = ""
    End If
  End Sub

  ''' <summary>
  ''' The pending registration is cleared before the DTM is asked, so it is gone even when the DTM
  ''' refuses the cancel or lacks the interface.
  ''' </summary>
  Friend Function DiagnosisFdt_CancelRequest(ByVal invokeId As String) As Boolean
    Dim requestId As String
    Dim ok As Boolean
    Dim oProjectNode As clsProjectNode
    Dim errorstr As String = ""

    requestId = RemoveBraces(invokeId).ToUpper

    FDTContainer.RemoveDiagnosisRequest(requestId)
    m_DiagnosisRequestId = ""

    ok = False

    oProjectNode = m_oProjectNode
    If oProjectNode IsNot Nothing Then

      If TypeOf Me.FdtDtm Is fdt.IDtmSingleDeviceDataAccess Then

        ok = CancelDiagnosisRequest(oProjectNode, m_FdtDtm, requestId, errorstr)

      Else
      Call PWBOError.Add(oProjectNode, "DTM does not support IDtmSingleDeviceDataAccess! CancelRequest not possible.")
      End If
    End If

    Return ok
  End Function

#End Region

#Region "Constructor/Destructor"

  ''' <summary>
  ''' InitiateMembers runs first so the collection and factory exist before anything else is set.
  ''' The node, system tag and catalogue data are then copied; the DTM object itself is not assigned
  ''' here.
  ''' </summary>
  Public Sub New(ByRef catnode As clsCatalogueNode, ByVal node As clsProjectNode, ByVal systemtag As String)
    Call MyBase.New()

    Call InitiateMembers()

    m_oProjectNode = node
    m_SystemTag = systemtag

    m_DeviceTypeXml = catnode.DeviceTypeXml
    m_IconPath = catnode.IconPath
    m_sClassName = catnode.Classname
    m_DeviceName = CType(catnode, IPACTwareCatalogueNode).Name
  End Sub

  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    Dim ok As Boolean

    ok = False

    If disposing Then
      Try
        ' The factory is released first, whatever state the DTM is in.
        If Not m_FdtDtmFactory Is Nothing Then Call ReleaseComDtm(m_FdtDtmFactory)

        If Not m_FdtDtm Is Nothing Then

          ' A DTM in a loaded state is handed to FDTContainer's load-error list and asked to
          ' prepare its release, rather than being released directly; a DTM in any other state is
          ' released at once.
          Select Case m_OperationState
            Case _
            PACTwareEnumProjectNodeState.STATE_UP, _
            PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
            PACTwareEnumProjectNodeState.STATE_CONFIGURED, _
            PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET, _
            PACTwareEnumProjectNodeState.STATE_ONLINE, _
            PACTwareEnumProjectNodeState.STATE_ONLINE, _
            PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET

              Call FDTContainer.AddLoadErrorDtm(m_SystemTag, m_FdtDtm)
              Call modFdtCall.PrepareToRelease(m_oProjectNode, m_FdtDtm)
            Case Else
              Call ReleaseComDtm(m_FdtDtm)
          End Select
          m_FdtDtm = Nothing
        End If

        If m_ComStream Is Nothing = False Then
          CType(m_ComStream, PWUtil4.clsBase).Dispose()
          m_ComStream = Nothing
        End If

        If Not m_MemoryStream Is Nothing Then
          m_MemoryStream.Dispose()
          m_MemoryStream = Nothing
        End If

        ok = True

      Catch ex As Exception
        Call ShowExeption(ex)
      End Try
    Else
      ok = True
    End If

    ' References are dropped only when the disposing work finished without an exception or nothing
    ' had to be disposed.
    If ok Then

      Try
        If Not PWBOLog Is Nothing Then Call ShowData(, "clsFdtDtm.Dispose " & m_SystemTag)
      Catch

      End Try

      m_FdtDtmFactory = Nothing
      m_FdtDtm = Nothing
      m_ComStream = Nothing
      m_MemoryStream = Nothing
      m_oProjectNode = Nothing
      m_ApplicationCol = Nothing

    End If

    Return False
  End Function
#End Region

End Class
