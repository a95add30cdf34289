' Keeps catalogue nodes that store one text value per descriptor and notify registered event sinks
' when they change, together with keyed node and classification collections and a COM stream
' adapter. Sinks and stored data are kept in VB Collections keyed by the id from casting the
' caller's object to IPACTwareDescriptor, so those objects must implement that interface as well.
' Both SetPersistentData and the Visible setter call OnChange on each registered sink and then set
' the changed flag. The stream adapter passes IStream calls on to a wrapped IO.Stream. It also
' works as a property bag, creating a ResX reader or writer over that stream on first use and
' closing them when disposed.
Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic

Imports PWID
Imports PWFdtConnector
Imports PWUtil4
Imports PWUtil4.DebugAndTracing

#Region "Channel"

''' <summary>
''' Catalogue node whose name, vendor and protocol collections are fixed when it is built;
''' visibility and language can change later, and text can be stored per descriptor.
''' </summary>
Public Class clsCatalogueNodeChannel
    Inherits clsPWBase
    Implements PWID.IPACTwareCatalogueNode

    ''' <summary>
    ''' Set by the public constructor and released in Dispose.
    ''' </summary>
    Private m_ProjectNode As PWID.IPACTwareProjectNode = Nothing

    'change and event handling information
    Private m_Changed As Boolean
    ''' <summary>
    ''' Registered event sinks keyed by descriptor id and walked by 1-based index in registration
    ''' order when notifications go out.
    ''' </summary>
    Private m_CallbackCol As New Collection
    ''' <summary>
    ''' One clsDataSet per descriptor id; SetPersistentData removes the old entry before adding, so
    ''' an id never has two entries.
    ''' </summary>
    Private m_PersDataCol As New Collection

    Public Function AddEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean Implements IPACTwareCatalogueNode.AddEventSink
        Dim retval As Boolean = False
        Try
            TraceIn()
            ' If the sink does not implement IPACTwareDescriptor, the cast throws into the outer
            ' handler, which shows the error, and False is returned.
            With CType(sink, PWID.IPACTwareDescriptor)
                Try
                    ' Collection.Add throws for a key it already holds; the empty Catch swallows
                    ' that, so a second sink with the same id is ignored, the first stays
                    ' registered and True is still returned.
                    m_CallbackCol.Add(sink, .id)
                Catch
                End Try
            End With
            retval = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return retval
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean Implements IPACTwareCatalogueNode.RemoveEventSink
        Dim retval As Boolean = False
        Try
            TraceIn()
            ' The sink is found by descriptor id, so any object with the same id removes the
            ' registered entry.
            Dim desc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
            Try
                ' An id that is not registered makes Remove throw; the empty Catch leaves retval
                ' False.
                m_CallbackCol.Remove(desc.id)
                retval = True
            Catch
            End Try
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return retval
    End Function

    Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwareCatalogueNode.GetPersistentData
        Dim retVal As String = ""
        Try
            TraceIn()
            Dim ds As clsDataSet = Nothing
            Try
                ' Item throws when no data is stored for this id; the throw is swallowed, ds stays
                ' Nothing and the empty string is returned.
                ds = CType(m_PersDataCol.Item(Descriptor.id), clsDataSet)
            Catch
            End Try
            If ds IsNot Nothing Then
                retVal = ds.Data
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return retVal
    End Function

    Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareCatalogueNode.SetPersistentData
        Dim retVal As Boolean = False
        Try
            TraceIn()
            'remove, if its there
            Try
                ' Collection.Add fails on a key it already holds, so any old value is removed
                ' first; a missing key throws here and is ignored.
                m_PersDataCol.Remove(Descriptor.id)
            Catch
            End Try
            'add data set
            Dim ds As New clsDataSet(Descriptor.id, data)
            m_PersDataCol.Add(ds, Descriptor.id)

            'notify
            Dim i As Long
            ' If a sink throws, the loop stops and the outer handler runs. The new data stays
            ' stored, but m_Changed is not set and False is returned.
            For i = 1 To m_CallbackCol.Count
                Dim sink As PWID.IPACTwareCatalogueNodeEvents = _
                    CType(m_CallbackCol.Item(i), PWID.IPACTwareCatalogueNodeEvents)
                sink.OnChange(Me)
            Next i
            m_Changed = True
            retVal = True

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return retVal
    End Function

    ' constructor for new node (not read from XML) 
    Private Sub New()
        ' Every node starts with an empty required-protocol collection; the public constructor
        ' chains here before it sets its fields.
        m_RequiredProtocols = New clsProtocolCollection
    End Sub

    ''' <summary>
    ''' suppcol replaces the empty collection made by the field initializer, so SupportedProtocols
    ''' returns exactly what the caller passed, Nothing included.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal vendor As String, ByVal suppcol As IPACTwareProtocolCollection, ByVal projnode As IPACTwareProjectNode)
        Me.New()
        m_Name = name
        m_Vendor = vendor
        m_SupportedProtocols = suppcol
        m_ProjectNode = projnode
    End Sub

    ''' <summary>
    ''' The base dispose runs first and its result is returned; then the node drops its references
    ''' to the protocols, project node, sinks and stored data.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim retval As Boolean = MyBase.Dispose(disposing)
        m_SupportedProtocols = Nothing
        m_RequiredProtocols = Nothing
        m_ProjectNode = Nothing
        m_CallbackCol = Nothing
        m_PersDataCol = Nothing
        Return retval
    End Function

    ReadOnly Property Description() As String Implements PWID.IPACTwareCatalogueNode.Description
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns PWDO whatever state the node is in.
    ''' </summary>
    ReadOnly Property DeviceObject() As IPACTwareDevice Implements PWID.IPACTwareCatalogueNode.DeviceObject
        Get
            Return PWDO
        End Get
    End Property

    Private m_DeviceTypeid As String
    ReadOnly Property DeviceTypeid() As String Implements PWID.IPACTwareCatalogueNode.DeviceTypeid
        Get
            Return m_DeviceTypeid
        End Get
    End Property

    ReadOnly Property Group() As String Implements PWID.IPACTwareCatalogueNode.Group
        Get
            Return ""
        End Get
    End Property

    ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareCatalogueNode.Icon
        Get
            Return Nothing
        End Get
    End Property

    Private m_Language As Integer
    Property Language() As Integer Implements PWID.IPACTwareCatalogueNode.Language
        Get
            Return m_Language
        End Get
        Set(ByVal Value As Integer)
            m_Language = Value
        End Set
    End Property

    Private m_Name As String
    ReadOnly Property Name() As String Implements PWID.IPACTwareCatalogueNode.Name
        Get
            Return m_Name
        End Get
    End Property

    Private m_RequiredProtocols As PWID.IPACTwareProtocolCollection
    ReadOnly Property RequiredProtocols() As IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNode.RequiredProtocols
        Get
            Return m_RequiredProtocols
        End Get
    End Property

    Private m_Vendor As String
    ReadOnly Property Vendor() As String Implements PWID.IPACTwareCatalogueNode.Vendor
        Get
            Return m_Vendor
        End Get
    End Property

    Private m_Visible As Boolean = True
    Property Visible() As Boolean Implements PWID.IPACTwareCatalogueNode.Visible
        Get
            Return m_Visible
        End Get
        Set(ByVal Value As Boolean)
            Try
                TraceIn()
                ' The new value is stored before any sink is notified, so sinks reading Visible
                ' during the callback see the new value.
                m_Visible = Value
                Dim i As Long
                ' Each sink gets OnChange and then OnVisible before the next sink is called. This
                ' runs even when the value does not change, and m_Changed is set in that case as
                ' well.
                For i = 1 To m_CallbackCol.Count
                    Dim sink As PWID.IPACTwareCatalogueNodeEvents =
                        CType(m_CallbackCol.Item(i), PWID.IPACTwareCatalogueNodeEvents)
                    sink.OnChange(Me)
                    sink.OnVisible(Me, Value)
                Next i
                m_Changed = True
                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    ReadOnly Property PrivateNode() As Boolean Implements PWID.IPACTwareCatalogueNode.PrivateNode
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports every use case as unsupported.
    ''' </summary>
    Function UseCaseSupported(ByVal usecase As PWID.PACTwareEnumDeviceUseCase) As Boolean Implements PWID.IPACTwareCatalogueNode.UseCaseSupported
        Return False
    End Function

    ''' <summary>
    ''' The field initializer's empty collection is kept only if the public constructor is not run;
    ''' that constructor always overwrites it.
    ''' </summary>
    Private m_SupportedProtocols As PWID.IPACTwareProtocolCollection = New clsProtocolCollection
    ''' <summary>
    ''' The property name differs from the interface member it implements, SupportedProtocols, so
    ''' callers using the interface see that name instead.
    ''' </summary>
    Public ReadOnly Property SupportedProtocolsDirectAccessor() As PWID.IPACTwareProtocolCollection Implements IPACTwareCatalogueNode.SupportedProtocols
        Get
            Return m_SupportedProtocols
        End Get
    End Property

End Class

#End Region

#Region "Channel Collection"

''' <summary>
''' Keyed collection of catalogue nodes. Add and Remove have no error handling, so a duplicate id or
''' an unknown id throws back to the caller.
''' </summary>
Public Class clsCatalogueNodeCollection
    Inherits clsPWBaseNoDispose
    Implements PWID.IPACTwareCatalogueNodeCollection

    Private Const CXML_DEVICEOBJECTID As String = "DeviceObjectId"

    ''' <summary>
    ''' Nodes keyed by their descriptor id.
    ''' </summary>
    Private m_CatalogueNodeCol As New Collection

    ''' <summary>
    ''' The node must also implement IPACTwareDescriptor, because its id becomes the key.
    ''' </summary>
    Friend Sub Add(ByVal CatalogueNode As IPACTwareCatalogueNode)
        With CType(CatalogueNode, PWID.IPACTwareDescriptor)
            m_CatalogueNodeCol.Add(CatalogueNode, .id)
        End With
    End Sub

    Friend Sub Remove(ByVal CatalogueNode As IPACTwareCatalogueNode)
        With CType(CatalogueNode, PWID.IPACTwareDescriptor)
            m_CatalogueNodeCol.Remove(.id)
        End With
    End Sub

    ReadOnly Property Count() As Integer Implements PWID.IPACTwareCatalogueNodeCollection.Count
        Get
            Return m_CatalogueNodeCol.Count
        End Get
    End Property

    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_MaxVal As Long
    Private m_Cancel As Boolean
    Private m_LoadStarted As Boolean

#Region "Enumerate Catalog Nodes"

    ''' <summary>
    ''' The VB Collection treats a numeric index as a 1-based position and a string as the
    ''' descriptor id key; a bad position or an unknown key throws to the caller.
    ''' </summary>
    Function Item(ByVal index As Object) As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareCatalogueNodeCollection.Item
        Return CType(m_CatalogueNodeCol.Item(index), PWID.IPACTwareCatalogueNode)
    End Function

    Sub New()
        MyBase.New()
    End Sub

#End Region


End Class

#End Region

#Region "Classification Collection"

Public Class clsClassificationCollection
    Inherits clsPWBaseNoDispose
    Implements PWID.IPACTwareClassificationCollection

    ''' <summary>
    ''' Classifications keyed by descriptor id, held in the PWUtil4 collection type.
    ''' </summary>
    Private m_Col As New clsCollection

    ''' <summary>
    ''' Keyed by the classification's descriptor id, so the classification must also implement
    ''' IPACTwareDescriptor.
    ''' </summary>
    Friend Sub Add(ByVal classification As IPACTwareClassification)
        With CType(classification, PWID.IPACTwareDescriptor)
            m_Col.Add(classification, .id)
        End With
    End Sub

    ReadOnly Property Count() As Integer Implements PWID.IPACTwareClassificationCollection.Count
        Get
            Return m_Col.Count
        End Get
    End Property

    Function Item(ByVal index As Object) As PWID.IPACTwareClassification Implements PWID.IPACTwareClassificationCollection.Item
        Return CType(m_Col.Item(index, Nothing), PWID.IPACTwareClassification)
    End Function

    Sub New()
        MyBase.New()
    End Sub

