' Runs a catalogue scan and sends its reports to one of two ends. On the host side,
' CreateCatalogue opens a progress action. Its START callback picks an out-of-process or
' in-process scanner, passes this helper to it, and collects the nodes the scanner reports through
' AddCatalogueNode. After Start returns, the collection is handed on and the scanner is disposed.
' On the scanner side, the hwnd constructor makes the same report methods send text messages to
' the host window. A confirmed stop sets m_Cancel, which turns SetProgressState's result False.
Imports PWCategoryInfo
Imports PWUtil4.clsStringUtil
Imports PWFdtConnector

Friend Class clsCreateCatalogueHelper
    Inherits PWUtil4.clsPWBaseNoDispose

    Private m_Progress As clsProgressAction = Nothing
    Private m_Active As Boolean = False
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' Filled by AddCatalogueNode on the host side and handed on by CreateCatalogue once Start
    ''' returns.
    ''' </summary>
    Private m_CatalogCol As clsCatalogueNodeCollection = Nothing
    ''' <summary>
    ''' Typed as IDisposable so either scanner kind fits; it is disposed on a confirmed stop, on a
    ''' failed start and at the end of CreateCatalogue.
    ''' </summary>
    Private m_CatalogScanner As IDisposable = Nothing
    Private m_UseExternalCatalogScanner As Boolean = False

    ''' <summary>
    ''' Host-side constructor; the flag only requests the external scanner, which START still drops
    ''' if its executable file is missing.
    ''' </summary>
    Public Sub New(ByVal useexternalcatalogscanner As Boolean)
        m_Cancel = False
        m_UseExternalCatalogScanner = useexternalcatalogscanner
    End Sub

    ''' <summary>
    ''' Set on the scanner side (the program started with -CATALOGSCAN=hwnd): every report below goes
    ''' as a WM_COPYDATA text "COMMAND:payload" to that window, where clsCreateCatalogueExtern reads it.
    ''' </summary>
    Private m_Hwnd As IntPtr = IntPtr.Zero
    Private Declare Unicode Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByRef lparam As CopyDataStruct) As IntPtr
    Private Structure CopyDataStruct
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Scanner-side constructor; no progress action or collection is created here, so the reports
    ''' go out through Send.
    ''' </summary>
    Public Sub New(ByVal hwnd As IntPtr)
        m_Hwnd = hwnd
    End Sub

    ''' <summary>UTF-16 text with its closing zero, as frmProcessCommunication reads it.</summary>
    Private Sub Send(ByVal text As String)
        ' cbData counts bytes including the closing zero: "SCANDONE" has 8 characters, so (8 + 1)
        ' * 2 = 18 bytes. The string is copied to unmanaged memory so its address can go into
        ' lpData.
        Dim cds As New CopyDataStruct With {.cbData = (text.Length + 1) * 2, .lpData = Runtime.InteropServices.Marshal.StringToHGlobalUni(text)}
        Try
            ' &H4A is WM_COPYDATA; SendMessage waits until the receiver has handled it, so the
            ' buffer can be freed right after, in Finally so it is released even when the call
            ' throws.
            SendMessage(m_Hwnd, &H4A, IntPtr.Zero, cds)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(cds.lpData)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the progress action: START launches the scan, and STOPVALID decides whether a stop
    ''' request may go ahead. Exceptions are reported and the result stays False.
    ''' </summary>
    Private Function CreateCatalogueCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, _
                                             ByVal dataobject As Object) As Boolean
        Dim retval As Boolean = False
        Dim msg As String = ""
        Try
            TraceIn()
            Select Case state
                Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                    ' Only a running scan needs confirmation; otherwise True is returned at once.
                    ' On Yes the scanner is disposed and m_Cancel makes later SetProgressState
                    ' calls and CreateCatalogue return False; on No, False is returned.
                    If m_Active Then
                        If (ShowMessage(MSG_CANCEL_SCANDTMS, PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO, 0, "") = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES) Then
                            m_Cancel = True
                            If (m_CatalogScanner IsNot Nothing) Then
                                m_CatalogScanner.Dispose()
                                m_CatalogScanner = Nothing
                            End If
                            retval = True
                        Else
                            retval = False
                        End If
                    Else
                        retval = True
                    End If
                Case clsProgressAction.CALLBACK_TYPE.START
                    Dim useexternalscanner As Boolean = True
                    Dim catalogscannerpath As String = ""
                    ' A requested external scan needs the program's exe (PWPO.exe, started with
                    ' -CATALOGSCAN) in the program folder. If that file
                    ' is missing, a warning is shown and the scan runs in-process instead.
                    useexternalscanner = m_UseExternalCatalogScanner
                    If (useexternalscanner) Then
                        catalogscannerpath = IO.Path.Combine(PACTware.Path, _
                                                                "PWPO.exe")
                        ' The combined path is checked for the file:\ prefix and passed through
                        ' NextString before the existence test.
                        If (catalogscannerpath.StartsWith("file:\")) Then
                            NextString(catalogscannerpath, "file:\", "", False)
                        End If
                        If (Not (IO.File.Exists(catalogscannerpath))) Then
                            ShowMessage(MSG_EXTERNAL_SCANNER_NOT_FOUND, PWID.PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION, 0, catalogscannerpath)
                            useexternalscanner = False
                        End If
                    End If
                    ' Set before the scanner starts so that a stop request during the scan asks
                    ' the user.
                    m_Active = True
                    Try
                        If (useexternalscanner) Then
                            Dim curscanner As New clsCreateCatalogueExtern(catalogscannerpath)
                            m_CatalogScanner = curscanner
                            ' The scanner receives this helper and reports back through its public
                            ' methods; the field is set first so STOPVALID can reach the scanner
                            ' while it runs.
                            retval = curscanner.CreateCatalogue(Me)
                        Else
                            Dim curscanner As New clsCreateCatalogueIntern("")
                            m_CatalogScanner = curscanner
                            retval = curscanner.CreateCatalogue(Me)
                        End If
                        ' A failed start cleans up the way ScanDone does after a finished scan:
                        ' the scanner is disposed, m_Active is cleared and the progress window is
                        ' unloaded.
                        If (Not retval) Then
                            If (m_CatalogScanner IsNot Nothing) Then
                                m_CatalogScanner.Dispose()
                                m_CatalogScanner = Nothing
                            End If
                            m_Active = False
                            m_Progress.PWWindow.Unload()
                        End If
                    Catch exp As Exception
                        ShowExeption(exp, msg)
                    End Try
            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex, msg)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Returns True only when Start succeeded and no cancel was recorded; for example, Start True
    ''' after a confirmed stop gives True And Not True = False. The nodes collected so far are
    ''' handed on in either case.
    ''' </summary>
    Public Function CreateCatalogue() As Boolean
        Dim retval As Boolean = False
        m_CatalogCol = New clsCatalogueNodeCollection
        Dim title As String = MainLanguage.GetString("clsPWDO", _
                                                "Search", _
                                                "Suche FDT 1.2 DTMs ...")
        m_Progress = New clsProgressAction(AddressOf CreateCatalogueCallback, _
                                           Me, _
                                           title)
        If (m_Progress.Start()) Then
            retval = True
        End If
        PWDOInt.DoOnGetCatalogueNodesCallback(m_CatalogCol, _
                                          True)
        m_CatalogCol = Nothing
        m_Progress = Nothing
        ' A scanner still held here is disposed; the stop and failed-start paths have already
        ' cleared it.
        If (m_CatalogScanner IsNot Nothing) Then
            m_CatalogScanner.Dispose()
            m_CatalogScanner = Nothing
        End If
        Return retval And Not m_Cancel
    End Function

    Public Sub SetProgressMax(ByVal value As Long)
        ' Each report goes to the host window first when a handle is set, then to the local
        ' progress action when one exists.
        If m_Hwnd <> IntPtr.Zero Then Send("PROGRESSMAX:" & value)
        If (m_Progress IsNot Nothing) Then
            m_Progress.Max = value
        End If
    End Sub

    Public Function SetProgressState(ByVal value As Long, _
                                     ByVal text As String) As Boolean
        If m_Hwnd <> IntPtr.Zero Then Send("PROGRESSSTATE:" & value & "|" & text)
        If (m_Progress IsNot Nothing) Then
            ' A False from SetState counts as a cancel; m_Cancel is never reset afterwards, so
            ' every later call returns False and the scanner can stop.
            If Not m_Progress.SetState(value, text) Then
                m_Cancel = True
            End If
        End If
        Return Not m_Cancel
    End Function

    Public Sub ShowError(ByVal text As String)
        ' On the scanner side, errors and nodes are only sent; on the host they are recorded
        ' locally.
        If m_Hwnd <> IntPtr.Zero Then
            Send("ERROR:" & text)
            Return
        End If
        PWBOError.Add(PWDO, text)
    End Sub

    Public Sub AddCatalogueNode(ByVal catnode As clsCatalogueNode)
        If m_Hwnd <> IntPtr.Zero Then
            ' GetData supplies the text payload after the CATNODE: prefix.
            Send("CATNODE:" & catnode.GetData())
            Return
        End If
        m_CatalogCol.Add(catnode)
    End Sub

    Public Sub ProgidDone(ByVal progid As String)
        ' Only the scanner side reports finished progids; on the host this does nothing.
        If m_Hwnd <> IntPtr.Zero Then Send("PROGIDDONE:" & progid)
    End Sub

    Public Sub ScanDone()
        If m_Hwnd <> IntPtr.Zero Then
            Send("SCANDONE")
            Return
        End If
        ' Marks the scan finished so a later stop request needs no confirmation, and ends the
        ' progress display.
        m_Active = False
        m_Progress.PWWindow.Unload()
    End Sub
End Class
