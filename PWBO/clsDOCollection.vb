' Holds device objects in a Visual Basic Collection keyed by descriptor id, and gives their count
' and lookup through the device collection interface. Count and Item report exceptions through
' ShowExeption and return 0 or Nothing instead of throwing.
Option Explicit On
Option Compare Binary

Imports PWID

Public Class clsDOCollection : Inherits PWUtil4.clsPWBase : Implements IPACTwareDeviceCollection

    ''' <summary>
    ''' A Visual Basic Collection: positions are 1-based, string keys ignore case, and adding an
    ''' existing key throws.
    ''' </summary>
    Private m_Collection As Collection = New Collection

#Region "friend member"

    ''' <summary>
    ''' Nothing is caught here, so adding a second device with the same id throws to the caller.
    ''' </summary>
    Friend Sub Add(ByVal doobj As IPACTwareDevice)
        Dim d As IPACTwareDescriptor = doobj
        m_Collection.Add(doobj, d.id)
    End Sub

#End Region


#Region "IPACTwareDescriptor"
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{F670AFB6-B6C9-4beb-8CAE-C5064DE6F3A0}"
        End Get
    End Property

#End Region

#Region "IPACTwareInfomation"
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "PACTware Deviceobject collection"
        End Get
    End Property

#End Region

#Region "IPACTwareCollection"

    Public ReadOnly Property Count() As Integer Implements IPACTwareDeviceCollection.Count
        Get
            Count = 0
            Try
                TraceIn()
                Count = m_Collection.Count
                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The index can be an id key or a 1-based position. An unknown key or an out-of-range position
    ''' raises inside the Try, which is reported, and the result stays Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareDevice Implements IPACTwareDeviceCollection.Item
        Item = Nothing

        Try
            TraceIn()
            Item = CType(m_Collection.Item(index), IPACTwareDevice)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function
#End Region

#Region "Constructor"

    Sub New()
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False

        Dispose = True

        If Dispose Then
            ' Alles AufRäumArbeiten 
            m_Collection = Nothing
        End If
    End Function

#End Region

End Class
