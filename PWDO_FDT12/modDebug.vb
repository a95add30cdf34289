' Central tracing and error reporting. SetDebugState is expected to run first: it records the
' calling assembly's name, creates the descriptor object used as the default log source, and
' switches tracing on or off. While tracing is on, ShowData forwards each line to an optional
' trace receiver and to the PWBOLog or PWBOLog3 logger. The In and Out trace routines, including
' the FDT and callback variants, raise and lower the shared m_StackDepth, so nested calls appear
' indented. ShowExeption reports regardless of the debug state, through PWBOError or, when that
' fails, through a message box.
Imports Microsoft.VisualBasic
Imports System
Imports PWID
Imports PWUtil4

Module modDebug
    ''' <summary>
    ''' ShowData logs PROT_ERROR as ID_LOG_ERROR and PROT_TRACE as ID_LOG_TRACE. Any other value,
    ''' PROT_INFO included, is logged as ID_LOG_DEBUG.
    ''' </summary>
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    'Name of the calling assembly (part before comma)
    Private m_Name As String
    ''' <summary>
    ''' Created in SetDebugState and used as the log source whenever no descriptor source is given.
    ''' </summary>
    Private m_DebugClass As PWUtil4.clsDebug

    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
    ''' <summary>
    ''' A late-bound trace receiver that is called with the assembly name. Any exception it raises
    ''' clears this reference, so later calls skip it.
    ''' </summary>
    Private m_TracObj As Object = Nothing
    Private m_DebugActive As Boolean = False

    ''' <summary>
    ''' Indentation for trace lines, in spaces. Each In call raises it and each Out call lowers it,
    ''' and it never goes below zero.
    ''' </summary>
    Private m_StackDepth As Integer = 0

    Friend Sub SetDebugState(ByVal active As Boolean)
        ' GetCallingAssembly returns the assembly that called this routine, and the text before
        ' its first comma is its simple name; for example, "Foo, Version=..." becomes "Foo".
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly
        m_Name = asm.FullName
        m_Name = clsStringUtil.NextString(m_Name, ",")
        m_DebugClass = New PWUtil4.clsDebug()
        m_DebugActive = active
    End Sub

    Public Sub ShowExeption(ByVal exp As System.Exception, Optional ByVal additionalinfo As String = "")
        'Show unhandled Exception in any case
        Try
            ' Frame 1 is the method that called ShowExeption, and the report names it. Any failure
            ' while reporting is swallowed, so this routine never throws.
            Dim stack As New System.Diagnostics.StackFrame(1)
            Dim info As Boolean = True

            Dim callingMethod As System.Reflection.MethodBase = stack.GetMethod
            If m_DebugActive Then ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
            ' info records whether PWBOError accepted the report. When PWBOError is Nothing or its
            ' Add throws, the same text goes to a message box instead.
            If Not PWBOError Is Nothing Then
                Try
                    PWBOError.Add(DirectCast(m_DebugClass, PWID.IPACTwareDescriptor), _
                                  "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
                                  "METHOD: " & callingMethod.ReflectedType.Name & "->" & callingMethod.Name & vbNewLine & _
                                  "ERROR : " & exp.ToString & _
                                  IIf(additionalinfo = "", "", vbNewLine & "Additional information: " & additionalinfo))
                Catch
                    info = False
                End Try
            Else
                info = False
            End If

            If Not info Then MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
                                    "METHOD: " & callingMethod.ReflectedType.Name & "->" & callingMethod.Name & vbNewLine & _
                                    "ERROR : " & exp.ToString & _
                                    IIf(additionalinfo = "", "", vbNewLine & "Additional information: " & additionalinfo), _
                                    MsgBoxStyle.Information)
        Catch
        End Try
    End Sub

    Public Sub ShowData(Optional ByVal typ As Integer = PROT_INFO, Optional ByVal datastr As String = "", Optional ByVal src As Object = Nothing, Optional dest As Object = Nothing)
        If m_DebugActive Then
            Dim CustLogTyp As PACTwareEnumLogTyp
            'Send message with class-Name because the PWBOLog-Object is not allowed to know this class
            Try
                ' The trace receiver gets typ as a Short plus the indented text, while the loggers
                ' below get datastr without indentation.
                If Not m_TracObj Is Nothing Then m_TracObj.ShowData(m_Name, CShort(typ), Space(m_StackDepth) & datastr)
            Catch
                m_TracObj = Nothing
            End Try
            If Not PWBOLog Is Nothing Then
                Select Case typ
                    Case PROT_ERROR
                        CustLogTyp = PACTwareEnumLogTyp.ID_LOG_ERROR
                    Case PROT_TRACE
                        CustLogTyp = PACTwareEnumLogTyp.ID_LOG_TRACE
                    Case Else
                        CustLogTyp = PACTwareEnumLogTyp.ID_LOG_DEBUG
                End Select
                ' PWBOLog3 is used only when PWBOLog is also set. The older logger always gets
                ' m_DebugClass as its source. PWBOLog3 gets src and dest, where a src that is not
                ' a descriptor becomes m_DebugClass and such a dest becomes Nothing.
                If PWBOLog3 Is Nothing Then
                    PWBOLog.Add(CType(m_DebugClass, PWID.IPACTwareDescriptor), CustLogTyp, datastr)
                Else
                    If Not TypeOf (src) Is PWID.IPACTwareDescriptor Then src = m_DebugClass
                    If Not TypeOf (dest) Is PWID.IPACTwareDescriptor Then dest = Nothing
                    PWBOLog3.Add(CType(src, PWID.IPACTwareDescriptor), CType(dest, PWID.IPACTwareDescriptor), CustLogTyp, datastr)
                End If
            End If
        End If
    End Sub

    Public Sub TraceCallbackFDTIn(ByVal text As String, Optional ByVal src As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ' For an incoming FDT callback, the caller is the source and PWDO the destination.
                ' Depth rises after the line, so the line itself prints at the outer level.
                ShowData(PROT_TRACE, "+FDT->" & text, src, PWDO)
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceFDTIn(ByVal text As String, Optional ByVal dest As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ' The opposite direction to TraceCallbackFDTIn: PWDO is the source and dest the
                ' target.
                ShowData(PROT_TRACE, "+FDT->" & text, PWDO, dest)
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceIn(Optional ByVal src As PWID.IPACTwareDescriptor = Nothing, Optional ByVal dest As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ' Frame 1 is the traced method, which gives a line such as +ClassName->MethodName.
                Dim stack As New System.Diagnostics.StackFrame(1)
                Dim callingMethod As System.Reflection.MethodBase = stack.GetMethod
                ShowData(PROT_TRACE, "+" & callingMethod.ReflectedType.Name & "->" & callingMethod.Name, src, dest)
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing, Optional ByVal src As PWID.IPACTwareDescriptor = Nothing, Optional ByVal dest As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                Dim stack As New System.Diagnostics.StackFrame(1)
                Dim text As String

                ' Depth is lowered before printing, so the closing line lines up with its matching
                ' In line. The clamp stops an unmatched Out from driving the depth negative.
                m_StackDepth -= 1
                If m_StackDepth < 0 Then m_StackDepth = 0
                Dim callingMethod As System.Reflection.MethodBase = stack.GetMethod
                text = callingMethod.ReflectedType.Name & "->" & callingMethod.Name
                ' The optional timer's text is appended in parentheses; for example, "-Cls->Run
                ' (…)".
                If Not debugtime Is Nothing Then text &= " (" & debugtime.ToString & ")"
                ShowData(PROT_TRACE, "-" & text, src, dest)
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceCallbackFDTOut(ByVal text As String, Optional ByVal src As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ' Uses the same ordering as TraceOut and pairs with TraceCallbackFDTIn, which
                ' keeps PWDO as the destination.
                m_StackDepth -= 1
                If m_StackDepth < 0 Then m_StackDepth = 0
                ShowData(PROT_TRACE, "-FDT->" & text, src, PWDO)
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceFDTOut(ByVal text As String, Optional ByVal dest As PWID.IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ' Pairs with TraceFDTIn, which keeps PWDO as the source.
                m_StackDepth -= 1
                If m_StackDepth < 0 Then m_StackDepth = 0
                ShowData(PROT_TRACE, "-FDT->" & text, PWDO, dest)
            Catch
            End Try
        End If
    End Sub

End Module
