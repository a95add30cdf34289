' Holds the device catalogue nodes and stores them in PACTWARE.CAT in the common application
' settings folder. SaveCatalogue writes each node's id, version, device object id and persistent
' data blob as XML. LoadCatalogue parses the file and checks its format version, then opens a
' progress window with this object as its event sink. The window's OnLoad runs ReadCatalogue,
' which rebuilds the collection by asking each node's device object to recreate the node from its
' blob. ReadCatalogue reports progress and stops if the user cancels. m_LoadStarted stops the
' window from closing while reading is under way, and m_Cancel carries a cancel back to
' LoadCatalogue.
Option Explicit On
Option Compare Binary

Imports PWID
Imports PWUtil4

Public Class clsCatalogueNodeCollection
    Inherits PWUtil4.clsPWBase
    Implements IPACTwareCatalogueNodeCollection
    Implements IPACTwareWindowEvents


    ''' <summary>
    ''' Written into the Version attribute and compared on load. A file holding any other value is
    ''' rejected, so changing this constant invalidates existing catalogue files.
    ''' </summary>
    Private Const CCATALOGUE_VERSION As String = "6"
    Private Const CCAT_ROOT As String = "PACTwareCatalogue"
    Private Const CCAT_MAIN As String = "PACTware"
    Private Const CCAT_VERSION As String = "Version"
    Private Const CCAT_CREATORVERSION As String = "CreatorVersion"
    Private Const CCAT_CREATOR As String = "Creator"
    Private Const CXML_DEVICEOBJECTID As String = "DeviceObjectId"

    ''' <summary>
    ''' Keyed by descriptor id. ReadCatalogue replaces it with a new instance, so any nodes added
    ''' earlier are dropped on load.
    ''' </summary>
    Private m_CatalogueNodeCol As PWUtil4.clsCollection = New PWUtil4.clsCollection()
    ''' <summary>
    ''' Set in OnLoad and cleared in OnUnload. SetState reports progress through it, and
    ''' ReadCatalogue closes it when done.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow
    ''' <summary>
    ''' Exists only during LoadCatalogue. ReadCatalogue reads it from within the progress window's
    ''' OnLoad, before LoadCatalogue sets it back to Nothing.
    ''' </summary>
    Private m_Xml As clsXml


    ''' <summary>
    ''' Denominator for the progress percentage; it holds the number of child nodes under Nodes.
    ''' </summary>
    Private m_MaxVal As Long
    ''' <summary>
    ''' Becomes True when the window reports cancel or no window is present. After that, SetState
    ''' returns False without asking the window again, until ReadCatalogue resets the flag.
    ''' </summary>
    Private m_Cancel As Boolean
    ''' <summary>
    ''' True from just before the progress window opens until ReadCatalogue finishes or fails.
    ''' UnloadValid refuses to let the window close while it is set.
    ''' </summary>
    Private m_LoadStarted As Boolean
#Region "abstracte Methoden"
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean = False
        ret = True

        If ret Then
            m_CatalogueNodeCol = Nothing
        End If
        Return ret
    End Function
#End Region