End Class

#End Region

#Region "Classification"

Public Class clsClassification
    Inherits clsPWBaseNoDispose
    Implements PWID.IPACTwareClassification

    Private m_Classification As String
    ReadOnly Property Classification() As String Implements PWID.IPACTwareClassification.Classification
        Get
            Return m_Classification
        End Get
    End Property

    ''' <summary>
    ''' Friend constructor, so only code in this assembly can create classifications.
    ''' </summary>
    Friend Sub New(ByVal classification As String)
        m_Classification = classification
    End Sub

End Class

#End Region

#Region "Com Stream"

''' <summary>
''' Lets COM callers use a .NET IO.Stream as an IStream and as a property bag. It also acts as the
''' error log that reports property bag read failures.
''' </summary>
<CLSCompliant(False)>
Public Class clsComStream
    Inherits clsPWBase
    Implements System.Runtime.InteropServices.UCOMIStream, Jigfdt.COMInterop.UCOMIPropertyBag, Jigfdt.COMInterop.UCOMIErrorLog
    ''' <summary>
    ''' These values follow the COM STREAM_SEEK and STATFLAG enumerations that callers pass to Seek
    ''' and Stat.
    ''' </summary>
    Private Const STREAM_SEEK_SET As Integer = 0
    Private Const STREAM_SEEK_CUR As Integer = 1
    Private Const STREAM_SEEK_END As Integer = 2
    Private Const STATFLAG_DEFAULT As Integer = 0
    Private Const STATFLAG_NONAME As Integer = 1
    Private Const STATFLAG_NOOPEN As Integer = 2

    ''' <summary>
    ''' Wrapped stream. Dispose drops the reference without closing the stream itself.
    ''' </summary>
    Private m_Stream As IO.Stream = Nothing

