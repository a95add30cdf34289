' Describes one error: its source descriptor, description text, local creation time, and a new
' GUID string as its id. All four are read-only through the error descriptor interface and are set
' only by the two-argument constructor.
Option Strict On
Option Explicit On
Option Compare Binary

Imports PWID

Public Class clsErrorDescriptor : Inherits PWUtil4.clsPWBase : Implements IPACTwareErrorDescriptor


#Region "Constructor"

    ''' <summary>
    ''' Leaves every field at its default: Description, Id and Source are Nothing and TimeStamp is
    ''' the minimum Date.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal source As IPACTwareDescriptor, ByVal description As String)
        m_Source = source
        m_Description = description
        ' Now is local time, not UTC.
        m_TimeStamp = Now
        ' A new GUID per instance gives two errors with identical text different ids.
        m_Id = System.Guid.NewGuid.ToString

    End Sub

#End Region

#Region "private member"
    Private m_Description As String
    Private m_TimeStamp As Date
    Private m_Id As String
    Private m_Source As IPACTwareDescriptor

#End Region

#Region "IPACTwareErrorDescriptor"

    Public ReadOnly Property Description() As String Implements IPACTwareErrorDescriptor.Description
        Get
            Description = m_Description
        End Get
    End Property

    Public ReadOnly Property Id() As String Implements IPACTwareErrorDescriptor.Id
        Get
            Id = m_Id
        End Get
    End Property

    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IPACTwareErrorDescriptor.Source
        Get
            Source = m_Source
        End Get
    End Property

    Public ReadOnly Property TimeStamp() As Date Implements IPACTwareErrorDescriptor.TimeStamp
        Get
            TimeStamp = m_TimeStamp
        End Get
    End Property

#End Region

End Class
