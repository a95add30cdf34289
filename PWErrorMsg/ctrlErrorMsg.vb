Imports PWID
Imports PWUtil4

''' <summary>
''' Error window opened by clsAddin with typinfo "####ERRORMESSAGE####|id": shows source and text of
''' that error from the kernel's error list. OK acknowledges the error and, when checked, ignores
''' further errors of the same source (clsAddin.AddIgnoreSource).
''' </summary>
Public Class ctrlErrorMsg
    Implements IPACTwareControl

    ''' <summary>
    ''' The event sink handed in to Initialise is also the window that hosts the control, so this
    ''' field and m_PWEvent end up holding the same object.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Addin As clsAddin
    ''' <summary>
    ''' The error's source id. It stays "" when the error has no source, and then chkIgnore stays
    ''' disabled.
    ''' </summary>
    Private m_SourceId As String = ""
    ''' <summary>
    ''' Only stored here and returned by Language. The window's texts are set once, by SetLanguage
    ''' during Initialise.
    ''' </summary>
    Private m_Lcid As Integer
    Private m_Language As clsControlLanguageHelper

    Private Sub SetLanguage()
        Dim nam As String = TypeName(Me)

        m_Language.Update()
        ' The caption is looked up in the add-in's main language, with the control's type name as
        ' both section and key. The German text is used when none is found.
        m_PWWindow.Caption = m_Addin.MainLanguage.GetString(nam, nam, "Fehlermeldung")
    End Sub

    Public Function Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements IPACTwareControl.Initialise
        Dim err As IPACTwareErrorDescriptor
        Dim result As Boolean = False
        Try
            TraceIn()
            m_PWEvent = eventsink
            m_PWWindow = eventsink
            ' The source descriptor is the add-in itself. Its MainLanguage and AddIgnoreSource are
            ' used below.
            m_Addin = srcobj
            ' The helper must exist before SetLanguage runs, since SetLanguage starts with its
            ' Update.
            m_Language = New clsControlLanguageHelper(m_Addin.MainLanguage, Me, Nothing)
            SetLanguage()

            ' typinfo is the marker, "|" and the error id.
            clsStringUtil.NextString(typinfo, "|")
            ' The error is looked up with typinfo as NextString leaves it. For an unknown id err
            ' is Nothing and result stays False, so frmMain.OpenWindow removes and disposes the
            ' window.
            err = PWBOError.ErrorItem(typinfo)
            If Not err Is Nothing Then
                If Not err.Source Is Nothing Then
                    m_SourceId = err.Source.id
                    If TypeOf err.Source Is IPACTwareInfomation Then
                        ' A source that also implements IPACTwareInfomation shows its Name. Any
                        ' other source shows its id.
                        txtSource.Text = CType(err.Source, IPACTwareInfomation).Name
                    Else
                        txtSource.Text = m_SourceId
                    End If
                Else
                    txtSource.Text = "UNKNOWN"
                End If
                txtMessage.Text = err.Description
                ' An error without a source can't be put on the ignore list.
                chkIgnore.Enabled = (m_SourceId <> "")
                result = True
            End If
            TraceOut()
        Catch ex As Exception
            ' An exception also leaves result False, so the window is discarded as well.
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Public Property Language() As Integer Implements IPACTwareControl.Language
        Get
            Return m_Lcid
        End Get
        Set(ByVal value As Integer)
            m_Lcid = value
        End Set
    End Property

    Public Function Unload() As Boolean Implements IPACTwareControl.Unload
        ' The sink is told before the references are dropped. After Unload the control can no
        ' longer reach its window or its add-in.
        If Not m_PWEvent Is Nothing Then m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Addin = Nothing
        Return True
    End Function

    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        Try
            TraceIn()
            ' Acknowledge runs before the ignore entry and the unload. If it throws, neither of
            ' them happens and the exception is shown.
            PWBOError.Acknowledge()
            If chkIgnore.Checked Then m_Addin.AddIgnoreSource(m_SourceId)
            ' The control closes through its hosting window, not through its own Unload.
            m_PWWindow.Unload()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
End Class
