' Shows the bus topology that a device's DTM reports in a channel scan, as a tree of XML elements
' with each element's attributes in a list. Initialise stores the container references. OnLoad
' registers the window with the DTM wrapper and starts a scan on the selected channel under a
' fresh invoke id. OnScanResponse matches that id, stores the XML and marshals RefreshForm onto
' the UI thread, which rebuilds the tree. Refresh, cancel and channel changes restart or end the
' pending request, and Unload takes back the registration and observer.
Imports PWID
Imports PWID.PWConst
Imports Jigfdt.Fdt100
Imports System.Windows.Forms
Imports System.Xml
Imports PWUtil4
Imports PWUtil4.CommonConst

Public Class ctrlScanList
    Inherits ctrlPWBase
    Implements IPACTwareWindowEvents
    Implements IDtmEvents

#Region "Interface IPACTware"

    ''' <summary>
    ''' Set in IPACTwareControl_Initialise from the same event sink as m_PWEvent, so SetLanguage and
    ''' the DTM registration calls depend on Initialise having run.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents

#End Region

    'Current Project Node
    Private m_Source As IPACTwareProjectNode
    ''' <summary>
    ''' True while StartScan fills cmbChannel, so the SelectedIndexChanged raised by setting index 0
    ''' does not start a second, nested scan.
    ''' </summary>
    Private m_ChangeBlocked As Boolean


    ''' <summary>
    ''' Loaded once on the first StartScan and kept for the control's lifetime; cmbChannel holds one
    ''' entry per item in the same order.
    ''' </summary>
    Private m_ChannelCol As IFdtChannelCollection
    ''' <summary>
    ''' Id of the pending scan request; an empty string means no scan is pending, and OnScanResponse
    ''' ignores any response whose id differs.
    ''' </summary>
    Private m_InvokeId As String
    ''' <summary>
    ''' Raw XML of the last accepted scan response, written on the callback thread before
    ''' BeginInvoke and read by RefreshForm on the UI thread.
    ''' </summary>
    Private m_ScanData As String
    Private m_Xml As clsXml

    ''' <summary>
    ''' Localised prefix for the combo entries; SetLanguage runs in Initialise, so it is set before
    ''' OnLoad's StartScan fills the combo.
    ''' </summary>
    Private m_ChannelStr As String

    Public Delegate Sub ScanResponseDelegate()
    Private m_ScanResponseDelegate As ScanResponseDelegate
    ''' <summary>
    ''' Target of m_ScanResponseDelegate, so it always runs on the control's UI thread.
    ''' </summary>
    Private Sub ScanResponse()
        RefreshForm()
    End Sub

    Private m_Language As clsControlLanguageHelper
    Private Sub SetLanguage()
        Dim CtrlName As String
        CtrlName = TypeName(Me)
        m_ChannelStr = m_Language.GetString("Channel", "Kanal")
        m_Language.Update()
        ' m_PWWindow must already be assigned, which is why Initialise sets it before calling
        ' this.
        m_PWWindow.Caption = MainLanguage.GetString(CtrlName, CtrlName, "Busteilnehmerliste")
    End Sub
    Private Sub StopScan()
        ' Clearing the id makes any late response to the stopped request fail the id check in
        ' OnScanResponse; it does not detach the observer, so callers do that themselves.
        m_InvokeId = ""
        Me.picHelp.Visible = False
        Me.btRefresh.Enabled = True
        Me.cmbChannel.Enabled = True
    End Sub
    Private Sub RefreshForm()
        Try
            TraceIn(Nothing, Nothing)

            ' Both views are emptied first, so an empty response leaves the control showing
            ' nothing rather than the previous scan.
            Me.treeScan.Nodes.Clear()
            Me.lsvScan.Items.Clear()

            If m_ScanData = "" Then Exit Sub

            Dim peElement As Xml.XmlElement
            With m_Xml
                .XmlStream = m_ScanData
                ' Only the children of the TopologyScan element are shown, each at the top level
                ' of the tree, since ShowElement is given no parent node.
                peElement = .GetFirstElement("x:TopologyScan", Nothing)
                If Not peElement Is Nothing Then
                    ShowElement(Nothing, peElement)
                End If
            End With

            'wählt das erste Element
            If Me.treeScan.Nodes.Count > 0 Then
                ' Selecting the first node raises AfterSelect, which fills the attribute list for
                ' it.
                Me.treeScan.SelectedNode = Me.treeScan.Nodes(0)
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk: each child element gets a node under rnode and is then walked with that
    ''' node as parent, so the tree mirrors the XML nesting; Nothing as rnode puts nodes at the
    ''' root.
    ''' </summary>
    Private Sub ShowElement(ByVal rnode As TreeNode, ByVal relement As XmlElement)
        Dim pchild As XmlElement
        pchild = m_Xml.GetFirstChildElement(relement)
        While Not pchild Is Nothing
            ' Elements named Schema are skipped together with their whole subtree.
            If pchild.LocalName <> "Schema" Then
                Dim pTN As TreeNode
                pTN = DisplayElement(rnode, pchild)
                ShowElement(pTN, pchild)
            End If
            pchild = m_Xml.GetNextElement(pchild)
        End While
    End Sub

    ''' <summary>
    ''' Builds one tree node whose text is the upper-cased element name and whose Tag is a
    ''' Collection of "NAME#FS#value" strings for treeScan_AfterSelect to split.
    ''' </summary>
    Private Function DisplayElement(ByRef rnode As TreeNode, ByRef relement As XmlElement) As TreeNode
        Dim pAttr As XmlAttribute
        Dim col As Collection
        Dim key As String
        Dim pTN As TreeNode
        key = UCase(relement.Name)
        Dim index As Integer
        Dim value As String
        ' Splits the name at the colon; if nothing is left in key after the split, the part
        ' returned is used instead, so a name without a prefix still gets a label.
        value = clsStringUtil.NextString(key, ":", "", False)
        If key = "" Then key = value

        If rnode Is Nothing Then
            pTN = Me.treeScan.Nodes.Add(key)
        Else
            pTN = rnode.Nodes.Add(key)
        End If

        col = New Collection

        For index = 0 To relement.Attributes.Count - 1
            pAttr = relement.Attributes.Item(index)
            ' Attributes whose value equals the element's namespace URI, such as the namespace
            ' declaration itself, are left out of the list.
            If pAttr.Value <> relement.NamespaceURI Then
                key = UCase(pAttr.Name)
                value = clsStringUtil.NextString(key, ":", "", False)
                If key = "" Then key = value
                ' "#FS#" separates name from value; treeScan_AfterSelect splits on the same
                ' marker, so both places must change together.
                col.Add(key + "#FS#" + pAttr.Value, , , )
            End If
        Next index
        pTN.Tag = col
        Return pTN
    End Function


    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Initialisierungen nach dem InitializeComponent()-Aufruf hinzufügen.

        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
        ' Created once here, so OnScanResponse can post it with BeginInvoke without allocating per
        ' response.
        m_ScanResponseDelegate = New ScanResponseDelegate(AddressOf ScanResponse)
    End Sub

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Dim dtmWrapper As clsFdtDtm

        Try
            TraceIn(Nothing, Nothing)
            ' A pending scan still has this control as observer, so it is detached before the
            ' references are dropped.
            If m_InvokeId <> "" Then
                StopScan()
                m_Source.RemoveObjectCallbackObserver(Me)
            End If
            dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper
            If Not dtmWrapper Is Nothing Then
                ' Removes the registration added in OnLoad under the same window descriptor id.
                dtmWrapper.RemoveApplication(CType(m_PWWindow, IPACTwareDescriptor).id)
            End If

            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            m_Xml = Nothing
            IPACTwareControl_Unload = True
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
            ' Unload reports success even after an error so the container can still close the
            ' window.
            IPACTwareControl_Unload = True
        End Try
    End Function

    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            IPACTwareControl_Language = MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn(Nothing, Nothing)
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing, Nothing, Nothing)
            Catch ex As Exception
                ShowExeption(ex, "")
            End Try
        End Set
    End Property

    Public Sub IPACTwareWindowEvents_OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        Try
            TraceIn(Nothing, Nothing)
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        Try
            TraceIn(Nothing, Nothing)
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        Try
            TraceIn(Nothing, Nothing)
            UnloadValid = True
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Function
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim dtmWrapper As clsFdtDtm
        Try
            TraceIn(Nothing, Nothing)
            dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper
            If Not dtmWrapper Is Nothing Then
                ' Registers this window with the DTM wrapper before the scan, and
                ' IPACTwareControl_Unload removes it under the same id.
                dtmWrapper.AddApplication(CType(m_PWWindow, IPACTwareDescriptor).id, True, Nothing)
            End If
            StartScan()

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        ' Called outside the Try so the base Load handling runs even if the registration or scan
        ' start throws.
        MyBase.OnLoad(e)
    End Sub

    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements IDtmEvents.OnApplicationClosed

    End Sub

    Public Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements IDtmEvents.OnChannelFunctionChanged

    End Sub

    Public Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnDownloadFinished

    End Sub

    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements IDtmEvents.OnErrorMessage

    End Sub

    Public Sub OnFunctionChanged(ByVal systemTag As String) Implements IDtmEvents.OnFunctionChanged

    End Sub

    Public Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnInvokedFunctionFinished

    End Sub

    Public Sub OnNavigation(ByVal systemTag As String) Implements IDtmEvents.OnNavigation

    End Sub

    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements IDtmEvents.OnOnlineStateChanged

    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements IDtmEvents.OnParameterChanged

    End Sub

    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToRelease

    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToReleaseCommunication

    End Sub

    Public Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements IDtmEvents.OnPrint

    End Sub

    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements IDtmEvents.OnProgress

    End Sub

    ''' <summary>
    ''' Can arrive on a thread other than the UI thread; the id check drops responses to scans that
    ''' were cancelled or replaced by a newer request.
    ''' </summary>
    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements IDtmEvents.OnScanResponse
        Try
            TraceIn(Nothing, Nothing)
            If m_InvokeId = invokeId Then
                StopScan()
                m_Source.RemoveObjectCallbackObserver(Me)
                m_ScanData = response
                ' BeginInvoke posts RefreshForm to the UI thread without blocking the caller while
                ' the tree is rebuilt.
                Me.BeginInvoke(m_ScanResponseDelegate)
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Public Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnUploadFinished

    End Sub

#Region "Form Event Handler"
    Private Sub btRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRefresh.Click
        Try
            TraceIn(Nothing, Nothing)
            StartScan()
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Try
            TraceIn(Nothing, Nothing)
            ' Detach the observer only while a scan is pending, checked before StopScan clears the
            ' id.
            If m_InvokeId <> "" Then
                m_Source.RemoveObjectCallbackObserver(Me)
            End If
            StopScan()
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Private Sub treeScan_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeScan.AfterSelect
        Dim col As Collection
        Dim lItem As ListViewItem
        Dim index As Integer
        Dim data As String

        Me.lsvScan.Items.Clear()
        If Me.treeScan.SelectedNode Is Nothing Then Exit Sub
        col = CType(Me.treeScan.SelectedNode.Tag, Collection)
        ' VB Collection is 1-based, so the loop runs 1 to Count; every node made by DisplayElement
        ' has such a Collection in its Tag.
        For index = 1 To col.Count
            data = CStr(col.Item(index))
            ' The part before "#FS#" becomes the item text (the attribute name) and what is left
            ' in data, the value, becomes the subitem.
            lItem = Me.lsvScan.Items.Add(clsStringUtil.NextString(data, "#FS#", "", False))
            lItem.SubItems.Add(data)
        Next
    End Sub

#End Region


    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        MyBase.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo)
        m_PWEvent = eventsink
        m_PWWindow = CType(eventsink, IPACTwareWindow)
        m_Source = CType(srcobj, IPACTwareProjectNode)
        m_Xml = New clsXml
        SetLanguage()
        Return True
    End Function

    ''' <summary>
    ''' Lists the DTM's channels in cmbChannel (first call) and asks the selected one for a scan
    ''' under a new invoke id (upper case, as the container passes it back); OnScanResponse gets
    ''' the answer.
    ''' </summary>
    Private Sub StartScan()
        Dim dtmWrapper As clsFdtDtm = CType(m_Source, clsProjectNode).DTMWrapper
        Dim i As Integer

        ' Without a DTM wrapper there is nothing to scan, and the controls stay as they are.
        If dtmWrapper Is Nothing Then Exit Sub
        If m_ChannelCol Is Nothing Then
            m_ChannelCol = modFdtCall.GetChannels(m_Source, dtmWrapper.FdtDtm)
            ' If the channels cannot be read, m_ChannelCol stays Nothing and the next call tries
            ' again.
            If m_ChannelCol Is Nothing Then Exit Sub
            m_ChangeBlocked = True
            For i = 1 To m_ChannelCol.Count
                cmbChannel.Items.Add(m_ChannelStr & " " & GetChannelName(modFdtCall.GetChannelPath(m_Source, modFdtCall.Item(m_Source, m_ChannelCol, i))))
            Next
            If cmbChannel.Items.Count > 0 Then cmbChannel.SelectedIndex = 0
            m_ChangeBlocked = False
        End If
        ' No selection means either no channels were found or the combo is empty, so no request is
        ' sent.
        If cmbChannel.SelectedIndex < 0 Then Exit Sub

        ' A request still pending is replaced: the observer is detached, then added again for the
        ' new id.
        If m_InvokeId <> "" Then m_Source.RemoveObjectCallbackObserver(Me)
        m_InvokeId = UCase(clsGuid.GetGuid())
        m_Source.AddObjectCallbackObserver(Me)
        Me.picHelp.Visible = True
        Me.btRefresh.Enabled = False
        Me.cmbChannel.Enabled = False
        ' Combo indices are 0-based and the channel collection is 1-based, so the second entry
        ' (index 1) asks for channel item 2; if the request is refused, the UI is restored and the
        ' observer detached at once.
        If Not modFdtCall.ScanRequest(m_Source, modFdtCall.Item(m_Source, m_ChannelCol, cmbChannel.SelectedIndex + 1), m_InvokeId) Then
            StopScan()
            m_Source.RemoveObjectCallbackObserver(Me)
        End If
    End Sub

    Private Sub cmbChannel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbChannel.SelectedIndexChanged
        Try
            TraceIn(Nothing, Nothing)
            ' Changes made by the user start a new scan on the chosen channel, while the
            ' programmatic selection made while StartScan fills the combo is ignored.
            If Not m_ChangeBlocked Then
                StartScan()
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

End Class
