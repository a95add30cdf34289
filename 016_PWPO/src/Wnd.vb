''' <summary>
''' A window of the frame: holds a part's control as its direct child, or is a progress window
''' (bar, text, Cancel) when there is no control. A control that is no Control (a one-shot action
''' such as showing or hiding channels) stays out of the window; it acts in Initialise.
''' </summary>
Public Class Wnd : Inherits Form
    Implements IPACTwareWindow, IPACTwareDescriptor, IPACTwareControlEvents

    Private ReadOnly m_Main As frmMain, m_Sinks As New List(Of IPACTwareWindowEvents)
    Private ReadOnly m_Bar As ProgressBar, m_Lbl As Label
    Private m_Cancel, m_Busy, m_Done As Boolean, m_Lang As Integer
    Friend ReadOnly Ctrl As IPACTwareControl
    Public ReadOnly Property id As String = NewId() Implements IPACTwareDescriptor.id
    Public ReadOnly Property Source As IPACTwareDescriptor Implements IPACTwareWindow.Source
    Public ReadOnly Property UiTyp As PACTwareEnumUserinterfaceType Implements IPACTwareWindow.UiTyp
    Public ReadOnly Property UiTypInfo As String Implements IPACTwareWindow.UiTypInfo
    Public ReadOnly Property WndTyp As PACTwareEnumWindowTyp Implements IPACTwareWindow.Typ

    Friend Sub New(main As frmMain, src As IPACTwareDescriptor, typ As PACTwareEnumWindowTyp, ui As PACTwareEnumUserinterfaceType, info As String, c As IPACTwareControl)
        m_Main = main : Source = src : WndTyp = typ : UiTyp = ui : UiTypInfo = info : Ctrl = c : ShowInTaskbar = False
        If typ <> PACTwareEnumWindowTyp.ID_WINDOW_MDI Then
            FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False : StartPosition = FormStartPosition.CenterParent
        End If
        If TypeOf c Is Control Then
            ClientSize = CType(c, Control).Size : Controls.Add(CType(c, Control)) : CType(c, Control).Dock = DockStyle.Fill
        ElseIf c Is Nothing Then
            ClientSize = New Size(400, 100)
            m_Lbl = New Label With {.Bounds = New Rectangle(10, 8, 380, 20), .AutoEllipsis = True}
            m_Bar = New ProgressBar With {.Bounds = New Rectangle(10, 32, 380, 20)}
            Dim b As New Button With {.Text = main.FrameText("Cancel", "Abbrechen"), .Bounds = New Rectangle(310, 62, 80, 26)}
            AddHandler b.Click, Sub() Close()
            Controls.AddRange({m_Lbl, m_Bar, b})
        End If
    End Sub

    ''' <summary>The UI kernel's show event runs first (Shown handlers), then the sinks' OnLoad.</summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Refresh()
        For Each s In m_Sinks.ToArray()
            s.OnLoad(Me)
        Next
    End Sub

    ''' <summary>The close box asks through Unload; progress windows count it as Cancel.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not m_Done AndAlso e.CloseReason <> CloseReason.MdiFormClosing Then
            e.Cancel = True
            m_Cancel = m_Bar IsNot Nothing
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
        If m_Done AndAlso Enabled AndAlso Visible Then
            BeginInvoke(New MethodInvoker(AddressOf Close))
        End If
    End Sub

    Public Function AddEventSink(sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.AddEventSink
        Return frmMain.AddTo(m_Sinks, sink)
    End Function

    Public Function RemoveEventSink(sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.RemoveEventSink
        Return m_Sinks.Remove(sink)
    End Function

    Public Property Caption As String Implements IPACTwareWindow.Caption
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    Public Property Language As Integer Implements IPACTwareWindow.Language
        Get
            Return m_Lang
        End Get
        Set(value As Integer)
            m_Lang = value
            If Ctrl IsNot Nothing Then Ctrl.Language = value
        End Set
    End Property

    Private Sub ShowWnd() Implements IPACTwareWindow.Show
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    ''' <summary>progress &lt; 0 only asks; returns False once the user cancelled.</summary>
    Public Function OnProgress(progress As Single, state As String) As Boolean Implements IPACTwareWindow.OnProgress
        If InvokeRequired Then Return CBool(Invoke(New Func(Of Boolean)(Function() OnProgress(progress, state))))
        If m_Bar IsNot Nothing AndAlso progress >= 0 Then m_Bar.Value = CInt(Math.Min(100, progress))
        If m_Lbl IsNot Nothing AndAlso state <> "" Then m_Lbl.Text = state
        Application.DoEvents()
        Return Not m_Cancel
    End Function

    Public Function Unload() As Boolean Implements IPACTwareWindow.Unload
        If InvokeRequired Then Return CBool(Invoke(New Func(Of Boolean)(AddressOf Unload)))
        If m_Done Then Return True
        For Each s In m_Sinks.ToArray()
            If Not s.UnloadValid(Me) Then Return False
        Next
        If Ctrl IsNot Nothing Then
            m_Busy = True
            Try
                If Not Ctrl.Unload() Then Return False
            Finally
                m_Busy = False
            End Try
        End If
        Finish()
        Return True
    End Function

    ''' <summary>The control closed itself (its Unload already ran, or it ends later).</summary>
    Private Sub OnUnload() Implements IPACTwareControlEvents.OnUnload
        If Not m_Busy Then Finish()
    End Sub

    Private Sub Finish()
        If m_Done Then Return
        m_Done = True
        For Each s In m_Sinks.ToArray()
            s.OnUnload(Me)
        Next
        m_Main.Removed(Me)
        Close()
    End Sub

    Public ReadOnly Property version As String Implements IPACTwareDescriptor.version
        Get
            Return "1.0"
        End Get
    End Property

    Public ReadOnly Property typ As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWWINDOW
        End Get
    End Property
End Class

''' <summary>Arguments of the UI kernel's *Allowed events.</summary>
Friend Class AllowArgs
    Implements IShowWindowAllowedEventArgs, IShowMessageBoxAllowedEventArgs, IShowNonModalProgressWindowEventArgs
    Public ReadOnly Property Source As IPACTwareDescriptor Implements IActionAllowedEventArgs.Source
    Public Property Allowed As Boolean = True Implements IActionAllowedEventArgs.Allowed
    Public Property Handled As Boolean Implements IActionAllowedEventArgs.Handled
    Public ReadOnly Property UiTyp As PACTwareEnumUserinterfaceType Implements IShowWindowAllowedEventArgs.UiTyp
    Public ReadOnly Property TypInfo As String Implements IShowWindowAllowedEventArgs.TypInfo
    Public ReadOnly Property Message As String Implements IShowMessageBoxAllowedEventArgs.Message
    Public ReadOnly Property Title As String Implements IShowMessageBoxAllowedEventArgs.Title, IShowNonModalProgressWindowEventArgs.Title
    Public ReadOnly Property Typ As PACTwareEnumMessageTypes Implements IShowMessageBoxAllowedEventArgs.Typ
    Public Property MessageReturn As PACTwareEnumMessageReturn Implements IShowMessageBoxAllowedEventArgs.MessageReturn

    Sub New(src As IPACTwareDescriptor, Optional ui As PACTwareEnumUserinterfaceType = 0, Optional info As String = "", Optional msg As String = "", Optional ttl As String = "", Optional mt As PACTwareEnumMessageTypes = 0)
        Source = src : UiTyp = ui : TypInfo = info : Message = msg : Title = ttl : Typ = mt
    End Sub
