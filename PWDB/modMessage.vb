' Holds the message IDs 700 to 706 and turns an ID into displayed text. GetMessage first asks the
' language file's "Errors" section and only falls back to built-in German text when that is empty.
' ShowMessage adds the caller's fill string, formats the result and shows it through the UI
' kernel. PrintLangFile requests every ID from 1 to 2000, so each message with text is queried
' from the language file with that text as its default.
Option Strict Off
Option Explicit On

Imports PWUtil4
Imports PWID
Imports PWDB.modGlobalVariables


''' <exclude/>
Module modMessage

	' Following error and warning messages are possible in PWDB:
	' Invalid file version during file load
	' Unable to save project file
	' File does not exist
	' Invalid file version during file load
	Public Const MSG_INV_FILE_VERSION As Short = 700
	Public Const MSG_INV_PW24_FILE As Short = 701

	' Unable to load project file
	Public Const MSG_FILE_LOADERR As Short = 702
	Public Const MSG_PROJECT_NOT_SAVED As Short = 703
	Public Const MSG_OVERWRITE_EXISTING_NOT_ALLOWED As Short = 704
	Public Const ERR_FILE_LOAD_DTM As Short = 705
	Public Const MSG_FILESAVE_ERR As Short = 706

	Public NoWarningCol As New Collection


	Public Sub PrintLangFile()
		Dim index As Short
		Dim buffer As String
		Dim startupstr As String

		' call language function to store msg identifier in the language file
		index = 1
		Do
			buffer = GetMessage(index)
			If buffer <> "" Then
				' The result is unused; the call is made only for its effect on the language file.
				startupstr = MainLanguage.GetString("Errors", LTrim(Str(index)), buffer)
			End If
			index = index + 1
		Loop Until (index > 2000)
	End Sub

	Public Function GetMessage(ByRef id As Short) As String
		Dim msgstr As String

		' Str gives positive numbers a leading space, which LTrim removes, so ID 700 becomes the
		' key "700".
		msgstr = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
		GetMessage = msgstr
		If msgstr <> "" Then
			Exit Function
		End If

		Select Case id

			Case MSG_INV_FILE_VERSION
				' "\n" here is the two literal characters, not vbNewLine.
				GetMessage = "Die Datendatei wurde mit einer alten Version von PACTware erstellt." & "\n" & _
				  "Sie kann mit dieser Version des Programms nicht geladen werden!"

			Case MSG_INV_PW24_FILE
				GetMessage = "Die Datendatei wurde mit einer nicht unterstützten Version von PACTware 2.4 erstellt." & "\n" & _
				  "Um das Projekt zu importieren, speichern Sie es nochmals mit einer neuen Version von PACTware 2.4."

			Case MSG_FILE_LOADERR
				GetMessage = "Die Projektdatei <%s> konnte nicht geladen werden." & "\n" & _
				  "\n" & _
				  "Fehler: %s"

			Case MSG_PROJECT_NOT_SAVED
				GetMessage = "Das Projekt wurde noch nicht gespeichert oder die Projektdatei konnte nicht gefunden werden." & "\n" & _
				  "Sie müssen das vollständige Projekt einmal speichern, bevor Sie diese Funktion aufrufen können."

			Case MSG_OVERWRITE_EXISTING_NOT_ALLOWED
				GetMessage = "Mit dieser Benutzerrolle dürfen Sie bestehende Dateien nicht überschreiben!"

			Case MSG_FILESAVE_ERR
				GetMessage = "Beim Schreiben der Datendatei ist ein Fehler aufgetreten:" & "\n" & _
				  "\n" & _
				  "%s"

			Case ERR_FILE_LOAD_DTM
				GetMessage = "Der Gerätetreiber <%s> konnte nicht geladen werden!"

		End Select
	End Function

	Public Function ShowMessage(ByRef id As Short, Optional ByRef buttons As PACTwareEnumMessageTypes = PACTwareEnumMessageTypes.ID_MSG_OKONLY, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PACTwareEnumMessageReturn
		Dim caption As String

		Dim msg As String

		caption = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")

		msg = GetMessage(id)
		' An unknown ID still shows text: ID 999 gives the default text followed by Str(999),
		' which is " 999".
		If msg = "" Then
			msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
			msg = msg & Str(id)
		End If
		' fstr, such as the exception message clsSaveProject passes with MSG_FILESAVE_ERR, is
		' merged in before formatting.
		msg = clsStringUtil.FillString(msg, fstr)
		msg = clsStringUtil.FormatString(msg)

		' Returns the button the user chose.
		ShowMessage = PWPOUiKernel.ShowMessageBox(Nothing, msg, caption, buttons)
	End Function
End Module
