Imports PWID
Imports PWUtil4

''' <summary>
''' One log entry (source, destination, text, type, time); its descriptor id is the key in the kernel's log.
''' </summary>
Public Class clsLogDescriptor
    Inherits clsPWBase
    Implements IPACTwareLogDescriptor, IPACTwareLogDescriptor3

    ''' <summary>
    ''' The fields are set only in Init and exposed only through read-only properties, so an entry
    ''' does not change after the kernel has filled it in.
    ''' </summary>
    Private m_Source As IPACTwareDescriptor
    Private m_Destination As IPACTwareDescriptor
    Private m_Description As String
    Private m_Typ As PACTwareEnumLogTyp
    Private m_TimeStamp As Date

    ''' <summary>
    ''' Called by the kernel's Add right after construction, before the entry's id is used as its
    ''' log key. The time stamp comes from Now, so it records the moment Init runs.
    ''' </summary>
    Friend Sub Init(ByVal src As IPACTwareDescriptor, ByVal dest As IPACTwareDescriptor, ByVal desc As String, ByVal typ As PACTwareEnumLogTyp)
        m_Source = src
        m_Destination = dest
        m_Description = desc
        m_Typ = typ
        m_TimeStamp = Now
    End Sub

    ''' <summary>
    ''' Returns the descriptor id inherited from clsPWBase. clsPWBO.Add stores the entry under this
    ''' id and passes only the id to OnAdd, so a client finds the entry again through LogItem with
    ''' it.
    ''' </summary>
    Public ReadOnly Property Id As String Implements IPACTwareLogDescriptor.Id, IPACTwareLogDescriptor3.Id
        Get
            Return IPACTwareDescriptor_id
        End Get
    End Property

    Public ReadOnly Property TimeStamp As Date Implements IPACTwareLogDescriptor.TimeStamp, IPACTwareLogDescriptor3.TimeStamp
        Get
            Return m_TimeStamp
        End Get
    End Property

    Public ReadOnly Property Source As IPACTwareDescriptor Implements IPACTwareLogDescriptor.Source, IPACTwareLogDescriptor3.Source
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' Available only through IPACTwareLogDescriptor3. It is Nothing when the entry was added
    ''' through the three-argument IPACTwareLog.Add overload.
    ''' </summary>
    Public ReadOnly Property Destination As IPACTwareDescriptor Implements IPACTwareLogDescriptor3.Destination
        Get
            Return m_Destination
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IPACTwareLogDescriptor.Description, IPACTwareLogDescriptor3.Description
        Get
            Return m_Description
        End Get
    End Property

    Public ReadOnly Property Typ As PACTwareEnumLogTyp Implements IPACTwareLogDescriptor.Typ, IPACTwareLogDescriptor3.Typ
        Get
            Return m_Typ
        End Get
    End Property
End Class
