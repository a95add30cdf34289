' Shows and edits the properties of a project node or channel: creation and change dates, an
' editable comment, and DTM version details. Initialise stores the host event sink as both the
' event target and the window, fills the fields while change flagging is suppressed, and records
' the window id on the node. Edits to the comment then mark the node as changed. Unload writes the
' comment back, notifies the host, clears the window id and drops every reference.
Imports PWID
Imports PWUtil4
Imports JigFDT

Public Class ctrlProperties
    Inherits PWUtil4.ctrlPWBase

    ' defaults
    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents

    ' object-specific decls
    Private m_Source As IPACTwareProjectNode
    Private m_Language As clsControlLanguageHelper

    ''' <summary>
    ''' True while Initialise fills the text boxes, so that the TextChanged events they raise do not
    ''' mark the node as changed.
    ''' </summary>
    Private m_ChangeBlocked As Boolean

    ''' <summary>
    ''' Any source that is not a clsProjectNode is cast as a clsProjectNodeChannel.
    ''' </summary>
    Private Sub SetChangeflag()

        If (m_ChangeBlocked) Then Exit Sub
        If (TypeOf m_Source Is clsProjectNode) Then
            CType(m_Source, clsProjectNode).SetCommentChangeFlag()
        Else
            CType(m_Source, clsProjectNodeChannel).SetCommentChangeFlag()
        End If
    End Sub

    Private Sub SetLanguage()
        Dim strClass As String

        strClass = TypeName(Me)
        m_Language.Update()
        Me.ctrlDTMVersionInfo.SetLanguage()
        m_PWWindow.Caption = MainLanguage.GetString(strClass, strClass, "Eigenschaften")
    End Sub

    Public Sub New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Alle Initialisierungen nach dem InitializeComponent()-Aufruf einfügen.
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    ''' <summary>
    ''' Returns True only when a catalogue object is found for the device. Otherwise the window id
    ''' is not recorded and no language text is applied.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean


        Dim bRetVal As Boolean = False
        Dim DtmNode As IPACTwareCatalogueNode
        Dim DeviceNode As IPACTwareProjectNode
        Try
            modDebug.TraceIn()
            m_PWEvent = eventsink
            m_PWWindow = eventsink
            m_Source = srcobj

            m_ChangeBlocked = True
            Me.txtCreationDate.Text = m_Source.CreationDate.ToString
            Me.txtChangeDate.Text = m_Source.ChangeDate.ToString
            With Me.txtDesc
                .Text = m_Source.Comment
                ' Roles at or below operator get a read-only comment box, with its background
                ' matched to the panel.
                If (PWBO.UserRole <= PACTwareEnumUserRole.ID_USER_OPERATOR) Then
                    .ReadOnly = True
                    .BackColor = Me.BackColor
                End If
            End With

            If (TypeOf m_Source Is clsProjectNode) Then
                DtmNode = m_Source.CatalogueObject
                DeviceNode = m_Source
            Else
                ' A channel takes its DTM information from its first parent, which is treated as
                ' the device node.
                DeviceNode = m_Source.Parents.Item(1)
                DtmNode = DeviceNode.CatalogueObject
            End If
            If (DtmNode IsNot Nothing) Then
                Me.ctrlDTMVersionInfo.SetDtmInfo(DtmNode, DeviceNode)
                If (TypeOf m_Source Is clsProjectNode) Then
                    CType(m_Source, clsProjectNode).PropertyWindowId = CType(m_PWWindow, IPACTwareDescriptor).id
                Else
                    CType(m_Source, clsProjectNodeChannel).PropertyWindowId = CType(m_PWWindow, IPACTwareDescriptor).id
                End If
                m_ChangeBlocked = False
                SetLanguage()
                bRetVal = True
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        ' Reset here as well, so that after an exception or a missing catalogue object later edits
        ' are still flagged.
        m_ChangeBlocked = False
        Return bRetVal
    End Function

    ''' <summary>
    ''' The comment is saved before the host is notified and before the window id and references are
    ''' cleared. If any step throws, the rest is skipped and False is returned.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Unload() As Boolean

        Dim bRetVal As Boolean = False

        Try
            modDebug.TraceIn()

            If (TypeOf m_Source Is clsProjectNode) Then
                CType(m_Source, clsProjectNode).Comment = Me.txtDesc.Text
            Else
                CType(m_Source, clsProjectNodeChannel).Comment = Me.txtDesc.Text
            End If
            m_PWEvent.OnUnload()
            If (TypeOf m_Source Is clsProjectNode) Then
                CType(m_Source, clsProjectNode).PropertyWindowId = ""
            Else
                CType(m_Source, clsProjectNodeChannel).PropertyWindowId = ""
            End If
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            bRetVal = True
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Get reads the global selected LCID. Set changes the global language, then relabels this
    ''' control and its caption.
    ''' </summary>
    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                modDebug.TraceIn()
                modGlobalVariables.MainLanguage.SetLanguageLcid(Value)
                Call SetLanguage()
                modDebug.TraceOut()
            Catch ex As Exception
                modDebug.ShowExeption(ex)
            End Try
        End Set
    End Property

    Private Sub btClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btClose.Click
        Try
            modDebug.TraceIn()
            ' Closing goes through the host window rather than releasing the fields here.
            m_PWWindow.Unload()
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Each edit marks the source node's comment as changed, except while m_ChangeBlocked is set.
    ''' </summary>
    Private Sub txtDesc_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDesc.TextChanged
        SetChangeflag()
    End Sub
End Class