End Class

''' <summary>
''' Runs the async action providers one after another inside a progress window (StartAsyncAction);
''' the window's Cancel asks the running provider to cancel.
''' </summary>
Friend Class AsyncRun
    Implements IPACTwareWindowEvents
    Private ReadOnly m_Main As frmMain, m_Col As IPACTwareAsyncActionProviderCollection
    Friend ReadOnly RefId As String
    Friend Ok, Ended, EndOk As Boolean, Cur As IPACTwareAsyncActionProvider, W As IPACTwareWindow

    Sub New(main As frmMain, refid As String, col As IPACTwareAsyncActionProviderCollection)
        m_Main = main : Me.RefId = refid : m_Col = col
    End Sub

    Public Sub OnLoad(wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        W = wnd : Ok = True
        For i = 1 To m_Col.Count
            Cur = m_Col.Item(i) : Ended = False
            wnd.OnProgress(CSng(100 * (i - 1) / m_Col.Count), Cur.Caption)
            Dim started As Boolean = Cur.StartAction(RefId, m_Main)
            Do While started AndAlso Not Ended
                Application.DoEvents() : Threading.Thread.Sleep(10)
            Loop
            Ok = started AndAlso EndOk
            If Not Ok Then Exit For
        Next
        Cur = Nothing
        wnd.Unload()
    End Sub

    Public Function UnloadValid(wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        If Cur IsNot Nothing Then Cur.CancelAction(RefId)
        Return Cur Is Nothing
    End Function

    Public Sub OnUnload(wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
    End Sub
End Class