#Region "Statusanzeige"
    Private WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends percent = Value / m_MaxVal * 100 to the window; for the 3rd of 12 nodes that is 25.
    ''' DoEvents keeps the window responsive so a cancel click is processed. The return value is
    ''' False once reading should stop.
    ''' </summary>
    Private Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean
        If m_Cancel Then
            Return False
        End If

        If Not m_PWWindow Is Nothing Then
            m_Cancel = Not m_PWWindow.OnProgress(CSng((Value / m_MaxVal) * 100), statestr)
        Else
            m_Cancel = True
        End If

        System.Windows.Forms.Application.DoEvents()
        Return Not m_Cancel
    End Function
#End Region

#Region "private Methoden"

    Private Sub ReadCatalogue()
        Dim line As String
        Dim ndata As Xml.XmlElement
        Dim DevObj As IPACTwareDeviceInt
        Dim Do_col As IPACTwareDeviceCollection
        Dim doID As String
        Dim nele As Xml.XmlElement
        Dim l As Long
        Dim root As Xml.XmlElement

        Try
            TraceIn()
            m_Cancel = False
            ' Device objects are looked up by the DeviceObjectId stored with each node.
            Do_col = PWBOInt.DeviceObjects()
            m_CatalogueNodeCol = New clsCollection
            root = m_Xml.GetFirstElement("PACTwareCatalogue/Nodes")
            ' Counts every child node, while the loop walks only elements, so the last percentage
            ' may stay below 100.
            Max = root.ChildNodes.Count

            nele = m_Xml.GetFirstChildElement(root)
            l = 0
            While Not nele Is Nothing
                l = l + 1
                ' A cancel ends the loop early and keeps the nodes read so far.
                If Not SetState(l, "") Then Exit While
                doID = m_Xml.GetInformationByElement(nele, CXML_DEVICEOBJECTID)
                ' Failing to find the device object is treated like a missing one, and that node
                ' is skipped without stopping the load.
                Try
                    DevObj = CType(Do_col.Item(doID), IPACTwareDeviceInt)
                Catch ex As Exception
                    DevObj = Nothing
                End Try

                If Not DevObj Is Nothing Then
                    ndata = m_Xml.GetFirstElement("NodeData", nele)
                    line = m_Xml.GetInformation("Data", ndata)
                    Dim catNode As IPACTwareCatalogueNode
                    ' The device object rebuilds the node from the Data string that SaveCatalogue
                    ' wrote. A Nothing result is skipped.
                    catNode = DevObj.CreateCatalogueNodeFromBlob(line)
                    If Not catNode Is Nothing Then Add(catNode)
                End If

                nele = m_Xml.GetNextElement(nele)
            End While
            ' The flag is cleared before Unload so that UnloadValid lets the window close.
            m_LoadStarted = False
            m_PWWindow.Unload()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
            Try
                m_LoadStarted = False
                m_PWWindow.Unload()
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    Friend Sub Add(ByVal CatalogueNode As IPACTwareCatalogueNode)
        Dim d As IPACTwareDescriptor = CatalogueNode
        m_CatalogueNodeCol.Add(CatalogueNode, d.id)
    End Sub

    Friend Sub Remove(ByVal CatalogueNode As IPACTwareCatalogueNode)
        Dim d As IPACTwareDescriptor = CatalogueNode
        m_CatalogueNodeCol.Remove(d.id)
    End Sub

    ''' <summary>
    ''' Writes a PACTwareCatalogue root holding a PACTware element and a Nodes element. The PACTware
    ''' element carries Id, CreatorVersion and Version, taken from the PWBO descriptor and the
    ''' format constant. Nodes holds one NodeN element per node, with Id, Version and DeviceObjectId
    ''' attributes and a NodeData child whose Data attribute holds the node's persistent data.
    ''' </summary>
    Friend Sub SaveCatalogue()
        Dim cdesc As IPACTwareDescriptor
        Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlel As Xml.XmlElement
        Dim xmlel2 As Xml.XmlElement
        Dim xmlatt As Xml.XmlAttribute
        Dim nl As Long
        Dim dt As String
        Dim catnode As IPACTwareCatalogueNode
        Dim xtw As Xml.XmlTextWriter
        Dim ppd As IPACTwarePersistentData
        Dim sid As Security.Principal.SecurityIdentifier
        Dim ntid As Security.Principal.NTAccount
        Dim fseq As Security.AccessControl.FileSecurity
        cdesc = PWBO
        xtw = New Xml.XmlTextWriter(PACTware.CommonAppSettingsPath & "PACTWARE.CAT", Nothing)
        xtw.Formatting = System.Xml.Formatting.Indented
        xtw.Indentation = 2

        xmlel = xmlDoc.CreateElement(CCAT_ROOT)
        xmlDoc.AppendChild(xmlel)

        xmlel2 = xmlDoc.CreateElement(CCAT_MAIN)
        xmlatt = xmlDoc.CreateAttribute("Id")
        xmlatt.Value = cdesc.id
        xmlel2.Attributes.Append(xmlatt)

        xmlatt = xmlDoc.CreateAttribute(CCAT_CREATORVERSION)
        xmlatt.Value = cdesc.version
        xmlel2.Attributes.Append(xmlatt)

        xmlatt = xmlDoc.CreateAttribute(CCAT_VERSION)
        xmlatt.Value = CCATALOGUE_VERSION
        xmlel2.Attributes.Append(xmlatt)

        xmlel.AppendChild(xmlel2)

        xmlel2 = xmlDoc.CreateElement("Nodes")
        xmlel.AppendChild(xmlel2)

        xmlel = xmlel2

        For nl = 1 To m_CatalogueNodeCol.Count()

            catnode = CType(m_CatalogueNodeCol.Item(nl), IPACTwareCatalogueNode)
            cdesc = catnode
            ' Str$ adds a leading space for positive numbers and Trim$ removes it, so nl = 3 gives
            ' "Node3". ReadCatalogue walks the children in order and does not depend on these
            ' names.
            xmlel2 = xmlDoc.CreateElement("Node" & Trim$(Str$(nl)))
            xmlel.AppendChild(xmlel2)

            xmlatt = xmlDoc.CreateAttribute("Id")
            xmlatt.Value = cdesc.id
            xmlel2.Attributes.Append(xmlatt)

            xmlatt = xmlDoc.CreateAttribute(CCAT_VERSION)
            xmlatt.Value = cdesc.version
            xmlel2.Attributes.Append(xmlatt)

            ' cdesc is reused here for the node's device object, whose id is the key ReadCatalogue
            ' uses to find it again.
            cdesc = catnode.DeviceObject
            xmlatt = xmlDoc.CreateAttribute(CXML_DEVICEOBJECTID)
            xmlatt.Value = cdesc.id
            xmlel2.Attributes.Append(xmlatt)

            ppd = catnode

            dt = ppd.GetData()
            Dim xmlel4 As Xml.XmlElement = xmlDoc.CreateElement("NodeData")
            xmlatt = xmlDoc.CreateAttribute("Data")
            xmlatt.Value = dt
            xmlel4.Attributes.Append(xmlatt)

            xmlel2.AppendChild(xmlel4)


        Next
        xmlDoc.Save(xtw)
        xtw.Close()
        ' On Windows NT the built-in Users group gets full control of the written file, so other
        ' accounts can rewrite it. On other platforms the method ends after writing.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub ' the ACL calls exist on Windows only
        sid = New Security.Principal.SecurityIdentifier _
                (Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing)
        ' The well-known SID is turned into an account object, because the access rule is built
        ' from that form.
        ntid = CType(sid.Translate(GetType(Security.Principal.NTAccount)), Security.Principal.NTAccount)
        fseq = System.IO.File.GetAccessControl(PACTware.CommonAppSettingsPath & "PACTWARE.CAT")
        fseq.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(ntid, _
                          Security.AccessControl.FileSystemRights.FullControl, _
                          Security.AccessControl.AccessControlType.Allow))
        System.IO.File.SetAccessControl(PACTware.CommonAppSettingsPath & "PACTWARE.CAT", fseq)
    End Sub

    ''' <summary>
    ''' Returns True only if the file parses, its format version matches, the progress window
    ''' returns a non-empty string, and reading was not cancelled.
    ''' </summary>
    Friend Function LoadCatalogue() As Boolean
        LoadCatalogue = True
        m_Xml = New clsXml

        Try
            m_Xml.Load(PACTware.CommonAppSettingsPath & "PACTWARE.CAT")
        Catch ex As Exception
            LoadCatalogue = False
        End Try

        If LoadCatalogue Then
            Dim tmp As String = m_Xml.GetInformation("PACTwareCatalogue/PACTware/Version")
            LoadCatalogue = (tmp = CCATALOGUE_VERSION)
        End If

        If LoadCatalogue Then
            Dim ret As String
            m_LoadStarted = True
            ' The window calls back into OnLoad, which runs ReadCatalogue while this call is in
            ' progress.
            ret = PWPOUiKernel.ShowProgressWindow(Me, "Lade Gerätekatalog")
            LoadCatalogue = (ret <> "") And Not m_Cancel
        End If
        ' The parsed document is dropped in every case, and only the rebuilt node collection
        ' remains.
        m_Xml = Nothing

    End Function
#End Region

#Region "IPACTwareDescriptor"
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{3BB26ABA-F49F-4264-B610-39E402402986}"
        End Get
    End Property
#End Region

#Region "IPACTwareCatalogueNodeCollection"

    Public ReadOnly Property Count() As Integer Implements IPACTwareCatalogueNodeCollection.Count
        Get
            Return m_CatalogueNodeCol.Count
        End Get
    End Property

    ''' <summary>
    ''' The index goes straight to the collection, so it may be an id key or a 1-based position.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareCatalogueNode Implements IPACTwareCatalogueNodeCollection.Item
        Return CType(m_CatalogueNodeCol.Item(index), IPACTwareCatalogueNode)
    End Function

#End Region

#Region "IPACTwareWindowEvents"
    ''' <summary>
    ''' The window is stored before reading, because SetState reports through it and a missing
    ''' window counts as cancel.
    ''' </summary>
    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        m_PWWindow = wnd
        ReadCatalogue()
    End Sub

    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        m_PWWindow = Nothing
    End Sub

    ''' <summary>
    ''' Returns False while a catalogue load is in progress, so the window cannot be closed in the
    ''' middle of ReadCatalogue.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        If m_LoadStarted Then Return False
        Return True
    End Function

#End Region

End Class
