Option Strict Off
Option Explicit On

Imports System.Xml
Imports PWID
Imports PWUtil4
Imports PWDB.modGlobalVariables
Imports PWDB.modGlobalConsts

''' <summary>
''' Writes the project file behind a progress window. SaveProject opens the window, OnLoad does the
''' save and closes it, and UnloadValid refuses to close it while the save runs.
''' </summary>
Friend Class clsSaveProject
	Inherits clsPWBase
	Implements IPACTwareWindowEvents


	Private m_PWWindow As IPACTwareWindow

	Private m_ActionStarted As Boolean
	Private m_Success As Boolean

	'needed variables for saving
	Private m_PWDB As clsPWDB

	Private m_FileName As String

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
	Private Const CPROJ_NODECAPTION As String = "NodeCaption"
	Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"

	Private Const CPROJ_PARENTNODE As String = "ParentNode"

	Private Const CPROJ_DATAELEMENT As String = "NodeData"
	Private Const CPROJ_DATAATTRIBUTE As String = "Data"

	Private Function CreateProjectDatabase(ByVal filename As String) As Boolean


		Dim index As Long

		Dim projobject As IPACTwareDescriptor

		Dim data As String
		Dim dat As IPACTwarePersistentData

		Dim xmlRoot As XmlElement
		Dim project As XmlElement

		Dim xmlWriter As XmlTextWriter = Nothing

		Dim chtext As String

		Dim progval As Single
		Dim progmax As Long
		Dim progstep As Single

		Dim callback As IPACTwareDatabaseEvents

		Dim success As Boolean

		Dim name As String

		Dim xml As New clsXml

		'output the project file

		chtext = MainLanguage.GetString(TypeName(Me), "SaveDatafile", "Speichere Projektdatei") & " <" & Mid(clsFile.GetPath(m_FileName), 1, 12) & " ... \" & clsFile.StripPath(m_FileName) & ">"

		'set success
		success = True

		'Create max numbers
		progmax = m_PWDB.PersistentCol.Count + m_PWDB.CallbackCol.Count + 3
		' Progress is in percent. With 5 persistent objects and 2 callbacks, progmax is 10 and
		' each step adds 10.
		progstep = 100 / progmax
		progval = progstep

		'update the screen
		m_PWWindow.OnProgress(progval, chtext)

		If success = True Then
			Try

				'assign database to xmlWriter
				xmlWriter = New XmlTextWriter(filename, Nothing)
				' Set the formatting of the output
				xmlWriter.Formatting = Formatting.Indented
				xmlWriter.Indentation = 2

				' Set the document structure
				xmlRoot = xml.AddElement(xml, CPROJ_HEAD)

				' Save the creator information
				project = xml.AddElement(xmlRoot, CPROJ_MAIN)
				xml.AddAttribute(project, CPROJ_CREATORID, CType(m_PWDB, IPACTwareDescriptor).ID)
				xml.AddAttribute(project, CPROJ_CREATORVERSION, CType(m_PWDB, IPACTwareDescriptor).Version)
				xml.AddAttribute(project, CPROJ_VERSION, CPROJECTVERSION)

				'insert now node
				project = xml.AddElement(xmlRoot, CPROJ_NODES)
				' From here on every ProjectNode element goes under ProjectNodes, not under the
				' document root.
				xmlRoot = project

				'Save all Objects
				For index = 1 To m_PWDB.PersistentCol.Count
					progval = progval + progstep
					'update the screen
					m_PWWindow.OnProgress(progval, chtext)

					'Get persistent data Object (Project Object has to be pushed into data list)
					projobject = m_PWDB.PersistentCol.Item(index)
					' Each persistent item must also implement IPACTwarePersistentData, or the
					' cast throws and the whole save fails.
					dat = projobject
					' Objects returning an empty string get no ProjectNode element at all.
					data = dat.GetData()

					'Save meta data
					If data <> "" Then
						'create new line
						project = xml.AddElement(xmlRoot, CPROJ_NODE)
						xml.AddAttribute(project, CPROJ_NODEID, projobject.ID)
						xml.AddAttribute(project, CPROJ_NODETYPE, CStr(projobject.Typ))
						' Project nodes are written with their caption, all other objects with
						' their type name.
						name = TypeName(projobject)
						If TypeOf projobject Is IPACTwareProjectNode Then
							name = CType(projobject, IPACTwareProjectNode).Caption
						End If
						xml.AddAttribute(project, CPROJ_NODECAPTION, name)
						If projobject.Typ = PACTwareEnumObjectTyp.ID_PWPROJECTNODE Then
							' Device objects must be IPACTwareProjectNode with a catalogue device
							' object. All other types get an empty BaseNodeTypeId.
							xml.AddAttribute(project, CPROJ_NODEBASETYPE, CType(CType(projobject, IPACTwareProjectNode).CatalogueObject.DeviceObject, IPACTwareDescriptor).ID)
						Else
							xml.AddAttribute(project, CPROJ_NODEBASETYPE, "")
						End If

						' A parent of Nothing throws here and aborts the save through the Catch
						' below.
						xml.AddAttribute(project, CPROJ_PARENTNODE, dat.ParentNode.ID)
						' The data string goes into the Data attribute of a child NodeData
						' element.
						project = xml.AddElement(project, CPROJ_DATAELEMENT)
						xml.AddAttribute(project, CPROJ_DATAATTRIBUTE, data)
					End If
				Next

				progval = progval + progstep
				'update the screen
				m_PWWindow.OnProgress(progval, chtext)

				'write and close the file
				xml.Save(xmlWriter)
				xmlWriter.Close()

			Catch ex As Exception
				' ex.Message is passed for the %s of the message. With success False the component
				' callbacks are skipped.
				ShowMessage(MSG_FILESAVE_ERR, , , ex.Message)
				success = False
				' Closing may fail too, e.g. when the writer was never created, and that error is
				' ignored.
				Try
					'Close XML-Database
					xmlWriter.Close()
				Catch
				End Try
			End Try
		End If


		' Call all objects to store their private data

		If success = True Then
			' The check ignores case. Such files get no callbacks.
			If clsFile.GetExtension(filename).ToLower(System.Globalization.CultureInfo.InvariantCulture) = "tpw" Then
				' A template is no save of the open project: its name and changed state stay.
				Return success
			End If

			'update the screen
			progval = progval + progstep
			m_PWWindow.OnProgress(progval, chtext)


			' Callbacks run in collection order from index 1 and do not advance the progress bar.
			For index = 1 To m_PWDB.CallbackCol.Count

				callback = m_PWDB.CallbackCol.Item(index)


				'we only save the project here
				callback.OnSaveData(filename)

			Next

		End If

		CreateProjectDatabase = success

	End Function


	' Purpose  : Save the project into the given file
	'
	' Inputs   : name  = name of the project file
	'
	' Outputs  : ok = False when error (e.g. user aborted window)
	Friend Function SaveProject(ByVal name As String) As Boolean

		Dim progname As String

		Dim key As String

		' Set before the window opens, so UnloadValid blocks closing until OnLoad clears it.
		m_ActionStarted = True

		m_FileName = name

		progname = MainLanguage.GetString(TypeName(Me), "SaveDatafile", "Speichere Projektdatei")


		key = PWPOUiKernel.ShowProgressWindow(Me, progname)
		' An empty key counts as failure. Otherwise the result is what OnLoad stored in m_Success.
		SaveProject = key <> ""
		If SaveProject = True Then
			SaveProject = m_Success
		End If
	End Function

	Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
		Try
			TraceIn()

			' Save Name
			m_PWWindow = wnd

			m_Success = CreateProjectDatabase(m_FileName)
			' Cleared before Unload so that UnloadValid lets the window close.
			m_ActionStarted = False

			' save the entry into PACTware
			m_PWWindow.Unload()
			m_PWWindow = Nothing

			TraceOut()
		Catch ex As Exception
			ShowExeption(ex)
			' Cleared on error too, or UnloadValid would keep refusing to close the window.
			m_ActionStarted = False
		End Try

	End Sub

	Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload

	End Sub

	Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
		Try
			TraceIn()
			' On an exception the function returns False, so the window stays open.
			UnloadValid = Not (m_ActionStarted)
			TraceOut()
		Catch ex As Exception
			ShowExeption(ex)
			Exit Function
		End Try
	End Function

	''' <summary>
	''' pwdb is converted to clsPWDB on assignment, so it must actually be a clsPWDB.
	''' </summary>
	Public Sub New(ByVal pwdb As IPACTwareDatabase)
		MyBase.New()
		m_PWDB = pwdb
	End Sub
End Class