#Region "Stream"
    Public Sub New(ByVal stream As IO.Stream)
        MyBase.New()
        m_Stream = stream
    End Sub

    ''' <summary>
    ''' Closing the ResX writer is what writes the buffered properties to the stream, so values
    ''' given to the property bag Write reach the stream only here. A finalizer call (disposing
    ''' False) skips both closes.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            If m_PropWriter IsNot Nothing Then
                m_PropWriter.Close()
            End If
            If m_PropReader IsNot Nothing Then
                m_PropReader.Close()
            End If
        End If
        m_Stream = Nothing
        m_PropWriter = Nothing
        m_PropReader = Nothing
        Return MyBase.Dispose(disposing)
    End Function

    ''' <summary>
    ''' Scans the reader's entries in order and returns the value of the first entry whose key
    ''' matches exactly. For example, asking for a key that is not there returns defval (Nothing by
    ''' default) and sets entryavailable to False.
    ''' </summary>
    Private Function GetEntry(ByVal resxml As System.Resources.ResXResourceReader,
                              ByVal key As String, Optional ByVal defval As Object = Nothing,
                              Optional ByRef entryavailable As Boolean = False) As Object
        Dim de As DictionaryEntry
        For Each de In resxml
            If CStr(de.Key) = key Then
                entryavailable = True
                Return de.Value
            End If
        Next de
        entryavailable = False
        Return defval
    End Function

    ''' <summary>
    ''' The clone wraps the same IO.Stream object, so both wrappers share one position and one body
    ''' of data.
    ''' </summary>
    Public Sub Clone(ByRef ppstm As System.Runtime.InteropServices.UCOMIStream) _
        Implements System.Runtime.InteropServices.UCOMIStream.Clone
        ppstm = New clsComStream(m_Stream)
    End Sub

    ''' <summary>
    ''' Commit flags are ignored; the wrapped stream is only flushed.
    ''' </summary>
    Public Sub Commit(ByVal grfCommitFlags As Integer) Implements System.Runtime.InteropServices.UCOMIStream.Commit
        If Not IsDisposed Then
            m_Stream.Flush()
        End If
    End Sub

    Public Sub CopyTo(ByVal pstm As System.Runtime.InteropServices.UCOMIStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr) Implements System.Runtime.InteropServices.UCOMIStream.CopyTo
        If IsDisposed Then
            'NotImplemented
        Else
            'NotImplemented
        End If
    End Sub

    Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements System.Runtime.InteropServices.UCOMIStream.LockRegion
        If IsDisposed Then
            'NotImplemented
        Else
            'NotImplemented
        End If
    End Sub

    ''' <summary>
    ''' Reads up to cb bytes into pv starting at array offset 0. For example, with 10 bytes left and
    ''' cb 64, 10 is written to pcbRead. COM callers may pass a null pointer, so the count is only
    ''' written when one is given, and after dispose it is 0.
    ''' </summary>
    Public Sub Read(ByVal pv As Byte(), ByVal cb As Integer, ByVal pcbRead As IntPtr) Implements System.Runtime.InteropServices.UCOMIStream.Read
        If Not IsDisposed Then
            Dim bytesread As Integer = m_Stream.Read(pv, 0, cb)
            If pcbRead <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.WriteInt32(pcbRead, bytesread)
            End If
        Else
            If pcbRead <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.WriteInt32(pcbRead, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewinds the stream to its start; it does not discard writes already made.
    ''' </summary>
    Public Sub Revert() Implements System.Runtime.InteropServices.UCOMIStream.Revert
        If Not IsDisposed Then
            m_Stream.Seek(0, IO.SeekOrigin.Begin)
        Else
            'NotImplemented
        End If
    End Sub

    ''' <summary>
    ''' Maps the COM origin onto SeekOrigin. For example, on a 100-byte stream, dlibMove -4 with
    ''' STREAM_SEEK_END moves to 96, which is written to plibNewPosition as a 64-bit value.
    ''' </summary>
    Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr) Implements System.Runtime.InteropServices.UCOMIStream.Seek
        If Not IsDisposed Then
            ' An origin outside 0 to 2 leaves the position as it is, but that position is still
            ' reported below.
            Select Case dwOrigin
                Case STREAM_SEEK_CUR
                    m_Stream.Seek(dlibMove, IO.SeekOrigin.Current)
                Case STREAM_SEEK_SET
                    m_Stream.Seek(dlibMove, IO.SeekOrigin.Begin)
                Case STREAM_SEEK_END
                    m_Stream.Seek(dlibMove, IO.SeekOrigin.End)
            End Select
            If plibNewPosition <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.WriteInt64(plibNewPosition, m_Stream.Position)
            End If
        Else
            If plibNewPosition <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.WriteInt64(plibNewPosition, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes the wrapped stream's length to libNewSize.
    ''' </summary>
    Public Sub SetSize(ByVal libNewSize As Long) Implements System.Runtime.InteropServices.UCOMIStream.SetSize
        If Not IsDisposed Then
            m_Stream.SetLength(libNewSize)
        Else
            'NotImplemented
        End If
    End Sub

    ''' <summary>
    ''' Only pwcsName and cbSize are filled in; the name, from this object's ToString, is set only
    ''' for STATFLAG_DEFAULT. The other STATSTG fields keep whatever the caller passed.
    ''' </summary>
    Public Sub Stat(ByRef pstatstg As System.Runtime.InteropServices.STATSTG, ByVal grfStatFlag As Integer) Implements System.Runtime.InteropServices.UCOMIStream.Stat
        If Not IsDisposed Then
            If grfStatFlag = STATFLAG_DEFAULT Then
                pstatstg.pwcsName = ToString()
            End If
            pstatstg.cbSize = m_Stream.Length
        Else
            'NotImplemented
        End If
    End Sub

    Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements System.Runtime.InteropServices.UCOMIStream.UnlockRegion
        If IsDisposed Then
            'NotImplemented
        Else
            'NotImplemented
        End If
    End Sub

    Public Sub Write(ByVal pv As Byte(), ByVal cb As Integer, ByVal pcbWritten As IntPtr) Implements System.Runtime.InteropServices.UCOMIStream.Write
        If Not IsDisposed Then
            ' When cb is zero or negative nothing is written and pcbWritten is left untouched.
            If cb > 0 Then
                m_Stream.Write(pv, 0, cb)
                If pcbWritten <> IntPtr.Zero Then
                    Runtime.InteropServices.Marshal.WriteInt32(pcbWritten, cb)
                End If
            End If
        Else
            If pcbWritten <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.WriteInt32(pcbWritten, 0)
            End If
        End If
    End Sub
#End Region
#Region "PropertyBag"
    ''' <summary>
    ''' ResX reader built on the first property bag Read from wherever the stream is at that moment;
    ''' Dispose closes it.
    ''' </summary>
    Dim m_PropReader As System.Resources.ResXResourceReader = Nothing
    ''' <summary>
    ''' Property bag read: a missing property sets pVar to Nothing and sends a "Not found" entry to
    ''' pErrorLog when one is given, often this same object.
    ''' </summary>
    Private Sub Read(ByVal pszPropName As String, ByRef pVar As Object, ByVal pErrorLog As Jigfdt.COMInterop.UCOMIErrorLog) _
        Implements Jigfdt.COMInterop.UCOMIPropertyBag.Read
        If Not IsDisposed Then
            Dim found As Boolean = True
            If m_PropReader Is Nothing Then
                m_PropReader = New System.Resources.ResXResourceReader(m_Stream)
            End If
            ' found starts True only as a placeholder; GetEntry sets it through the ByRef
            ' parameter.
            pVar = GetEntry(m_PropReader, pszPropName, Nothing, found)
            If Not found Then
                Dim errinfo As New Runtime.InteropServices.EXCEPINFO
                errinfo.bstrDescription = "Not found"
                If pErrorLog IsNot Nothing Then
                    pErrorLog.AddError(pszPropName, errinfo)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ResX writer made on the first property bag Write; AddResource only buffers values until the
    ''' writer is closed in Dispose.
    ''' </summary>
    Dim m_PropWriter As System.Resources.ResXResourceWriter = Nothing
    Sub Write(ByVal pszPropName As String, ByRef pVar As Object) Implements Jigfdt.COMInterop.UCOMIPropertyBag.Write
        If Not IsDisposed Then
            If m_PropWriter Is Nothing Then
                m_PropWriter = New System.Resources.ResXResourceWriter(m_Stream)
            End If
            m_PropWriter.AddResource(pszPropName, pVar)
        End If
    End Sub

    ''' <summary>
    ''' Error log entry point: logs the property name and description through ShowData at PROT_ERROR
    ''' level.
    ''' </summary>
    Sub AddError(ByVal pszPropName As String, ByVal pExcepInfo As System.Runtime.InteropServices.EXCEPINFO) _
        Implements Jigfdt.COMInterop.UCOMIErrorLog.AddError
        ShowData(PROT_ERROR, "PropertyBag Reader Error: " & pszPropName & " - " & pExcepInfo.bstrDescription)
    End Sub

#End Region

End Class

#End Region
