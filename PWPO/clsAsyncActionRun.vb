''' <summary>
''' Runs the async action providers one after another inside a progress window (StartAsyncAction);
''' the window's Cancel asks the running provider to cancel.
''' </summary>
Friend Class clsAsyncActionRun
    Implements IPACTwareWindowEvents

    Private ReadOnly m_Main As frmMain
    Private ReadOnly m_Providers As IPACTwareAsyncActionProviderCollection
    Private ReadOnly m_RefId As String
    ''' <summary>
    ''' True until a provider fails to start or ends without success. With an empty collection it
    ''' stays True.
    ''' </summary>
    Private m_Success As Boolean
    ''' <summary>
    ''' Written by EndAction, called from the frame's OnEndAction, while OnLoad polls it in its wait
    ''' loop.
    ''' </summary>
    Private m_ActionEnded As Boolean
    Private m_ActionSuccess As Boolean
    ''' <summary>
    ''' Set only while a provider runs. UnloadValid uses it to refuse closing the window.
    ''' </summary>
    Private m_CurrentProvider As IPACTwareAsyncActionProvider
    Private m_ProgressWindow As IPACTwareWindow

    Friend Sub New(ByVal main As frmMain, ByVal refId As String, ByVal providers As IPACTwareAsyncActionProviderCollection)
        m_Main = main
        m_RefId = refId
        m_Providers = providers
    End Sub

    ''' <summary>Whether every provider started and ended successfully.</summary>
    Friend ReadOnly Property Success() As Boolean
        Get
            Return m_Success
        End Get
    End Property

    ''' <summary>The progress window the providers run in, once it is shown.</summary>
    Friend ReadOnly Property ProgressWindow() As IPACTwareWindow
        Get
            Return m_ProgressWindow
        End Get
    End Property

    ''' <summary>The running provider's end (IPACTwareAsyncActionEvents.OnEndAction).</summary>
    Friend Sub EndAction(ByVal success As Boolean)
        m_ActionSuccess = success
        m_ActionEnded = True
    End Sub

#Region "IPACTwareWindowEvents"
    ''' <summary>
    ''' Runs when the progress window loads, because StartAsyncAction adds this object as the
    ''' window's event sink. All the providers' work happens inside this call, and the window is
    ''' unloaded at its end.
    ''' </summary>
    Public Sub OnLoad(ByVal window As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        Dim started As Boolean

        m_ProgressWindow = window
        m_Success = True
        For index As Integer = 1 To m_Providers.Count
            m_CurrentProvider = m_Providers.Item(index)
            ' Reset before StartAction, so that an end reported during StartAction itself still
            ' ends the wait.
            m_ActionEnded = False
            ' The bar shows the share of providers already done. With four providers, the third
            ' starts at 100*2/4 = 50.
            window.OnProgress(CSng(100 * (index - 1) / m_Providers.Count), m_CurrentProvider.Caption)
            started = m_CurrentProvider.StartAction(m_RefId, m_Main)
            ' Pumping messages lets OnEndAction and the window's Cancel reach this object while
            ' OnLoad has not returned yet.
            Do While started AndAlso Not m_ActionEnded
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            m_Success = started AndAlso m_ActionSuccess
            ' The first failure stops the run, and later providers are never started.
            If Not m_Success Then Exit For
        Next
        ' Cleared before the unload so that UnloadValid lets the window close.
        m_CurrentProvider = Nothing
        window.Unload()
    End Sub

    Public Function UnloadValid(ByVal window As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        ' While a provider runs, closing the window only asks that provider to cancel. The window
        ' really closes once the loop reaches window.Unload.
        If m_CurrentProvider IsNot Nothing Then m_CurrentProvider.CancelAction(m_RefId)
        Return m_CurrentProvider Is Nothing
    End Function

    Public Sub OnUnload(ByVal window As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
    End Sub
#End Region
End Class
