' Sends debug and trace text to an external tracer window, when one is open, and to the kernel
' log, and reports exceptions to the error handler or a message box. ShowData is the single sink:
' it initializes module state on its first call, then writes only while SetDebugState has switched
' output on. TraceIn and TraceOut share one depth counter that indents tracer lines.
Imports PWID.PACTwareEnumLogTyp
Imports PWID.PACTwareEnumError

Public Module modDebug

    ''' <summary>
    ''' Message kinds for ShowData: ERROR and TRACE get their own log type, and any other value,
    ''' INFO included, is logged as debug.
    ''' </summary>
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    'funktionen
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Int32, ByVal lpWindowName As String) As Int32
    ''' <summary>
    ''' Late-bound tracer object, dropped to Nothing once a call on it fails so it is not tried
    ''' again.
    ''' </summary>
    Private m_TracObj As Object = Nothing
    Private m_Initialized As Boolean = False
    ''' <summary>
    ''' One indent depth shared by every caller of TraceIn and TraceOut, never below zero.
    ''' </summary>
    Private m_StackDepth As Integer = 0
    Private m_Name As String

    Private m_DebugClass As clsDebug
    Private m_DebugActive As Boolean = False

    ''' <summary>Switches the trace output of ShowData on or off (on while the kernel's log has sinks).</summary>
    Public Sub SetDebugState(ByVal active As Boolean)
        m_DebugActive = active
    End Sub

    Private Sub Initialize()
        If m_Initialized Then Exit Sub
        Dim cDebugPlugin As System.Reflection.Assembly
        'den namen von debugplugin rausholen
        cDebugPlugin = System.Reflection.Assembly.GetCallingAssembly
        m_Name = cDebugPlugin.FullName
        m_Name = clsStringUtil.NextString(m_Name, ",", "", False)
        m_DebugClass = New clsDebug
        ' The flag is set before the tracer probe, so a missing or failed tracer is not looked for
        ' again on later calls.
        m_Initialized = True
        Try
            'prüfen, ob trace gestartet ist
            If FindWindow(0, "SELBERO Debug Tracer") = 0 Then Exit Sub
            ' FindWindow returning 0 means no window with that title exists, so the tracer object
            ' is created only while the tracer is open.
            m_TracObj = CreateObject("FSDebugTrace.clsDebugTrace")
        Catch
            ' A failed late-bound creation (or no user32 here) is swallowed, and tracing then skips the window.
            m_TracObj = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' StackFrame(1) gives the method that called this one, so it must be called directly from the
    ''' method that caught the error. A message box appears only when no handler is set or its Add
    ''' throws, and the outer Try keeps reporting from ever raising.
    ''' </summary>
    Public Sub ShowExeption(ByVal exp As Exception)
        Dim isPWBOSet As Boolean
        Dim dbgstr As String
        Dim mInfo As System.Reflection.MethodBase
        Try
            'den name der funktion rausholen, die den fehler verursacht hat
            Dim dbginfo1 As New System.Diagnostics.StackFrame(1)
            isPWBOSet = True

            mInfo = dbginfo1.GetMethod()         'Diagnostics.StackFrame
            ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
            If Not (PWBOError Is Nothing) Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & mInfo.ReflectedType.Name & "->" & mInfo.Name & vbNewLine & "ERROR : " & exp.ToString)
                Catch
                    isPWBOSet = False
                End Try
            Else
                isPWBOSet = False
            End If

            If Not isPWBOSet Then
                dbgstr = "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & mInfo.ReflectedType.Name & "->" & mInfo.Name & vbNewLine & "ERROR : " & exp.ToString
                MsgBox(dbgstr, MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            End If
        Catch
        End Try
    End Sub

    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
        Dim ltyp As PWID.PACTwareEnumLogTyp

        Initialize()
        ' Initialize has already run, so state is ready even while nothing is written.
        If Not m_DebugActive Then Exit Sub

        Try
            ' Only the tracer line is indented by the depth; the log gets datastr unchanged.
            If Not m_TracObj Is Nothing Then m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
        Catch
            m_TracObj = Nothing
        End Try

        If Not (PWBOLog Is Nothing) Then
            Select Case typ
                Case PROT_ERROR
                    ltyp = ID_LOG_ERROR
                Case PROT_TRACE
                    ltyp = ID_LOG_TRACE
                Case Else
                    ltyp = ID_LOG_DEBUG
            End Select
            PWBOLog.Add(m_DebugClass, ltyp, datastr)
        End If
    End Sub

    ''' <summary>
    ''' Logs "+Class-&gt;Method" for the caller, then increments the depth; if reading the frame
    ''' throws, the depth stays unchanged.
    ''' </summary>
    Public Sub TraceIn()
        Dim dbgstr As String
        Dim mInfo As System.Reflection.MethodBase
        Try
            'den name der funktion rausholen, die den fehler verursacht hat
            Dim dbginfo1 As New System.Diagnostics.StackFrame(1)
            mInfo = dbginfo1.GetMethod()         'Diagnostics.StackFrame
            dbgstr = "+" & mInfo.ReflectedType.Name & "->" & mInfo.Name
            ShowData(PROT_TRACE, dbgstr)
            'stacktiefe weiterzählen
            m_StackDepth = m_StackDepth + 1
        Catch
        End Try
    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing)
        Dim dbgstr As String
        Dim mInfo As System.Reflection.MethodBase
        Try
            'den name der funktion rausholen, die den fehler verursacht hat
            Dim dbginfo1 As New System.Diagnostics.StackFrame(1)
            'stacktiefe runterzählen
            m_StackDepth = m_StackDepth - 1
            ' Decrementing before logging puts each "-" line at its "+" indent: at depth 0,
            ' TraceIn writes "+A" at 0 and sets 1, then TraceOut sets 0 and writes "-A" at 0.
            If m_StackDepth < 0 Then m_StackDepth = 0
            mInfo = dbginfo1.GetMethod()         'Diagnostics.StackFrame
            dbgstr = mInfo.ReflectedType.Name & "->" & mInfo.Name
            If Not debugtime Is Nothing Then dbgstr = dbgstr & " (" & debugtime.ToString & ")"
            ShowData(PROT_TRACE, "-" & dbgstr)
        Catch
        End Try
    End Sub

End Module
