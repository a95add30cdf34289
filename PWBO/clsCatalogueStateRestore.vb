' Remembers across sessions which catalogue nodes the user hid, in a small text file in the common
' application settings folder. clsCatalogueState is one record: a hash key and a visibility flag,
' read from and written as "key;1" or "key;0". clsCatalogueStateRestore loads the hidden records
' when it is constructed. UpdateStateListe merges the current visibility of a node collection into
' that set. UpdateDeviceCatalogue applies the saved hidden flags to a collection and rewrites the
' file. Nodes are matched by ProgId and name, not by descriptor id.
Imports PWID

Public Class clsCatalogueState
    Private m_Hashkey As String = ""
    Private m_Visible As Boolean = True

    ''' <summary>
    ''' The first NextString call gives the key and the second the flag. Only "0" hides the node, so
    ''' a missing or other flag leaves it visible. An empty key skips reading the flag; a line
    ''' written by DatabaseString as "P_Dev;0" comes back hidden.
    ''' </summary>
    Sub New(ByVal line As String)
        m_Hashkey = PWUtil4.clsStringUtil.NextString(line, ";", "")
        If m_Hashkey <> "" Then
            If PWUtil4.clsStringUtil.NextString(line, ";", "") = "0" Then m_Visible = False
        End If
    End Sub

    Sub New(ByVal hashkey As String, ByVal visible As Boolean)
        m_Hashkey = hashkey
        m_Visible = visible
    End Sub

    Public ReadOnly Property Hashkey() As String
        Get
            Return m_Hashkey
        End Get
    End Property

    Public ReadOnly Property Visible() As Boolean
        Get
            Return m_Visible
        End Get
    End Property

    ''' <summary>
    ''' A hidden state with key "P_Dev" gives "P_Dev;0", and a visible one gives "P_Dev;1".
    ''' </summary>
    Public ReadOnly Property DatabaseString() As String
        Get
            Return m_Hashkey + ";" + IIf(m_Visible, "1", "0")
        End Get
    End Property

End Class

Public Class clsCatalogueStateRestore
    Inherits PWUtil4.clsBase

#Region "Constructors und abstracte Methoden"
    Sub New()
        LoadStateFile()
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_CatalogueNotVisibleCol = Nothing
        Return True
    End Function
#End Region

#Region "Director-Funktionen"
    ''' <summary>
    ''' Holds only hidden states, keyed by their hash. A visible node has no entry.
    ''' </summary>
    Private m_CatalogueNotVisibleCol As PWUtil4.clsCollection = New PWUtil4.clsCollection()
    Private Const CCAT_STATE_FILE As String = "PACTwareCatatalogueState.dat"
#End Region

#Region "private Member"
    ''' <summary>
    ''' Only lines marked hidden are kept. A missing file leaves the set empty, and read errors are
    ''' reported instead of thrown.
    ''' </summary>
    Private Sub LoadStateFile()
        Try
            TraceIn()

            If IO.File.Exists(PACTware.CommonAppSettingsPath & CCAT_STATE_FILE) Then
                Using sr As New IO.StreamReader(PACTware.CommonAppSettingsPath & CCAT_STATE_FILE)
                    Do While Not sr.EndOfStream
                        Dim line As String
                        Dim CatState As clsCatalogueState
                        line = sr.ReadLine()
                        CatState = New clsCatalogueState(line)
                        If Not CatState.Visible Then
                            m_CatalogueNotVisibleCol.Add(CatState, CatState.Hashkey)
                        End If
                    Loop
                    sr.Close()
                End Using
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The key is ProgId, then "_", then Name; a node without the info interface gets "_" plus its
    ''' name. Two nodes with the same ProgId and name share one saved state.
    ''' </summary>
    Private Function GetNodeHashCode(ByVal nod As IPACTwareCatalogueNode) As String
        If TypeOf nod Is IPACTwareCatalogueNodeInfo Then
            GetNodeHashCode = CType(nod, IPACTwareCatalogueNodeInfo).ProgId()
        Else
            GetNodeHashCode = ""
        End If
        GetNodeHashCode = GetNodeHashCode & "_" & nod.Name
    End Function

#End Region

    ''' <summary>
    ''' A visible node removes its hash from the hidden set, and a hidden node adds a hidden state
    ''' under its hash.
    ''' </summary>
    Public Sub UpdateStateListe(ByVal catcol As PWID.IPACTwareCatalogueNodeCollection)
        Dim i As Integer
        Dim node As IPACTwareCatalogueNode
        Dim hash As String

        For i = 1 To catcol.Count
            node = catcol.Item(i)
            hash = GetNodeHashCode(node)
            If node.Visible Then
                m_CatalogueNotVisibleCol.Remove(hash)
            Else
                m_CatalogueNotVisibleCol.Add(New clsCatalogueState(hash, False), hash)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only nodes with a saved hidden state are changed, and they are set hidden. The file is then
    ''' rewritten from the hidden set, and on Windows NT the Users group gets full control of it.
    ''' </summary>
    Public Sub UpdateDeviceCatalogue(ByVal catcol As PWID.IPACTwareCatalogueNodeCollection)
        Try
            TraceIn()
            Dim i As Integer
            Dim CatState As clsCatalogueState
            Dim node As IPACTwareCatalogueNode
            For i = 1 To catcol.Count
                node = catcol.Item(i)
                CatState = CType(m_CatalogueNotVisibleCol.Item(GetNodeHashCode(node)), clsCatalogueState)
                If Not CatState Is Nothing Then
                    node.Visible = CatState.Visible
                End If
            Next
            Dim sw As System.IO.StreamWriter
            ' The file is overwritten completely, so entries no longer in the set are lost.
            sw = New System.IO.StreamWriter(PACTware.CommonAppSettingsPath & CCAT_STATE_FILE)
            For i = 1 To m_CatalogueNotVisibleCol.Count
                CatState = CType(m_CatalogueNotVisibleCol.Item(i), clsCatalogueState)
                If Not CatState.Visible Then
                    sw.WriteLine(CatState.DatabaseString)
                End If
            Next
            sw.Close()
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then ' the ACL calls exist on Windows only
            Dim sid As Security.Principal.SecurityIdentifier = _
                New Security.Principal.SecurityIdentifier _
                (Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim ntid As Security.Principal.NTAccount = _
                CType(sid.Translate(GetType(Security.Principal.NTAccount)), Security.Principal.NTAccount)
            Dim fseq As Security.AccessControl.FileSecurity = _
                System.IO.File.GetAccessControl(PACTware.CommonAppSettingsPath & CCAT_STATE_FILE)
            fseq.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(ntid, _
                              Security.AccessControl.FileSystemRights.FullControl, _
                              Security.AccessControl.AccessControlType.Allow))
            System.IO.File.SetAccessControl(PACTware.CommonAppSettingsPath & CCAT_STATE_FILE, fseq)
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

End Class
