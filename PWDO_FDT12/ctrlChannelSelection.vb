' Shows a channel-selection dialog inside a PACTware window and reports the chosen channel back to
' the data object. Initialise stores the event sink, which also serves as the window, and the data
' object, so it must run before OnLoad reads m_Source. OnLoad fills the list from the data
' object's channel and device-name collections and preselects the first row. OK or a double-click
' writes the selected row's number to SelectedChannel, and both OK and Cancel close through the
' window's Unload.
Imports System.Windows.Forms
Imports PWUtil4

Public Class ctrlChannelSelection
    Inherits UserControl
    Implements PWID.IPACTwareControl

    'this class is used to access this UI from outside
    Private m_PWWindow As PWID.IPACTwareWindow 'PACTware object
    Private m_PWEvent As PWID.IPACTwareControlEvents 'PACTware EventSink
    Private m_Source As clsPWDO 'Data Object
    Private m_Language As clsControlLanguageHelper

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    Private Sub SetLanguage()
        Dim clsname As String = TypeName(Me)
        m_Language.Update()
        m_PWWindow.Caption = MainLanguage.GetString(clsname, clsname, "Kanalauswahl")
    End Sub

    Public Function Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements PWID.IPACTwareControl.Initialise
        m_PWEvent = eventsink
        ' The same sink object is also used as the window interface, so the host must pass one
        ' object that implements both.
        m_PWWindow = eventsink
        m_Source = DirectCast(srcobj, clsPWDO)

        SetLanguage()
        Return True
    End Function
    Public Property Language() As Integer Implements PWID.IPACTwareControl.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn(Nothing, Nothing)
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing, Nothing, Nothing)
            Catch ex As Exception
                ShowExeption(ex, "")
            End Try
        End Set
    End Property

    Public Function Unload() As Boolean Implements PWID.IPACTwareControl.Unload
        ' The host is notified before the references are cleared.
        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source = Nothing

        Return True
    End Function

    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        If lsvChannel.SelectedItems.Count > 0 Then
            ' The first column holds the 1-based row number written in OnLoad, so a third row
            ' gives "3", which becomes 3. With nothing selected, SelectedChannel keeps the -1 set
            ' in OnLoad.
            m_Source.SelectedChannel = CInt(Val(lsvChannel.SelectedItems(0).SubItems(0).Text))
        End If
        ' close dialog window
        m_PWWindow.Unload()
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        ' close dialog window
        m_PWWindow.Unload()
    End Sub


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn(Nothing, Nothing)

            ' Enter triggers OK and Escape triggers Cancel. This needs the control to be inside a
            ' form at load time.
            Me.ParentForm.AcceptButton = btOk
            Me.ParentForm.CancelButton = btCancel

            Dim chancol As clsCollection = m_Source.SelectChannelCol
            Dim devnamecol As clsCollection = m_Source.SelectChannelDeviceNameCol
            Dim i As Short
            Dim item As ListViewItem
            ' Collections are read from index 1, and each channel index is also looked up in the
            ' device-name collection.
            For i = 1 To chancol.Count
                ' Str puts a leading space before positive numbers, so Str(3) gives " 3" and Trim
                ' turns it into "3".
                item = lsvChannel.Items.Add(Trim(Str(i)))
                item.SubItems.Add(chancol.Item(i, Nothing))
                item.SubItems.Add(devnamecol.Item(i, Nothing))
            Next i
            If lsvChannel.Items.Count > 0 Then lsvChannel.Items(0).Selected = True
            ' -1 stands until OK stores a channel, so Cancel leaves it at -1.
            m_Source.SelectedChannel = -1

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        ' The base OnLoad still runs if filling the list failed.
        MyBase.OnLoad(e)
    End Sub

    Private Sub lsvChannel_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvChannel.DoubleClick
        btOk_Click(sender, e)
    End Sub
End Class
