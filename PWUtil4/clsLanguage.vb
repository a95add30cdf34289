''' <summary>
''' Builds a list of available UI languages from descriptor INI files near the application, keeps
''' one entry selected, and tells registered IPWLanguage objects to refresh when the selection
''' changes. The constructor stores the clsPACTware instance and runs InitialiseLanguageSupport,
''' which scans the descriptors, guarantees a default entry and selects the first entry. Callers
''' read text through GetString, which looks it up in the selected language's file, and switch
''' language by index, extension or LCID. Internally m_LangIndex is a 1-based position in m_LangCol,
''' while every public index is 0-based.
''' </summary>
Public Class clsLanguage : Inherits clsBase

    ''' <summary>
    ''' One entry per language. The upper-cased extension is also the collection key, and file stays
    ''' empty for the built-in default language, which has no descriptor.
    ''' </summary>
    Private Structure LANGUAGE_DESC

        Public name As String
        Public file As String
        Public extension As String
        Public helpfile As String
        Public lcid As Integer
    End Structure

    Private Const MAINSECTION As String = "Main"
    Private m_GenerateLangFile As Boolean = False

    Private m_LangCol As New clsCollection()
    ''' <summary>
    ''' This is the 1-based position of the selected entry. It is 0 only until the constructor's
    ''' SetLanguage call, which is why SelectedIndex subtracts 1.
    ''' </summary>
    Private m_LangIndex As Long
    Private m_Pactware As clsPACTware

    ''' <summary>
    ''' Looks first in the LANGUAGE subfolder of the install path, then in the install path itself,
    ''' and skips the scan when neither exists. Afterwards the collection always holds at least one
    ''' entry, because the default language is added whenever no accepted descriptor has the default
    ''' extension.
    ''' </summary>
    Private Sub InitialiseLanguageSupport( _
            ByVal langdesfile As String, _
            ByVal stdhelpfile As String, _
            ByVal defext As String, _
            ByVal defname As String, _
            ByVal lcid As Integer)

        Dim DefaultLangIndex As Short
        Dim SortIndex As Short
        Dim LangExt As String
        Dim LangDesc As LANGUAGE_DESC

        Dim PathStr As String
        Dim LangPath As String
        Dim File As String
        Dim FileName As String


        ' wo die language-Dateien sind
        PathStr = m_Pactware.Path
        LangPath = PathStr & "LANGUAGE"

        If System.IO.Directory.Exists(LangPath) = False Then
            ' Anwendungspfad ausprobieren
            LangPath = PathStr
            If System.IO.Directory.Exists(LangPath) = False Then
                LangPath = ""
            End If
        End If

        SortIndex = 0

        If LangPath <> "" Then
            ' Dir with a pattern starts an enumeration. Each later argument-less Dir call
            ' continues it and returns an empty string when no files remain, which ends the loop.
            File = Dir(LangPath & "\" & langdesfile & ".*")

            ' Alle Sprachen einsammeln
            Do Until File = ""
                ' Sprachinfos aus Deskriptorfile laden
                FileName = LangPath & "\" & File
                LangExt = clsInifile.GetSettingIni(FileName, MAINSECTION, "Language", "")
                If LangExt <> "" Then
                    ' Namen des Sprachfiles ermitteln und mit dem Originalfile abgleichen
                    ' Wenn die beiden nicht übereinstimmen, dann weiter mit dem nächsten File
                    If UCase(clsFile.StripPath(FileName)) <> UCase(clsInifile.GetSettingIni(FileName, MAINSECTION, "File", "")) Then
                        ' Reached when the File key does not name this descriptor itself (compared
                        ' case-insensitively), so a renamed copy is skipped. Without this Dir()
                        ' call, File would never change and the loop would not end.
                        File = Dir()
                        Continue Do
                    End If

                    SortIndex = SortIndex + 1
                    LangDesc.name = LangExt
                    LangDesc.file = FileName
                    LangDesc.extension = UCase(clsFile.GetExtension(FileName))
                    ' The LCID key is read as hexadecimal: an entry of 407 becomes &H407 = 1031. A
                    ' missing key yields "0" and so an LCID of 0.
                    LangDesc.lcid = Val("&H" & clsInifile.GetSettingIni(FileName, MAINSECTION, "LCID", "0"))
                    LangDesc.helpfile = clsInifile.GetSettingIni(FileName, MAINSECTION, "Help", stdhelpfile)

                    m_LangCol.Add(LangDesc, LangDesc.extension, Nothing, Nothing)

                    ' Test ob aktuelle Sprache gefunden wurde
                    If LangDesc.extension = defext Then DefaultLangIndex = SortIndex
                End If

                File = Dir
            Loop
        End If

        ' Test ob Sprache gefunden wurde
        If DefaultLangIndex = 0 Then
            ' Standardsprache nachtragen
            SortIndex = SortIndex + 1
            ' No descriptor matched defext, so the default language is built from the constructor
            ' arguments. Its empty file makes GetString return the caller's default values.
            LangDesc.name = defname
            LangDesc.file = ""
            LangDesc.extension = UCase(defext)
            LangDesc.lcid = lcid
            LangDesc.helpfile = stdhelpfile

            ' beim ersten Eintrag
            If m_LangCol.Count > 0 Then
                m_LangCol.Add(LangDesc, LangDesc.extension, 1, Nothing)
            Else
                m_LangCol.Add(LangDesc, LangDesc.extension, Nothing, Nothing)
            End If

        End If

        ' Selects the first collection entry without notifying anyone. The collection is never
        ' empty here, so this call succeeds.
        SetLanguage(0, False)

    End Sub

    Public Property GenerateLangFile() As Boolean
        Get
            Return m_GenerateLangFile
        End Get

        Set(ByVal Value As Boolean)
            m_GenerateLangFile = Value
        End Set

    End Property

    Public ReadOnly Property Helpfile() As String

        Get
            Dim Result As String = ""
            If Not IsDisposed Then
                With CType(m_LangCol.Item(m_LangIndex, Nothing), LANGUAGE_DESC)
                    Result = .helpfile
                End With
            End If
            Return Result
        End Get

    End Property

    Public ReadOnly Property LanguageCount() As Integer
        Get
            Return m_LangCol.Count
        End Get
    End Property

    Public Function GetString(ByVal section As String, ByVal name As String, ByVal defvalue As String) As String
        If IsDisposed Then Return defvalue
        ' File is the selected language's descriptor path. It is empty for the synthesized
        ' default, and then every lookup yields defvalue.
        If File = "" Then
            Return defvalue
        Else
            Return clsInifile.GetSettingIni(File, section, name, defvalue)
        End If
    End Function

    Public Sub Update()
        If IsDisposed Then Exit Sub
        For i As Integer = 1 To m_UpdateCol.Count()
            Dim Obj As IPWLanguage = CType(m_UpdateCol.Item(i, Nothing), IPWLanguage)
            Obj.Update()
        Next

    End Sub

    Private m_UpdateCol As New clsCollection()
    Public Function Add(ByVal obj As IPWLanguage) As Boolean
        Dim Result As Boolean = False
        If IsDisposed Then Return Result
        ' Registration is keyed by obj.ID. obj.Update runs at once only when the collection
        ' accepts the object, so a new listener shows the current language immediately.
        Result = m_UpdateCol.Add(obj, obj.ID, Nothing, Nothing)
        If Result = True Then
            obj.Update()
        End If
        Return Result
    End Function

    Public Function Remove(ByVal obj As IPWLanguage) As Boolean
        Dim Result As Boolean = False
        If IsDisposed Then Return Result
        Result = m_UpdateCol.Remove(obj.ID)
        Return Result
    End Function

    Public ReadOnly Property SelectedType() As String
        Get
            Dim Result As String = ""
            If Not IsDisposed Then
                With CType(m_LangCol.Item(m_LangIndex, Nothing), LANGUAGE_DESC)
                    Result = .extension
                End With
            End If
            Return Result
        End Get
    End Property

    Public ReadOnly Property SelectedLCID() As Integer
        Get
            Dim Result As Integer = 0
            If Not IsDisposed Then
                With CType(m_LangCol.Item(m_LangIndex, Nothing), LANGUAGE_DESC)
                    Result = .lcid
                End With
            End If
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Converts the internal 1-based position into the 0-based index that Name and SetLanguage use.
    ''' </summary>
    Public ReadOnly Property SelectedIndex() As Long
        Get
            Return m_LangIndex - 1
        End Get
    End Property

    Public ReadOnly Property File() As String
        Get
            Dim Result As String = ""
            If Not IsDisposed Then
                With CType(m_LangCol.Item(m_LangIndex, Nothing), LANGUAGE_DESC)
                    Result = .file
                End With
            End If
            Return Result
        End Get

    End Property

    Default Public ReadOnly Property Name(ByVal index As Long) As String
        Get
            Dim Result As String = ""
            If IsDisposed Then Return Result
            If (index >= 0) And (index < m_LangCol.Count()) Then
                With CType(m_LangCol.Item(index + 1, Nothing), LANGUAGE_DESC)
                    Result = .name
                End With
            End If

            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Selects by 0-based index: with three languages, index 2 sets m_LangIndex to 3. An index out
    ''' of range returns False and changes nothing. Update runs only when updateflag is set and the
    ''' selection actually moved, so reselecting the current language returns True without notifying
    ''' anyone.
    ''' </summary>
    Public Function SetLanguage(ByVal index As Long, ByVal updateflag As Boolean) As Boolean

        Dim Result As Boolean = False
        Dim Flag As Boolean = False

        If IsDisposed Then Return Result

        If (index >= 0) And (index < m_LangCol.Count()) Then
            Result = True
            Flag = (index + 1) <> m_LangIndex
            m_LangIndex = index + 1
        End If

        If (updateflag And Flag) Then
            Update()
        End If

        Return Result
    End Function

    Public Function GetLanguageLcid(ByVal index As Integer) As Integer

        Dim Result As Integer = 0

        If IsDisposed Then Return Result

        If (index >= 0) And (index < m_LangCol.Count()) Then
            With CType(m_LangCol.Item(index + 1, Nothing), LANGUAGE_DESC)
                Result = .lcid
            End With
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Picks the first entry whose LCID matches. Unlike the other overloads, it returns True only
    ''' when the selection changed. A matching LCID that is already selected, or no match at all,
    ''' returns False, and Update does not run in either case.
    ''' </summary>
    Public Function SetLanguageLcid(ByVal lcid As Integer, Optional ByVal updateflag As Boolean = True) As Boolean

        Dim Result As Boolean = False

        If Not IsDisposed Then

            For i As Integer = 1 To m_LangCol.Count()
                With CType(m_LangCol.Item(i, Nothing), LANGUAGE_DESC)
                    If lcid = .lcid Then
                        If (m_LangIndex <> i) Then
                            m_LangIndex = i
                            Result = True
                        End If
                        Exit For
                    End If
                End With
            Next i
            If (updateflag And Result) Then
                Update()
            End If

        End If
        Return Result

    End Function

    ''' <summary>
    ''' Matches typ case-insensitively against the upper-cased extensions, so "eng" selects the ENG
    ''' entry. Returns True whenever a match exists, even if it was already selected. Flag alone
    ''' decides whether Update runs.
    ''' </summary>
    Public Function SetLanguage(ByVal typ As String, ByVal updateflag As Boolean) As Boolean

        Dim Result As Boolean = False
        Dim Flag As Boolean = False

        If Not IsDisposed Then
            typ = UCase(typ)
            For i As Integer = 1 To m_LangCol.Count()
                With CType(m_LangCol.Item(i, Nothing), LANGUAGE_DESC)
                    If typ = .extension Then
                        If (m_LangIndex <> i) Then
                            m_LangIndex = i
                            Flag = True
                        End If

                        Result = True
                        Exit For
                    End If
                End With
            Next

            If (updateflag And Flag) Then
                Update()
            End If
        End If

        Return Result
    End Function

    Public Sub New(ByVal pactware As clsPACTware, ByVal filename As String, ByVal helpfile As String, Optional ByVal defext As String = "GER", Optional ByVal defname As String = "Deutsch", Optional ByVal lcid As Integer = 1031)
        m_Pactware = pactware
        InitialiseLanguageSupport(filename, helpfile, defext, defname, lcid)
    End Sub

    ''' <summary>
    ''' Drops the collections and the clsPACTware reference. After disposal, the members that check
    ''' IsDisposed return empty results or defaults instead of touching them.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_LangCol = Nothing
        m_UpdateCol = Nothing
        m_Pactware = Nothing
        Return MyBase.Dispose(disposing)
    End Function

End Class
