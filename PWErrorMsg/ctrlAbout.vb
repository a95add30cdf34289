Imports PWID
Imports PWUtil4

''' <summary>
''' About window of the add-in (clsAddin.GetUserInterfaceProgId for PW_FRM_ABOUT): name, version,
''' company and description of the source object.
''' </summary>
Public Class ctrlAbout
    Implements IPACTwareControl

    ''' <summary>
    ''' Host window interface, taken from the same eventsink object as m_PWEvent; Initialise must
    ''' run first, since btOk_Click calls Unload on it.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Lcid As Integer
    Private m_Language As clsControlLanguageHelper

    Public Function Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements IPACTwareControl.Initialise
        Dim info As IPACTwareInfomation
        Dim result As Boolean = False
        Try
            TraceIn()
            m_PWEvent = eventsink
            ' Reuses eventsink as a window; if it does not implement IPACTwareWindow, the
            ' exception lands in the Catch and Initialise returns False.
            m_PWWindow = eventsink
            ' srcobj must be a clsAddin, which supplies the main language for the helper.
            m_Language = New clsControlLanguageHelper(CType(srcobj, clsAddin).MainLanguage, Me, Nothing)
            m_Language.Update()

            ' The same srcobj must also implement IPACTwareInfomation; it supplies the name,
            ' company and description.
            info = CType(srcobj, IPACTwareInfomation)
            lblName.Text = info.Name
            lblVersion.Text = m_Language.GetString("Version", "Version") & " " & srcobj.version
            lblCompany.Text = info.Company
            lblDescription.Text = info.Description
            ' The caption key is the class name, so the title reads like "Info <add-in name>".
            m_PWWindow.Caption = m_Language.GetString(TypeName(Me), "Info") & " " & info.Name
            ' Reached only if every step above succeeded.
            result = True
            TraceOut()
        Catch ex As Exception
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
        ' Notifies the host before both references are cleared, so a second Unload call skips
        ' OnUnload.
        If Not m_PWEvent Is Nothing Then m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        Return True
    End Function

    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        m_PWWindow.Unload()
    End Sub
End Class
