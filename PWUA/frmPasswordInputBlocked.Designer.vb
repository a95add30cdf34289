Partial Class frmPasswordInputBlocked
	Inherits System.Windows.Forms.Form

#Region "Vom Windows-Formular-Designer generierter Code "

	'Das Formular überschreibt den Löschvorgang der Basisklasse und bereinigt die Komponentenliste.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If

			m_Language = Nothing
		End If

		MyBase.Dispose(Disposing)
	End Sub

	'Wird vom Windows-Formular-Designer benötigt.
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	
	Friend WithEvents timCountDown As System.Windows.Forms.Timer
	'HINWEIS: Die folgende Prozedur ist für den Windows-Formular-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows-Formular-Designer möglich.
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPasswordInputBlocked))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.timCountDown = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblInvalidPassword = New System.Windows.Forms.Label
        Me.lblCounter = New System.Windows.Forms.Label
        Me.lblMessage = New System.Windows.Forms.Label
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.GroupBox1.SuspendLayout()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'timCountDown
        '
        Me.timCountDown.Interval = 1000
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblInvalidPassword)
        Me.GroupBox1.Controls.Add(Me.lblCounter)
        Me.GroupBox1.Controls.Add(Me.lblMessage)
        Me.GroupBox1.Controls.Add(Me.Image1)
        Me.GroupBox1.Location = New System.Drawing.Point(5, -1)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(386, 91)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'lblInvalidPassword
        '
        Me.lblInvalidPassword.Location = New System.Drawing.Point(58, 8)
        Me.lblInvalidPassword.Name = "lblInvalidPassword"
        Me.lblInvalidPassword.Size = New System.Drawing.Size(312, 22)
        Me.lblInvalidPassword.TabIndex = 10
        Me.lblInvalidPassword.Text = "Ungültiges Passwort!"
        '
        'lblCounter
        '
        Me.lblCounter.Location = New System.Drawing.Point(5, 55)
        Me.lblCounter.Name = "lblCounter"
        Me.lblCounter.Size = New System.Drawing.Size(47, 16)
        Me.lblCounter.TabIndex = 9
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMessage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMessage.Location = New System.Drawing.Point(58, 37)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMessage.Size = New System.Drawing.Size(316, 46)
        Me.lblMessage.TabIndex = 7
        Me.lblMessage.Text = "Die Passwort-Eingabe ist auf Grund der Eingabe eines ungültigen Passworts gesperr" & _
            "t. Nach Ablauf der Sperrperiode können Sie erneut eine Eingabe vornehmen."
        '
        'Image1
        '
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(8, 18)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(34, 34)
        Me.Image1.TabIndex = 8
        Me.Image1.TabStop = False
        '
        'frmPasswordInputBlocked
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(398, 93)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Location = New System.Drawing.Point(380, 188)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPasswordInputBlocked"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Passwort-Eingabe gesperrt"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents lblInvalidPassword As System.Windows.Forms.Label
    Friend WithEvents lblCounter As System.Windows.Forms.Label
    Public WithEvents lblMessage As System.Windows.Forms.Label
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
#End Region

End Class
