Imports PWID
Imports PWUtil4

''' <summary>
''' The kernel's message boxes: text from section "Errors" of the language file (key = id),
''' else the built-in text; "%s" is filled from fstr ("|" between pieces), "\n" breaks the line.
''' </summary>
Module modMessage

    ''' <summary>
    ''' Text from the language file wins. A missing or empty entry falls back to the built-in German
    ''' text. An id with no case here, such as 202 or 210, returns "". CStr adds no leading space,
    ''' so the key for 205 is "205".
    ''' </summary>
    Public Function GetMessage(ByVal id As Short) As String
        Dim msg = MainLanguage.GetString("Errors", CStr(id), "")
        If msg <> "" Then Return msg
        Select Case id
            Case 200
                ' '%s' is filled later in ShowMessage from fstr, using the pieces separated by
                ' "|".
                Return "Das Gerät '%s' konnte nicht gelöscht werden.\nSoll es trotzdem aus dem Projekt entfernt werden?"
            Case 201
                Return "Das Gerät '%s' konnte nicht hinzugefügt werden."
            Case 203
                Return "Das Gerät konnte nicht aus dem Projekt entfernt werden."
            Case 204
                Return "Soll der Verbindungsaufbau abgebrochen werden?"
            Case 205
                Return "Das Gerät '%s' ist nicht verbunden.\nSoll die Verbindung aufgebaut werden?"
            Case 206
                Return "Soll das Laden in die Geräte abgebrochen werden?"
            Case 207
                Return "Sollen die übrigen Geräte weiter gelöscht werden?\n(Abbrechen entfernt das aktuelle Gerät sofort.)"
            Case 208
                Return "Es sind keine Geräteobjekte installiert."
            Case 214
                Return "Soll das Laden aus den Geräten abgebrochen werden?"
            Case 215
                Return "Soll der Verbindungsabbau abgebrochen werden?\n(Abbrechen bricht das aktuelle Gerät ab.)"
            Case 216
                Return "Die Gerätekatalogdatei kann nicht geschrieben werden."
            Case 217
                Return "Das Fenster '%s' kann nicht geschlossen werden."
            Case 218
                Return "Das aktuelle Gerät kann nicht abgebrochen werden.\nTrotzdem beenden?"
        End Select
        ' An empty result means there is no text for this id, and ShowMessage checks for exactly
        ' that.
        Return ""
    End Function

    Public Function ShowMessage(ByVal id As Short, Optional ByVal buttons As PACTwareEnumMessageTypes = PACTwareEnumMessageTypes.ID_MSG_OKONLY, Optional ByVal helpid As Long = 0, Optional ByVal fstr As String = "") As PACTwareEnumMessageReturn
        Dim msg = GetMessage(id)
        ' An id with no text shows the default text followed by the number, e.g. "Programmfehler!
        ' Fehlernummer 999".
        If msg = "" Then msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer") & " " & id
        ' FillString runs before FormatString, so the pieces from fstr are inserted first, and any
        ' "\n" inside them also becomes a line break.
        msg = clsStringUtil.FormatString(clsStringUtil.FillString(msg, fstr))
        ' No owner window is passed. The caption is the "frmMessage" entry of the language file,
        ' or "Meldung" if that entry is missing.
        Return PWPOUiKernel.ShowMessageBox(Nothing, msg, MainLanguage.GetString("frmMessage", "frmMessage", "Meldung"), buttons)
    End Function
End Module
