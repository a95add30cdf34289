Imports System.Reflection

''' <summary>
''' The main window and UI kernel: project tree, plant tree, device catalogue, menus; shows the parts' windows,
''' message boxes and progress windows; holds the add-ins and the program parameters.
''' </summary>
Public Class frmMain : Inherits Form
    Implements IPACTwareUIKernel, IPACTwareUIKernel3, IPACTwareUIKernelAction, IPACTwareWindowCollection, IPACTwareGUIThreadInvoker,
        IPACTwareProgramParameter, IPACTwareAddinCollection, IPACTwareAsyncActionEvents, IPACTwareDescriptor, IPACTwareProjectEvents, IPACTwareActionEvents, IPACTwarePlantEvents3, IPACTwareProjectNodeEvents

    Friend k As IPACTwareKernel, Act As IPACTwareAction
    Friend Property Kernel() As IPACTwareKernel
        Get
            Return k
        End Get
        Set(ByVal value As IPACTwareKernel)
            k = value
        End Set
    End Property
    Private m_Lang As Integer = &H407, m_Run As clsAsyncActionRun, m_Dirty, m_Exit As Boolean
    Private ReadOnly m_Ui As New List(Of IPACTwareUIKernelEvents), m_Ui3 As New List(Of IPACTwareUIKernelEvents3)
    Private ReadOnly m_Par As New List(Of IPACTwareProgramParameterEvents), m_ColS As New List(Of IPACTwareWindowCollectionEvents)
    Private ReadOnly m_Wnds As New List(Of frmWindow), m_Addins As New Dictionary(Of String, IPACTwareAddinKernel)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The program parameters (XML) the parts read; the frame starts from the registry's (modMain.ReadProgramParameter).</summary>
    Private m_Xml As String = ReadProgramParameter()
    Private ReadOnly tv As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly pv As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False, .Name = "Plant", .AllowDrop = True}
    Private ReadOnly lv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
    Private ReadOnly mb As New MenuStrip, stUser As New ToolStripStatusLabel, mView, mProj, mLang As ToolStripMenuItem
    ''' <summary>The frame's own texts: section frmMain of the language files PWPOLNG.*, German built in.</summary>
    Private ReadOnly m_FrameLanguage As New clsLanguage(New clsPACTware(), "PWPOLNG", "", "GER", "Deutsch", &H407)
    ''' <summary>Each sets one text of the frame in the selected language (see KeepText); all run again at a language switch.</summary>
    Private ReadOnly m_TextSetters As New List(Of Action)

    Public Sub New()
        IsMdiContainer = True : Size = New Size(1270, 800) : StartPosition = FormStartPosition.CenterScreen
        Dim sp As New SplitContainer With {.Dock = DockStyle.Left, .Width = 440, .Orientation = Orientation.Horizontal}, st As New StatusStrip, sp2 As New SplitContainer With {.Dock = DockStyle.Fill}
        sp2.Panel1.Controls.Add(tv) : sp2.Panel2.Controls.Add(pv) : sp.Panel1.Controls.Add(sp2) : sp.Panel2.Controls.Add(lv) : st.Items.Add(stUser)
        AddColumn("ColumnDevice", "Gerät", 165)
        AddColumn("ColumnVendor", "Hersteller", 95)
        AddColumn("ColumnVersion", "Version", 65)
        AddColumn("ColumnProtocols", "Protokolle", 95)
        Controls.Add(sp) : Controls.Add(st) : Controls.Add(mb) : MainMenuStrip = mb : sp.SplitterDistance = sp.Height \ 2 : sp2.SplitterDistance = sp.Width \ 2
        Dim f = Top("File", "&Datei"), d = Top("Device", "&Gerät")
        Itm(f, "New", "&Neu", Sub() Act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Itm(f, "Open", "Ö&ffnen...", Sub() Act.OpenProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Itm(f, "Save", "&Speichern", Sub() Act.SaveProject(k.Project.Name))
        Itm(f, "SaveAs", "Speichern &unter...", Sub() Act.SaveProject(""))
        Itm(f, "OpenTemplate", "&Vorlage öffnen...", Sub() Act.OpenTemplate(PACTwareEnumSaveMode.ID_SAVE_ASK))
        Itm(f, "SaveTemplate", "V&orlage speichern...", Sub() Act.SaveTemplate())
        Itm(f, "ScanCatalogue", "Geräte&katalog aktualisieren", Sub() Act.ScanDeviceCatalogue())
        Itm(f, "Exit", "&Beenden", AddressOf Close)
        Itm(d, "Add", "&Hinzufügen", Sub() If k.SelectedCatalogueNode IsNot Nothing Then k.Project.AddProjectNode(SelId(), "", GetDescriptorId(k.SelectedCatalogueNode), NewDescriptorId()))
        Dim about As Action = Sub() If k.SelectedCatalogueNode IsNot Nothing Then ShowWindow(CType(k.SelectedCatalogueNode, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
        Itm(d, "AboutDTM", "Ü&ber DTM...", about)
        lv.ContextMenuStrip = New ContextMenuStrip()
        Dim aboutDtmItem As ToolStripItem = lv.ContextMenuStrip.Items.Add("", Nothing, Sub() about())
        KeepText("AboutDTM", "Ü&ber DTM...", Sub(text) aboutDtmItem.Text = text)
        Dv(d, "Remove", "&Entfernen", Sub(n) k.Project.RemoveProjectNode(GetDescriptorId(n), NewDescriptorId()))
        Dv(d, "Connect", "&Verbinden", Sub(n) k.Project.ConnectNode(GetDescriptorId(n), False))
        Dv(d, "Disconnect", "Verbindung &trennen", Sub(n) k.Project.DisconnectNode(GetDescriptorId(n)))
        Dv(d, "Upload", "Laden &aus Gerät", Sub(n) k.Project.UploadNode(GetDescriptorId(n), False))
        Dv(d, "Download", "Laden &in Gerät", Sub(n) k.Project.DownloadNode(GetDescriptorId(n), False))
        Dv(d, "Parameter", "&Parameter", Sub(n) ShowWindow(CType(n, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, "")) ' the device's editor (its default function)
        Dv(d, "Properties", "Eigen&schaften", Sub(n) ShowWindow(CType(n, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, ""))
        Dv(d, "Copy", "&Kopieren", Sub(n) CType(k.Clipboard, IPACTwareProjectInt).AddProjectNode(n))
        Itm(d, "Paste", "Ein&fügen", Sub() If k.SelectedClipboardNode IsNot Nothing Then k.Project.AddProjectNode(SelId(), GetDescriptorId(k.SelectedClipboardNode), "", NewDescriptorId()))
        Dv(d, "Tag", "Ta&g...", Sub(n)
                             Dim t = InputBox("Tag", "Device", n.Tagname)
                             If t <> "" AndAlso TypeOf n Is IPACTwareProjectNode3 Then CType(n, IPACTwareProjectNode3).SetTagname(t)
                         End Sub)
        Dv(d, "Exchange", "Gegen Katalog-Gerät a&ustauschen", Sub(n) If k.SelectedCatalogueNode IsNot Nothing Then CType(k.Project, IPACTwareProject4).ExchangeProjectNode(GetDescriptorId(n), GetDescriptorId(k.SelectedCatalogueNode), NewDescriptorId()))
        Dim pl = Top("Plant", "An&lage")
        Itm(pl, "AddPlantNode", "Knoten &hinzufügen...", Sub() AddPlant(Nothing))
        Itm(pl, "AddLinkedPlantNode", "Knoten mit dem Gerät &verknüpft hinzufügen...", Sub() If k.SelectedProjectNode IsNot Nothing Then AddPlant(k.SelectedProjectNode))
        Pn(pl, "Rename", "&Umbenennen...", Sub(n)
                                 Dim c = InputBox("Caption", "Plant", n.Caption)
                                 If c <> "" Then n.Caption = c : Upd()
                             End Sub)
        Pn(pl, "MoveUp", "Nach &oben", Sub(n) If n.Previous IsNot Nothing Then Plant.MovePlantNode(n.Parent, n.Previous.Previous, n, ""))
        Pn(pl, "RemovePlantNode", "&Entfernen", Sub(n) Plant.RemovePlantNode(n, ""))
        mView = Top("View", "&Ansicht")
        mProj = Top("Project", "&Projekt")
        mLang = Top("Language", "&Sprache")
        AddHandler mView.DropDownOpening, Sub() AddinMenu(mView.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing)
        AddHandler mProj.DropDownOpening, Sub() AddinMenu(mProj.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_PROJECT, k.SelectedProjectNode)
        AddHandler tv.AfterSelect, Sub(s, e) k.SelectedProjectNode = TryCast(e.Node.Tag, IPACTwareProjectNode)
        AddHandler tv.NodeMouseClick, Sub(s, e) If e.Button = MouseButtons.Right AndAlso e.Node.Tag IsNot Nothing Then tv.SelectedNode = e.Node : ShowDeviceMenu(CType(e.Node.Tag, IPACTwareProjectNode))
        tv.AllowDrop = True : AddHandler tv.ItemDrag, Sub(s, e) tv.DoDragDrop(e.Item, DragDropEffects.Move)
        AddHandler tv.DragOver, Sub(s, e) e.Effect = DragDropEffects.Move
        AddHandler tv.DragDrop, Sub(s, e) ' a device dropped on a node is moved below it; on the project root: top level
                                    Dim n = TryCast(TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)?.Tag, IPACTwareProjectNode), t = tv.GetNodeAt(tv.PointToClient(New Point(e.X, e.Y)))
                                    If n IsNot Nothing AndAlso t IsNot Nothing AndAlso t.Tag IsNot n Then k.Project.MoveProjectNode(GetDescriptorId(n), If(t.Tag Is Nothing, "", GetDescriptorId(t.Tag)))
                                End Sub
        AddHandler pv.AfterSelect, Sub(s, e) CType(k, IPACTwareKernel3).SelectedPlantNode = TryCast(e.Node.Tag, IPACTwarePlantNode3)
        AddHandler pv.ItemDrag, Sub(s, e) pv.DoDragDrop(e.Item, DragDropEffects.Move)
        AddHandler pv.DragOver, Sub(s, e) e.Effect = DragDropEffects.Move
        AddHandler pv.DragDrop, Sub(s, e) ' dropped on a node: its last child; on "Plant": top level
                                    Dim n = TryCast(TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)?.Tag, IPACTwarePlantNode3), t = pv.GetNodeAt(pv.PointToClient(New Point(e.X, e.Y)))
                                    If n IsNot Nothing AndAlso t IsNot Nothing Then Plant.MovePlantNode(TryCast(t.Tag, IPACTwarePlantNode3), LastChild(t), n, "")
                                End Sub
        AddHandler lv.SelectedIndexChanged, Sub() If lv.SelectedItems.Count > 0 Then k.SelectedCatalogueNode = CType(lv.SelectedItems(0).Tag, IPACTwareCatalogueNode)
    End Sub

    ''' <summary>After the kernel's Initialise: event sinks, add-ins, languages, views; /PROJECT=file opens a project.</summary>
    Friend Sub Start()
        Act = CType(k, IPACTwareAction)
        k.Project.AddEventSink(Me) : Act.AddEventSink(Me) : Plant.AddEventSink(Me)
        StartSafeCopyTimer()
        stUser.Text = k.UserName & " (" & Mid(k.UserRole.ToString(), 9) & ")"
        Dim r = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG & "PWADDIN")
        For Each s In If(r Is Nothing, New String() {}, r.GetSubKeyNames())
            Try
                Dim a = TryCast(LoadObject("PWADDIN\" & s, GetType(IPACTwareAddinKernel)), IPACTwareAddinKernel)
                If a IsNot Nothing AndAlso a.Initialise(Me) Then m_Addins(If(TryCast(a, IPACTwareDescriptor)?.id, s)) = a
            Catch ex As Exception
                Console.Error.WriteLine(s & ": " & ex.ToString())
            End Try
        Next
        Dim hp = Top("Help", "&Hilfe") ' each add-in's About window
        For Each a In m_Addins.Values
            Dim addinName As String = TryCast(a, IPACTwareInfomation)?.Name
            Dim aboutItem As ToolStripMenuItem = Itm(hp, "", Sub() ShowModalWindow(CType(a, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, ""))
            KeepText("AboutAddin", "Über %s...", Sub(text) aboutItem.Text = clsStringUtil.FillString(text, addinName))
        Next
        Dim lng As New clsLanguage(New clsPACTware, "PWBOLNG", "", "GER", "Deutsch", &H407)
        For i = 0 To lng.LanguageCount - 1
            Dim lcid = lng.GetLanguageLcid(i)
            With Itm(mLang, lng.Name(i), Sub() SetLanguage(lcid))
                .Tag = lcid : .Checked = (lcid = m_Lang)
            End With
        Next
        AddinMenu(mView.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing) : AddinMenu(mProj.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_PROJECT, Nothing)
        RefreshTree() : RefreshCat()
        Raise(m_Ui, Sub(s) s.OnInitialisedFinished())
        Dim prj = Array.Find(Environment.GetCommandLineArgs(), Function(a) a.StartsWith("/PROJECT=", StringComparison.OrdinalIgnoreCase))
        If prj IsNot Nothing Then AddHandler Shown, Sub() Act.OpenProject(prj.Substring(9), PACTwareEnumSaveMode.ID_SAVE_NO)
    End Sub

    ''' <summary>Exit: unload the project (asks to save; cancel keeps the program), add-ins, windows, kernel.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not m_Exit Then
            e.Cancel = True
            If Act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK) Then
                m_SafeCopyTimer.Stop()
                RemoveSafeCopy()
                For Each a In m_Addins.Values.ToArray()
                    a.Unload()
                Next
                m_Addins.Clear()
                For Each w In m_Wnds.ToArray()
                    w.Unload()
                Next
                CType(k, IPACTwareKernelInt).Terminate()
                m_Exit = True
                BeginInvoke(New MethodInvoker(AddressOf Close))
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub SetLanguage(lcid As Integer)
        m_Lang = lcid : CType(k, IPACTwareKernelInt).Language = lcid
        For Each a In m_Addins.Values
            a.Language = lcid
        Next
        For Each w In m_Wnds
            w.Language = lcid
        Next
        For Each m As ToolStripMenuItem In mLang.DropDownItems
            m.Checked = (m.Tag IsNot Nothing AndAlso CInt(m.Tag) = lcid)
        Next
        m_FrameLanguage.SetLanguageLcid(lcid, False)
        For Each textSetter As Action In m_TextSetters
            textSetter()
        Next
    End Sub

#Region "Views and menus"
    ''' <summary>
    ''' The frame's text of key in the selected language (section frmMain of its language file); germanText, the built-in
    ''' text, when the file has none.
    ''' </summary>
    Friend Function FrameText(ByVal key As String, ByVal germanText As String) As String
        Return m_FrameLanguage.GetString("frmMain", key, germanText)
    End Function

    ''' <summary>Sets a text of the frame (through setText) to the text of key in the selected language, now and at each language switch.</summary>
    Private Sub KeepText(ByVal key As String, ByVal germanText As String, ByVal setText As Action(Of String))
        Dim textSetter As Action = Sub() setText(FrameText(key, germanText))
        m_TextSetters.Add(textSetter)
        textSetter()
    End Sub

    ''' <summary>A column of the catalogue view, its header text by key.</summary>
    Private Sub AddColumn(ByVal key As String, ByVal germanText As String, ByVal width As Integer)
        Dim column As ColumnHeader = lv.Columns.Add("", width)
        KeepText(key, germanText, Sub(text) column.Text = text)
    End Sub

    ''' <summary>A top menu, its text by key.</summary>
    Private Function Top(ByVal key As String, ByVal germanText As String) As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem()
        mb.Items.Add(menu)
        KeepText(key, germanText, Sub(text) menu.Text = text)
        Return menu
    End Function

    Private Function Itm(m As ToolStripMenuItem, t As String, a As Action) As ToolStripMenuItem
        Return CType(m.DropDownItems.Add(t, Nothing, Sub() a()), ToolStripMenuItem)
    End Function

    ''' <summary>A menu command, its text by key.</summary>
    Private Function Itm(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action) As ToolStripMenuItem
        Dim item As ToolStripMenuItem = Itm(menu, "", command)
        KeepText(key, germanText, Sub(text) item.Text = text)
        Return item
    End Function

    ''' <summary>A Device menu command on the selected project node, its text by key.</summary>
    Private Sub Dv(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action(Of IPACTwareProjectNode))
        Itm(menu, key, germanText, Sub() If k.SelectedProjectNode IsNot Nothing Then command(k.SelectedProjectNode))
    End Sub

    ''' <summary>A Plant menu command on the selected plant node, its text by key.</summary>
    Private Sub Pn(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action(Of IPACTwarePlantNode3))
        Itm(menu, key, germanText, Sub() If CType(k, IPACTwareKernel3).SelectedPlantNode IsNot Nothing Then command(CType(k, IPACTwareKernel3).SelectedPlantNode))
    End Sub

    Private ReadOnly Property Plant As IPACTwarePlant3
        Get
            Return CType(k, IPACTwareKernel3).Plant
        End Get
    End Property

    ''' <summary>Adds a plant node, asking its caption, as last child of the selected plant node (or at top level).</summary>
    Private Sub AddPlant(link As IPACTwareProjectNode)
        Dim c = InputBox("Caption", "Plant", If(link Is Nothing, "", link.Caption)), t = If(pv.SelectedNode, pv.Nodes(0))
        If c <> "" Then Plant.AddPlantNode(TryCast(t.Tag, IPACTwarePlantNode3), LastChild(t), c, Nothing, link, "")
    End Sub

    Private Shared Function LastChild(t As TreeNode) As IPACTwarePlantNode3
        Return If(t.Nodes.Count = 0, Nothing, CType(t.LastNode.Tag, IPACTwarePlantNode3))
    End Function

    ''' <summary>The plant nodes under parent in sibling order (each one's Previous is the one before), with their subtrees.</summary>
    Private Sub FillPlant(ns As TreeNodeCollection, parent As IPACTwarePlantNode3, all As List(Of IPACTwarePlantNode3))
        Dim n = all.Find(Function(x) x.Parent Is parent AndAlso x.Previous Is Nothing)
        Do While n IsNot Nothing
            Dim t = ns.Add(n.Caption & If(n.ProjectNode Is Nothing, "", " [" & n.ProjectNode.Caption & "]")), prev = n
            t.Tag = n : all.Remove(n)
            If n Is CType(k, IPACTwareKernel3).SelectedPlantNode Then pv.SelectedNode = t
            FillPlant(t.Nodes, n, all)
            n = all.Find(Function(x) x.Parent Is parent AndAlso x.Previous Is prev)
        Loop
    End Sub

    Private Function SelId() As String
        Return If(k.SelectedProjectNode Is Nothing, "", GetDescriptorId(k.SelectedProjectNode))
    End Function

    ''' <summary>Adds a part's menu (Parent = nesting, caption "-" = separator); a click raises OnShowDeviceMenu(seq) and runs the item.</summary>
    Private Sub AddMenu(items As ToolStripItemCollection, m As IPACTwareMenu, run As Action(Of IPACTwareMenuItem), Optional seq As String = "")
        Dim map As New Dictionary(Of IPACTwareMenuItem, ToolStripMenuItem)
        For i = 1 To CInt(If(m Is Nothing, 0, m.Count))
            Dim it = m.Item(i), p As ToolStripMenuItem = Nothing, dest = If(it.Parent IsNot Nothing AndAlso map.TryGetValue(it.Parent, p), p.DropDownItems, items)
            If it.Caption = "-" Then
                dest.Add(New ToolStripSeparator)
            Else
                Dim mi As New ToolStripMenuItem(it.Caption, If(it.Icon Is Nothing, Nothing, it.Icon.ToBitmap())) With {.Enabled = it.Enabled, .Checked = it.Checked}
                AddHandler mi.Click, Sub()
                                         If mi.DropDownItems.Count > 0 Then Return
                                         If seq <> "" Then Raise(m_Ui, Sub(s) s.OnShowDeviceMenu(seq, it))
                                         run(it)
                                     End Sub
                map(it) = mi : dest.Add(mi)
            End If
        Next
    End Sub

    Private Sub AddinMenu(items As ToolStripItemCollection, t As PACTwareEnumMenuTyp, n As IPACTwareProjectNode, Optional seq As String = "")
        If seq = "" Then items.Clear()
        For Each a In m_Addins.Values
            Try
                AddMenu(items, a.GetMenu(t, n), Sub(it) RunAddin(a, it), seq)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        Next
        If items.Count = 0 Then items.Add(FrameText("None", "(keine)")).Enabled = False
    End Sub

    Private Sub RunAddin(a As IPACTwareAddinKernel, it As IPACTwareMenuItem)
        a.StartApplication(it.UiTyp, it.UiTypInfo)
        If TypeOf a Is IPACTwareControlInformation Then ShowWindow(CType(a, IPACTwareDescriptor), it.UiTyp, it.UiTypInfo)
    End Sub

    Private Sub Upd()
        If m_Dirty OrElse m_Exit Then Return
        m_Dirty = True
        BeginInvoke(New MethodInvoker(AddressOf RefreshTree))
    End Sub

    ''' <summary>Not while an async action (a project load) runs: the kernel looks links up once, on first use.</summary>
    Private Sub RefreshTree()
        m_Dirty = False
        If m_Run IsNot Nothing Then Return
        Dim p = k.Project(), col = p.Collection, map As New Dictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase), t As TreeNode = Nothing
        Text = If(p.Name = "", "(new project)", p.Name) & If(p.Changed OrElse Plant.Changed, " *", "")
        tv.BeginUpdate() : tv.Nodes.Clear()
        Dim root = tv.Nodes.Add(If(p.Name = "", "Project", IO.Path.GetFileName(p.Name)))
        For i = 1 To col.Count
            Dim n = col.Item(i), st = n.OnlineState ' online state after the caption; the node tells its changes (OnOnlineState)
            map(GetDescriptorId(n)) = New TreeNode(n.Caption & If(st = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, " (online)", If(st = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE, " (connected)", ""))) With {.Tag = n}
            n.AddEventSink(Me)
        Next
        For i = 1 To col.Count
            Dim n = col.Item(i), pa = If(n.Parents Is Nothing OrElse n.Parents.Count = 0, Nothing, n.Parents.Item(1))
            ' A node that is not Visible (a hidden channel) is left out; what is below it shows under its nearest visible parent.
            Do While pa IsNot Nothing AndAlso Not pa.Visible
                pa = If(pa.Parents Is Nothing OrElse pa.Parents.Count = 0, Nothing, pa.Parents.Item(1))
            Loop
            If Not n.Visible Then
                map.Remove(GetDescriptorId(n))
                Continue For
            End If
            If pa IsNot Nothing AndAlso map.TryGetValue(GetDescriptorId(pa), t) Then t.Nodes.Add(map(GetDescriptorId(n))) Else root.Nodes.Add(map(GetDescriptorId(n)))
        Next
        tv.ExpandAll() : tv.EndUpdate()
        If k.SelectedProjectNode IsNot Nothing AndAlso map.TryGetValue(GetDescriptorId(k.SelectedProjectNode), t) Then tv.SelectedNode = t
        Dim all As New List(Of IPACTwarePlantNode3)
        For i = 1 To Plant.Collection.Count
            all.Add(Plant.Collection.Item(i))
        Next
        pv.BeginUpdate() : pv.Nodes.Clear()
        FillPlant(pv.Nodes.Add("Plant").Nodes, Nothing, all)
        pv.ExpandAll() : pv.EndUpdate()
    End Sub

    Private Sub RefreshCat()
        Dim c = k.Catalogue()
        lv.BeginUpdate() : lv.Items.Clear()
        For i = 1 To If(c Is Nothing, 0, c.Count)
            If c.Item(i).Visible Then lv.Items.Add(New ListViewItem({c.Item(i).Name, c.Item(i).Vendor, TryCast(c.Item(i), IPACTwareCatalogueNodeInfo1)?.DTMVersion, Protocols(c.Item(i))}) With {.Tag = c.Item(i)})
        Next
        lv.EndUpdate()
    End Sub

    ''' <summary>The catalogue view's protocols: the required ones, then the ones the device offers its children.</summary>
    Private Shared Function Protocols(n As IPACTwareCatalogueNode) As String
        Dim s As New List(Of String)
        For i = 1 To n.RequiredProtocols.Count : s.Add(n.RequiredProtocols.Item(i).Name) : Next
        For i = 1 To n.SupportedProtocols.Count : s.Add("offers " & n.SupportedProtocols.Item(i).Name) : Next
        Return String.Join(", ", s)
    End Function

    ''' <summary>Makes the control a part names through IPACTwareControlInformation ("[file|][Namespace.]Class").</summary>
    Private Function MakeCtrl(src As IPACTwareDescriptor, uityp As PACTwareEnumUserinterfaceType, typinfo As String) As IPACTwareControl
        Dim p As String = CType(src, IPACTwareControlInformation).GetUserInterfaceProgId(uityp, typinfo), asm = src.GetType().Assembly
        If p = "" Then Return Nothing
        If InStr(p, "|") > 0 Then asm = Assembly.LoadFrom(Replace(Split(p, "|")(0), PWPATH, GetApplicationPath())) : p = Split(p, "|")(1)
        Dim t = If(asm.GetType(If(InStr(p, ".") > 0, p, asm.GetName.Name & "." & p)), Array.Find(asm.GetTypes(), Function(x) x.Name = p))
        Return If(t Is Nothing, Nothing, TryCast(Activator.CreateInstance(t), IPACTwareControl))
    End Function
#End Region

#Region "Windows"
    Private Function NewWnd(src As IPACTwareDescriptor, typ As PACTwareEnumWindowTyp, uityp As PACTwareEnumUserinterfaceType, typinfo As String, c As IPACTwareControl, title As String) As frmWindow
        Dim w As New frmWindow(Me, src, typ, uityp, typinfo, c) With {.Text = title}
        m_Wnds.Add(w)
        Raise(m_ColS, Sub(s) s.OnAdd(w.id))
        If TypeOf src Is IPACTwareWindowEvents Then w.AddEventSink(CType(src, IPACTwareWindowEvents))
        Return w
    End Function

    Friend Sub RemoveWindow(w As frmWindow)
        If m_Wnds.Remove(w) Then Raise(m_ColS, Sub(s) s.OnRemove(w.id))
    End Sub

    ''' <summary>Opens src's control in a window (MDI child, or modal until closed); returns the window id.</summary>
    Private Function Open(src As IPACTwareDescriptor, uityp As PACTwareEnumUserinterfaceType, typinfo As String, modal As Boolean) As String
        Dim a As New clsAllowedEventArgs(src, uityp, typinfo)
        If modal Then RaiseEvent ShowModalWindowAllowed(Me, a) Else RaiseEvent ShowWindowAllowed(Me, a)
        If Not a.Allowed Then Return ""
        Dim ow = If(modal OrElse Not TypeOf src Is IPACTwareAddinKernel, Nothing, m_Wnds.Find(Function(x) x.Source Is src AndAlso x.UiTyp = uityp AndAlso x.UiTypInfo = typinfo AndAlso x.WindowTyp = PACTwareEnumWindowTyp.ID_WINDOW_MDI))
        If ow IsNot Nothing Then CType(ow, IPACTwareWindow).Show() : Return ow.id ' an add-in's window asked for again comes to the front (device windows refuse a second one themselves)
        Dim c = MakeCtrl(src, uityp, typinfo)
        If c Is Nothing Then Return ""
        Dim w = NewWnd(src, If(modal, PACTwareEnumWindowTyp.ID_WINDOW_MODAL, PACTwareEnumWindowTyp.ID_WINDOW_MDI), uityp, typinfo, c, ""), ok As Boolean
        Try
            ok = c.Initialise(w, src, uityp, typinfo)
        Finally
            If Not ok Then RemoveWindow(w) : w.Dispose()
        End Try
        If Not ok Then Return ""
        w.Language = m_Lang
        If modal Then
            AddHandler w.Shown, Sub() Raise(m_Ui, Sub(s) s.OnShowModalWindow(w.id, w))
            RunModal(w)
        Else
            AddHandler w.Shown, Sub() Raise(m_Ui, Sub(s) s.OnShowWindow(w.id, w))
            w.MdiParent = Me : w.Show()
        End If
        Return w.id
    End Function

    Private Sub RunModal(w As frmWindow)
        If Visible Then w.ShowDialog(Me) Else w.ShowDialog()
        RemoveWindow(w) : w.Dispose()
    End Sub

    Public ReadOnly Property Count As Integer Implements IPACTwareWindowCollection.Count
        Get
            Return m_Wnds.Count
        End Get
    End Property

    ''' <summary>By 1-based number or by id (case-insensitive); Nothing if not there.</summary>
    Public Function Item(index As Object) As IPACTwareWindow Implements IPACTwareWindowCollection.Item
        If TypeOf index Is String Then Return m_Wnds.Find(Function(w) String.Equals(w.id, CStr(index), StringComparison.OrdinalIgnoreCase))
        Dim i = CInt(index)
        Return If(i >= 1 AndAlso i <= m_Wnds.Count, m_Wnds(i - 1), Nothing)
    End Function

    Public Function AddEventSink(sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.AddEventSink
        Return AddEventSinkTo(m_ColS, sink)
    End Function

    Public Function RemoveEventSink(sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.RemoveEventSink
        Return m_ColS.Remove(sink)
    End Function
#End Region

#Region "IPACTwareUIKernel, IPACTwareUIKernel3, IPACTwareUIKernelAction"
    Public Event ShowWindowAllowed As ShowWindowAllowedEventHandler Implements IPACTwareUIKernel.ShowWindowAllowed
    Public Event ShowModalWindowAllowed As ShowWindowAllowedEventHandler Implements IPACTwareUIKernel.ShowModalWindowAllowed
    Public Event ShowNonModalProgressWindowAllowed As ShowNonModalProgressWindowEventHandler Implements IPACTwareUIKernel.ShowNonModalProgressWindowAllowed
    Public Event ShowMessageBoxAllowed As ShowMessageBoxAllowedEventHandler Implements IPACTwareUIKernel.ShowMessageBoxAllowed
    Public Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler Implements IPACTwareUIKernelAction.OnExchangeProjectNode

    Friend Shared Function AddEventSinkTo(Of T)(l As List(Of T), sink As T) As Boolean
        If sink Is Nothing OrElse l.Contains(sink) Then Return False
        l.Add(sink)
        Return True
    End Function

    Private Shared Sub Raise(Of T)(l As List(Of T), a As Action(Of T))
        For Each s In l.ToArray()
            a(s)
        Next
    End Sub

    Public Function AddEventSink(sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.AddEventSink
        Return AddEventSinkTo(m_Ui, sink)
    End Function

    Public Function RemoveEventSink(sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.RemoveEventSink
        Return m_Ui.Remove(sink)
    End Function

    Public Function AddEventSink3(sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.AddEventSink3
        Return AddEventSinkTo(m_Ui3, sink)
    End Function

    Public Function RemoveEventSink3(sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.RemoveEventSink3
        Return m_Ui3.Remove(sink)
    End Function

    Public Function PACTwareKernel() As IPACTwareKernel Implements IPACTwareUIKernel.PACTwareKernel
        Return k
    End Function

    Public ReadOnly Property Language As Integer Implements IPACTwareUIKernel.Language
        Get
            Return m_Lang
        End Get
    End Property

    Public Function ShowWindow(src As IPACTwareDescriptor, uityp As PACTwareEnumUserinterfaceType, typinfo As String) As String Implements IPACTwareUIKernel.ShowWindow
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String)(Function() ShowWindow(src, uityp, typinfo))))
        Return Open(src, uityp, typinfo, False)
    End Function

    Public Function ShowModalWindow(src As IPACTwareDescriptor, uityp As PACTwareEnumUserinterfaceType, typinfo As String) As String Implements IPACTwareUIKernel.ShowModalWindow
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String)(Function() ShowModalWindow(src, uityp, typinfo))))
        Return Open(src, uityp, typinfo, True)
    End Function

    ''' <summary>typ: buttons, icon and default button as Win32 MB_ flags; returns the Win32 IDOK..IDNO.</summary>
    Public Function ShowMessageBox(src As IPACTwareDescriptor, message As String, Title As String, typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
        If InvokeRequired Then Return CType(Invoke(New Func(Of PACTwareEnumMessageReturn)(Function() ShowMessageBox(src, message, Title, typ))), PACTwareEnumMessageReturn)
        Dim a As New clsAllowedEventArgs(src, message:=message, title:=Title, messageTyp:=typ)
        RaiseEvent ShowMessageBoxAllowed(Me, a)
        If a.Handled OrElse Not a.Allowed Then Return a.MessageReturn
        Return CType(MessageBox.Show(If(Visible, Me, Nothing), message, Title, CType(typ And &HF, MessageBoxButtons), CType(typ And &HF0, MessageBoxIcon), CType(typ And &HF00, MessageBoxDefaultButton)), PACTwareEnumMessageReturn)
    End Function

    ''' <summary>Popup of the node's menus and the add-ins' project menus; returns the seqid of OnShowDeviceMenu.</summary>
    Public Function ShowDeviceMenu(node As IPACTwareProjectNode) As String Implements IPACTwareUIKernel.ShowDeviceMenu
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String)(Function() ShowDeviceMenu(node))))
        Dim seq = NewDescriptorId(), cm As New ContextMenuStrip
        For Each t In {PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN, PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL, PACTwareEnumMenuTyp.ID_MENU_DEVICE_PRINT}
            Try
                AddMenu(cm.Items, CType(node, IPACTwareProjectNodeInt).GetMenu(t), Sub(it) ShowWindow(CType(node, IPACTwareDescriptor), it.UiTyp, it.UiTypInfo), seq)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        Next
        AddinMenu(cm.Items, PACTwareEnumMenuTyp.ID_MENU_PROJECT, node, seq)
        cm.Show(Cursor.Position)
        Return seq
    End Function

    ''' <summary>The frame's own modal progress window; src gets OnLoad once it is shown and does its work there.</summary>
    Public Function ShowProgressWindow(src As IPACTwareDescriptor, title As String) As String Implements IPACTwareUIKernel.ShowProgressWindow
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String)(Function() ShowProgressWindow(src, title))))
        Dim w = NewWnd(src, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        AddHandler w.Shown, Sub() Raise(m_Ui, Sub(s) s.OnShowProgressWindow(w.id, w))
        RunModal(w)
        Return w.id
    End Function

    Public Function ShowNonModalProgressWindow(src As IPACTwareDescriptor, title As String) As String Implements IPACTwareUIKernel.ShowNonModalProgressWindow
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String)(Function() ShowNonModalProgressWindow(src, title))))
        Dim a As New clsAllowedEventArgs(src, title:=title)
        RaiseEvent ShowNonModalProgressWindowAllowed(Me, a)
        If Not a.Allowed Then Return ""
        Dim w = NewWnd(src, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        w.Show(Me)
        Return w.id
    End Function

    Public Function GetWindowControl(src As IPACTwareDescriptor, uityp As PACTwareEnumUserinterfaceType, typinfo As String) As IPACTwareWindow Implements IPACTwareUIKernel.GetWindowControl
        Return Nothing
    End Function

    Public Function ShowPlantNodeMenu(node As IPACTwarePlantNode3) As String Implements IPACTwareUIKernel3.ShowPlantNodeMenu
        Return ""
    End Function

    ''' <summary>Runs the providers one by one in a progress window, then raises OnStartAsyncAction once.</summary>
    Public Function StartAsyncAction(refid As String, title As String, actioncol As IPACTwareAsyncActionProviderCollection) As Boolean Implements IPACTwareUIKernel3.StartAsyncAction
        If InvokeRequired Then Return CBool(Invoke(New Func(Of Boolean)(Function() StartAsyncAction(refid, title, actioncol))))
        If actioncol Is Nothing OrElse m_Run IsNot Nothing Then Return False
        m_Run = New clsAsyncActionRun(Me, refid, actioncol)
        Dim run = m_Run, w = NewWnd(Me, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        w.AddEventSink(run)
        Try
            RunModal(w)
        Finally
            m_Run = Nothing
        End Try
        Raise(m_Ui3, Sub(s) s.OnStartAsyncAction(refid, run.Success))
        Return True
    End Function

    Private Sub OnMessage(refid As String, message As String) Implements IPACTwareAsyncActionEvents.OnMessage
        If m_Run IsNot Nothing AndAlso m_Run.ProgressWindow IsNot Nothing Then m_Run.ProgressWindow.OnProgress(-1, message)
    End Sub

    Private Sub OnEndAction(refid As String, success As Boolean) Implements IPACTwareAsyncActionEvents.OnEndAction
        If m_Run IsNot Nothing Then m_Run.EndAction(success)
    End Sub

    Public Function DoProjectNodeAction(projectnode As IPACTwareProjectNode, uityp As PACTwareEnumUserinterfaceType, typinfo As String) As String Implements IPACTwareUIKernelAction.DoProjectNodeAction
        k.SelectedProjectNode = projectnode
        Return ShowWindow(CType(projectnode, IPACTwareDescriptor), uityp, typinfo)
    End Function

    Public Function ExchangeProjectNode(prjnod As IPACTwareProjectNode, refid As String) As Boolean Implements IPACTwareUIKernelAction.ExchangeProjectNode
        Return False
    End Function
#End Region

#Region "IPACTwareGUIThreadInvoker: Nothing once the window is gone (callers then run inline)"
    Private Function BI(d As [Delegate]) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return BI(d, Nothing)
    End Function

    Private Function BI(d As [Delegate], args() As Object) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return If(IsHandleCreated AndAlso Not IsDisposed, MyBase.BeginInvoke(d, args), Nothing)
    End Function

    Private Function IV(d As [Delegate]) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return MyBase.Invoke(d)
    End Function

    Private Function IV(d As [Delegate], args() As Object) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return MyBase.Invoke(d, args)
    End Function
#End Region

#Region "IPACTwareProgramParameter, IPACTwareAddinCollection, IPACTwareDescriptor"
    Public Function AddEventSink(sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.AddEventSink
        If Not AddEventSinkTo(m_Par, sink) Then Return False
        sink.OnSetParameter(m_Xml)
        Return True
    End Function

    Public Function RemoveEventSink(sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.RemoveEventSink
        Return m_Par.Remove(sink)
    End Function

    Public Function GetParameter() As String Implements IPACTwareProgramParameter.GetParameter
        Return m_Xml
    End Function

    Public Function SetParameter(xmlstream As String) As Boolean Implements IPACTwareProgramParameter.SetParameter
        If Not m_Par.ToArray().All(Function(s) s.SetParameterValid(xmlstream)) Then Return False
        m_Xml = xmlstream
        Raise(m_Par, Sub(s) s.OnSetParameter(xmlstream))
        Return True
    End Function

    Private ReadOnly Property AddinCount As Integer Implements IPACTwareAddinCollection.Count
        Get
            Return m_Addins.Count
        End Get
    End Property

    Private Function AddinItem(descriptorId As String) As IPACTwareDescriptor Implements IPACTwareAddinCollection.Item
        Dim a As IPACTwareAddinKernel = Nothing
        Return If(m_Addins.TryGetValue(descriptorId, a), TryCast(a, IPACTwareDescriptor), Nothing)
    End Function

    Public ReadOnly Property id As String Implements IPACTwareDescriptor.id
        Get
            Return "{4F1C3B0E-7D2A-4C5B-9E61-2A8D0F3B7C11}"
        End Get
    End Property

    Public ReadOnly Property version As String Implements IPACTwareDescriptor.version
        Get
            Return "1.0"
        End Get
    End Property

    Public ReadOnly Property typ As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWPO
        End Get
    End Property
#End Region

#Region "Safe copy: written at a fixed interval while the project is changed, removed once it is saved, closed or discarded"
    ''' <summary>The interval, in milliseconds, at which the safe copy of a changed project is written.</summary>
    Private Const SAFE_COPY_INTERVAL As Integer = 300000

    ''' <summary>Ticks every SAFE_COPY_INTERVAL from Start until the program exits.</summary>
    Private ReadOnly m_SafeCopyTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' The project name the safe copy on disk was written for (for an unnamed project the file in the common
    ''' settings folder); "" while there is none.
    ''' </summary>
    Private m_SafeCopyProjectName As String = ""

    ''' <summary>Starts the timer of the safe copy.</summary>
    Private Sub StartSafeCopyTimer()
        m_SafeCopyTimer.Interval = SAFE_COPY_INTERVAL
        AddHandler m_SafeCopyTimer.Tick, AddressOf m_SafeCopyTimer_Tick
        m_SafeCopyTimer.Start()
    End Sub

    ''' <summary>
    ''' Writes the kernel's safe copy (the hidden "~$" file beside the project) while the project or the plant is
    ''' changed, and removes it when neither is. Skipped while a project loads or a modal or progress window of the
    ''' frame is open (a save, the question to save, a device's modal window).
    ''' </summary>
    Private Sub m_SafeCopyTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim projectName As String

        Try
            If m_Run IsNot Nothing Then Exit Sub
            If IsModalWindowOpen() Then Exit Sub
            If k.Project.Changed OrElse Plant.Changed Then
                projectName = GetSafeCopyProjectName()
                If projectName <> m_SafeCopyProjectName Then RemoveSafeCopy()
                If Act.SaveProject(projectName, True) Then m_SafeCopyProjectName = projectName
            Else
                RemoveSafeCopy()
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>Whether a modal or progress window of the frame is open.</summary>
    Private Function IsModalWindowOpen() As Boolean
        Dim window As frmWindow

        IsModalWindowOpen = False
        For Each window In m_Wnds
            If window.WindowTyp <> PACTwareEnumWindowTyp.ID_WINDOW_MDI Then IsModalWindowOpen = True
        Next
    End Function

    ''' <summary>
    ''' The project's name; for an unnamed project the file in the common settings folder that the kernel takes for
    ''' it, so that its copy can still be removed once the project has a name.
    ''' </summary>
    Private Function GetSafeCopyProjectName() As String
        GetSafeCopyProjectName = k.Project.Name
        If GetSafeCopyProjectName = "" Then GetSafeCopyProjectName = New clsPACTware().CommonAppSettingsPath & "SAFECOPY.PW4"
    End Function

    ''' <summary>Removes the safe copy written last, if there is one.</summary>
    Private Sub RemoveSafeCopy()
        If m_SafeCopyProjectName = "" Then Exit Sub
        If Act.KillSaveCopy(m_SafeCopyProjectName) Then m_SafeCopyProjectName = ""
    End Sub

    ''' <summary>Removes the safe copy once neither the project nor the plant is changed (saved, new, opened, discarded).</summary>
    Private Sub RemoveSafeCopyWhenUnchanged()
        Try
            If m_SafeCopyProjectName = "" Then Exit Sub
            If k.Project.Changed Then Exit Sub
            If Plant.Changed Then Exit Sub
            RemoveSafeCopy()
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        End Try
    End Sub
#End Region

#Region "Project, plant and action events: keep the trees, the title and the catalogue current"
    Private Function Valid(a As String) As Boolean Implements IPACTwareProjectEvents.DisconnectNodeValid
        Return True
    End Function

    Private Function Valid(a As String, b As String) As Boolean Implements IPACTwareProjectEvents.RemoveProjectNodeValid
        Return True
    End Function

    Private Function Valid(a As String, b As String, c As String) As Boolean Implements IPACTwareProjectEvents.AddProjectNodeValid
        Return True
    End Function

    Private Function Valid() As Boolean Implements IPACTwareActionEvents.ScanDeviceCatalogueValid
        Return True
    End Function

    Private Sub Upd0() Implements IPACTwareActionEvents.OnSaveProject
        Upd()
    End Sub

    Private Sub Upd1(b As Boolean) Implements IPACTwareProjectEvents.OnChanged, IPACTwarePlantEvents3.OnChanged, IPACTwareActionEvents.OnOpenProject, IPACTwareActionEvents.OnNewProject
        RemoveSafeCopyWhenUnchanged()
        Upd()
    End Sub

    Private Sub Upd1(a As String) Implements IPACTwareProjectEvents.OnConnectNode, IPACTwareProjectEvents.OnDisconnectNode, IPACTwareProjectEvents.OnProjectNameChanged
        Upd()
    End Sub

    Private Sub Upd2(a As String, b As String) Implements IPACTwareProjectEvents.OnAddProjectNode, IPACTwareProjectEvents.OnRemoveProjectNode
        Upd()
    End Sub

    Private Sub Upd2(a As String, b As Boolean) Implements IPACTwareProjectEvents.OnDownloadNode, IPACTwareProjectEvents.OnUploadNode, IPACTwareProjectEvents.OnSaveProjectNode, IPACTwareActionEvents.OnChangeState
        Upd()
    End Sub

    Private Sub Upd3(a As String, b As String, c As String) Implements IPACTwareProjectEvents.OnMoveProjectNode
        Upd()
    End Sub

    Private Function Valid(a As String, b As IPACTwarePlantNode3, c As IPACTwarePlantNode3, d As String, e As Icon, f As IPACTwareProjectNode) As Boolean Implements IPACTwarePlantEvents3.AddPlantNodeValid
        Return True
    End Function

    Private Function Valid(a As String, b As IPACTwarePlantNode3) As Boolean Implements IPACTwarePlantEvents3.RemovePlantNodeValid
        Return True
    End Function

    Private Sub Upd3(a As String, b As IPACTwarePlantNode3, c As Boolean) Implements IPACTwarePlantEvents3.OnAddPlantNode, IPACTwarePlantEvents3.OnMovePlantNode, IPACTwarePlantEvents3.OnRemovePlantNode
        Upd()
    End Sub

    Private Sub UpdN(d As IPACTwareDescriptor, s As PACTwareEnumNodeOnlineState) Implements IPACTwareProjectNodeEvents.OnOnlineState
        Upd()
    End Sub

    Private Sub UpdN(d As IPACTwareDescriptor, s As String) Implements IPACTwareProjectNodeEvents.OnCaption
        Upd()
    End Sub

    Private Sub UpdN(d As IPACTwareDescriptor, s As Boolean) Implements IPACTwareProjectNodeEvents.OnVisible
        Upd()
    End Sub

    Private Sub UpdN(d As IPACTwareDescriptor, s As Icon) Implements IPACTwareProjectNodeEvents.OnIcon
    End Sub

    Private Sub UpdN(d As IPACTwareDescriptor, s As PACTwareEnumNodeChangeState) Implements IPACTwareProjectNodeEvents.OnChangeState
    End Sub

    Private Sub OnScanDeviceCatalogue(success As Boolean) Implements IPACTwareActionEvents.OnScanDeviceCatalgue
        BeginInvoke(New MethodInvoker(AddressOf RefreshCat))
    End Sub
#End Region
End Class
