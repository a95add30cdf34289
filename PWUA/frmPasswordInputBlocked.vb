' Shows a modal pause that counts down on a label and then closes itself with an OK result. The
' shared factory sets the count before showing the form. OnLoad displays the count and starts the
' timer, and each timer tick lowers it until it reaches zero.
Option Explicit On
Friend Class frmPasswordInputBlocked

#Region "Shared methods"
	Public Shared Sub FactoryShowDialog(ByVal parent As System.Windows.Forms.IWin32Window)
		Using sf As New frmPasswordInputBlocked
			sf.m_Seconds = 3
			sf.ShowDialog(parent)
		End Using
	End Sub
#End Region

	Dim m_Language As PWUtil4.clsControlLanguageHelper

	Public Sub New()
		MyBase.New()

		'Dieser Aufruf ist für den Windows-Formular-Designer erforderlich.
		InitializeComponent()

		'Language
		m_Language = New PWUtil4.clsControlLanguageHelper(MainLanguage, Me, Nothing)
		m_Language.Update()
		Me.Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, FontStyle.Regular)
	End Sub

    Private m_Seconds As Integer = 0

	'UPGRADE_NOTE: Das Formular frmPasswordInputBlocked wurde aktualisiert. Weitere Informationen finden Sie unter 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
    Protected Overloads Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.lblCounter.Text = m_Seconds.ToString(0) & " sec"
        Me.timCountDown.Enabled = True
	End Sub

	Private Sub timCountDown_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timCountDown.Tick
		m_Seconds -= 1

		' Starting from 3, the ticks lower the count to 2, 1 and then 0. The third tick stops the
		' timer and closes the dialog.
		If m_Seconds <= 0 Then
			Me.timCountDown.Enabled = False
			Me.DialogResult = System.Windows.Forms.DialogResult.OK
			Me.Close()
		End If

		Me.lblCounter.Text = m_Seconds.ToString(0) & " sec"
	End Sub
End Class
