''' <summary>
''' Keeps items in one VB Collection and, in a second Collection, a parallel clsCollectionItem
''' record of each item with its uppercased key, in the same order. Keeping that order lets keys be
''' searched and read back by position, which a plain Collection cannot do. Add and both Remove
''' overloads keep the two in step under an internal lock, and failures come back as False instead
''' of exceptions. Item accepts either a key string or a 1-based position and returns a
''' caller-supplied default when nothing matches.
''' </summary>
Public Class clsCollection

    ' Uses a collection, this can be done via object serialization but that's heavy

    Private m_Col As Collection
    ''' <summary>
    ''' Entry n here describes entry n of m_Col, so every insertion and removal must be mirrored on
    ''' both collections.
    ''' </summary>
    Private m_KeyCol As Collection

    ''' <summary>
    ''' Only handed out through SyncRoot for callers' own locking; the internal methods lock
    ''' m_IntLockObject instead, and Count and GetEnumerator take neither lock.
    ''' </summary>
    Private m_LockObject As Object
    Private m_IntLockObject As New Object

#Region "Public Interface"

    ''' <summary>
    ''' Returns False when the uppercased key is already present or when Collection.Add rejects the
    ''' item or the before/after position; a Nothing key adds the item without a key.
    ''' </summary>
    Public Function Add(ByVal item As Object, Optional ByVal key As String = Nothing, Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing) As Boolean
        Dim ckey As clsCollectionItem

        Add = True

        SyncLock m_IntLockObject
            If Not key Is Nothing Then
                ' check for valid key
                key = UCase(key)
                For c As Integer = 1 To m_KeyCol.Count
                    Try
                        ckey = CType(m_KeyCol(c), clsCollectionItem)
                    Catch ex As Exception
                        Add = False
                        Exit For
                    End Try
                    ' keys are case insensitive
                    If ckey.Key = key Then
                        Add = False
                        Exit For
                    End If
                Next
            End If

            ' already done?
            If Add Then

                ' try to add it
                Try
                    m_Col.Add(item, key, before, after)
                Catch ex As Exception
                    Add = False
                End Try

                ' success, then add the key
                If Add Then
                    ckey = New clsCollectionItem(item, key)
                    ' Uses the same key and position arguments as m_Col, so the record lands at
                    ' the same index as its item.
                    m_KeyCol.Add(ckey, key, before, after)
                End If

            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' Finds the uppercased key in m_KeyCol, then removes from m_Col first and drops the record
    ''' only if that succeeds; an unknown key returns False and changes nothing.
    ''' </summary>
    Public Function Remove(ByVal key As String) As Boolean
        Dim ckey As clsCollectionItem

        Remove = False

        SyncLock m_IntLockObject
            key = UCase(key)

            For c As Integer = 1 To m_KeyCol.Count
                ckey = CType(m_KeyCol(c), clsCollectionItem)
                If ckey.Key = key Then
                    Remove = True
                    Exit For
                End If
            Next

            If Remove Then

                ' try the col first
                Try
                    m_Col.Remove(key)
                Catch ex As Exception
                    Remove = False
                End Try

                If Remove Then m_KeyCol.Remove(key)

            End If
        End SyncLock

    End Function

    Public Function Remove(ByVal index As Integer) As Boolean
        Remove = False

        SyncLock m_IntLockObject
            ' Positions are 1-based like Collection; with 3 items, index 0 or 4 returns False
            ' without touching either collection.
            Remove = (index > 0 And index <= m_Col.Count)
            If Remove Then

                ' try the col first
                Try
                    m_Col.Remove(index)
                Catch ex As Exception
                    Remove = False
                End Try

                If Remove Then m_KeyCol.Remove(index)

            End If
        End SyncLock
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator
        GetEnumerator = m_Col.GetEnumerator
    End Function

    ''' <summary>
    ''' A String index is looked up as a key, so Item("abc") finds an item added under "ABC"; any
    ''' other index is treated as a position, and a missing key, a bad position or a failed fetch
    ''' returns defvalue.
    ''' </summary>
    Public Function Item(ByVal index As Object, Optional ByVal defvalue As Object = Nothing) As Object
        Item = defvalue

        SyncLock m_IntLockObject
            Dim validindex As Boolean = False

            If TypeOf index Is String Then

                ' if index is string, do a key lookup
                Dim ckey As clsCollectionItem
                index = UCase(index)
                For c As Integer = 1 To m_KeyCol.Count
                    ckey = CType(m_KeyCol(c), clsCollectionItem)
                    If ckey.Key = index Then
                        validindex = True
                        Exit For
                    End If
                Next
            Else

                ' default, validate index
                validindex = (index > 0 And index <= m_Col.Count)
            End If

            ' get the item
            If validindex Then
                Try
                    ' Here index is either the uppercased key, which matches how Add stored it in
                    ' m_Col, or the numeric position.
                    Item = m_Col(index)
                Catch ex As Exception

                End Try
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the stored uppercased key, or Nothing when the position is out of range or the item
    ''' was added without a key.
    ''' </summary>
    Public Function Key(ByVal index As Integer) As String
        Dim ckey As clsCollectionItem

        Key = Nothing

        SyncLock m_IntLockObject
            If index > 0 And index <= m_Col.Count Then
                ckey = CType(m_KeyCol(index), clsCollectionItem)
                Key = ckey.Key
            End If
        End SyncLock
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = m_Col.Count
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds both collections from the m_KeyCol records in order, so later adds and removes on
    ''' the clone do not affect this instance; the clone also gets its own SyncRoot object.
    ''' </summary>
    Public Function Clone() As Object

        Dim newcol As Collection
        Dim newkeycol As Collection
        SyncLock m_IntLockObject
            newcol = New Collection
            newkeycol = New Collection
            For Each ckey As clsCollectionItem In m_KeyCol
                newcol.Add(ckey.Data, ckey.Key)
                newkeycol.Add(ckey, ckey.Key)
            Next
            Clone = New clsCollection(newcol, newkeycol)
        End SyncLock

    End Function

#End Region

    ReadOnly Property SyncRoot() As Object
        Get
            SyncRoot = m_LockObject
        End Get
    End Property

#Region "Internal Interface"

    Public Sub New()
        m_LockObject = New Object
        m_Col = New Collection
        m_KeyCol = New Collection
    End Sub

    ''' <summary>
    ''' Used by Clone to adopt collections that are already filled; the two must already be in
    ''' matching parallel order.
    ''' </summary>
    Friend Sub New(ByVal col As Collection, ByVal keycol As Collection)
        m_Col = col
        m_KeyCol = keycol
        m_LockObject = New Object
    End Sub

#End Region

End Class
''' <summary>
''' Immutable pair of an item and its uppercased key, stored in m_KeyCol.
''' </summary>
Friend Class clsCollectionItem

    Private m_Key As String
    Private m_Data As Object

    Public Sub New(ByVal data As Object, ByVal key As String)
        m_Key = key
        m_Data = data
    End Sub


    Friend ReadOnly Property Data() As Object
        Get
            Data = m_Data
        End Get
    End Property

    Friend ReadOnly Property Key() As String
        Get
            Key = m_Key
        End Get
    End Property

End Class
