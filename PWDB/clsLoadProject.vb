' Base for project loaders. LoadProject clears the cancel flag and keeps the progress sink and its
' reference id. It then passes the file name to the subclass's OpenProjectDatabase, which reports
' progress through OnProgress. OnProgress returns False once SetCancel has run.
Option Strict Off
Option Explicit On


Imports PWID
Friend MustInherit Class clsLoadProject
    Inherits PWUtil4.clsPWBase

    Private m_LoadActionEvent As IPACTwareAsyncActionEvents
    Private m_LoadActionRefId As String
    Private m_Cancel As Boolean
    Private m_PWDB As clsPWDB

    Protected MustOverride Function OpenProjectDatabase(ByVal filename As String) As Boolean

    ''' <summary>
    ''' LoadProject must have set the sink first. A non-empty message gets the rounded percent, so
    ''' 3.96 and "Loading" send "Loading (4%)"; an empty message is sent unchanged.
    ''' </summary>
    Protected Function OnProgress(ByVal prg As Single, ByVal msg As String) As Boolean
        If msg <> "" Then
            msg = msg & " (" & CInt(prg).ToString & "%)"
        End If
        m_LoadActionEvent.OnMessage(m_LoadActionRefId, msg)
        Return (Not m_Cancel)
    End Function

    Protected ReadOnly Property PWDB() As clsPWDB
        Get
            PWDB = m_PWDB
        End Get
    End Property

    'Projekt-Datei einlesen
    Friend Function LoadProject(ByVal Name As String, ByVal loadactionevent As IPACTwareAsyncActionEvents, ByVal loadactionrefid As String) As Boolean

        m_Cancel = 0
        m_LoadActionEvent = loadactionevent
        m_LoadActionRefId = loadactionrefid
        LoadProject = OpenProjectDatabase(Name)

    End Function

    Friend Sub SetCancel()
        m_Cancel = 1
    End Sub

    Public Sub New(ByVal pwdatabase As IPACTwareDatabase)
        MyBase.New()
        Me.m_PWDB = pwdatabase
    End Sub

End Class
