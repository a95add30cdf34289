' Asks for a password in a modal dialog. FactoryShowDialog returns True only when the form finally
' closes with OK. OnClosing checks an OK close with clsHash.ValidatePassword. If that returns
' False, it shows the countdown dialog and cancels the close.
Option Strict On
Option Explicit On

Friend Class frmUserAdminPassword

#Region "Shared methods"
	Public Shared Function FactoryShowDialog(ByVal parent As System.Windows.Forms.IWin32Window) As Boolean
		Dim ret As Boolean = False

		Using sf As New frmUserAdminPassword
			ret = (sf.ShowDialog(parent) = System.Windows.Forms.DialogResult.OK)
		End Using

		Return ret
	End Function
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

	Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
		If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
			If clsHash.ValidatePassword(4, Me.txtPassword.Text) = False Then
				Me.txtPassword.Focus()
                frmPasswordInputBlocked.FactoryShowDialog(Me)
				' Cancelling keeps this form open with its text, so the user can try again. Closes
				' that are not OK are not checked.
				e.Cancel = True
			End If
		End If

		MyBase.OnClosing(e)
	End Sub
End Class
