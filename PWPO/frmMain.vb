Imports System.Reflection

''' <summary>
''' The main window and UI kernel: project tree, plant tree, device catalogue, menus; shows the parts' windows,
''' message boxes and progress windows; holds the add-ins and the program parameters.
''' </summary>
Public Class frmMain
    Inherits Form
    Implements IPACTwareUIKernel
    Implements IPACTwareUIKernel3
    Implements IPACTwareUIKernelAction
    Implements IPACTwareWindowCollection
    Implements IPACTwareGUIThreadInvoker
    Implements IPACTwareProgramParameter
    Implements IPACTwareAddinCollection
    Implements IPACTwareAsyncActionEvents
    Implements IPACTwareDescriptor
    Implements IPACTwareProjectEvents
    Implements IPACTwareActionEvents
    Implements IPACTwarePlantEvents3
    Implements IPACTwareProjectNodeEvents

    ''' <summary>
    ''' Set through Kernel before Start runs. Most members cast it to IPACTwareKernel3,
    ''' IPACTwareKernelInt or IPACTwareAction, as they need.
    ''' </summary>
    Private m_Kernel As IPACTwareKernel
    ''' <summary>
    ''' The kernel seen as IPACTwareAction, set in Start. The project commands, the safe copy and
    ''' the exit all go through it.
    ''' </summary>
    Private m_Action As IPACTwareAction
    ''' <summary>
    ''' The selected lcid. It starts as the same lcid both language helpers are built with for their
    ''' German texts. OpenWindow gives it to each new window, and the Language menu checks the item
    ''' whose Tag equals it.
    ''' </summary>
    Private m_Language As Integer = &H407
    ''' <summary>
    ''' Set only while StartAsyncAction's modal window runs. While it is set, a second
    ''' StartAsyncAction, RefreshTree and the safe copy tick all stand back, and OnMessage and
    ''' OnEndAction are passed to it.
    ''' </summary>
    Private m_AsyncActionRun As clsAsyncActionRun
    ''' <summary>
    ''' True while a RefreshTree call is queued. RefreshTree clears it first, so an event during a
    ''' refresh queues a new one.
    ''' </summary>
    Private m_RefreshPending As Boolean
    ''' <summary>
    ''' Set only after the shutdown in OnFormClosing has succeeded. The queued second Close then
    ''' passes, and RefreshLater stops queuing.
    ''' </summary>
    Private m_Exiting As Boolean
    ''' <summary>
    ''' These four sink lists are filled by AddEventSinkTo, which turns away Nothing and duplicates.
    ''' Raise calls them over a copy.
    ''' </summary>
    Private ReadOnly m_UIKernelSinks As New List(Of IPACTwareUIKernelEvents)
    Private ReadOnly m_UIKernelSinks3 As New List(Of IPACTwareUIKernelEvents3)
    Private ReadOnly m_ParameterSinks As New List(Of IPACTwareProgramParameterEvents)
    Private ReadOnly m_WindowCollectionSinks As New List(Of IPACTwareWindowCollectionEvents)
    ''' <summary>
    ''' Each window made by NewWindow stays here until RemoveWindow. The list order gives Item its
    ''' 1-based numbers and FindMdiWindow its search order.
    ''' </summary>
    Private ReadOnly m_Windows As New List(Of frmWindow)
    ''' <summary>
    ''' Keyed by the add-in's descriptor id, or by its registry key name when it has no id. Keys
    ''' ignore case, so AddinItem finds "Abc" under "ABC", and a later add-in with an equal key
    ''' replaces the earlier one.
    ''' </summary>
    Private ReadOnly m_Addins As New Dictionary(Of String, IPACTwareAddinKernel)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The program parameters (XML) the parts read; the frame starts from the registry's (modMain.ReadProgramParameter).</summary>
    Private m_ProgramParameter As String = ReadProgramParameter()
    Private ReadOnly m_ProjectTree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly m_PlantTree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False, .Name = "Plant", .AllowDrop = True}
    ''' <summary>
    ''' MultiSelect is off, so SelectedItems(0) in the selection handler is the only selected
    ''' device.
    ''' </summary>
    Private ReadOnly m_CatalogueList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
    Private ReadOnly m_MenuStrip As New MenuStrip
    Private ReadOnly m_UserStatus As New ToolStripStatusLabel
    ''' <summary>
    ''' The View, Project and Language menus are kept because Start, SetLanguage and the drop-down
    ''' handlers fill them again later.
    ''' </summary>
    Private m_ViewMenu As ToolStripMenuItem
    Private m_ProjectMenu As ToolStripMenuItem
    Private m_LanguageMenu As ToolStripMenuItem
    ''' <summary>The frame's own texts: section frmMain of the language files PWPOLNG.*, German built in.</summary>
    Private ReadOnly m_FrameLanguage As New clsLanguage(New clsPACTware(), "PWPOLNG", "", "GER", "Deutsch", &H407)
    ''' <summary>Each sets one text of the frame in the selected language (see KeepText); all run again at a language switch.</summary>
    Private ReadOnly m_TextSetters As New List(Of Action)

#Region "construction, start and exit"
    ''' <summary>The kernel the frame works with; modMain sets it before the kernel's Initialise.</summary>
    Friend Property Kernel() As IPACTwareKernel
        Get
            Return m_Kernel
        End Get
        Set(ByVal value As IPACTwareKernel)
            m_Kernel = value
        End Set
    End Property

    ''' <summary>Lays out the trees, the catalogue list and the status bar, and builds the menus File, Device, Plant, View, Project and Language.</summary>
    Public Sub New()
        Dim treesAndCatalogueSplit As SplitContainer
        Dim frameStatusStrip As StatusStrip
        Dim projectAndPlantSplit As SplitContainer
        Dim fileMenu As ToolStripMenuItem
        Dim deviceMenu As ToolStripMenuItem
        Dim plantMenu As ToolStripMenuItem
        Dim aboutDtmItem As ToolStripItem

        ' As an MDI container, the frame can hold the non-modal windows from OpenWindow as MDI
        ' children.
        IsMdiContainer = True
        Size = New Size(1270, 800)
        StartPosition = FormStartPosition.CenterScreen
        ' Split horizontally, the left pane has the two trees on top and the catalogue list below.
        treesAndCatalogueSplit = New SplitContainer With {.Dock = DockStyle.Left, .Width = 440, .Orientation = Orientation.Horizontal}
        frameStatusStrip = New StatusStrip
        projectAndPlantSplit = New SplitContainer With {.Dock = DockStyle.Fill}
        projectAndPlantSplit.Panel1.Controls.Add(m_ProjectTree)
        projectAndPlantSplit.Panel2.Controls.Add(m_PlantTree)
        treesAndCatalogueSplit.Panel1.Controls.Add(projectAndPlantSplit)
        treesAndCatalogueSplit.Panel2.Controls.Add(m_CatalogueList)
        frameStatusStrip.Items.Add(m_UserStatus)
        ' The column order must match the sub-items built in RefreshCatalogue: name, vendor,
        ' version, protocols.
        AddColumn("ColumnDevice", "Gerät", 165)
        AddColumn("ColumnVendor", "Hersteller", 95)
        AddColumn("ColumnVersion", "Version", 65)
        AddColumn("ColumnProtocols", "Protokolle", 95)
        ' Docking is laid out from the last added control back. So the menu strip and then the
        ' status strip take their full-width edges before the left split takes its side.
        Controls.Add(treesAndCatalogueSplit)
        Controls.Add(frameStatusStrip)
        Controls.Add(m_MenuStrip)
        MainMenuStrip = m_MenuStrip
        ' The splitter distances are set after the controls are added, so they use the laid-out
        ' sizes. The project and plant trees split the 440-pixel width at 220.
        treesAndCatalogueSplit.SplitterDistance = treesAndCatalogueSplit.Height \ 2
        projectAndPlantSplit.SplitterDistance = treesAndCatalogueSplit.Width \ 2
        fileMenu = AddTopMenu("File", "&Datei")
        deviceMenu = AddTopMenu("Device", "&Gerät")
        AddMenuItem(fileMenu, "New", "&Neu", AddressOf NewProjectCommand)
        AddMenuItem(fileMenu, "Open", "Ö&ffnen...", AddressOf OpenProjectCommand)
        AddMenuItem(fileMenu, "Save", "&Speichern", AddressOf SaveProjectCommand)
        AddMenuItem(fileMenu, "SaveAs", "Speichern &unter...", AddressOf SaveProjectAsCommand)
        AddMenuItem(fileMenu, "OpenTemplate", "&Vorlage öffnen...", AddressOf OpenTemplateCommand)
        AddMenuItem(fileMenu, "SaveTemplate", "V&orlage speichern...", AddressOf SaveTemplateCommand)
        AddMenuItem(fileMenu, "ScanCatalogue", "Geräte&katalog aktualisieren", AddressOf ScanCatalogueCommand)
        ' Exit runs Close, so it takes the same shutdown path through OnFormClosing as closing the
        ' window.
        AddMenuItem(fileMenu, "Exit", "&Beenden", AddressOf Close)
        AddMenuItem(deviceMenu, "Add", "&Hinzufügen", AddressOf AddDeviceCommand)
        AddMenuItem(deviceMenu, "AboutDTM", "Ü&ber DTM...", AddressOf AboutDtmCommand)
        m_CatalogueList.ContextMenuStrip = New ContextMenuStrip()
        ' The context menu item starts with an empty text. KeepText fills it from the same
        ' "AboutDTM" key as the Device menu item, so both always read alike.
        aboutDtmItem = m_CatalogueList.ContextMenuStrip.Items.Add("", Nothing, AddressOf aboutDtmItem_Click)
        KeepText("AboutDTM", "Ü&ber DTM...", Sub(text) aboutDtmItem.Text = text)
        ' AddDeviceMenuItem commands do nothing without a selected project node. Add and Paste use
        ' AddMenuItem because they work at top level when no node is selected.
        AddDeviceMenuItem(deviceMenu, "Remove", "&Entfernen", AddressOf RemoveDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Connect", "&Verbinden", AddressOf ConnectDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Disconnect", "Verbindung &trennen", AddressOf DisconnectDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Upload", "Laden &aus Gerät", AddressOf UploadDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Download", "Laden &in Gerät", AddressOf DownloadDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Parameter", "&Parameter", AddressOf ParameterCommand)
        AddDeviceMenuItem(deviceMenu, "Properties", "Eigen&schaften", AddressOf PropertiesCommand)
        AddDeviceMenuItem(deviceMenu, "Copy", "&Kopieren", AddressOf CopyDeviceCommand)
        AddMenuItem(deviceMenu, "Paste", "Ein&fügen", AddressOf PasteDeviceCommand)
        AddDeviceMenuItem(deviceMenu, "Tag", "Ta&g...", AddressOf TagCommand)
        AddDeviceMenuItem(deviceMenu, "Exchange", "Gegen Katalog-Gerät a&ustauschen", AddressOf ExchangeDeviceCommand)
        plantMenu = AddTopMenu("Plant", "An&lage")
        AddMenuItem(plantMenu, "AddPlantNode", "Knoten &hinzufügen...", AddressOf AddPlantNodeCommand)
        AddMenuItem(plantMenu, "AddLinkedPlantNode", "Knoten mit dem Gerät &verknüpft hinzufügen...", AddressOf AddLinkedPlantNodeCommand)
        AddPlantMenuItem(plantMenu, "Rename", "&Umbenennen...", AddressOf RenamePlantNodeCommand)
        AddPlantMenuItem(plantMenu, "MoveUp", "Nach &oben", AddressOf MovePlantNodeUpCommand)
        AddPlantMenuItem(plantMenu, "RemovePlantNode", "&Entfernen", AddressOf RemovePlantNodeCommand)
        m_ViewMenu = AddTopMenu("View", "&Ansicht")
        m_ProjectMenu = AddTopMenu("Project", "&Projekt")
        m_LanguageMenu = AddTopMenu("Language", "&Sprache")
        ' Both menus are rebuilt each time they open, so the add-ins' items follow the current
        ' selection and the add-ins' state.
        AddHandler m_ViewMenu.DropDownOpening, AddressOf m_ViewMenu_DropDownOpening
        AddHandler m_ProjectMenu.DropDownOpening, AddressOf m_ProjectMenu_DropDownOpening
        AddHandler m_ProjectTree.AfterSelect, AddressOf m_ProjectTree_AfterSelect
        AddHandler m_ProjectTree.NodeMouseClick, AddressOf m_ProjectTree_NodeMouseClick
        ' The plant tree gets AllowDrop in its initialiser. Both trees share the drag start and
        ' drag-over handlers, and each has its own drop handler.
        m_ProjectTree.AllowDrop = True
        AddHandler m_ProjectTree.ItemDrag, AddressOf Tree_ItemDrag
        AddHandler m_ProjectTree.DragOver, AddressOf Tree_DragOver
        AddHandler m_ProjectTree.DragDrop, AddressOf m_ProjectTree_DragDrop
        AddHandler m_PlantTree.AfterSelect, AddressOf m_PlantTree_AfterSelect
        AddHandler m_PlantTree.ItemDrag, AddressOf Tree_ItemDrag
        AddHandler m_PlantTree.DragOver, AddressOf Tree_DragOver
        AddHandler m_PlantTree.DragDrop, AddressOf m_PlantTree_DragDrop
        AddHandler m_CatalogueList.SelectedIndexChanged, AddressOf m_CatalogueList_SelectedIndexChanged
    End Sub

    ''' <summary>After the kernel's Initialise: event sinks, add-ins, languages, views; /PROJECT=file opens a project.</summary>
    Friend Sub Start()
        Dim addinKey As Microsoft.Win32.RegistryKey
        Dim helpMenu As ToolStripMenuItem
        Dim kernelLanguage As clsLanguage
        Dim languageIndex As Integer
        Dim startProject As String

        ' Start must run after Kernel is set, since every line below goes through the kernel.
        m_Action = CType(m_Kernel, IPACTwareAction)
        m_Kernel.Project.AddEventSink(Me)
        m_Action.AddEventSink(Me)
        ' From here the frame gets the project, action and plant events that keep the trees and
        ' the title current.
        Plant.AddEventSink(Me)
        ' The safe copy timer starts here, once the kernel and m_Action exist for its ticks.
        StartSafeCopyTimer()
        ' The role shown is its enum name with the first eight characters cut off.
        m_UserStatus.Text = m_Kernel.UserName & " (" & Mid(m_Kernel.UserRole.ToString(), 9) & ")"
        addinKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG & "PWADDIN")
        ' Each subkey of the PWADDIN key names one add-in. A missing key gives an empty array, so
        ' the loop does not run.
        For Each addinKeyName As String In If(addinKey Is Nothing, New String() {}, addinKey.GetSubKeyNames())
            Try
                ' An add-in that fails to load, does not implement IPACTwareAddinKernel, or whose
                ' Initialise returns False is left out. An exception is shown, and the next add-in
                ' is still tried.
                Dim addin As IPACTwareAddinKernel = TryCast(LoadObject("PWADDIN\" & addinKeyName, GetType(IPACTwareAddinKernel)), IPACTwareAddinKernel)
                If addin IsNot Nothing AndAlso addin.Initialise(Me) Then m_Addins(If(TryCast(addin, IPACTwareDescriptor)?.id, addinKeyName)) = addin
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Next
        If addinKey IsNot Nothing Then addinKey.Close()
        ' Added after the add-ins are loaded, so the Help menu holds one About item per add-in in
        ' m_Addins order, and it comes last on the menu strip.
        helpMenu = AddTopMenu("Help", "&Hilfe") ' each add-in's About window
        For Each addin As IPACTwareAddinKernel In m_Addins.Values
            ' The name is Nothing for an add-in without IPACTwareInfomation. Each loop pass
            ' captures its own addin and addinName for the lambdas.
            Dim addinName As String = TryCast(addin, IPACTwareInfomation)?.Name
            Dim aboutItem As ToolStripMenuItem = AddMenuItem(helpMenu, "", Sub() AboutAddinCommand(addin))
            KeepText("AboutAddin", "Über %s...", Sub(text) aboutItem.Text = clsStringUtil.FillString(text, addinName))
        Next
        ' The Language menu lists the languages of the kernel's PWBOLNG files, not the frame's own
        ' files.
        kernelLanguage = New clsLanguage(New clsPACTware, "PWBOLNG", "", "GER", "Deutsch", &H407)
        For languageIndex = 0 To kernelLanguage.LanguageCount - 1
            ' The lcid is declared inside the loop so each item's lambda switches to its own
            ' language. The Tag lets SetLanguage move the check mark.
            Dim lcid As Integer = kernelLanguage.GetLanguageLcid(languageIndex)
            Dim languageItem As ToolStripMenuItem = AddMenuItem(m_LanguageMenu, kernelLanguage.Name(languageIndex), Sub() SetLanguage(lcid))
            languageItem.Tag = lcid
            languageItem.Checked = (lcid = m_Language)
        Next
        ' Filled once now so the menus are not empty. The DropDownOpening handlers rebuild them
        ' each time they open.
        AddAddinMenus(m_ViewMenu.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing)
        AddAddinMenus(m_ProjectMenu.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_PROJECT, Nothing)
        RefreshTree()
        RefreshCatalogue()
        ' The UI kernel sinks hear OnInitialisedFinished only after the add-ins, the menus and the
        ' views are ready.
        Raise(m_UIKernelSinks, Sub(sink) sink.OnInitialisedFinished())
        startProject = GetArgumentValue("/PROJECT=", StringComparison.OrdinalIgnoreCase)
        If startProject IsNot Nothing Then
            ' The project opens once the frame is shown, so windows of the load have a visible
            ' owner. Since nothing was opened before it, there is nothing to save (ID_SAVE_NO).
            AddHandler Shown, Sub() m_Action.OpenProject(startProject, PACTwareEnumSaveMode.ID_SAVE_NO)
        End If
    End Sub

    ''' <summary>Exit: unload the project (asks to save; cancel keeps the program), add-ins, windows, kernel.</summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' The first close request is always cancelled. The shutdown runs, and if it succeeds, the
        ' frame closes itself again with m_Exiting set.
        If Not m_Exiting Then
            e.Cancel = True
            ' NewProject with ID_SAVE_ASK asks whether to save. If it returns False, for example
            ' because the user cancels, the program keeps running with everything in place.
            If m_Action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK) Then
                m_SafeCopyTimer.Stop()
                RemoveSafeCopy()
                ' Both loops run over copies, since unloading may take entries out of m_Addins and
                ' m_Windows. The order is add-ins, then windows, then the kernel.
                For Each addin As IPACTwareAddinKernel In m_Addins.Values.ToArray()
                    addin.Unload()
                Next
                m_Addins.Clear()
                For Each window As frmWindow In m_Windows.ToArray()
                    window.Unload()
                Next
                CType(m_Kernel, IPACTwareKernelInt).Terminate()
                m_Exiting = True
                ' Close is queued, not called here, so it runs after this handler returns. On that
                ' second pass m_Exiting is True, e.Cancel stays unset and the form closes.
                BeginInvoke(New MethodInvoker(AddressOf Close))
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Switches the kernel, the add-ins, the windows and the frame's own texts to the language lcid.</summary>
    Private Sub SetLanguage(ByVal lcid As Integer)
        m_Language = lcid
        ' The order matters: the kernel, the add-ins and the open windows switch first. Then the
        ' menu check mark moves, then the frame's language file, and only then the text setters,
        ' which read FrameText.
        CType(m_Kernel, IPACTwareKernelInt).Language = lcid
        For Each addin As IPACTwareAddinKernel In m_Addins.Values
            addin.Language = lcid
        Next
        For Each window As frmWindow In m_Windows
            window.Language = lcid
        Next
        For Each languageItem As ToolStripMenuItem In m_LanguageMenu.DropDownItems
            languageItem.Checked = (languageItem.Tag IsNot Nothing AndAlso CInt(languageItem.Tag) = lcid)
        Next
        ' This must come before the text setters run, since FrameText reads m_FrameLanguage.
        m_FrameLanguage.SetLanguageLcid(lcid, False)
        For Each textSetter As Action In m_TextSetters
            textSetter()
        Next
        ' the trees and the catalogue list show texts of the frame too
        RefreshLater()
        RefreshCatalogue()
    End Sub
#End Region

#Region "Views and menus"
    ''' <summary>
    ''' The frame's text of key in the selected language (section frmMain of its language file); germanText, the built-in
    ''' text, when the file has none.
    ''' </summary>
    Friend Function FrameText(ByVal key As String, ByVal germanText As String) As String
        ' The section is always "frmMain". Keys such as "ColumnDevice" and "AboutDTM" are shared
        ' by every place that shows the same text.
        Return m_FrameLanguage.GetString("frmMain", key, germanText)
    End Function

    ''' <summary>Sets a text of the frame (through setText) to the text of key in the selected language, now and at each language switch.</summary>
    Private Sub KeepText(ByVal key As String, ByVal germanText As String, ByVal setText As Action(Of String))
        ' The setter reads FrameText each time it runs, so it follows the language selected at
        ' that moment.
        Dim textSetter As Action = Sub() setText(FrameText(key, germanText))
        ' Setters are only ever added, so each one keeps updating its control at every later
        ' language switch.
        m_TextSetters.Add(textSetter)
        textSetter()
    End Sub

    ''' <summary>A column of the catalogue view, its header text by key.</summary>
    Private Sub AddColumn(ByVal key As String, ByVal germanText As String, ByVal width As Integer)
        ' The header starts empty, and KeepText gives it its text.
        Dim column As ColumnHeader = m_CatalogueList.Columns.Add("", width)
        KeepText(key, germanText, Sub(text) column.Text = text)
    End Sub

    ''' <summary>A top menu, its text by key.</summary>
    Private Function AddTopMenu(ByVal key As String, ByVal germanText As String) As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem()
        m_MenuStrip.Items.Add(menu)
        KeepText(key, germanText, Sub(text) menu.Text = text)
        Return menu
    End Function

    ''' <summary>A menu command with a fixed text (a language's name, or a text set later).</summary>
    Private Function AddMenuItem(ByVal menu As ToolStripMenuItem, ByVal text As String, ByVal command As Action) As ToolStripMenuItem
        ' The command is wrapped in a lambda so a parameterless Action can serve as the click
        ' handler. Add with a text returns a ToolStripMenuItem, which the cast relies on.
        Return CType(menu.DropDownItems.Add(text, Nothing, Sub() command()), ToolStripMenuItem)
    End Function

    ''' <summary>A menu command, its text by key.</summary>
    Private Function AddMenuItem(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action) As ToolStripMenuItem
        Dim item As ToolStripMenuItem = AddMenuItem(menu, "", command)
        KeepText(key, germanText, Sub(text) item.Text = text)
        Return item
    End Function

    ''' <summary>A Device menu command on the selected project node, its text by key.</summary>
    Private Sub AddDeviceMenuItem(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action(Of IPACTwareProjectNode))
        ' The selection is read when the item is clicked, not when it is built, so one item serves
        ' whatever node is selected.
        AddMenuItem(menu, key, germanText, Sub() If m_Kernel.SelectedProjectNode IsNot Nothing Then command(m_Kernel.SelectedProjectNode))
    End Sub

    ''' <summary>A Plant menu command on the selected plant node, its text by key.</summary>
    Private Sub AddPlantMenuItem(ByVal menu As ToolStripMenuItem, ByVal key As String, ByVal germanText As String, ByVal command As Action(Of IPACTwarePlantNode3))
        ' As in AddDeviceMenuItem, the plant node is read at click time.
        AddMenuItem(menu, key, germanText, Sub() If CType(m_Kernel, IPACTwareKernel3).SelectedPlantNode IsNot Nothing Then command(CType(m_Kernel, IPACTwareKernel3).SelectedPlantNode))
    End Sub

    Private ReadOnly Property Plant As IPACTwarePlant3
        Get
            ' The kernel is cast to IPACTwareKernel3 on each use, so the property only works once
            ' Kernel is set.
            Return CType(m_Kernel, IPACTwareKernel3).Plant
        End Get
    End Property

    ''' <summary>Adds a plant node, asking its caption, as last child of the selected plant node (or at top level).</summary>
    Private Sub AskAndAddPlantNode(ByVal linkedProjectNode As IPACTwareProjectNode)
        Dim caption As String
        Dim parentTreeNode As TreeNode

        ' The linked device's caption is offered as the default. Cancel or an empty answer gives
        ' "", and no node is added.
        caption = InputBox(FrameText("CaptionPrompt", "Bezeichnung"), FrameText("PlantRoot", "Anlage"), If(linkedProjectNode Is Nothing, "", linkedProjectNode.Caption))
        ' Without a selection, the new node goes under the root node "Anlage". That root has no
        ' Tag, so TryCast gives Nothing, which means top level.
        parentTreeNode = If(m_PlantTree.SelectedNode, m_PlantTree.Nodes(0))
        ' The parent's last child becomes Previous, so the new node goes at the end. Under a node
        ' with children A and B, it goes after B.
        If caption <> "" Then Plant.AddPlantNode(TryCast(parentTreeNode.Tag, IPACTwarePlantNode3), GetLastChildPlantNode(parentTreeNode), caption, Nothing, linkedProjectNode, "")
    End Sub

    ''' <summary>The plant node of the tree node's last child; Nothing when it has no children.</summary>
    Private Shared Function GetLastChildPlantNode(ByVal treeNode As TreeNode) As IPACTwarePlantNode3
        ' The last child is read from the tree, which FillPlantTree built in sibling order.
        Return If(treeNode.Nodes.Count = 0, Nothing, CType(treeNode.LastNode.Tag, IPACTwarePlantNode3))
    End Function

    ''' <summary>The plant nodes under parent in sibling order (each one's Previous is the one before), with their subtrees.</summary>
    Private Sub FillPlantTree(ByVal treeNodes As TreeNodeCollection, ByVal parent As IPACTwarePlantNode3, ByVal remainingNodes As List(Of IPACTwarePlantNode3))
        Dim plantNode As IPACTwarePlantNode3
        Dim treeNode As TreeNode
        Dim previousNode As IPACTwarePlantNode3

        ' The siblings are rebuilt from their Previous links. The first has Previous Nothing, and
        ' each next one has the node just placed as its Previous. For C(Previous B), A(Previous
        ' Nothing), B(Previous A), the order shown is A, B, C, whatever the collection order.
        plantNode = FindPlantNode(remainingNodes, parent, Nothing)
        Do While plantNode IsNot Nothing
            ' A linked plant node shows its device's caption in brackets after its own caption.
            treeNode = treeNodes.Add(plantNode.Caption & If(plantNode.ProjectNode Is Nothing, "", " [" & plantNode.ProjectNode.Caption & "]"))
            previousNode = plantNode
            treeNode.Tag = plantNode
            ' A placed node is taken out of the list, so later searches get shorter and a node is
            ' never placed twice.
            remainingNodes.Remove(plantNode)
            If plantNode Is CType(m_Kernel, IPACTwareKernel3).SelectedPlantNode Then m_PlantTree.SelectedNode = treeNode
            ' Children are filled before the next sibling is looked up. A node under parent that
            ' the Previous chain does not reach is not added.
            FillPlantTree(treeNode.Nodes, plantNode, remainingNodes)
            plantNode = FindPlantNode(remainingNodes, parent, previousNode)
        Loop
    End Sub

    ''' <summary>The first of the nodes under parent whose Previous is previous (previous Nothing: the first child); Nothing if none.</summary>
    Private Shared Function FindPlantNode(ByVal nodes As List(Of IPACTwarePlantNode3), ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3) As IPACTwarePlantNode3
        For Each plantNode As IPACTwarePlantNode3 In nodes
            ' Nodes are matched by reference with Is, so parent and previous must be the very
            ' objects from the plant collection.
            If plantNode.Parent Is parent AndAlso plantNode.Previous Is previous Then Return plantNode
        Next
        Return Nothing
    End Function

    ''' <summary>The id of the selected project node; "" when none is selected.</summary>
    Private Function GetSelectedProjectNodeId() As String
        ' An empty id means top level to AddProjectNode in AddDeviceCommand and
        ' PasteDeviceCommand.
        Return If(m_Kernel.SelectedProjectNode Is Nothing, "", GetDescriptorId(m_Kernel.SelectedProjectNode))
    End Function

    ''' <summary>Adds a part's menu (Parent = nesting, caption "-" = separator); a click raises OnShowDeviceMenu(sequenceId) and runs the item.</summary>
    Private Sub AddPartMenu(ByVal items As ToolStripItemCollection, ByVal partMenu As IPACTwareMenu, ByVal runItem As Action(Of IPACTwareMenuItem), Optional ByVal sequenceId As String = "")
        ' This maps the part's items to the built items, so an item whose Parent was built earlier
        ' goes into that item's submenu. A Parent that is not in the map, such as a separator,
        ' puts the item at the level of items.
        Dim menuItemMap As New Dictionary(Of IPACTwareMenuItem, ToolStripMenuItem)

        ' A part without a menu gives a count of 0, so nothing is added. The items are 1-based.
        For index As Integer = 1 To CInt(If(partMenu Is Nothing, 0, partMenu.Count))
            Dim partMenuItem As IPACTwareMenuItem = partMenu.Item(index)
            Dim parentMenuItem As ToolStripMenuItem = Nothing
            Dim destination As ToolStripItemCollection = If(partMenuItem.Parent IsNot Nothing AndAlso menuItemMap.TryGetValue(partMenuItem.Parent, parentMenuItem), parentMenuItem.DropDownItems, items)
            If partMenuItem.Caption = "-" Then
                destination.Add(New ToolStripSeparator)
            Else
                Dim menuItem As New ToolStripMenuItem(partMenuItem.Caption, If(partMenuItem.Icon Is Nothing, Nothing, partMenuItem.Icon.ToBitmap())) With {.Enabled = partMenuItem.Enabled, .Checked = partMenuItem.Checked}
                ' The lambda captures this pass's menuItem and partMenuItem, so each click runs
                ' its own item.
                AddHandler menuItem.Click, Sub() PartMenuItemClick(menuItem, partMenuItem, runItem, sequenceId)
                menuItemMap(partMenuItem) = menuItem
                destination.Add(menuItem)
            End If
        Next
    End Sub

    ''' <summary>A click on an item of a part's menu (not on one that opens a submenu): OnShowDeviceMenu(sequenceId) first, then the item runs.</summary>
    Private Sub PartMenuItemClick(ByVal menuItem As ToolStripMenuItem, ByVal partMenuItem As IPACTwareMenuItem, ByVal runItem As Action(Of IPACTwareMenuItem), ByVal sequenceId As String)
        ' An item that holds a submenu only opens it. Neither OnShowDeviceMenu nor runItem happens
        ' for it.
        If menuItem.DropDownItems.Count > 0 Then Return
        ' Only the device popup passes a sequence id. Items in the View and Project menus raise no
        ' OnShowDeviceMenu.
        If sequenceId <> "" Then Raise(m_UIKernelSinks, Sub(sink) sink.OnShowDeviceMenu(sequenceId, partMenuItem))
        runItem(partMenuItem)
    End Sub

    ''' <summary>Adds the add-ins' menus of menuTyp (for projectNode); without sequenceId the items are cleared first; "(keine)" when there are none.</summary>
    Private Sub AddAddinMenus(ByVal items As ToolStripItemCollection, ByVal menuTyp As PACTwareEnumMenuTyp, ByVal projectNode As IPACTwareProjectNode, Optional ByVal sequenceId As String = "")
        ' Without a sequence id, a frame menu is being rebuilt and starts empty. With one, the
        ' add-ins' items are appended to the device popup after the node's own items.
        If sequenceId = "" Then items.Clear()
        For Each addin As IPACTwareAddinKernel In m_Addins.Values
            Try
                AddPartMenu(items, addin.GetMenu(menuTyp, projectNode), Sub(menuItem) RunAddinMenuItem(addin, menuItem), sequenceId)
            Catch ex As Exception
                ' A failing add-in is shown, and the next add-in's menu is still added.
                ShowExeption(ex)
            End Try
        Next
        ' The count covers everything in items. In the device popup, "(keine)" therefore appears
        ' only when the node's own menus are empty too.
        If items.Count = 0 Then items.Add(FrameText("None", "(keine)")).Enabled = False
    End Sub

    ''' <summary>Starts the add-in's application of the menu item; an add-in with controls shows it in a window.</summary>
    Private Sub RunAddinMenuItem(ByVal addin As IPACTwareAddinKernel, ByVal menuItem As IPACTwareMenuItem)
        addin.StartApplication(menuItem.UiTyp, menuItem.UiTypInfo)
        ' The window opens with the add-in as its source. Through OpenWindow, a second request for
        ' the same add-in window brings the open one to the front.
        If TypeOf addin Is IPACTwareControlInformation Then ShowWindow(CType(addin, IPACTwareDescriptor), menuItem.UiTyp, menuItem.UiTypInfo)
    End Sub

    ''' <summary>Refreshes the trees once the events of the moment have run (one refresh for many events); none while the program exits.</summary>
    Private Sub RefreshLater()
        If m_RefreshPending OrElse m_Exiting Then Return
        m_RefreshPending = True
        ' The refresh is posted to the message queue. Events handled in the same pass of the
        ' message loop then lead to one RefreshTree only.
        BeginInvoke(New MethodInvoker(AddressOf RefreshTree))
    End Sub

    ''' <summary>
    ''' The title, the project tree and the plant tree. Not while an async action (a project load) runs: the kernel
    ''' looks links up once, on first use.
    ''' </summary>
    Private Sub RefreshTree()
        Dim project As IPACTwareProject
        Dim projectNodes As IPACTwareProjectNodeCollection
        Dim treeNodeMap As New Dictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase)
        Dim foundTreeNode As TreeNode = Nothing
        Dim rootNode As TreeNode
        Dim projectNode As IPACTwareProjectNode
        Dim onlineState As PACTwareEnumNodeOnlineState
        Dim parentNode As IPACTwareProjectNode
        Dim plantNodes As New List(Of IPACTwarePlantNode3)
        Dim index As Integer

        ' The flag is cleared before anything else, so the early return below also leaves
        ' RefreshLater free to queue the next refresh.
        m_RefreshPending = False
        ' During an async action the refresh is dropped, not postponed. A later RefreshLater call
        ' draws the trees again.
        If m_AsyncActionRun IsNot Nothing Then Return
        project = m_Kernel.Project()
        projectNodes = project.Collection
        ' An unnamed project shows "(neues Projekt)". A changed project or plant adds " *", so a
        ' changed project named Line1 gives "Line1 *".
        Text = If(project.Name = "", FrameText("UnnamedProject", "(neues Projekt)"), project.Name) & If(project.Changed OrElse Plant.Changed, " *", "")
        m_ProjectTree.BeginUpdate()
        m_ProjectTree.Nodes.Clear()
        rootNode = m_ProjectTree.Nodes.Add(If(project.Name = "", FrameText("ProjectRoot", "Projekt"), IO.Path.GetFileName(project.Name)))
        ' Two passes are needed: the first makes a tree node for every project node, keyed by id,
        ' and the second hangs each under its parent. A child may come before its parent in the
        ' collection.
        For index = 1 To projectNodes.Count
            projectNode = projectNodes.Item(index)
            ' online state after the caption; the node tells its changes (OnOnlineState)
            onlineState = projectNode.OnlineState
            treeNodeMap(GetDescriptorId(projectNode)) = New TreeNode(projectNode.Caption & If(onlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, " " & FrameText("Online", "(online)"), If(onlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE, " " & FrameText("Connected", "(verbunden)"), ""))) With {.Tag = projectNode}
            ' Registering on each node here lets OnOnlineState, OnCaption and OnVisible reach the
            ' frame for every node in the tree.
            projectNode.AddEventSink(Me)
        Next
        For index = 1 To projectNodes.Count
            projectNode = projectNodes.Item(index)
            ' For a device D under a hidden channel C under a gateway G, the walk passes C and D
            ' is shown under G.
            parentNode = GetFirstParent(projectNode)
            ' A node that is not Visible (a hidden channel) is left out; what is below it shows under its nearest visible parent.
            Do While parentNode IsNot Nothing AndAlso Not parentNode.Visible
                parentNode = GetFirstParent(parentNode)
            Loop
            If Not projectNode.Visible Then
                ' A hidden node is taken out of the map, so it can be neither a parent nor the
                ' restored selection.
                treeNodeMap.Remove(GetDescriptorId(projectNode))
                Continue For
            End If
            ' A node whose visible parent is missing, or that has no parent, goes under the
            ' project root.
            If parentNode IsNot Nothing AndAlso treeNodeMap.TryGetValue(GetDescriptorId(parentNode), foundTreeNode) Then
                foundTreeNode.Nodes.Add(treeNodeMap(GetDescriptorId(projectNode)))
            Else
                rootNode.Nodes.Add(treeNodeMap(GetDescriptorId(projectNode)))
            End If
        Next
        m_ProjectTree.ExpandAll()
        m_ProjectTree.EndUpdate()
        ' Setting SelectedNode raises AfterSelect, which writes the same node back to the kernel's
        ' selection.
        If m_Kernel.SelectedProjectNode IsNot Nothing AndAlso treeNodeMap.TryGetValue(GetDescriptorId(m_Kernel.SelectedProjectNode), foundTreeNode) Then m_ProjectTree.SelectedNode = foundTreeNode
        ' This list is consumed by FillPlantTree: it takes out each node it places.
        For index = 1 To Plant.Collection.Count
            plantNodes.Add(Plant.Collection.Item(index))
        Next
        m_PlantTree.BeginUpdate()
        m_PlantTree.Nodes.Clear()
        ' The plant root "Anlage" has no Tag. Top-level plant nodes have Parent Nothing, which is
        ' the parent passed here.
        FillPlantTree(m_PlantTree.Nodes.Add(FrameText("PlantRoot", "Anlage")).Nodes, Nothing, plantNodes)
        m_PlantTree.ExpandAll()
        m_PlantTree.EndUpdate()
    End Sub

    ''' <summary>The node's first parent; Nothing for a node at top level.</summary>
    Private Shared Function GetFirstParent(ByVal projectNode As IPACTwareProjectNode) As IPACTwareProjectNode
        ' Parents is 1-based, and only the first parent is used for nesting in the tree.
        Return If(projectNode.Parents Is Nothing OrElse projectNode.Parents.Count = 0, Nothing, projectNode.Parents.Item(1))
    End Function

    ''' <summary>The catalogue view: the visible catalogue nodes with name, vendor, version and protocols.</summary>
    Private Sub RefreshCatalogue()
        Dim catalogue As IPACTwareCatalogueNodeCollection
        Dim catalogueNode As IPACTwareCatalogueNode
        Dim index As Integer

        ' A missing catalogue gives an empty list.
        catalogue = m_Kernel.Catalogue()
        m_CatalogueList.BeginUpdate()
        m_CatalogueList.Items.Clear()
        For index = 1 To If(catalogue Is Nothing, 0, catalogue.Count)
            catalogueNode = catalogue.Item(index)
            If catalogueNode.Visible Then
                ' The Tag holds the catalogue node, so the selection handler can hand it to the
                ' kernel. The version sub-item comes only from nodes with
                ' IPACTwareCatalogueNodeInfo1.
                m_CatalogueList.Items.Add(New ListViewItem({catalogueNode.Name, catalogueNode.Vendor, TryCast(catalogueNode, IPACTwareCatalogueNodeInfo1)?.DTMVersion, GetProtocols(catalogueNode)}) With {.Tag = catalogueNode})
            End If
        Next
        m_CatalogueList.EndUpdate()
    End Sub

    ''' <summary>The catalogue view's protocols: the required ones, then the ones the device offers its children.</summary>
    Private Function GetProtocols(ByVal catalogueNode As IPACTwareCatalogueNode) As String
        Dim protocolNames As New List(Of String)
        Dim index As Integer

        ' Required protocols come first as plain names, then each supported protocol in the
        ' "bietet %s" text. Required A and supported B give "A, bietet B".
        For index = 1 To catalogueNode.RequiredProtocols.Count
            protocolNames.Add(catalogueNode.RequiredProtocols.Item(index).Name)
        Next
        For index = 1 To catalogueNode.SupportedProtocols.Count
            protocolNames.Add(clsStringUtil.FillString(FrameText("Offers", "bietet %s"), catalogueNode.SupportedProtocols.Item(index).Name))
        Next
        Return String.Join(", ", protocolNames)
    End Function

    ''' <summary>Makes the control a part names through IPACTwareControlInformation ("[file|][Namespace.]Class").</summary>
    Private Function CreatePartControl(ByVal source As IPACTwareDescriptor, ByVal uiTyp As PACTwareEnumUserinterfaceType, ByVal typInfo As String) As IPACTwareControl
        Dim progId As String
        Dim controlAssembly As Assembly
        Dim controlType As Type

        ' The part itself names its control, and "" means it has none for this uiTyp and typInfo.
        progId = CType(source, IPACTwareControlInformation).GetUserInterfaceProgId(uiTyp, typInfo)
        ' By default the control's type is looked up in the part's own assembly.
        controlAssembly = source.GetType().Assembly
        If progId = "" Then Return Nothing
        If InStr(progId, "|") > 0 Then
            ' With "file|Class", the PWPATH placeholder in the file path is replaced with the
            ' application path, and that file's assembly is searched instead.
            controlAssembly = Assembly.LoadFrom(Replace(Split(progId, "|")(0), PWPATH, GetApplicationPath()))
            progId = Split(progId, "|")(1)
        End If
        ' A name without a dot is taken to live in the namespace named like the assembly.
        ' "ctrlErrorMsg" in an assembly named PWErrorMsg is looked up as
        ' "PWErrorMsg.ctrlErrorMsg".
        controlType = controlAssembly.GetType(If(InStr(progId, ".") > 0, progId, controlAssembly.GetName.Name & "." & progId))
        If controlType Is Nothing Then
            ' If the full name is not found, the first type in the assembly whose short name
            ' equals progId is used.
            For Each candidateType As Type In controlAssembly.GetTypes()
                If candidateType.Name = progId Then
                    controlType = candidateType
                    Exit For
                End If
            Next
        End If
        ' Activator needs a public parameterless constructor. A type that is not an
        ' IPACTwareControl gives Nothing, as does a missing type.
        Return If(controlType Is Nothing, Nothing, TryCast(Activator.CreateInstance(controlType), IPACTwareControl))
    End Function
#End Region

#Region "Menu commands"
    Private Sub NewProjectCommand()
        m_Action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK)
    End Sub

    Private Sub OpenProjectCommand()
        m_Action.OpenProject("", PACTwareEnumSaveMode.ID_SAVE_ASK)
    End Sub

    Private Sub SaveProjectCommand()
        ' An unnamed project has Name "", so Save then makes the same call as Save As.
        m_Action.SaveProject(m_Kernel.Project.Name)
    End Sub

    Private Sub SaveProjectAsCommand()
        m_Action.SaveProject("")
    End Sub

    Private Sub OpenTemplateCommand()
        m_Action.OpenTemplate(PACTwareEnumSaveMode.ID_SAVE_ASK)
    End Sub

    Private Sub SaveTemplateCommand()
        m_Action.SaveTemplate()
    End Sub

    Private Sub ScanCatalogueCommand()
        m_Action.ScanDeviceCatalogue()
    End Sub

    ''' <summary>Adds the selected catalogue device below the selected project node (at top level when none is selected).</summary>
    Private Sub AddDeviceCommand()
        ' The catalogue node's id goes as the third argument with the clipboard id empty.
        ' PasteDeviceCommand swaps the two. Each request gets a fresh refid from NewDescriptorId.
        If m_Kernel.SelectedCatalogueNode IsNot Nothing Then m_Kernel.Project.AddProjectNode(GetSelectedProjectNodeId(), "", GetDescriptorId(m_Kernel.SelectedCatalogueNode), NewDescriptorId())
    End Sub

    ''' <summary>The About window of the selected catalogue device.</summary>
    Private Sub AboutDtmCommand()
        If m_Kernel.SelectedCatalogueNode IsNot Nothing Then ShowWindow(CType(m_Kernel.SelectedCatalogueNode, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
    End Sub

    ''' <summary>The catalogue list's context menu item About DTM.</summary>
    Private Sub aboutDtmItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        AboutDtmCommand()
    End Sub

    Private Sub RemoveDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        m_Kernel.Project.RemoveProjectNode(GetDescriptorId(projectNode), NewDescriptorId())
    End Sub

    Private Sub ConnectDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        m_Kernel.Project.ConnectNode(GetDescriptorId(projectNode), False)
    End Sub

    Private Sub DisconnectDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        m_Kernel.Project.DisconnectNode(GetDescriptorId(projectNode))
    End Sub

    Private Sub UploadDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        m_Kernel.Project.UploadNode(GetDescriptorId(projectNode), False)
    End Sub

    Private Sub DownloadDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        m_Kernel.Project.DownloadNode(GetDescriptorId(projectNode), False)
    End Sub

    ''' <summary>The device's editor (its default function).</summary>
    Private Sub ParameterCommand(ByVal projectNode As IPACTwareProjectNode)
        ShowWindow(CType(projectNode, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, "")
    End Sub

    Private Sub PropertiesCommand(ByVal projectNode As IPACTwareProjectNode)
        ShowWindow(CType(projectNode, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, "")
    End Sub

    ''' <summary>Copies the device to the kernel's clipboard.</summary>
    Private Sub CopyDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        ' The kernel's clipboard is a project of its own. The copy is added to it through
        ' IPACTwareProjectInt.
        CType(m_Kernel.Clipboard, IPACTwareProjectInt).AddProjectNode(projectNode)
    End Sub

    ''' <summary>Adds the selected clipboard device below the selected project node (at top level when none is selected).</summary>
    Private Sub PasteDeviceCommand()
        If m_Kernel.SelectedClipboardNode IsNot Nothing Then m_Kernel.Project.AddProjectNode(GetSelectedProjectNodeId(), GetDescriptorId(m_Kernel.SelectedClipboardNode), "", NewDescriptorId())
    End Sub

    ''' <summary>Asks the device's new tag; an empty answer keeps it.</summary>
    Private Sub TagCommand(ByVal projectNode As IPACTwareProjectNode)
        Dim tagname As String

        tagname = InputBox(FrameText("TagPrompt", "Tag"), FrameText("ColumnDevice", "Gerät"), projectNode.Tagname)
        ' Cancel gives "", which keeps the tag. Only a node that implements IPACTwareProjectNode3
        ' can have its tag set.
        If tagname <> "" AndAlso TypeOf projectNode Is IPACTwareProjectNode3 Then CType(projectNode, IPACTwareProjectNode3).SetTagname(tagname)
    End Sub

    ''' <summary>Exchanges the device for the selected catalogue device.</summary>
    Private Sub ExchangeDeviceCommand(ByVal projectNode As IPACTwareProjectNode)
        ' Without a selected catalogue device, nothing happens.
        If m_Kernel.SelectedCatalogueNode IsNot Nothing Then CType(m_Kernel.Project, IPACTwareProject4).ExchangeProjectNode(GetDescriptorId(projectNode), GetDescriptorId(m_Kernel.SelectedCatalogueNode), NewDescriptorId())
    End Sub

    Private Sub AddPlantNodeCommand()
        AskAndAddPlantNode(Nothing)
    End Sub

    ''' <summary>Adds a plant node linked to the selected device.</summary>
    Private Sub AddLinkedPlantNodeCommand()
        If m_Kernel.SelectedProjectNode IsNot Nothing Then AskAndAddPlantNode(m_Kernel.SelectedProjectNode)
    End Sub

    ''' <summary>Asks the plant node's new caption; an empty answer keeps it.</summary>
    Private Sub RenamePlantNodeCommand(ByVal plantNode As IPACTwarePlantNode3)
        Dim caption As String

        caption = InputBox(FrameText("CaptionPrompt", "Bezeichnung"), FrameText("PlantRoot", "Anlage"), plantNode.Caption)
        If caption <> "" Then
            ' The caption is set on the node directly, and the trees are redrawn here.
            plantNode.Caption = caption
            RefreshLater()
        End If
    End Sub

    ''' <summary>Moves the plant node before its previous sibling.</summary>
    Private Sub MovePlantNodeUpCommand(ByVal plantNode As IPACTwarePlantNode3)
        ' The new Previous is the node's Previous.Previous. For siblings A, B, C, moving C gives
        ' A, C, B, and moving B makes it first. The first node has no Previous and stays put.
        If plantNode.Previous IsNot Nothing Then Plant.MovePlantNode(plantNode.Parent, plantNode.Previous.Previous, plantNode, "")
    End Sub

    Private Sub RemovePlantNodeCommand(ByVal plantNode As IPACTwarePlantNode3)
        Plant.RemovePlantNode(plantNode, "")
    End Sub

    ''' <summary>The add-in's About window (Help menu).</summary>
    Private Sub AboutAddinCommand(ByVal addin As IPACTwareAddinKernel)
        ' Unlike a device's About window, an add-in's About window is modal.
        ShowModalWindow(CType(addin, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
    End Sub
#End Region

#Region "Menu, tree and list events"
    ''' <summary>The View menu holds the add-ins' view menus.</summary>
    Private Sub m_ViewMenu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        AddAddinMenus(m_ViewMenu.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing)
    End Sub

    ''' <summary>The Project menu holds the add-ins' project menus for the selected project node.</summary>
    Private Sub m_ProjectMenu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        AddAddinMenus(m_ProjectMenu.DropDownItems, PACTwareEnumMenuTyp.ID_MENU_PROJECT, m_Kernel.SelectedProjectNode)
    End Sub

    Private Sub m_ProjectTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        ' Selecting the project root, which has no Tag, clears the kernel's selection.
        m_Kernel.SelectedProjectNode = TryCast(e.Node.Tag, IPACTwareProjectNode)
    End Sub

    ''' <summary>A right click on a device selects it and shows its device menu.</summary>
    Private Sub m_ProjectTree_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs)
        ' Only nodes with a Tag, that is devices, get the popup. The root node does not.
        If e.Button = MouseButtons.Right AndAlso e.Node.Tag IsNot Nothing Then
            ' Selecting first makes the kernel's selected node, set through AfterSelect, the one
            ' the popup is for.
            m_ProjectTree.SelectedNode = e.Node
            ShowDeviceMenu(CType(e.Node.Tag, IPACTwareProjectNode))
        End If
    End Sub

    ''' <summary>A node of either tree is dragged to be moved.</summary>
    Private Sub Tree_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs)
        ' The dragged data is the TreeNode itself. The drop handlers read its Tag.
        CType(sender, TreeView).DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    Private Sub Tree_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Any drop is accepted while dragging. The drop handlers decide what really moves.
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>A device dropped on a node is moved below it; on the project root: top level.</summary>
    Private Sub m_ProjectTree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim draggedNode As IPACTwareProjectNode
        Dim targetTreeNode As TreeNode

        ' A node from the other tree, or the root node, gives Nothing here, and the drop is
        ' ignored.
        draggedNode = TryCast(TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)?.Tag, IPACTwareProjectNode)
        ' The drop point comes in screen coordinates and must be made client coordinates before
        ' the hit test.
        targetTreeNode = m_ProjectTree.GetNodeAt(m_ProjectTree.PointToClient(New Point(e.X, e.Y)))
        ' Dropping a device on itself does nothing. Dropping on the root moves it to top level,
        ' because the root's Tag is Nothing.
        If draggedNode IsNot Nothing AndAlso targetTreeNode IsNot Nothing AndAlso targetTreeNode.Tag IsNot draggedNode Then
            m_Kernel.Project.MoveProjectNode(GetDescriptorId(draggedNode), If(targetTreeNode.Tag Is Nothing, "", GetDescriptorId(targetTreeNode.Tag)))
        End If
    End Sub

    Private Sub m_PlantTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        CType(m_Kernel, IPACTwareKernel3).SelectedPlantNode = TryCast(e.Node.Tag, IPACTwarePlantNode3)
    End Sub

    ''' <summary>A plant node dropped on a node becomes its last child; on the plant root: top level.</summary>
    Private Sub m_PlantTree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim draggedNode As IPACTwarePlantNode3
        Dim targetTreeNode As TreeNode

        draggedNode = TryCast(TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)?.Tag, IPACTwarePlantNode3)
        targetTreeNode = m_PlantTree.GetNodeAt(m_PlantTree.PointToClient(New Point(e.X, e.Y)))
        If draggedNode IsNot Nothing AndAlso targetTreeNode IsNot Nothing Then
            ' The target's last child becomes Previous, so the dragged node is appended. The root
            ' has no Tag, which means top level.
            Plant.MovePlantNode(TryCast(targetTreeNode.Tag, IPACTwarePlantNode3), GetLastChildPlantNode(targetTreeNode), draggedNode, "")
        End If
    End Sub

    Private Sub m_CatalogueList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty selection leaves the kernel's selected catalogue node as it was.
        If m_CatalogueList.SelectedItems.Count > 0 Then m_Kernel.SelectedCatalogueNode = CType(m_CatalogueList.SelectedItems(0).Tag, IPACTwareCatalogueNode)
    End Sub
#End Region

#Region "Windows"
    ''' <summary>A new window of the frame, counted in the window collection; a source with window events gets them.</summary>
    Private Function NewWindow(ByVal source As IPACTwareDescriptor, ByVal windowTyp As PACTwareEnumWindowTyp, ByVal uiTyp As PACTwareEnumUserinterfaceType, _
                               ByVal typInfo As String, ByVal partControl As IPACTwareControl, ByVal title As String) As frmWindow
        Dim window As New frmWindow(Me, source, windowTyp, uiTyp, typInfo, partControl) With {.Text = title}
        ' The window is in the collection before OnAdd, so sinks already find it through Count and
        ' Item.
        m_Windows.Add(window)
        Raise(m_WindowCollectionSinks, Sub(sink) sink.OnAdd(window.id))
        ' A source with window events, for example a ShowProgressWindow caller, gets OnLoad and
        ' the other window events for this window.
        If TypeOf source Is IPACTwareWindowEvents Then window.AddEventSink(CType(source, IPACTwareWindowEvents))
        Return window
    End Function

    ''' <summary>Takes the window out of the window collection (once).</summary>
    Friend Sub RemoveWindow(ByVal window As frmWindow)
        ' List.Remove returns False for a window already removed, so OnRemove is raised only once
        ' per window.
        If m_Windows.Remove(window) Then Raise(m_WindowCollectionSinks, Sub(sink) sink.OnRemove(window.id))
    End Sub

    ''' <summary>Opens source's control in a window (MDI child, or modal until closed); returns the window id.</summary>
    Private Function OpenWindow(ByVal source As IPACTwareDescriptor, ByVal uiTyp As PACTwareEnumUserinterfaceType, ByVal typInfo As String, ByVal modal As Boolean) As String
        Dim allowedArgs As New clsAllowedEventArgs(source, uiTyp, typInfo)
        Dim existingWindow As frmWindow = Nothing
        Dim partControl As IPACTwareControl
        Dim window As frmWindow
        Dim initialised As Boolean

        If modal Then
            ' Allowed starts as True, so the window opens unless a handler refuses it. Then "" is
            ' returned.
            RaiseEvent ShowModalWindowAllowed(Me, allowedArgs)
        Else
            RaiseEvent ShowWindowAllowed(Me, allowedArgs)
        End If
        If Not allowedArgs.Allowed Then Return ""
        ' Only add-ins reuse an open MDI window. Modal windows and device windows are always made
        ' new here.
        If Not modal AndAlso TypeOf source Is IPACTwareAddinKernel Then existingWindow = FindMdiWindow(source, uiTyp, typInfo)
        ' an add-in's window asked for again comes to the front (device windows refuse a second one themselves)
        If existingWindow IsNot Nothing Then
            CType(existingWindow, IPACTwareWindow).Show()
            Return existingWindow.id
        End If
        partControl = CreatePartControl(source, uiTyp, typInfo)
        ' A source that names no control, or names one that cannot be created, gets "" and no
        ' window.
        If partControl Is Nothing Then Return ""
        window = NewWindow(source, If(modal, PACTwareEnumWindowTyp.ID_WINDOW_MODAL, PACTwareEnumWindowTyp.ID_WINDOW_MDI), uiTyp, typInfo, partControl, "")
        Try
            ' If Initialise returns False or throws, the window leaves the collection and is
            ' disposed. An exception still reaches the caller after that.
            initialised = partControl.Initialise(window, source, uiTyp, typInfo)
        Finally
            If Not initialised Then
                RemoveWindow(window)
                window.Dispose()
            End If
        End Try
        If Not initialised Then Return ""
        ' A new window starts in the frame's current language.
        window.Language = m_Language
        If modal Then
            AddHandler window.Shown, AddressOf ModalWindow_Shown
            ' RunModal returns only after the window has closed and been disposed, so a modal
            ' caller gets the id of a window that is already gone.
            RunModal(window)
        Else
            AddHandler window.Shown, AddressOf MdiWindow_Shown
            ' MdiParent must be set before Show, so the window opens inside the frame.
            window.MdiParent = Me
            window.Show()
        End If
        Return window.id
    End Function

    ''' <summary>The open MDI window of source with uiTyp and typInfo; Nothing if there is none.</summary>
    Private Function FindMdiWindow(ByVal source As IPACTwareDescriptor, ByVal uiTyp As PACTwareEnumUserinterfaceType, ByVal typInfo As String) As frmWindow
        For Each window As frmWindow In m_Windows
            ' The source is matched by reference, together with uiTyp, typInfo and the MDI window
            ' type. The first match in m_Windows wins.
            If window.Source Is source AndAlso window.UiTyp = uiTyp AndAlso window.UiTypInfo = typInfo AndAlso window.WindowTyp = PACTwareEnumWindowTyp.ID_WINDOW_MDI Then Return window
        Next
        Return Nothing
    End Function

    Private Sub ModalWindow_Shown(ByVal sender As Object, ByVal e As EventArgs)
        Dim window As frmWindow = CType(sender, frmWindow)
        ' These Shown handlers tell the UI kernel sinks only once the window is on screen.
        Raise(m_UIKernelSinks, Sub(sink) sink.OnShowModalWindow(window.id, window))
    End Sub

    Private Sub MdiWindow_Shown(ByVal sender As Object, ByVal e As EventArgs)
        Dim window As frmWindow = CType(sender, frmWindow)
        Raise(m_UIKernelSinks, Sub(sink) sink.OnShowWindow(window.id, window))
    End Sub

    Private Sub ProgressWindow_Shown(ByVal sender As Object, ByVal e As EventArgs)
        Dim window As frmWindow = CType(sender, frmWindow)
        Raise(m_UIKernelSinks, Sub(sink) sink.OnShowProgressWindow(window.id, window))
    End Sub

    ''' <summary>Shows the window modally (above the frame once it is visible), then removes and disposes it.</summary>
    Private Sub RunModal(ByVal window As frmWindow)
        ' The frame becomes the owner only once it is visible. Before that, the dialog opens
        ' without an owner.
        If Visible Then
            window.ShowDialog(Me)
        Else
            window.ShowDialog()
        End If
        ' A modal or progress window leaves the collection here, after ShowDialog returns.
        RemoveWindow(window)
        window.Dispose()
    End Sub

    Public ReadOnly Property Count As Integer Implements IPACTwareWindowCollection.Count
        Get
            Return m_Windows.Count
        End Get
    End Property

    ''' <summary>By 1-based number or by id (case-insensitive); Nothing if not there.</summary>
    Public Function Item(ByVal index As Object) As IPACTwareWindow Implements IPACTwareWindowCollection.Item
        Dim number As Integer

        ' A string is taken as a window id, matched ignoring case. Anything else goes through CInt
        ' as a 1-based number.
        If TypeOf index Is String Then
            For Each window As frmWindow In m_Windows
                If String.Equals(window.id, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return window
            Next
            Return Nothing
        End If
        number = CInt(index)
        ' Item(1) is m_Windows(0). Item(0), or a number past Count, gives Nothing.
        Return If(number >= 1 AndAlso number <= m_Windows.Count, m_Windows(number - 1), Nothing)
    End Function

    Public Function AddEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.AddEventSink
        Return AddEventSinkTo(m_WindowCollectionSinks, sink)
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.RemoveEventSink
        Return m_WindowCollectionSinks.Remove(sink)
    End Function
#End Region

#Region "IPACTwareUIKernel, IPACTwareUIKernel3, IPACTwareUIKernelAction"
    Public Event ShowWindowAllowed As ShowWindowAllowedEventHandler Implements IPACTwareUIKernel.ShowWindowAllowed
    Public Event ShowModalWindowAllowed As ShowWindowAllowedEventHandler Implements IPACTwareUIKernel.ShowModalWindowAllowed
    Public Event ShowNonModalProgressWindowAllowed As ShowNonModalProgressWindowEventHandler Implements IPACTwareUIKernel.ShowNonModalProgressWindowAllowed
    Public Event ShowMessageBoxAllowed As ShowMessageBoxAllowedEventHandler Implements IPACTwareUIKernel.ShowMessageBoxAllowed
    Public Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler Implements IPACTwareUIKernelAction.OnExchangeProjectNode

    ''' <summary>Adds sink to sinks unless it is Nothing or there already.</summary>
    Friend Shared Function AddEventSinkTo(Of T)(ByVal sinks As List(Of T), ByVal sink As T) As Boolean
        ' Contains uses Equals, so adding the same sink twice returns False the second time.
        If sink Is Nothing OrElse sinks.Contains(sink) Then Return False
        sinks.Add(sink)
        Return True
    End Function

    ''' <summary>Calls each sink (on a copy of the list, so that a sink may remove itself).</summary>
    Friend Shared Sub Raise(Of T)(ByVal sinks As List(Of T), ByVal callSink As Action(Of T))
        ' Working on a copy lets a sink add or remove sinks while the event is raised.
        For Each sink As T In sinks.ToArray()
            callSink(sink)
        Next
    End Sub

    Public Function AddEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.AddEventSink
        Return AddEventSinkTo(m_UIKernelSinks, sink)
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.RemoveEventSink
        Return m_UIKernelSinks.Remove(sink)
    End Function

    Public Function AddEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.AddEventSink3
        Return AddEventSinkTo(m_UIKernelSinks3, sink)
    End Function

    Public Function RemoveEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.RemoveEventSink3
        Return m_UIKernelSinks3.Remove(sink)
    End Function

    Public Function PACTwareKernel() As IPACTwareKernel Implements IPACTwareUIKernel.PACTwareKernel
        Return m_Kernel
    End Function

    Public ReadOnly Property Language As Integer Implements IPACTwareUIKernel.Language
        Get
            Return m_Language
        End Get
    End Property

    Public Function ShowWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowWindow
        If InvokeRequired Then
            ' From another thread, the call is run on the UI thread with Invoke. The caller waits
            ' for it and gets its result.
            Return CStr(Invoke(New Func(Of IPACTwareDescriptor, PACTwareEnumUserinterfaceType, String, String)(AddressOf ShowWindow), src, uityp, typinfo))
        End If
        Return OpenWindow(src, uityp, typinfo, False)
    End Function

    Public Function ShowModalWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowModalWindow
        If InvokeRequired Then
            Return CStr(Invoke(New Func(Of IPACTwareDescriptor, PACTwareEnumUserinterfaceType, String, String)(AddressOf ShowModalWindow), src, uityp, typinfo))
        End If
        Return OpenWindow(src, uityp, typinfo, True)
    End Function

    ''' <summary>typ: buttons, icon and default button as Win32 MB_ flags; returns the Win32 IDOK..IDNO.</summary>
    Public Function ShowMessageBox(ByVal src As IPACTwareDescriptor, ByVal message As String, ByVal Title As String, ByVal typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
        Dim allowedArgs As clsAllowedEventArgs

        If InvokeRequired Then
            Return CType(Invoke(New Func(Of IPACTwareDescriptor, String, String, PACTwareEnumMessageTypes, PACTwareEnumMessageReturn)(AddressOf ShowMessageBox), src, message, Title, typ), PACTwareEnumMessageReturn)
        End If
        allowedArgs = New clsAllowedEventArgs(src, message:=message, title:=Title, messageTyp:=typ)
        RaiseEvent ShowMessageBoxAllowed(Me, allowedArgs)
        ' A handler that answers the box itself sets Handled and MessageReturn. A refusal returns
        ' MessageReturn too.
        If allowedArgs.Handled OrElse Not allowedArgs.Allowed Then Return allowedArgs.MessageReturn
        ' typ is split by its bits. &H124 gives buttons 4 (YesNo), icon &H20 (Question) and
        ' default button &H100 (Button2). The DialogResult value is returned as it is.
        Return CType(MessageBox.Show(If(Visible, Me, Nothing), message, Title, CType(typ And &HF, MessageBoxButtons), CType(typ And &HF0, MessageBoxIcon), CType(typ And &HF00, MessageBoxDefaultButton)), PACTwareEnumMessageReturn)
    End Function

    ''' <summary>Popup of the node's menus and the add-ins' project menus; returns the seqid of OnShowDeviceMenu.</summary>
    Public Function ShowDeviceMenu(ByVal node As IPACTwareProjectNode) As String Implements IPACTwareUIKernel.ShowDeviceMenu
        Dim sequenceId As String
        Dim deviceMenu As ContextMenuStrip

        If InvokeRequired Then
            Return CStr(Invoke(New Func(Of IPACTwareProjectNode, String)(AddressOf ShowDeviceMenu), node))
        End If
        ' Each popup gets a new sequence id. Every item in it passes that id to OnShowDeviceMenu
        ' when clicked.
        sequenceId = NewDescriptorId()
        deviceMenu = New ContextMenuStrip
        ' The node's menus come in this order: main, additional, print. A kind that throws is
        ' shown, and the others still appear.
        For Each menuTyp As PACTwareEnumMenuTyp In {PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN, PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL, PACTwareEnumMenuTyp.ID_MENU_DEVICE_PRINT}
            Try
                ' Device menu items open a window of the node itself, with the item's uiTyp and
                ' typInfo.
                AddPartMenu(deviceMenu.Items, CType(node, IPACTwareProjectNodeInt).GetMenu(menuTyp), Sub(menuItem) ShowWindow(CType(node, IPACTwareDescriptor), menuItem.UiTyp, menuItem.UiTypInfo), sequenceId)
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Next
        AddAddinMenus(deviceMenu.Items, PACTwareEnumMenuTyp.ID_MENU_PROJECT, node, sequenceId)
        ' Show returns at once, so the sequence id is returned before any item is clicked.
        deviceMenu.Show(Cursor.Position)
        Return sequenceId
    End Function

    ''' <summary>The frame's own modal progress window; src gets OnLoad once it is shown and does its work there.</summary>
    Public Function ShowProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowProgressWindow
        Dim window As frmWindow

        If InvokeRequired Then
            Return CStr(Invoke(New Func(Of IPACTwareDescriptor, String, String)(AddressOf ShowProgressWindow), src, title))
        End If
        ' No Allowed event is raised here. The window is modal, and the id is returned after it
        ' has closed.
        window = NewWindow(src, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        AddHandler window.Shown, AddressOf ProgressWindow_Shown
        RunModal(window)
        Return window.id
    End Function

    ''' <summary>A progress window that does not block the frame, unless a handler of ShowNonModalProgressWindowAllowed refuses it ("").</summary>
    Public Function ShowNonModalProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowNonModalProgressWindow
        Dim allowedArgs As clsAllowedEventArgs
        Dim window As frmWindow

        If InvokeRequired Then
            Return CStr(Invoke(New Func(Of IPACTwareDescriptor, String, String)(AddressOf ShowNonModalProgressWindow), src, title))
        End If
        allowedArgs = New clsAllowedEventArgs(src, title:=title)
        RaiseEvent ShowNonModalProgressWindowAllowed(Me, allowedArgs)
        If Not allowedArgs.Allowed Then Return ""
        ' The window is owned by the frame but does not block it. It stays in m_Windows after this
        ' call returns.
        window = NewWindow(src, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        window.Show(Me)
        Return window.id
    End Function

    Public Function GetWindowControl(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As IPACTwareWindow Implements IPACTwareUIKernel.GetWindowControl
        Return Nothing
    End Function

    Public Function ShowPlantNodeMenu(ByVal node As IPACTwarePlantNode3) As String Implements IPACTwareUIKernel3.ShowPlantNodeMenu
        Return ""
    End Function

    ''' <summary>Runs the providers one by one in a progress window, then raises OnStartAsyncAction once.</summary>
    Public Function StartAsyncAction(ByVal refid As String, ByVal title As String, ByVal actioncol As IPACTwareAsyncActionProviderCollection) As Boolean Implements IPACTwareUIKernel3.StartAsyncAction
        Dim asyncActionRun As clsAsyncActionRun
        Dim window As frmWindow

        If InvokeRequired Then
            Return CBool(Invoke(New Func(Of String, String, IPACTwareAsyncActionProviderCollection, Boolean)(AddressOf StartAsyncAction), refid, title, actioncol))
        End If
        ' A missing collection, or a run already going on, returns False with no window.
        If actioncol Is Nothing OrElse m_AsyncActionRun IsNot Nothing Then Return False
        m_AsyncActionRun = New clsAsyncActionRun(Me, refid, actioncol)
        ' A local copy is kept because the field is cleared in Finally, before Success is read.
        asyncActionRun = m_AsyncActionRun
        window = NewWindow(Me, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, 0, "", Nothing, title)
        ' The window's source is the frame. The run object gets the window events and does its
        ' work in OnLoad.
        window.AddEventSink(asyncActionRun)
        Try
            RunModal(window)
        Finally
            ' The field is cleared even if the modal run throws, so later refreshes, ticks and
            ' async actions are not held back.
            m_AsyncActionRun = Nothing
        End Try
        Raise(m_UIKernelSinks3, Sub(sink) sink.OnStartAsyncAction(refid, asyncActionRun.Success))
        ' True means the run took place. Whether it succeeded, sinks learn from
        ' OnStartAsyncAction.
        Return True
    End Function

    ''' <summary>A running provider's message: the text of the progress window.</summary>
    Private Sub OnMessage(ByVal refid As String, ByVal message As String) Implements IPACTwareAsyncActionEvents.OnMessage
        ' Messages arriving before the progress window is loaded, or when no run is going on, are
        ' dropped.
        If m_AsyncActionRun IsNot Nothing AndAlso m_AsyncActionRun.ProgressWindow IsNot Nothing Then m_AsyncActionRun.ProgressWindow.OnProgress(-1, message)
    End Sub

    Private Sub OnEndAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareAsyncActionEvents.OnEndAction
        ' refid is not checked, so the end goes to whichever run is current.
        If m_AsyncActionRun IsNot Nothing Then m_AsyncActionRun.EndAction(success)
    End Sub

    ''' <summary>Selects the project node and shows its window of uityp.</summary>
    Public Function DoProjectNodeAction(ByVal projectnode As IPACTwareProjectNode, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernelAction.DoProjectNodeAction
        ' The node is selected first, so the kernel's selection matches the window being opened.
        m_Kernel.SelectedProjectNode = projectnode
        Return ShowWindow(CType(projectnode, IPACTwareDescriptor), uityp, typinfo)
    End Function

    Public Function ExchangeProjectNode(ByVal prjnod As IPACTwareProjectNode, ByVal refid As String) As Boolean Implements IPACTwareUIKernelAction.ExchangeProjectNode
        Return False
    End Function
#End Region

#Region "IPACTwareGUIThreadInvoker: Nothing once the window is gone (callers then run inline)"
    Private Function GuiThreadBeginInvoke(ByVal method As [Delegate]) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return GuiThreadBeginInvoke(method, Nothing)
    End Function

    Private Function GuiThreadBeginInvoke(ByVal method As [Delegate], ByVal arguments() As Object) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        ' The check applies only to BeginInvoke. The Invoke variants below pass the call straight
        ' to Control.Invoke, which runs it on the UI thread and waits.
        Return If(IsHandleCreated AndAlso Not IsDisposed, MyBase.BeginInvoke(method, arguments), Nothing)
    End Function

    Private Function GuiThreadInvoke(ByVal method As [Delegate]) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return MyBase.Invoke(method)
    End Function

    Private Function GuiThreadInvoke(ByVal method As [Delegate], ByVal arguments() As Object) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return MyBase.Invoke(method, arguments)
    End Function
#End Region

#Region "IPACTwareProgramParameter, IPACTwareAddinCollection, IPACTwareDescriptor"
    ''' <summary>A new sink gets the current program parameters at once.</summary>
    Public Function AddEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.AddEventSink
        If Not AddEventSinkTo(m_ParameterSinks, sink) Then Return False
        ' A new sink gets the current parameters right away, so it never starts without them.
        sink.OnSetParameter(m_ProgramParameter)
        Return True
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.RemoveEventSink
        Return m_ParameterSinks.Remove(sink)
    End Function

    Public Function GetParameter() As String Implements IPACTwareProgramParameter.GetParameter
        Return m_ProgramParameter
    End Function

    ''' <summary>Sets the program parameters when every sink finds them valid, then tells the sinks.</summary>
    Public Function SetParameter(ByVal xmlstream As String) As Boolean Implements IPACTwareProgramParameter.SetParameter
        ' Every sink must accept the new value before anything changes. With three sinks of which
        ' the second refuses, the third is not asked and the old value stays.
        For Each sink As IPACTwareProgramParameterEvents In m_ParameterSinks.ToArray()
            If Not sink.SetParameterValid(xmlstream) Then Return False
        Next
        ' Stored before the sinks are told, so a sink calling GetParameter from OnSetParameter
        ' already sees the new value.
        m_ProgramParameter = xmlstream
        Raise(m_ParameterSinks, Sub(sink) sink.OnSetParameter(xmlstream))
        Return True
    End Function

    Private ReadOnly Property AddinCount As Integer Implements IPACTwareAddinCollection.Count
        Get
            Return m_Addins.Count
        End Get
    End Property

    Private Function AddinItem(ByVal descriptorId As String) As IPACTwareDescriptor Implements IPACTwareAddinCollection.Item
        Dim addin As IPACTwareAddinKernel = Nothing
        ' The lookup ignores case. An unknown id, or an add-in without IPACTwareDescriptor, gives
        ' Nothing.
        Return If(m_Addins.TryGetValue(descriptorId, addin), TryCast(addin, IPACTwareDescriptor), Nothing)
    End Function

    Public ReadOnly Property id As String Implements IPACTwareDescriptor.id
        Get
            ' A constant id, the same on every run.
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
        ' 300000 ms is five minutes. The Windows Forms timer ticks on the UI thread, between the
        ' other event handlers.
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
            ' While a project loads, or while a save or its question is open in a modal window,
            ' the tick writes nothing and waits for the next one.
            If m_AsyncActionRun IsNot Nothing Then Exit Sub
            If IsModalWindowOpen() Then Exit Sub
            If m_Kernel.Project.Changed OrElse Plant.Changed Then
                projectName = GetSafeCopyProjectName()
                ' When the name changed since the last write, for example after Save As or after
                ' an unnamed project got a name, the old copy is removed first.
                If projectName <> m_SafeCopyProjectName Then RemoveSafeCopy()
                ' The name is recorded only when the write succeeds. After a failed write, the
                ' next tick tries again.
                If m_Action.SaveProject(projectName, True) Then m_SafeCopyProjectName = projectName
            Else
                RemoveSafeCopy()
            End If
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>Whether a modal or progress window of the frame is open.</summary>
    Private Function IsModalWindowOpen() As Boolean
        Dim window As frmWindow

        IsModalWindowOpen = False
        For Each window In m_Windows
            ' Any non-MDI window counts, including a non-modal progress window.
            If window.WindowTyp <> PACTwareEnumWindowTyp.ID_WINDOW_MDI Then IsModalWindowOpen = True
        Next
    End Function

    ''' <summary>
    ''' The project's name; for an unnamed project the file in the common settings folder that the kernel takes for
    ''' it, so that its copy can still be removed once the project has a name.
    ''' </summary>
    Private Function GetSafeCopyProjectName() As String
        GetSafeCopyProjectName = m_Kernel.Project.Name
        ' Every unnamed project uses the same SAFECOPY.PW4 file.
        If GetSafeCopyProjectName = "" Then GetSafeCopyProjectName = New clsPACTware().CommonAppSettingsPath & "SAFECOPY.PW4"
    End Function

    ''' <summary>Removes the safe copy written last, if there is one.</summary>
    Private Sub RemoveSafeCopy()
        If m_SafeCopyProjectName = "" Then Exit Sub
        ' The name is cleared only when the removal succeeds. A copy that could not be removed is
        ' tried again at the next tick or event.
        If m_Action.KillSaveCopy(m_SafeCopyProjectName) Then m_SafeCopyProjectName = ""
    End Sub

    ''' <summary>Removes the safe copy once neither the project nor the plant is changed (saved, new, opened, discarded).</summary>
    Private Sub RemoveSafeCopyWhenUnchanged()
        Try
            If m_SafeCopyProjectName = "" Then Exit Sub
            ' The copy stays as long as either the project or the plant still has changes.
            If m_Kernel.Project.Changed Then Exit Sub
            If Plant.Changed Then Exit Sub
            RemoveSafeCopy()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
#End Region

#Region "Project, plant and action events: keep the trees, the title and the catalogue current"
    Private Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements IPACTwareProjectEvents.AddProjectNodeValid
        ' These Valid handlers all return True: the frame never vetoes an action of the kernel.
        Return True
    End Function

    Private Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements IPACTwareProjectEvents.RemoveProjectNodeValid
        Return True
    End Function

    Private Function DisconnectNodeValid(ByVal id As String) As Boolean Implements IPACTwareProjectEvents.DisconnectNodeValid
        Return True
    End Function

    Private Function ScanDeviceCatalogueValid() As Boolean Implements IPACTwareActionEvents.ScanDeviceCatalogueValid
        Return True
    End Function

    Private Function AddPlantNodeValid(ByVal refid As String, ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, _
                                       ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode) As Boolean Implements IPACTwarePlantEvents3.AddPlantNodeValid
        Return True
    End Function

    Private Function RemovePlantNodeValid(ByVal refid As String, ByVal node As IPACTwarePlantNode3) As Boolean Implements IPACTwarePlantEvents3.RemovePlantNodeValid
        Return True
    End Function

    ''' <summary>The project or the plant is changed or unchanged: the safe copy goes once neither is changed; the trees and the title refresh.</summary>
    Private Sub OnProjectOrPlantChanged(ByVal changed As Boolean) Implements IPACTwareProjectEvents.OnChanged, IPACTwarePlantEvents3.OnChanged
        ' One method serves both the project's and the plant's OnChanged events. The changed
        ' argument is not used: the project's and plant's Changed flags are read instead.
        RemoveSafeCopyWhenUnchanged()
        RefreshLater()
    End Sub

    Private Sub OnOpenProject(ByVal success As Boolean) Implements IPACTwareActionEvents.OnOpenProject
        RemoveSafeCopyWhenUnchanged()
        RefreshLater()
    End Sub

    Private Sub OnNewProject(ByVal success As Boolean) Implements IPACTwareActionEvents.OnNewProject
        RemoveSafeCopyWhenUnchanged()
        RefreshLater()
    End Sub

    Private Sub OnSaveProject() Implements IPACTwareActionEvents.OnSaveProject
        RefreshLater()
    End Sub

    Private Sub OnConnectNode(ByVal id As String) Implements IPACTwareProjectEvents.OnConnectNode
        RefreshLater()
    End Sub

    Private Sub OnDisconnectNode(ByVal id As String) Implements IPACTwareProjectEvents.OnDisconnectNode
        RefreshLater()
    End Sub

    Private Sub OnProjectNameChanged(ByVal name As String) Implements IPACTwareProjectEvents.OnProjectNameChanged
        RefreshLater()
    End Sub

    Private Sub OnAddProjectNode(ByVal refid As String, ByVal id As String) Implements IPACTwareProjectEvents.OnAddProjectNode
        RefreshLater()
    End Sub

    Private Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String) Implements IPACTwareProjectEvents.OnRemoveProjectNode
        RefreshLater()
    End Sub

    Private Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnDownloadNode
        RefreshLater()
    End Sub

    Private Sub OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnUploadNode
        RefreshLater()
    End Sub

    Private Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnSaveProjectNode
        RefreshLater()
    End Sub

    Private Sub OnChangeState(ByVal id As String, ByVal state As Boolean) Implements IPACTwareActionEvents.OnChangeState
        RefreshLater()
    End Sub

    Private Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String) Implements IPACTwareProjectEvents.OnMoveProjectNode
        RefreshLater()
    End Sub

    Private Sub OnAddPlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean) Implements IPACTwarePlantEvents3.OnAddPlantNode
        RefreshLater()
    End Sub

    Private Sub OnMovePlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean) Implements IPACTwarePlantEvents3.OnMovePlantNode
        RefreshLater()
    End Sub

    Private Sub OnRemovePlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean) Implements IPACTwarePlantEvents3.OnRemovePlantNode
        RefreshLater()
    End Sub

    Private Sub OnOnlineState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeOnlineState) Implements IPACTwareProjectNodeEvents.OnOnlineState
        RefreshLater()
    End Sub

    Private Sub OnCaption(ByVal descriptor As IPACTwareDescriptor, ByVal caption As String) Implements IPACTwareProjectNodeEvents.OnCaption
        RefreshLater()
    End Sub

    Private Sub OnVisible(ByVal descriptor As IPACTwareDescriptor, ByVal visible As Boolean) Implements IPACTwareProjectNodeEvents.OnVisible
        RefreshLater()
    End Sub

    Private Sub OnIcon(ByVal descriptor As IPACTwareDescriptor, ByVal icon As Icon) Implements IPACTwareProjectNodeEvents.OnIcon
    End Sub

    Private Sub OnChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeChangeState) Implements IPACTwareProjectNodeEvents.OnChangeState
    End Sub

    Private Sub OnScanDeviceCatalogue(ByVal success As Boolean) Implements IPACTwareActionEvents.OnScanDeviceCatalgue
        ' The catalogue refresh is posted rather than run at once, in the same way RefreshLater
        ' posts the tree refresh.
        BeginInvoke(New MethodInvoker(AddressOf RefreshCatalogue))
    End Sub
#End Region
End Class
