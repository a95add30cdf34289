' Rebuilds a project from a Jet database read through OleDb. PARAMETER rows, taken by ascending
' TREELEVEL, each describe one tree node, and DATA rows, linked by P_ID, hold that node's named
' parameters as byte strings. After NewProject starts an empty project, each row above level 1 is
' matched against the catalogue by vendor and type id, or by device name. The matching device
' object then builds the node from a ResX XML blob. The cid collection maps row IDs to node GUIDs
' so later rows find their parent, and registered callbacks load their data once the database is
' closed.
Option Strict Off
Option Explicit On

Imports PWID
Imports System.Xml
Imports System.IO
Imports System.Resources
Imports System.Data.OleDb

Partial Friend Class clsLoadProjectPW2
    Inherits clsLoadProject


    Private Const CPROJ_HEAD As String = "PACTwareProject"
    Private Const CPROJ_MAIN As String = "PACTware"
    Private Const CPROJ_VERSION As String = "Version"
    Private Const CPROJ_CREATORVERSION As String = "CreatorVersion"
    Private Const CPROJ_CREATOR As String = "Creator"
    Private Const CPROJ_CREATORID As String = "CreatorId"
    Private Const CPROJ_NODES As String = "ProjectNodes"
    Private Const CPROJ_NODE As String = "ProjectNode"
    Private Const CPROJ_NODEID As String = "NodeId"
    Private Const CPROJ_NODETYPE As String = "NodeTypeId"
    Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
    Private Const CPROJ_PARENTNODE As String = "ParentNode"
    Private Const CPROJ_DATAELEMENT As String = "NodeData"
    Private Const CPROJ_DATAATTRIBUTE As String = "Data"

    ''' <summary>
    ''' Resource keys written into each node's XML blob. A decoded parameter goes under
    ''' CNODE_PAR_DATA plus its name, so a DATA row named Range becomes ParDataRange.
    ''' </summary>
    Private Const CNODE_VERSION As String = "Version"
    Private Const CNODE_VENDOR As String = "Vendor"
    Private Const CNODE_ID As String = "Id"
    Private Const CNODE_NICNAME As String = "Nicname"
    Private Const CNODE_DATAID As String = "DataId"
    Private Const CNODE_DATA As String = "Data"
    Private Const CNODE_PAR_NAME As String = "ParName"
    Private Const CNODE_PAR_DATATYPE As String = "ParDataType"
    Private Const CNODE_PAR_DATA As String = "ParData"

    Private Const CNODE_CHANNEL As String = "Channel"
    Private Const CNODE_CLASSNAME As String = "Classname"
    Private Const CNODE_TYPE As String = "NodeType"
    Private Const CNODE_NAME As String = "Name"
    Private Const CNODE_SINGLECHANNEL As String = "SingleChannel"
    Private Const CNODE_PROTOCOLL As String = "Protocoll"
    Private Const CNODE_PROTOCOLLID As String = "ProtocollId"

    ''' <summary>
    ''' Written as the NodeType entry of nodes created by a device-name match.
    ''' </summary>
    Private Const CNODETYPE_NODE As String = "NODE"
    Private Const CNODETYPE_CHANNEL As String = "CHANNEL"

    ''' <summary>
    ''' Key under which the raw bytes of a PropertyBagSimple DATA row are stored.
    ''' </summary>
    Private Const CNODE_DTM_DATA As String = "DtmData"

    ''' <summary>
    ''' Returns the NewProject result, turned to True once any row matches a catalogue entry,
    ''' whether or not the node creation then succeeds. Per-row failures are reported through
    ''' modMessage.ShowMessage, not through the return value.
    ''' </summary>
    Protected Overrides Function OpenProjectDatabase(ByVal filename As String) As Boolean
        Dim row As DataRow
        Dim dr() As DataRow
        Dim wert As String
        Dim ds As DataSet
        Dim m As System.IO.MemoryStream
        Dim dh1 As OleDbDataAdapter
        Dim dh2 As OleDbDataAdapter
        Dim db As OleDbConnection
        Dim dc As Object
        Dim descid As String
        Dim treelevel As Short
        Dim maxbytes As Integer
        Dim i As Integer
        Dim msgid As Short
        Dim sn As String
        Dim channelnr As Integer
        Dim idx As Integer
        Dim err As String
        Dim progstep As Single
        Dim ha As Integer
        Dim stepcount As Long
        Dim devicename As String
        Dim pnode As IPACTwareProjectNode
        Dim descriptor As IPACTwareDescriptor
        Dim cid As PWUtil4.clsCollection
        Dim ok As Boolean
        Dim found As Boolean
        Dim firstrow As Boolean
        Dim parentid As String
        Dim prgmsg As String
        Dim progval As Single
        Dim rt As Boolean = False
        Dim br As System.IO.BinaryReader
        Dim lrow As DataRow
        Dim parname As String
        Dim intvalue As Short
        Dim lngvalue As Integer
        Dim dblvalue As Double
        Dim bytvalue As Byte
        Dim value As Single
        Dim dhead As DataTable
        Dim devicevendor As String
        Dim devicetypeid As String
        Dim msg As String
        Dim devicetypevendor As String
        Dim dhdata As DataTable
        Dim dhh1 As OleDbDataAdapter
        Dim dhh2 As OleDbDataAdapter
        Dim tmp As String
        Dim xml As New PWUtil4.clsXml
        Dim catalogue As IPACTwareCatalogueNodeCollection
        Dim data As IPACTwareDatabaseEvents
        Dim n As Collection = New Collection
        Dim cnode As IPACTwareCatalogueNode
        devicename = ""
        m = New IO.MemoryStream

        ' The same text goes with every progress step; OnProgress appends the percent.
        prgmsg = MainLanguage.GetString("clsLoadProject", "LoadDatafile", "Lade Projektdatei") & " <" & filename & ">"

        ' Maps each created row's ID to its node GUID. The Add and the later lookup both key on
        ' Str of the ID, which puts a leading space before positive numbers (7 becomes " 7"), so
        ' the keys match because both sides use Str.
        cid = New PWUtil4.clsCollection

        progval = 1
        OnProgress(progval, prgmsg)

        ' The file name goes straight into the connection string. The Jet 4.0 provider only loads
        ' in a 32-bit process.
        ' Mono has no OleDb: a connection object built there throws again in its finalizer, ending the process.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New PlatformNotSupportedException("OleDb (Microsoft.Jet.OLEDB.4.0) is not available here.")
        db = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filename & ";")
        'Daten selektieren
        dh1 = New OleDbDataAdapter("SELECT * FROM PARAMETER ORDER BY TREELEVEL ASC", db)
        ' Ascending TREELEVEL handles rows level by level, so a parent on a lower level already
        ' has its GUID in cid when its child looks it up.
        dh2 = New OleDbDataAdapter("SELECT * FROM DATA ORDER BY P_ID ASC", db)


        'Datenbank ?ffnen
        db.Open()
        progval = progval + 1
        OnProgress(progval, prgmsg)

        'Daten aus Datenbank ?bernehmen
        ds = New DataSet
        ' Fill reads both tables into memory; the connection stays open until the row loop has
        ' ended.
        dh1.Fill(ds, "PARAMETER")
        dh2.Fill(ds, "DATA")

        'Gesamtzahl ermitteln
        'Schrittweite f?r Fortschritt
        dhdata = ds.Tables("DATA")
        dhead = ds.Tables("PARAMETER")
        ' There is one progress step per parameter row, one for the step below and one per
        ' callback. progstep spreads the remaining percent over them. With progval 2, 48 rows and 1
        ' callback, stepcount is 50 and progstep is 1.96, so the last callback ends at 100.
        stepcount = dhead.Rows.Count + 1 + PWDB.CallbackCol.Count
        progstep = (100 - progval) / stepcount
        progval = progval + progstep
        OnProgress(progval, prgmsg)

        ' Starts an empty project under the database's file name; this result is returned unless a
        ' matched row sets rt to True.
        rt = CType(PWBO, IPACTwareAction).NewProject(filename, PACTwareEnumSaveMode.ID_SAVE_NO)
        catalogue = PWBO.Catalogue
        firstrow = True
        For Each row In dhead.Rows
            ' Only the first row is probed. If reading its DEVICENAME throws, an invalid-file
            ' message is shown and the loop ends with no nodes built, though the connection is
            ' still closed and the callbacks still run.
            If firstrow Then
                firstrow = False
                Try
                    descid = row.Item("DEVICENAME")
                Catch
                    'Fehler bei Devicenamen
                    msgid = MSG_INV_PW24_FILE
                    modMessage.ShowMessage(msgid, PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION, 0, "")
                    Exit For
                End Try
            End If
            ' Every row advances progress once, level-1 rows included, matching the per-row steps
            ' counted in stepcount.
            progval = progval + progstep
            OnProgress(progval, prgmsg)
            ' Rows at level 1 or below create no node.
            If row.Item("TREELEVEL") > 1 Then
                found = False
                ' Each catalogue entry is tried first by vendor and type id, then by device name.
                ' Both sides are upper-cased, so case does not matter, and the first entry that
                ' matches ends the search.
                For i = 1 To catalogue.Count
                    cnode = catalogue.Item(i)
                    ' devicename outlives the loop because the error message below names it.
                    devicename = UCase(row.Item("DEVICENAME"))
                    devicevendor = UCase(row.Item("DEVICEVENDOR"))
                    devicetypeid = UCase(row.Item("NAME"))
                    If devicevendor = UCase(cnode.Vendor) Then
                        If devicetypeid = UCase(cnode.DeviceTypeid) Then
                            'Look Up Node gefunden
                            found = True

                            'Node anlegen
                            Using ms As New IO.MemoryStream
                                Using xmlw As New ResXResourceWriter(ms)
                                    ' A fresh GUID becomes the node id and is recorded in cid, so
                                    ' rows below can use this node as their parent.
                                    tmp = PWUtil4.clsGuid.GetGuid
                                    cid.Add(tmp, Str(row.Item("ID")), Nothing, Nothing)
                                    xmlw.AddResource(CNODE_VERSION, "1")
                                    xmlw.AddResource(CNODE_VENDOR, cnode.Vendor)
                                    xmlw.AddResource(CNODE_ID, tmp)
                                    xmlw.AddResource(CNODE_NICNAME, row.Item("NAME"))
                                    ' For row ID 12 the filter is P_ID = 12; Trim drops the space
                                    ' that Str puts in front.
                                    dr = dhdata.Select("P_ID = " & Trim(Str(row.Item("ID"))))
                                    For Each lrow In dr
                                        ' DATA holds the value as a string whose characters each
                                        ' carry one byte, and DATATYPE picks how those bytes are
                                        ' read.
                                        wert = lrow.Item("DATA")
                                        Select Case lrow.Item("DATATYPE")
                                            Case 2
                                                '16 Bit
                                                Dim b(2) As Byte
                                                ' Pads with NUL characters and cuts to two, so short
                                                ' values are zero-filled. BinaryReader reads
                                                ' little-endian, so "A" gives bytes 65, 0 and the
                                                ' value 65. b(2) holds three bytes, but ReadInt16
                                                ' consumes only the first two.
                                                wert = Left(wert & ChrW(0) & ChrW(0), 2)
                                                For b0 As Integer = 1 To 2
                                                    b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                                Next
                                                m = New IO.MemoryStream(b)
                                                br = New IO.BinaryReader(m)
                                                intvalue = br.ReadInt16
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), intvalue)
                                                m = Nothing
                                                br = Nothing

                                            Case 3
                                                '32 Bit
                                                Dim b(4) As Byte
                                                ' Same padding, to four bytes, read as a
                                                ' little-endian Int32.
                                                wert = Left(wert & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0), 4)
                                                For b0 As Integer = 1 To 4
                                                    b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                                Next
                                                m = New IO.MemoryStream(b)
                                                br = New IO.BinaryReader(m)
                                                lngvalue = br.ReadInt32
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), lngvalue)
                                                m = Nothing
                                                br = Nothing

                                            Case 5
                                                '64 Bit DOUBLE
                                                Dim b(8) As Byte
                                                ' Padded to eight bytes and read as a Double.
                                                wert = Left(wert & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0), 8)
                                                For b0 As Integer = 1 To 8
                                                    b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                                Next
                                                m = New IO.MemoryStream(b)
                                                br = New IO.BinaryReader(m)
                                                dblvalue = br.ReadDouble
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), dblvalue)
                                                m = Nothing
                                                br = Nothing


                                            ' Only the first character's code is used; Asc throws
                                            ' ArgumentException on an empty string.
                                            Case 17
                                                '8 Bit
                                                bytvalue = Asc(wert)
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), bytvalue)

                                            ' Four bytes, padded the same way, read as a Single.
                                            Case 4
                                                Dim b(4) As Byte
                                                wert = Left(wert & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0), 4)
                                                For b0 As Integer = 1 To 4
                                                    b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                                Next
                                                m = New IO.MemoryStream(b)
                                                br = New IO.BinaryReader(m)
                                                value = br.ReadSingle
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), value)
                                                m = Nothing
                                                br = Nothing

                                            ' Any other type is stored as the raw string.
                                            Case Else
                                                xmlw.AddResource(CNODE_PAR_DATA & lrow.Item("NAME"), wert)

                                        End Select
                                    Next
                                    ' Generate writes the collected resources into ms as XML.
                                    xmlw.Generate()
                                End Using
                                'Daten f?r das DM-Tool aufbereiten
                                parentid = Str(row.Item("PARENTID"))
                                If parentid <> "" Then
                                    If Val(parentid) = 1 Then
                                        'Project-Head
                                        ok = True
                                        descriptor = Nothing
                                    Else
                                        descid = cid.Item(parentid, "")
                                        If descid <> "" Then
                                            descriptor = PWBO.Project.GetProjectNode(descid)
                                            ok = (Not descriptor Is Nothing)
                                        Else
                                            descriptor = Nothing
                                            ok = 0
                                        End If
                                    End If
                                Else
                                    ok = True
                                    descriptor = Nothing
                                End If
                                ' When the parent cannot be resolved, the node is skipped. found
                                ' stays True, so no error message appears, and the row's GUID
                                ' remains in cid.
                                If ok = True Then
                                    ' The device object builds the node under descriptor (Nothing
                                    ' at top level) from the blob decoded as UTF-8. A False result
                                    ' clears found, so the error message follows.
                                    If Not CType(cnode.DeviceObject, IPACTwareDeviceInt).CreateNodeFromBlob(descriptor, System.Text.Encoding.UTF8.GetString((ms.ToArray))) Then found = False
                                End If
                                rt = True
                                ' rt becomes True even when the creation failed.
                                Exit For
                            End Using
                        End If
                    End If
                    ' Reached only when vendor and type id did not match this entry. This branch
                    ' builds a node that also carries class name, device name, channel caption and
                    ' DTM data.
                    If devicename = UCase(cnode.Name) Then
                        found = True
                        'Channel anlegen
                        dr = dhdata.Select("P_ID = " & Trim(Str(row.Item("ID"))))
                        parentid = Str(row.Item("PARENTID"))
                        If parentid <> "" Then
                            If Val(parentid) = 1 Then
                                'Project-Head
                                ok = True
                                descriptor = Nothing
                            Else
                                descid = cid.Item(parentid, "")
                                If descid <> "" Then
                                    descriptor = PWBO.Project.GetProjectNode(descid)
                                    ok = (Not descriptor Is Nothing)
                                Else
                                    descriptor = Nothing
                                    ok = 0
                                End If
                            End If
                        Else
                            ok = True
                            descriptor = Nothing
                        End If
                        ' Here the GUID goes into cid only after the parent resolves, so a skipped
                        ' row leaves nothing for its children to find.
                        If ok = True Then
                            ' With a parent, a ChannelNumber row is read as a four-byte Int32 and
                            ' used as a 1-based index into the parent's children. With
                            ' ChannelNumber 2 and three children, child 2 becomes the parent and
                            ' its Caption is stored as the Channel entry. A zero index, or one
                            ' above the child count, leaves the node under the parent itself with
                            ' no Channel entry.
                            idx = 0
                            sn = ""
                            If Not descriptor Is Nothing Then
                                For Each lrow In dr
                                    If lrow.Item(CNODE_NAME) = "ChannelNumber" Then
                                        wert = lrow.Item("DATA")
                                        Dim b(4) As Byte
                                        wert = Left(wert & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0), 4)
                                        For b0 As Integer = 1 To 4
                                            b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                        Next
                                        m = New IO.MemoryStream(b)
                                        br = New IO.BinaryReader(m)
                                        idx = br.ReadInt32
                                        Exit For
                                    End If
                                Next
                                If idx > 0 Then
                                    pnode = descriptor
                                    If pnode.Childs.Count >= idx Then
                                        descriptor = pnode.Childs.Item(idx)
                                        sn = CType(descriptor, IPACTwareProjectNode).Caption
                                    End If
                                End If
                            End If

                            Using ms As New IO.MemoryStream
                                Using xmlw As New ResXResourceWriter(ms)
                                    tmp = PWUtil4.clsGuid.GetGuid
                                    cid.Add(tmp, Str(row.Item("ID")), Nothing, Nothing)
                                    xmlw.AddResource(CNODE_VERSION, "1")
                                    xmlw.AddResource(CNODE_VENDOR, cnode.Vendor)
                                    xmlw.AddResource(CNODE_ID, tmp)
                                    xmlw.AddResource(CNODE_NICNAME, row.Item("NAME"))
                                    xmlw.AddResource(CNODE_CLASSNAME, row.Item("CLASSNAME"))
                                    xmlw.AddResource(CNODE_TYPE, CNODETYPE_NODE)
                                    xmlw.AddResource(CNODE_NAME, row.Item("DEVICENAME"))
                                    If sn <> "" Then
                                        xmlw.AddResource(CNODE_CHANNEL, sn)
                                    End If
                                    ' Only the first PropertyBagSimple row is stored, each
                                    ' character turned into one byte. An empty value gives Dim
                                    ' b(-1), an empty array.
                                    For Each lrow In dr
                                        If lrow.Item(CNODE_NAME) = "PropertyBagSimple" Then
                                            wert = lrow.Item("DATA")
                                            Dim b(Len(wert) - 1) As Byte
                                            For b0 As Integer = 1 To Len(wert)
                                                b(b0 - 1) = Asc(Mid(wert, b0, 1))
                                            Next
                                            xmlw.AddResource(CNODE_DTM_DATA, b)
                                            Exit For
                                        End If
                                    Next
                                    xmlw.Generate()
                                End Using
                                ' Same rule as in the vendor branch: a False result clears found.
                                If Not CType(cnode.DeviceObject, IPACTwareDeviceInt).CreateNodeFromBlob(descriptor, System.Text.Encoding.UTF8.GetString((ms.ToArray))) Then found = False
                                ' Channel nodes are created with the GUID just assigned, whether
                                ' or not CreateNodeFromBlob succeeded.
                                CreateChannelNodes(tmp)
                            End Using
                        End If
                        ' Once the device name matched, rt becomes True and the search ends, even
                        ' if the parent was not resolved.
                        rt = True
                        Exit For
                    End If
                Next
                ' found is False when no catalogue entry matched or a creation returned False. The
                ' message names the last device name read, which may come from an earlier row if
                ' this row compared none.
                If found = False Then
                    'Fehler in der Projekt-Datei
                    msgid = ERR_FILE_LOAD_DTM
                    modMessage.ShowMessage(msgid, PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION, 0, devicename)
                End If
            End If
        Next
        ' The connection is closed here also when a bad first row ended the loop early.
        db.Close()

        'Load Data from Callbacks 
        For i = 1 To PWDB.CallbackCol.Count
            progval = progval + progstep
            OnProgress(progval, prgmsg)
            data = PWDB.CallbackCol.Item(i, Nothing)
            data.OnLoadData("")
        Next i

        Return rt

    End Function

    ''' <summary>
    ''' Only passes the database to the base constructor, which keeps it for the PWDB property.
    ''' </summary>
    Public Sub New(ByVal pwdatabase As IPACTwareDatabase)
        MyBase.New(pwdatabase)
    End Sub

End Class
