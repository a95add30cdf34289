Imports PWID

''' <summary>
''' The catalogue's About window: the DTM and device type information of a catalogue node.
''' </summary>
Public Class ctrlAbout
    Inherits PWUtil4.ctrlPWBase

    ''' <summary>
    ''' Set from the event sink in Initialise; SetLanguage writes the window caption through it.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Info As New ctrlDTMVersionInfo

    Public Sub New()
        MyBase.New()
        ' The control takes the info panel's size before docking it, so the window opens at that
        ' size.
        Me.Size = m_Info.Size
        m_Info.Dock = DockStyle.Fill
        Me.Controls.Add(m_Info)
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Try
            m_PWEvent = eventsink
            ' If the event sink is not also a window, this cast throws; the error is reported and
            ' Initialise returns False.
            m_PWWindow = CType(eventsink, IPACTwareWindow)
            m_Info.SetDtmInfo(CType(srcobj, IPACTwareCatalogueNode), Nothing)
            ' Must follow the window cast, because SetLanguage writes the caption through
            ' m_PWWindow.
            SetLanguage()
            Return True
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return False
    End Function

    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            MainLanguage.SetLanguageLcid(Value)
            SetLanguage()
        End Set
    End Property

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        Return True
    End Function

    Private Sub SetLanguage()
        m_Info.SetLanguage()
        ' Section and key are both the type name, ctrlAbout, with "Info" as the default text.
        m_PWWindow.Caption = MainLanguage.GetString(TypeName(Me), TypeName(Me), "Info")
    End Sub
End Class
