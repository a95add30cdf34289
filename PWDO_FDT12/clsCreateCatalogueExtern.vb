' Runs an external scanner program as a child process and collects the catalogue nodes it reports.
' The scanner reports through a hidden communication form whose window handle is passed on its
' command line. CreateCatalogue starts the process with that handle and the last finished prog id.
' ProcessCallback parses each incoming command string, holds nodes back until PROGIDDONE passes
' them to the helper and records that prog id. When the process exits without SCANDONE,
' ScanProcess_Exited starts a new scan if a prog id was finished since the run began, and
' otherwise reports an unrecoverable error and ends the scan.
Imports PWID
Imports PWUtil4
Imports PWUtil4.DebugAndTracing

Friend Class clsCreateCatalogueExtern
    Inherits clsPWBase

    Private m_Helper As clsCreateCatalogueHelper = Nothing
    Private m_Frm As frmProcessCommunication = Nothing
    ''' <summary>
    ''' Handle of the hidden form, given to the scanner on its command line.
    ''' </summary>
    Private m_WndHdl As Integer = 0
    Private m_ScanApp As String = ""
    Private m_ScanProcess As System.Diagnostics.Process = Nothing
    ''' <summary>
    ''' Last prog id whose nodes were all passed to the helper; a restarted scan continues after it.
    ''' </summary>
    Private m_LastProgId As String = ""
    ''' <summary>
    ''' m_LastProgId as it was when the current run started; ScanProcess_Exited compares the two to
    ''' see whether the run made progress.
    ''' </summary>
    Private m_StartProgId As String = ""
    ''' <summary>
    ''' Nodes received for the prog id still being scanned; nodes from a crashed run that were never
    ''' confirmed are dropped.
    ''' </summary>
    Private m_ScanCol As PWUtil4.clsCollection
    Private m_CatalogScanLock As Object = New Object

    Public Sub New(ByVal scanapp As String)
        MyBase.New()
        ' Show followed by hiding creates the form's window handle without leaving the form on
        ' screen.
        m_Frm = New frmProcessCommunication(AddressOf ProcessCallback)
        m_Frm.Show()
        m_Frm.Visible = False
        m_WndHdl = m_Frm.Handle.ToInt32
        m_ScanApp = scanapp
    End Sub
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            If m_Frm IsNot Nothing Then
                m_Frm.Close()
                m_Frm.Dispose()
            End If
            If m_ScanProcess IsNot Nothing Then
                Dim tProcess As System.Diagnostics.Process = m_ScanProcess
                m_ScanProcess = Nothing
                ' The reference is cleared and the Exited handler removed before Kill, so killing
                ' the process does not start a new scan from ScanProcess_Exited.
                RemoveHandler tProcess.Exited, AddressOf ScanProcess_Exited
                Try
                    ' Kill throws InvalidOperationException when the process has already exited;
                    ' that is ignored.
                    tProcess.Kill()
                Catch ex As InvalidOperationException
                End Try
                tProcess.Dispose()
            End If
        End If

        m_Frm = Nothing
        m_Helper = Nothing
        m_ScanProcess = Nothing

        Return MyBase.Dispose(disposing)
    End Function

    Friend Function CreateCatalogue(ByVal helper As clsCreateCatalogueHelper) As Boolean
        Dim retval As Boolean = False
        Dim userdata As String = ""

        m_Helper = helper
        Try
            TraceIn()
            Dim startinfo As System.Diagnostics.ProcessStartInfo = Nothing
            ' For example, handle 1234 and last prog id A.B give "-CATALOGSCAN=1234
            ' -LASTPROGID=A.B"; the first run leaves out the second switch.
            Dim cmdline As String = "-CATALOGSCAN=" & m_WndHdl.ToString()
            If m_LastProgId <> "" Then
                cmdline &= " -LASTPROGID=" & m_LastProgId
            End If
            m_StartProgId = m_LastProgId
            m_ScanCol = New clsCollection

            startinfo = New System.Diagnostics.ProcessStartInfo(m_ScanApp, cmdline)
            m_ScanProcess = System.Diagnostics.Process.Start(startinfo)
            ' Without EnableRaisingEvents the Exited event never fires, and a crashed scanner
            ' would never be restarted or reported.
            m_ScanProcess.EnableRaisingEvents = True
            AddHandler m_ScanProcess.Exited, AddressOf ScanProcess_Exited

            retval = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex, userdata)
        End Try
        Return retval
    End Function

    Private Sub ScanProcess_Exited(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            TraceIn()
            ' After SCANDONE, or after Dispose, m_ScanProcess is already Nothing, so a normal exit
            ' does nothing here.
            If m_ScanProcess IsNot Nothing Then
                m_ScanProcess.Dispose()
                m_ScanProcess = Nothing
                Dim warning As String
                If m_LastProgId <> m_StartProgId Then
                    ' A new scan starts from the new m_LastProgId; if it cannot start, the helper
                    ' is told the scan is finished.
                    If Not CreateCatalogue(m_Helper) Then
                        m_Helper.ScanDone()
                    End If
                Else
                    warning = GetMessage(MSG_EXTERNAL_SCANNER_UNRECOVERABLE_ERROR).Replace("%s", m_LastProgId)
                    PWBOError.Add(PWDO, warning)
                    m_Helper.ScanDone()
                End If
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

#Region "Message Handling"
    Private Sub ProcessCallback(ByVal data As String)
        Try
            TraceIn()
            Dim prgmax As Long = 0
            Dim prglvl As PWID.PACTwareEnumLogTyp = 0
            Dim separator As String = ":"
            Dim temp As String = ""
            ' cmd is the leading token before ":"; each branch then reads its arguments from data.
            Dim cmd As String = clsStringUtil.NextString(data, separator, temp, False)
            If cmd = "CATNODE" Then
                SyncLock m_CatalogScanLock
                    Dim cn As New clsCatalogueNode
                    CType(cn, PWID.IPACTwarePersistentData).SetData(data)
                    m_ScanCol.Add(cn)
                End SyncLock
            ElseIf cmd = "PROGRESSMAX" Then
                Try
                    ' A payload that does not parse leaves the maximum at 0.
                    prgmax = Convert.ToInt64(data)
                Catch ex As Exception
                End Try
                SyncLock m_CatalogScanLock
                    m_Helper.SetProgressMax(prgmax)
                End SyncLock
            ElseIf cmd = "PROGRESSSTATE" Then
                Try
                    separator = "|"
                    temp = ""
                    ' PROGRESSSTATE carries a number, then "|", then text; a number that does not
                    ' parse is sent as 0.
                    prgmax = Convert.ToInt64(clsStringUtil.NextString(data, separator, temp, False))
                Catch ex As Exception
                End Try
                SyncLock m_CatalogScanLock
                    m_Helper.SetProgressState(prgmax, data)
                End SyncLock
            ElseIf cmd = "SCANDONE" Then
                ' The reference is cleared before the process exits, so ScanProcess_Exited takes
                ' no restart or error action.
                Dim tProcess As System.Diagnostics.Process = m_ScanProcess
                m_ScanProcess = Nothing
                If tProcess IsNot Nothing Then
                    tProcess.Dispose()
                    tProcess = Nothing
                End If
                SyncLock m_CatalogScanLock
                    m_Helper.ScanDone()
                End SyncLock
            ElseIf cmd = "PROGIDDONE" Then
                SyncLock m_CatalogScanLock
                    ' The buffer is swapped before the nodes are handed over, and m_LastProgId is
                    ' updated only afterwards, so a crash never skips nodes that were not yet
                    ' delivered.
                    Dim tempcol As clsCollection = m_ScanCol
                    m_ScanCol = New clsCollection
                    For Each cn As clsCatalogueNode In tempcol
                        m_Helper.AddCatalogueNode(cn)
                    Next cn
                    m_LastProgId = data
                End SyncLock
            ElseIf cmd = "TRACE" Then
                SyncLock Me
                    Try
                        separator = "|"
                        temp = ""
                        ' A log level that does not parse stays 0.
                        prglvl = CType([Enum].Parse(GetType(PWID.PACTwareEnumLogTyp), clsStringUtil.NextString(data, separator, temp, False)), PWID.PACTwareEnumLogTyp)
                    Catch ex As Exception
                    End Try
                    PWBOLog.Add(PWDO, prglvl, data)
                End SyncLock
            ElseIf cmd = "ERROR" Then
                PWBOError.Add(PWDO, data)
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
#End Region
End Class
