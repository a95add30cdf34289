' Turns numeric message ids into texts and shows them in a message box. GetMessage first asks the
' language resource under section "Errors" and falls back to built-in German texts. ShowMessage
' builds on it: it gets the title and the text, puts the caller's string into the %s markers and
' passes the result to the kernel's message box, whose return value it hands back.
Option Explicit On 
Module modMessage
    ''' <summary>
    ''' Ids run from 1400 to 1411; the two ERR_ values below share this range, but GetMessage has no
    ''' built-in text for them.
    ''' </summary>
    Public Const MSG_CANCEL_SCANDTMS As Short = 1400
    Public Const MSG_ADD_NOTPOSSIBLE As Short = 1401
    Public Const MSG_NO_CONNECTION As Short = 1402


    Public Const MSG_SCANREQ_REJECTED As Short = 1403
    Public Const MSG_FDT_DOCOPEN_ERR As Short = 1404
    Public Const MSG_FDT_DTMLOADERROR As Short = 1405

    Public Const MSG_KILL_DTM As Short = 1406
    Public Const MSG_FORCE_DISCONNECT As Short = 1407

    Public Const MSG_EXTERNAL_SCANNER_NOT_FOUND As Short = 1408
    Public Const MSG_EXTERNAL_SCANNER_UNRECOVERABLE_ERROR As Short = 1409


    Public NoWarningCol As New Collection

    Public Const ERR_OBJ_NOT_FOUND As Short = 1410
    Public Const ERR_OBJ_LOAD As Short = 1411

    ''' <summary>
    ''' Walks ids 1 to 2000 and, for every id with a text, passes that text to
    ''' MainLanguage.GetString as the default for that key. The returned string is discarded, so the
    ''' loop matters only for what GetString does with the default.
    ''' </summary>
    Public Sub PrintLangFile()
        Dim i As Short
        Dim msg As String
        For i = 1 To 2000
            msg = GetMessage(i)
            If msg <> "" Then
                MainLanguage.GetString("Errors", LTrim(Str(i)), msg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The key is LTrim(Str(id)), because Str puts a leading space before positive numbers: 1404
    ''' becomes "1404". An id missing from both the language resource and the Select Case gives "".
    ''' </summary>
    Public Function GetMessage(ByRef id As Short) As String
        Dim msg As String
        msg = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        If msg = "" Then
            Select Case id
                Case MSG_EXTERNAL_SCANNER_UNRECOVERABLE_ERROR
                    msg = "Beim Scannen des Geräte-DTM <%s> ist ein nicht behebarer Fehler aufgetreten. Möglicherweise konnten nicht alle Geräte-DTMs Ihrem Katalog hinzugefügt werden."
                Case MSG_CANCEL_SCANDTMS
                    msg = "Wollen Sie den Aufbau des Gerätekatalogs wirklich abbrechen? Durch den vorzeitigen Abbruch stehen Ihnen nicht alle Geräte zur Verfügung."
                Case MSG_ADD_NOTPOSSIBLE
                    msg = "Das Modul ""%s"" kann an dieser Stelle nicht eingefügt werden."
                Case MSG_NO_CONNECTION
                    msg = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?"
                Case MSG_SCANREQ_REJECTED
                    msg = "Das Bus Teilnehmerliste kann nicht neu erzeugt werden, da der DTM die Aktion ablehnt."
                Case MSG_FDT_DOCOPEN_ERR
                    msg = "Fehler beim Öffnen des Dokuments <%s>.\n\nFehler %s"
                Case MSG_FDT_DTMLOADERROR
                    msg = "Beim Initialisieren des FDT DTMs <%s> ist ein Fehler aufgetreten\nFehler %s\n\n" & _
                    "Der DTM steht in PACTware nicht zur Verfügung!\nÜberprüfen Sie bitte Ihre Installation. Möglicherweise wurde der DTM\ndeinstalliert und Ihr Gerätekatalog ist nicht mehr aktuell."
                Case MSG_KILL_DTM
                    msg = "Der FDT DTM <%s> kann nicht heruntergefahren werden.\nWenn Sie ""JA"" wählen, wird der DTM ohne weitere Aktionen aus dem Projekt entfernt.\nAchtung dies kann zu instabilem Verhalten von PACTware führen."
                Case MSG_FORCE_DISCONNECT
                    msg = "Für den FDT DTM <%s> kann die Kommunikationsverbindung nicht geschlossen werden.\nWenn Sie ""JA"" wählen, wird die Kommunikationsverbindung ohne weitere Aktionen geschlossen.\nAchtung dies kann zu instabilem Verhalten von PACTware führen."
                Case MSG_EXTERNAL_SCANNER_NOT_FOUND
                    msg = "Die externe Katalog Scan-Komponente <%s> konnte nicht gefunden werden. PACTware verwendet den internen Katalog-Scan."
            End Select
        End If
        GetMessage = msg

    End Function

    ''' <summary>
    ''' When no text exists, the default text is followed by Str(id) with its leading space, e.g.
    ''' "Programmfehler! Fehlernummer 1500".
    ''' </summary>
    Public Function ShowMessage(ByRef id As Short, Optional ByRef buttons As PWID.PACTwareEnumMessageTypes = PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PWID.PACTwareEnumMessageReturn
        Dim tit As String
        Dim msg As String
        tit = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")
        msg = modMessage.GetMessage(id)
        If msg = "" Then
            msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            msg = msg & Str(id)
        End If
        ' fstr is put into the raw text before the text goes through FormatString. The texts
        ' contain literal \n sequences, so FormatString sees them only after the text has been
        ' filled.
        msg = PWUtil4.clsStringUtil.FillString(msg, fstr)
        msg = PWUtil4.clsStringUtil.FormatString(msg)
        ShowMessage = PWPOUiKernel.ShowMessageBox(Nothing, msg, tit, buttons)
    End Function
End Module
