''' <summary>
''' Translates a control and its children: the section is the control's type name, the key each
''' child's name. Registered with the language object, so a language switch updates the texts.
''' </summary>
Public Class clsControlLanguageHelper
    Implements IPWLanguage

    Private m_Language As clsLanguage
    Private m_Control As Control
    Private m_Id As String = clsGuid.GetGuid()

    Public Sub New(ByVal lang As clsLanguage, ByVal ctrl As Control, ByVal data As Object)
        m_Language = lang
        m_Control = ctrl
        If Not lang Is Nothing Then lang.Add(Me)
    End Sub

    Public ReadOnly Property ID() As String Implements IPWLanguage.ID
        Get
            Return m_Id
        End Get
    End Property

    Public Function GetString(ByVal key As String, ByVal defvalue As String) As String
        If m_Language Is Nothing Then Return defvalue
        Return m_Language.GetString(m_Control.GetType().Name, key, defvalue)
    End Function

    Public Sub Update() Implements IPWLanguage.Update
        UpdateControls(m_Control.Controls)
    End Sub

    Private Sub UpdateControls(ByVal controls As Control.ControlCollection)
        For Each ctrl As Control In controls
            If ctrl.Name <> "" AndAlso ctrl.Text <> "" Then ctrl.Text = GetString(ctrl.Name, ctrl.Text)
            UpdateControls(ctrl.Controls)
        Next
    End Sub
End Class
