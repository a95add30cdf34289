Option Strict Off
Option Explicit On
''' <summary>
''' Verschiedene Funktionen für die Behandlung von Strings
''' </summary>
''' <remarks></remarks>
''' <summary>
''' Shared string helpers built on the VB runtime functions, which count character positions from 1.
''' </summary>
Public Class clsStringUtil
    ''' <summary>
    ''' Entfernt die Klammern um einen String
    ''' </summary>
    ''' <param name="id">Eingabe-String</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveBraces(ByVal id As String) As String
        ' An empty id is returned unchanged. Each brace is removed independently, so "{abc" gives
        ' "abc" and "abc}" also gives "abc".
        Select Case id
            Case ""
            Case Else
                If Left$(id, 1) = "{" Then
                    id = Mid$(id, 2)
                End If
                If Right$(id, 1) = "}" Then
                    id = Left$(id, Len(id) - 1)
                End If
        End Select
        RemoveBraces = id
    End Function
    ''' <summary>
    ''' Stellt sicher, dass ein String mit {...} umschlossen ist
    ''' </summary>
    ''' <param name="id">Eingabe-String</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function AddBraces(ByVal id As String) As String
        ' A brace is added only where it is missing, so "abc}" gives "{abc}", "{abc}" stays the
        ' same, and an empty string gives "{}".
        If Left$(id, 1) <> "{" Then
            id = "{" & id
        End If
        If Right$(id, 1) <> "}" Then
            id = id & "}"
        End If
        AddBraces = id
    End Function

    ''' <summary>
    ''' Zerlegt eine Liste von Strings anhand eines Trennzeichens in der Liste und
    ''' übergibt jedesmal den nächsten String
    ''' </summary>
    ''' <param name="a">Liste (wird bei der Rücksgabe der nächste String entfernt</param>
    ''' <param name="lsign">Trennstring (default=,)</param>
    ''' <param name="endsign">Gefundener Trennstring</param>
    ''' <param name="trimflag">gibt an, ob die Teilstrings getrimmt (LeerzeichEn
    '''  vorn und hinten entfernt) werden sollen (default=false)</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function NextString(ByRef a As String, Optional ByVal lsign As String = "", Optional ByRef endsign As String = "", Optional ByVal trimflag As Boolean = False) As String
        Dim i As Integer
        Dim e As String
        Dim j As Integer
        Dim s As String
        ' An empty separator falls back to a comma.
        If lsign = "" Then
            s = ","
        Else
            s = lsign
        End If
        ' The list is consumed: everything up to and including the first separator is removed from
        ' a.
        i = InStr(a, s)
        If i > 0 Then
            e = Left$(a, i - 1)
            ' j is the length left after the separator. For example, a="ab,cd" gives i=3 and
            ' j=5-3-1+1=2, so a becomes "cd". A j of 0 means the separator was the last thing in
            ' a.
            j = Len(a) - i - Len(s) + 1
            If j > 0 Then
                a = Right$(a, j)
            Else
                a = ""
            End If
            endsign = s
        Else
            e = a
            a = ""
            endsign = ""
        End If
        ' Only the returned piece is trimmed, not the rest of the list.
        If trimflag Then
            e = Trim(e)
        End If
        Return e
    End Function
    ''' <summary>
    ''' Functionen zum Ausfüllen eines Strings nach QuickINfo-Style
    ''' </summary>
    ''' <param name="text">Quickinfo-String</param>
    ''' <param name="fuelltext">einzufügender Text nach Quickinfostyle</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function FillString(ByVal text As String, ByVal fuelltext As String) As String
        Dim i As Short
        Dim sp As Short
        Dim an As Short
        Dim ls As String
        Dim result As String
        ' Each "%s" is replaced in order by the next "|"-separated piece of fuelltext. For
        ' example, "A %s B %s" with "1|2" gives "A 1 B 2". Surplus pieces are ignored, and a "%s"
        ' with no piece left becomes empty.
        an = InStr(text, "%s")
        If an > 0 Then
            result = ""
            ls = fuelltext
            i = 1
            While an > 0
                result = result & Mid$(text, i, an - i)
                i = an + 2
                sp = InStr(ls, "|")
                ' With no "|" left, the rest of fuelltext is used as the last piece.
                If sp <= 0 Then
                    sp = Len(ls) + 1
                End If
                result = result & Left$(ls, sp - 1)
                ls = Mid$(ls, sp + 1)
                an = InStr(i, text, "%s")
            End While
            result = result & Mid$(text, i)
        Else
            result = text
        End If
        FillString = result
    End Function

    ''' <summary>
    ''' Formatiert einen Hex-Wert mit führenden Nullen
    ''' </summary>
    ''' <param name="number">Hex-Wert</param>
    ''' <param name="formatstr">Formatstring (Anzahl + String)</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks>Zum Beispiel: Der Hex-Wert 0x1D wird mit dem Formatstring "0000" zu 001D</remarks>
    Public Shared Function FormatHexString(ByVal number As Long, ByVal formatstr As String) As String
        Dim length As Short
        Dim hes As String
        length = Len(formatstr)
        ' Hex gives uppercase digits without leading zeros. The padding is taken from the front of
        ' formatstr, so 0x1D with "0000" gives "001D". A hex value longer than formatstr is not
        ' cut.
        hes = Hex(number)
        If Len(hes) < length Then
            hes = Left$(formatstr, length - Len(hes)) & hes
        End If
        FormatHexString = hes
    End Function
    ''' <summary>
    ''' Ersetzt in einem String alle Vorkommen von \n durch eine neue Zeile
    ''' </summary>
    ''' <param name="text">Eingabestring</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatString(ByVal text As String) As String
        Return ResolveString(text, "\n", vbNewLine)
    End Function
    ''' <summary>
    ''' Ersetzt in einem String alle Vorkommen eines Substrings durch einen anderen
    ''' </summary>
    ''' <param name="text">Eingabe-String</param>
    ''' <param name="oldstr">zu ersetzende Zeichenkette</param>
    ''' <param name="NewStr">neue Zeichenkette</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function ResolveString(ByVal text As String, ByVal oldstr As String, ByVal NewStr As String) As String
        Dim si As Integer
        Dim sp As Integer

        si = 1
        Do
            sp = InStr(si, text, oldstr)
            If sp > 0 Then
                text = Left$(text, sp - 1) & NewStr & Mid$(text, sp + Len(oldstr))
                ' The search resumes after the inserted text, so a NewStr that contains oldstr is
                ' not replaced again. For example, replacing "a" by "aa" in "ab" gives "aab".
                si = sp + Len(NewStr)
            End If
        Loop Until sp <= 0
        Return text
    End Function
    ''' <summary>
    ''' Ersetzt alle Vorkommen von Sonderzeichen (ASCII-Zeichen >127 und <32)
    ''' </summary>
    ''' <param name="text">Eingabe-String</param>
    ''' <returns>Ergebnis-String</returns>
    ''' <remarks></remarks>
    Public Shared Function AnsiToHtml(ByVal text As String) As String
        Dim i, j As Integer
        Dim source As String
        ' The "&" must be escaped first, or the "&" of "&lt;", "&gt;" and "&quot;" would become
        ' "&amp;lt;" and so on.
        text = Replace(text, "&", "&amp;")
        text = Replace(text, """", "&quot;")
        text = Replace(text, "<", "&lt;")
        text = Replace(text, ">", "&gt;")
        ' The loop scans a copy because text grows with each replacement. Each Replace handles
        ' every occurrence of that character at once, so later repeats change nothing.
        source = text
        For i = 1 To Len(source)
            j = Asc(Mid$(source, i, 1))
            If j > 127 Then
                ' Codes above 127 become numeric references such as "&#228;". Codes below 32,
                ' including CR and LF, become spaces.
                text = Replace(text, Chr(j), "&#" & Trim(Str(j)) & ";")
            Else
                If j < 32 Then
                    text = Replace(text, Chr(j), " ")
                End If
            End If
        Next i
        AnsiToHtml = text
    End Function

End Class
