Imports PWID
Imports PWUtil4

''' <summary>
''' The "save changes?" dialog the kernel shows before a changed project is closed: each button sets
''' PWBOPriv.AskChangedState (0 cancel, 1 don't save, 2 save) and closes the window.
''' </summary>
Public Class ctrlChanged
    Inherits ctrlPWBase

    ''' <summary>
    ''' Set only in IPACTwareControl_Initialise, which also adds the buttons, so every click handler
    ''' finds it assigned.
    ''' </summary>
    Private m_Window As IPACTwareWindow
    Private m_Question As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private m_Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}

    Public Sub New()
        ' The Fill label is added first and the bottom-docked panel second, so WinForms lays out
        ' the panel first and the label takes only the space left above it.
        Controls.AddRange({m_Question, m_Buttons})
        Size = New Size(380, 110)
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        m_Window = CType(eventsink, IPACTwareWindow)
        m_Window.Caption = MainLanguage.GetString("ctrlChanged", "Caption", "Projekt geändert")
        m_Question.Text = MainLanguage.GetString("ctrlChanged", "Question", "Sollen die Änderungen am Projekt gespeichert werden?")
        ' With RightToLeft flow the first button added sits at the right edge, so Cancel is
        ' rightmost and Yes leftmost.
        AddButton("Cancel", "Abbrechen", 0)
        AddButton("No", "Nein", 1)
        AddButton("Yes", "Ja", 2)
        Return MyBase.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo)
    End Function

    Private Sub AddButton(ByVal key As String, ByVal text As String, ByVal state As Integer)
        Dim b As New Button With {.Text = MainLanguage.GetString("ctrlChanged", key, text)}
        ' Each lambda captures its own state value; it is written before Unload, so it is already
        ' set when the window closes.
        AddHandler b.Click, Sub()
                                PWBOPriv.AskChangedState = state
                                m_Window.Unload()
                            End Sub
        m_Buttons.Controls.Add(b)
    End Sub
End Class
