''' <summary>
''' A window of the frame: holds a part's control as its direct child, or is a progress window
''' (bar, text, Cancel) when there is no control. A control that is no Control (a one-shot action
''' such as showing or hiding channels) stays out of the window; it acts in Initialise.
''' </summary>
Public Class frmWindow
    Inherits Form
    Implements IPACTwareWindow
    Implements IPACTwareDescriptor
    Implements IPACTwareControlEvents

    Private ReadOnly m_Main As frmMain
    Private ReadOnly m_Sinks As New List(Of IPACTwareWindowEvents)
    Private ReadOnly m_PartControl As IPACTwareControl
    Private ReadOnly m_ProgressBar As ProgressBar
    Private ReadOnly m_StateLabel As Label
    Private ReadOnly m_Id As String = NewDescriptorId()
    Private ReadOnly m_Source As IPACTwareDescriptor
    Private ReadOnly m_WindowTyp As PACTwareEnumWindowTyp
    Private ReadOnly m_UiTyp As PACTwareEnumUserinterfaceType
    Private ReadOnly m_UiTypInfo As String
    Private m_Cancelled As Boolean
    Private m_UnloadingControl As Boolean
    Private m_Finished As Boolean
    Private m_Language As Integer

#Region "construction"
    Friend Sub New(ByVal main As frmMain, ByVal source As IPACTwareDescriptor, ByVal windowTyp As PACTwareEnumWindowTyp, _
                   ByVal uiTyp As PACTwareEnumUserinterfaceType, ByVal uiTypInfo As String, ByVal partControl As IPACTwareControl)
        Dim cancelButton As Button

        m_Main = main
        m_Source = source
        m_WindowTyp = windowTyp
        m_UiTyp = uiTyp
        m_UiTypInfo = uiTypInfo
        m_PartControl = partControl
        ShowInTaskbar = False
        If windowTyp <> PACTwareEnumWindowTyp.ID_WINDOW_MDI Then
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
        End If
        If TypeOf partControl Is Control Then
            ClientSize = CType(partControl, Control).Size
            Controls.Add(CType(partControl, Control))
            CType(partControl, Control).Dock = DockStyle.Fill
        ElseIf partControl Is Nothing Then
            ClientSize = New Size(400, 100)
            m_StateLabel = New Label With {.Bounds = New Rectangle(10, 8, 380, 20), .AutoEllipsis = True}
            m_ProgressBar = New ProgressBar With {.Bounds = New Rectangle(10, 32, 380, 20)}
            cancelButton = New Button With {.Text = main.FrameText("Cancel", "Abbrechen"), .Bounds = New Rectangle(310, 62, 80, 26)}
            AddHandler cancelButton.Click, AddressOf cancelButton_Click
            Controls.AddRange({m_StateLabel, m_ProgressBar, cancelButton})
        End If
    End Sub
#End Region

#Region "form events"
    ''' <summary>The progress window's Cancel closes it, as the close box does.</summary>
    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    ''' <summary>The UI kernel's show event runs first (Shown handlers), then the sinks' OnLoad.</summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Refresh()
        frmMain.Raise(m_Sinks, Sub(sink) sink.OnLoad(Me))
    End Sub

    ''' <summary>The close box asks through Unload; progress windows count it as Cancel.</summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Not m_Finished AndAlso e.CloseReason <> CloseReason.MdiFormClosing Then
            e.Cancel = True
            m_Cancelled = m_ProgressBar IsNot Nothing
            BeginInvoke(New Func(Of Boolean)(AddressOf Unload))
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' A modal window that finished while another modal window was shown above it is disabled, and Mono
    ''' drops the Close of a disabled window: it closes once the window above has ended and enabled it again.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If m_Finished AndAlso Enabled AndAlso Visible Then
            BeginInvoke(New MethodInvoker(AddressOf Close))
        End If
    End Sub
#End Region

#Region "IPACTwareWindow"
    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IPACTwareWindow.Source
        Get
            Return m_Source
        End Get
    End Property

    Public ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType Implements IPACTwareWindow.UiTyp
        Get
            Return m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo() As String Implements IPACTwareWindow.UiTypInfo
        Get
            Return m_UiTypInfo
        End Get
    End Property

    Public ReadOnly Property WindowTyp() As PACTwareEnumWindowTyp Implements IPACTwareWindow.Typ
        Get
            Return m_WindowTyp
        End Get
    End Property

    Public Function AddEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.AddEventSink
        Return frmMain.AddEventSinkTo(m_Sinks, sink)
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.RemoveEventSink
        Return m_Sinks.Remove(sink)
    End Function

    Public Property Caption() As String Implements IPACTwareWindow.Caption
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    Public Property Language() As Integer Implements IPACTwareWindow.Language
        Get
            Return m_Language
        End Get
        Set(ByVal value As Integer)
            m_Language = value
            If m_PartControl IsNot Nothing Then m_PartControl.Language = value
        End Set
    End Property

    Private Sub ShowWindow() Implements IPACTwareWindow.Show
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    ''' <summary>progress &lt; 0 only asks; returns False once the user cancelled.</summary>
    Public Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean Implements IPACTwareWindow.OnProgress
        If InvokeRequired Then
            Return CBool(Invoke(New Func(Of Single, String, Boolean)(AddressOf OnProgress), progress, state))
        End If
        If m_ProgressBar IsNot Nothing AndAlso progress >= 0 Then m_ProgressBar.Value = CInt(Math.Min(100, progress))
        If m_StateLabel IsNot Nothing AndAlso state <> "" Then m_StateLabel.Text = state
        Application.DoEvents()
        Return Not m_Cancelled
    End Function

    Public Function Unload() As Boolean Implements IPACTwareWindow.Unload
        If InvokeRequired Then Return CBool(Invoke(New Func(Of Boolean)(AddressOf Unload)))
        If m_Finished Then Return True
        For Each sink As IPACTwareWindowEvents In m_Sinks.ToArray()
            If Not sink.UnloadValid(Me) Then Return False
        Next
        If m_PartControl IsNot Nothing Then
            m_UnloadingControl = True
            Try
                If Not m_PartControl.Unload() Then Return False
            Finally
                m_UnloadingControl = False
            End Try
        End If
        Finish()
        Return True
    End Function
#End Region

#Region "IPACTwareControlEvents"
    ''' <summary>The control closed itself (its Unload already ran, or it ends later).</summary>
    Private Sub OnUnload() Implements IPACTwareControlEvents.OnUnload
        If Not m_UnloadingControl Then Finish()
    End Sub

    ''' <summary>Tells the sinks and the frame that the window ends, then closes it (once).</summary>
    Private Sub Finish()
        If m_Finished Then Return
        m_Finished = True
        frmMain.Raise(m_Sinks, Sub(sink) sink.OnUnload(Me))
        m_Main.RemoveWindow(Me)
        Close()
    End Sub
#End Region

#Region "IPACTwareDescriptor"
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
        Get
            Return "1.0"
        End Get
    End Property

    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWWINDOW
        End Get
    End Property
#End Region
End Class
