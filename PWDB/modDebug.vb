' Routes debug output for this assembly to an optional trace object and to the kernel log, and
' reports unhandled exceptions. TraceIn and TraceOut read the calling method from the stack, and
' TraceFDTIn and TraceFDTOut take a text instead. All four move one shared depth counter, which
' ShowData uses to indent lines. Each In call needs a matching Out call, or later lines stay
' indented. ShowExeption logs through ShowData, then passes the report to the kernel error
' handler, or shows a message box when it cannot.
Option Strict Off
Option Explicit On


Imports PWUtil4
Imports PWID
Imports System.Runtime.InteropServices

''' <exclude/>
Module modDebug

	''' <summary>
	''' ShowData maps 1 to the error log type, 2 to trace, and any other value, 0 included, to
	''' debug.
	''' </summary>
	Public Const PROT_INFO As Integer = 0
	Public Const PROT_ERROR As Integer = 1
	Public Const PROT_TRACE As Integer = 2


	Private m_Name As String

	'debug class
	Private m_DebugClass As clsDebug

	Private Declare Auto Function FindWindow Lib "user32" Alias "FindWindow" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer


	''' <summary>
	''' Late-bound target; after its first failing call ShowData sets it to Nothing and stops using
	''' it.
	''' </summary>
	Private m_TracObj As Object = Nothing
	Private m_Initialized As Boolean = False
	''' <summary>
	''' Each TraceIn or TraceFDTIn adds one space of indent; each Out call removes one, never going
	''' below zero.
	''' </summary>
	Private m_StackDepth As Integer = 0

	Private Sub Initialize()
		Dim ass As System.Reflection.Assembly
		If m_Initialized Then Exit Sub

		' Only ShowData calls Initialize, so the calling assembly is the one holding this module.
		ass = System.Reflection.Assembly.GetCallingAssembly()
		m_Name = ass.FullName
		m_Name = clsStringUtil.NextString(m_Name, ",")

		' create debug class
		m_DebugClass = New clsDebug
		m_Initialized = True
	End Sub

	Public Sub ShowExeption(ByVal exp As System.Exception)
		Dim frame As System.Diagnostics.StackFrame
		Dim method As System.Reflection.MethodBase
		Dim isPWBOSet As Boolean
		Try
			' Frame 1 is the method that called ShowExeption, so the report names the method whose
			' Catch got the exception.
			frame = New System.Diagnostics.StackFrame((1))
			isPWBOSet = True
			method = frame.GetMethod
			Call ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
			If Not (PWBOError Is Nothing) Then
				Try
					PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
					"METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbNewLine & _
					"ERROR : " & exp.ToString())

				Catch
					isPWBOSet = False
				End Try
			Else
				isPWBOSet = False
			End If
			' Falls back to a message box when there is no error handler or when its Add throws.
			If Not isPWBOSet Then
				MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
				"METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbNewLine & _
				"ERROR : " & exp.ToString(), MsgBoxStyle.Information)
			End If
		Catch
		End Try
	End Sub

	' Purpose  : This function shows a line on the debug device
	'
	' Inputs   : typ = typ of the string
	'            datastr = string which will be shown
	'
	' Outputs  :
	Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
		Dim mytyp As PWID.PACTwareEnumLogTyp

		Initialize()

		Try
			If Not (m_TracObj Is Nothing) Then
				m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
			End If
		Catch ex As Exception
			m_TracObj = Nothing
		End Try

		If Not (PWBOLog Is Nothing) Then
			' PWBOLog receives the text without the indent used for the trace object.
			Select Case typ
				Case PROT_ERROR
					mytyp = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR

				Case PROT_TRACE
					mytyp = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE

				Case Else
					mytyp = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG

			End Select
			PWBOLog.Add(m_DebugClass, mytyp, datastr)
		End If
	End Sub


	Public Sub TraceFDTIn(ByVal text As String)
		Try
			ShowData(PROT_TRACE, "+FDT->" & text)
			m_StackDepth = m_StackDepth + 1
		Catch
		End Try
	End Sub

	' Purpose  : Write the name of the current method to the debug window
	'            and increase the stack level
	'
	' Inputs   :
	'
	' Outputs  :
	Public Sub TraceIn()
		Dim frame As System.Diagnostics.StackFrame
		Dim method As System.Reflection.MethodBase
		Try
			' Frame 1 is the method that called TraceIn.
			frame = New System.Diagnostics.StackFrame((1))
			method = frame.GetMethod
			Call ShowData(PROT_TRACE, "+" & method.ReflectedType.Name & "->" & method.Name)
			m_StackDepth = m_StackDepth + 1
		Catch
		End Try
	End Sub

	' Purpose  : Decrease the stack level and write the name of the current
	'            method to the debug window
	'
	' Inputs   : [debugtime] measured time
	'
	' Outputs  :
	Public Sub TraceOut(Optional ByVal debugtime As PWUtil4.clsTimeMeasure = Nothing)
		Dim frame As System.Diagnostics.StackFrame
		Dim method As System.Reflection.MethodBase

		Dim methodname As String

		Try
			frame = New System.Diagnostics.StackFrame((1))
			' Decrementing before writing lines up the exit with the entry: at depth 0, TraceIn
			' writes "+clsX->M" with no indent and sets depth to 1, and TraceOut sets it back to 0
			' and writes "-clsX->M" with no indent.
			m_StackDepth = m_StackDepth - 1
			If m_StackDepth < 0 Then m_StackDepth = 0
			method = frame.GetMethod
			methodname = method.ReflectedType.Name & "->" & method.Name
			If Not (debugtime Is Nothing) Then
				methodname = methodname & " (" & debugtime.ToString() & ")"
			End If
			Call ShowData(PROT_TRACE, "-" & methodname)
		Catch
		End Try
	End Sub

	Public Sub TraceFDTOut(ByVal text As String)
		Try
			m_StackDepth = m_StackDepth - 1
			If m_StackDepth < 0 Then m_StackDepth = 0
			ShowData(PROT_TRACE, "-FDT->" & text)
		Catch
		End Try
	End Sub

End Module
