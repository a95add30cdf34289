' Opens a project file stored as XML and rebuilds its nodes into a newly created project.
' OpenProjectDatabase loads the document and continues only if the CreatorId equals the PWDB
' descriptor id and the Version equals CPW3PROJECTVERSION. It then creates a new project through
' PWBO and passes each child of the node list to LoadDataNode. LoadDataNode shares two collections
' keyed by node id with that walk. These collections ensure each node is handled once and a parent
' is loaded before its child. Progress is reported through OnProgress, and once the new project
' has been requested every registered callback receives OnLoadData.
Option Explicit On 

Imports PWID
Imports System
Imports System.Xml
Imports System.Globalization
Imports PWUtil4

Friend Class clsLoadProjectPW3
  Inherits clsLoadProject

#Region " Declaration "
  ''' <summary>
  ''' The Version text under CPROJ_HEAD/CPROJ_MAIN must equal this string exactly, compared as text,
  ''' or the file is rejected with MSG_INV_FILE_VERSION.
  ''' </summary>
  Private Const CPW3PROJECTVERSION As String = "2"

  ''' <summary>
  ''' Element names are joined with "/" into the paths given to the clsXml lookups, for example
  ''' CPROJ_HEAD/CPROJ_MAIN/CPROJ_VERSION.
  ''' </summary>
  Private Const CPROJ_HEAD As String = "PACTwareProject"

  Private Const CPROJ_MAIN As String = "PACTware"
  Private Const CPROJ_VERSION As String = "Version"
  Private Const CPROJ_CREATORID As String = "CreatorId"

  Private Const CPROJ_NODES As String = "ProjectNodes"
  Private Const CPROJ_NODE As String = "ProjectNode"

  ''' <summary>
  ''' These items are read relative to one node element. NodeId is also written literally as an
  ''' attribute in the XPath built in LoadDataNode, so that name and this constant must stay the
  ''' same.
  ''' </summary>
  Private Const CPROJ_NODEID As String = "NodeId"
  Private Const CPROJ_NODETYPE As String = "NodeTypeId"
  Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
  Private Const CPROJ_PARENTNODE As String = "ParentNode"
  Private Const CPROJ_NODECAPTION As String = "NodeCaption"

  ''' <summary>
  ''' The node payload is read from NodeData/Data relative to the node element and passed on
  ''' unchanged as one string.
  ''' </summary>
  Private Const CPROJ_DATAELEMENT As String = "NodeData"
  Private Const CPROJ_DATAATTRIBUTE As String = "Data"
#End Region

#Region " Public Methods "
  '----------------------------------------------
  ' metódusok
  '----------------------------------------------
  ' Protected
  Protected Overrides Function OpenProjectDatabase(ByVal filename As String) As Boolean
    Dim callback As IPACTwareDatabaseEvents = Nothing
    Dim index As Integer
    Dim newproj As Boolean = False
    Dim element As XmlElement
    Dim failedcol As clsCollection, nodecount As Integer, progstep As Single
    Dim loadedcol As clsCollection, stepcount As Long
    Dim info As String, caption As String
    Dim nodeelement As XmlElement
    Dim curstat As Single
    Dim result As Boolean = False
    Dim tmpstr As String

    ' Adatainterfészek lekérdezése
    Dim xml As New clsXml
    ' Both collections live for this call only. LoadDataNode uses loadedcol to skip nodes already
    ' handled and failedcol to refuse children of failed parents.
    loadedcol = New clsCollection
    failedcol = New clsCollection
    nodeelement = Nothing

    caption = MainLanguage.GetString("clsLoadProject", _
                                  "ProjectLoadNode", _
                                  "Lade Knoten")
    info = MainLanguage.GetString("clsLoadProject", _
                                  "ProjectValidateFile", _
                                  "Überprüfe Projektdatei")

    ' ---------------------------------------
    ' Projekt adatállomány beolvasása
    curstat = 1
    ' A load error is reported with the file name and exception text joined by "|". Every later
    ' stage runs only while result is True, so nothing else happens.
    Try
      ' Állomány letöltése
      xml.Load(filename)
      result = True
    Catch ex As Exception
      ShowMessage(MSG_FILE_LOADERR, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, filename & "|" & ex.Message)
      result = False
    End Try

    ' ---------------------------------------
    ' Projekt létrehozása
    If result Then
      curstat = curstat + 1
      result = OnProgress(curstat, info)
    End If
    If result Then
      ' An empty or different CreatorId sets result to False without any message.
      tmpstr = xml.GetInformation(CPROJ_HEAD & "/" & _
                                  CPROJ_MAIN & "/" & CPROJ_CREATORID, _
                                  Nothing, _
                                  "")
      result = (tmpstr = CType(PWDB, IPACTwareDescriptor).id)
    End If

    ' ---------------------------------------
    ' Projektszerkezet feltöltése
    If result Then
      curstat = curstat + 1
      result = OnProgress(curstat, info)
    End If
    If result Then
      tmpstr = xml.GetInformation(CPROJ_HEAD & "/" & _
                                  CPROJ_MAIN & "/" & CPROJ_VERSION, _
                                  Nothing, _
                                  "")
      result = (tmpstr = CPW3PROJECTVERSION)
      If Not result Then
        ShowMessage(MSG_INV_FILE_VERSION, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
      End If
    End If

    ' Projektadatok
    If result Then
      ' nodeelement holds one child per project node, and its child count sizes the progress
      ' steps.
      nodeelement = xml.GetFirstElement(CPROJ_HEAD & "/" & _
                                        CPROJ_NODES, _
                                        Nothing)
      nodecount = nodeelement.ChildNodes.Count
      ' The remaining range up to 100 is split into one step per node, one extra, and one per
      ' callback. For example, with 10 nodes and 2 callbacks, stepcount is 13 and progstep is
      ' (100-3)/13, about 7.46. Progress ends at 100 after the last callback.
      stepcount = CLng(nodeelement.ChildNodes.Count + 1 + PWDB.CallbackCol.Count)
      progstep = (100 - curstat) / stepcount
      curstat = curstat + progstep
      result = OnProgress(curstat, caption)
      If result Then
        ' Felületek lekérdezése
        result = CType(PWBO, IPACTwareAction).NewProject(filename, PACTwareEnumSaveMode.ID_SAVE_NO)
        newproj = True
      End If
    End If

    ' Szerkezet betöltése
    If result Then
      ' Siblings are visited in document order. A cancelled progress ends the walk at once, while
      ' a failed node only clears result and the walk continues.
      element = xml.GetFirstChildElement(nodeelement)
      index = 0
      While Not element Is Nothing
        curstat = curstat + progstep
        index = index + 1
        If Not OnProgress(curstat, _
                          caption & " " & _
                          index.ToString & "/" & _
                          nodecount.ToString) Then
          result = False
          Exit While
        End If
        If Not LoadDataNode(xml, element, loadedcol, failedcol) Then
          result = False
        End If
        element = xml.GetNextElement(element)
      End While
    End If

    '------------------------------------------------
    ' A feltöltés lezárása, eseménykezelők feltöltése
    If newproj Then
      ' For a tpw extension in any letter case, the callbacks receive an empty name instead of the
      ' path.
      If clsFile.GetExtension(filename).ToLower(CultureInfo.InvariantCulture) = "tpw" Then
        filename = ""
      End If
      ' Each callback advances progress by one step and gets OnLoadData. The return of OnProgress
      ' is not checked here, so every callback is reached.
      For index = 1 To PWDB.CallbackCol.Count
        curstat = curstat + progstep
        OnProgress(curstat, "")
        callback = CType(PWDB.CallbackCol.Item(index, Nothing), IPACTwareDatabaseEvents)
        callback.OnLoadData(filename)
      Next
    End If

    ' Eredmény visszaadása
    Return result
  End Function

  ''' <summary>
  ''' Loads one node element and returns its state. It returns True for a node already in loadcol or
  ''' with an empty ParentNode. It returns False when the parent had failed, and otherwise the
  ''' outcome of the parent load or node creation.
  ''' </summary>
  Private Function LoadDataNode(ByVal xml As clsXml, _
                           ByVal element As Xml.XmlElement, _
                           ByVal loadcol As clsCollection, _
                           ByVal failcol As clsCollection) As Boolean
    Dim pers As IPACTwarePersistentData
    Dim state As Boolean = True
    Dim ok As Boolean
    Dim nodetype As Long
    Dim nodeid, info1 As String, nodeelement As XmlElement
    Dim nodestr As String
    Dim parent As IPACTwareProjectNode
    Dim cnode As IPACTwarePlantNode3
    Dim descr As IPACTwareDeviceInt

    ' Eredmény
    nodeid = xml.GetInformation(CPROJ_NODEID, element, "")
    ' A node already in loadcol does no work. This stops a parent that was loaded by recursion
    ' from being loaded again when the walk reaches it.
    ok = CBool(loadcol.Item(nodeid, False))

    ' Verhalten feststellen
    If Not ok Then
      ' Szülelement laden
      info1 = xml.GetInformation(CPROJ_PARENTNODE, element, "")
      ' A node with an empty ParentNode is neither created nor recorded in either collection, and
      ' the call returns True.
      If info1 <> "" Then
        ' Nur wenn Elter nicht gescheitert mit Laden fortfahren
        state = CBool(Not failcol.Item(info1, False))
        If state Then

          ok = CBool(loadcol.Item(info1, False))
          If Not ok Then
            ' A parent not yet loaded is located by XPath on its NodeId attribute and loaded first
            ' by recursion. This lets a child appear before its parent in the file.
            nodeelement = xml.GetFirstElement(CPROJ_HEAD & "/" & _
                                            CPROJ_NODES & "/" & _
                                            CPROJ_NODE & _
                                            "[@NodeId='" & info1 & "']", _
                                            Nothing)
            If Not nodeelement Is Nothing Then
              state = LoadDataNode(xml, nodeelement, loadcol, failcol)
            Else
              ' With no element for that id, info1 is cleared so the node below is created without
              ' a parent.
              info1 = ""
            End If
          End If

          ' Typ bestimmen
          nodetype = CLng(Val(xml.GetInformation(CPROJ_NODETYPE, element, "")))
          Select Case nodetype
            Case PACTwareEnumObjectTyp.ID_PLANTVIEWNODE
              ok = True
              ' When a parent id is present, the plant node must already exist. Otherwise creation
              ' is skipped, but the node is still added to loadcol.
              If info1 <> "" Then
                cnode = PWBO3.Plant.GetPlantNode(info1)
                ok = Not (cnode Is Nothing)
              End If
              If ok Then
                info1 = xml.GetInformation(CPROJ_DATAELEMENT & "/" & _
                                           CPROJ_DATAATTRIBUTE, element, "")
                CType(PWBO3.Plant, IPACTwarePlantInt3).CreatePlantNodeFromBlob(info1)
              End If
              loadcol.Add(CObj(True), nodeid, Nothing, Nothing)

            Case PACTwareEnumObjectTyp.ID_PWPROJECTNODE
              ' The device object is looked up by BaseNodeTypeId, and any exception counts as not
              ' found. In that case the node is recorded in neither collection.
              nodestr = xml.GetInformation(CPROJ_NODEBASETYPE, element, "")
              Try
                descr = CType(PWBOInt.DeviceObjects.Item(nodestr), IPACTwareDeviceInt)
              Catch
                descr = Nothing
              End Try
              ' Handlung
              If Not descr Is Nothing Then
                parent = Nothing
                ok = True
                ' A named parent must exist as a project node. If it does not, nothing is created
                ' or recorded for this node.
                If info1 <> "" Then
                  parent = PWBO.Project.GetProjectNode(info1)
                  ok = Not (parent Is Nothing)
                End If
                If ok Then
                  info1 = xml.GetInformation(CPROJ_DATAELEMENT & "/" & _
                                             CPROJ_DATAATTRIBUTE, element, "")
                  ' state now comes from CreateNodeFromBlob and replaces any result of the
                  ' recursive parent load.
                  state = descr.CreateNodeFromBlob(parent, info1)
                  If Not state Then
                    ' Hinzufügung nicht erfolgreich
                    nodestr = xml.GetInformation(CPROJ_NODECAPTION, element, "")
                    If nodestr = "" Then
                      nodestr = "<UNKNOWN>"
                    End If
                    ShowMessage(ERR_FILE_LOAD_DTM, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, _
                                0, nodestr)
                    failcol.Add(CObj(True), nodeid, Nothing, Nothing)
                  Else
                    loadcol.Add(CObj(True), nodeid, Nothing, Nothing)
                  End If
                End If
              End If

            Case Else
              Try
                ' Other types carry data for a persistent object keyed by this node's id. A
                ' missing entry or lookup error skips SetData, but the node is still marked
                ' loaded.
                pers = CType(PWDB.PersistentCol.Item(nodeid, Nothing), IPACTwarePersistentData)
              Catch
                pers = Nothing
              End Try
              If Not pers Is Nothing Then
                info1 = xml.GetInformation(CPROJ_DATAELEMENT & "/" & _
                                           CPROJ_DATAATTRIBUTE, element, "")
                pers.SetData(info1)
              End If
              loadcol.Add(CObj(True), nodeid, Nothing, Nothing)

          End Select
        Else
          failcol.Add(CObj(True), nodeid, Nothing, Nothing)
        End If
      End If
    End If

    ' Zustand der Verarbeitung zurückgeben
    Return state
  End Function
#End Region

#Region " Konstruktoren/Destruktoren "
  ''' <summary>
  ''' Only passes the database on to the base class.
  ''' </summary>
  Public Sub New(ByVal pwdb As IPACTwareDatabase)
    MyBase.New(pwdb)
  End Sub

#End Region

End Class
