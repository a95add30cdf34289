' Holds the shared state and helpers for the FDT integration: standard application ids with their
' menu labels, localized captions, device classification groups, and collections for applications
' and scans. Init must run before SetLanguage, because SetLanguage reads the id and default-label
' arrays that Init fills; DeInit shrinks those arrays again. LoadXmlFile reads template files, and
' GetFDTFunctionCall builds on it. GetFuncIDs, GetStatusFlags and GetChannelProtocols read values
' out of clsXml documents. The remaining helpers convert between tags and ids, add or strip GUID
' braces, and release COM wrappers.
Option Strict Off
Option Explicit On

Imports PWUtil4
Imports PWID
Imports System.IO

Friend Module modFDT12Utils


    ''' <summary>
    ''' GetFuncIDs fills one of these for each matching function element, pairing its label with its
    ''' numeric functionId.
    ''' </summary>
    Structure FDT_FUNCTION
        Dim label As String
        Dim funcid As Long
    End Structure

    Public Const CFDT_PWPARAMETER As String = "pwParameter"

    Public Const ID_FDT_PRINTWND As String = "FDTPRINTWINDOW_"
    Public Const ID_FDT_USERWND As String = "FDTUSERWINDOW_"
    Public Const ID_FDT_PRINTPREFIX As String = "FDTPRINTMENU"
    Public Const ID_FDT_SCANWND As String = "FDTSCANWINDOW"
    Public Const ID_FDT_CHANNELWND As String = "FDTCHANNELWINDOW_"
    Public Const ID_FDT_CHANNELWND_SEP As String = "##FDT##"

    Public Const COPERATIONPHASETEMPLATE As String = "PWOperationPhase.xml"


    Public Const COPERATIONPHASE As String = "FDT12OPERATIONPHASE"
    ''' <summary>
    ''' StdAppIds, StdAppIdsLabel and StdAppIdsLabelDef are parallel arrays, so the same index
    ''' refers to the same application in all three; StdAppIdsLabelDef keeps the built-in labels as
    ''' fallbacks for SetLanguage.
    ''' </summary>
    Public StdAppIds() As String
    Public StdAppIdsLabel() As String
    Public StdAppIdsLabelDef() As String

    Public CreateChildStr As String
    Public ScanMenueStr As String
    Public ChannelStr As String
    Public ChannelsStr As String
    Public ShowChannelsStr As String
    Public HideChannelsStr As String

    ''' <summary>
    ''' Maps classification keys such as "flow" to display names; Init creates it empty and
    ''' SetLanguage replaces it with a filled collection.
    ''' </summary>
    Public GroupCol As clsCollection

    Public AppCol As Collection

    Public ScanCol As Collection

    ''' <summary>
    ''' The Static cache is kept only once the load returns non-empty text, so a missing template is
    ''' read again on every call. Str puts a leading space before non-negative numbers, which Trim
    ''' removes: id 42 gives " 42" and then "42", which replaces the placeholder.
    ''' </summary>
    Public Function GetFDTFunctionCall(ByVal id As Long) As String
        Static FuncCall As String

        If FuncCall = "" Then
            ' usetemplatepath is True, so the name is prefixed with PACTware.XMLTemplatePath.
            FuncCall = modFDT12Utils.LoadXmlFile("PWFunctionCall.xml", False, True)
        End If

        Return clsStringUtil.ResolveString(FuncCall, CFDT_FUNCID_PLACEHOLDER, Trim(Str(id)))
    End Function

    Public Sub Init()

        AppCol = New Collection
        ScanCol = New Collection

        ' An upper bound of 13 gives indices 0 to 13, which is enough for the 13 applications
        ' stored from index 1.
        ReDim StdAppIds(13)
        ReDim StdAppIdsLabel(13)
        ReDim StdAppIdsLabelDef(13)

        Dim idx As Integer = 1 'index 0 bleibt leer!

        StdAppIds(idx) = CFDT_PWPARAMETER
        StdAppIdsLabel(idx) = "&Parameter" : idx += 1

        StdAppIds(idx) = "fdtAdjustSetValue"
        StdAppIdsLabel(idx) = "S&ollwert" : idx += 1

        StdAppIds(idx) = "fdtAssetManagement"
        StdAppIdsLabel(idx) = "&Asset Management" : idx += 1

        StdAppIds(idx) = "fdtAuditTrail"
        StdAppIdsLabel(idx) = "Audit &Trail" : idx += 1

        StdAppIds(idx) = "fdtConfiguration"
        StdAppIdsLabel(idx) = "&Konfiguration" : idx += 1

        StdAppIds(idx) = "fdtDiagnosis"
        StdAppIdsLabel(idx) = "&Diagnose" : idx += 1

        StdAppIds(idx) = "fdtForce"
        StdAppIdsLabel(idx) = "&Simulation" : idx += 1

        StdAppIds(idx) = "fdtManagement"
        StdAppIdsLabel(idx) = "&Management" : idx += 1

        StdAppIds(idx) = "fdtObserve"
        StdAppIdsLabel(idx) = "Mess&wert" : idx += 1

        StdAppIds(idx) = "fdtOfflineCompare"
        StdAppIdsLabel(idx) = "Offline &Vergleich" : idx += 1

        StdAppIds(idx) = "fdtOfflineParameterize"
        StdAppIdsLabel(idx) = "Offline &Parametrierung" : idx += 1

        StdAppIds(idx) = "fdtOnlineCompare"
        StdAppIdsLabel(idx) = "Online &Vergleich" : idx += 1

        StdAppIds(idx) = "fdtOnlineParameterize"
        ' idx is not advanced here because the loop below reassigns it anyway.
        StdAppIdsLabel(idx) = "Online &Parametrierung"

        ' Copies the built-in labels before SetLanguage overwrites StdAppIdsLabel, so every later
        ' language switch can still fall back to them.
        For idx = 1 To UBound(StdAppIdsLabel)
            StdAppIdsLabelDef(idx) = StdAppIdsLabel(idx)
        Next

        ScanMenueStr = "&Bus Teilnehmer Liste"


        GroupCol = New clsCollection

    End Sub

    ''' <summary>
    ''' ReDim to 0 leaves one empty slot, so loops running from 1 to UBound do nothing afterwards;
    ''' GroupCol is left as it is.
    ''' </summary>
    Public Sub DeInit()
        AppCol = Nothing
        ScanCol = Nothing

        ReDim StdAppIds(0)
        ReDim StdAppIdsLabel(0)
        ReDim StdAppIdsLabelDef(0)
    End Sub

    ''' <summary>
    ''' Each application label is looked up in the FDT12 section under its application id, with the
    ''' Init default as fallback. Calling this before Init fails, because the arrays are still
    ''' Nothing when UBound reads them.
    ''' </summary>
    Friend Sub SetLanguage()

        Dim section As String = "FDT12"

        For i As Integer = 1 To UBound(StdAppIdsLabel)
            StdAppIdsLabel(i) = MainLanguage.GetString(section, StdAppIds(i), StdAppIdsLabelDef(i))
        Next

        ScanMenueStr = MainLanguage.GetString(section, "ScanMenue", "Busteilnehmerliste")

        ' A fresh collection on each call means a repeated language switch starts from empty
        ' instead of adding to the previous entries.
        GroupCol = New clsCollection
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_flow", "Durchfluss"), "flow", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_level", "Niveau"), "level", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_pressure", "Druck"), "pressure", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_temperature", "Temperatur"), "temperature", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_valve", "Ventil"), "valve", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_positioner", "Stellungsregler"), "positioner", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_actuator", "Stellglied"), "actuator", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_nc_rc", "Numerischer Controller"), "nc_rc", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_encoder", "Kodierer"), "encoder", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_speedDrive", "Antrieb"), "speedDrive", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_hmi", "Benutzerinterface"), "hmi", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_analogInput", "Analog Eingang"), "analogInput", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_analogOutput", "Analog Ausgang"), "analogOutput", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_digitalInput", "Digital Eingang"), "digitalInput", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_digitalOutput", "Digital Ausgang"), "digitalOutput", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_electrochemicalAnalyser", "Elektrochem. Analysegerät"), "electrochemicalAnalyser", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_dtmSpecific", "DTM spezifisch"), "dtmSpecific", Nothing, Nothing)
        GroupCol.Add(MainLanguage.GetString(section, "classificationId_FDT", "FDT"), "FDT", Nothing, Nothing)


        ChannelStr = MainLanguage.GetString(section, "Channel", "Kanal")
        ChannelsStr = MainLanguage.GetString(section, "Channels", "Kanäle")
        ShowChannelsStr = MainLanguage.GetString(section, "ShowChannels", "Kanäle anzeigen")
        HideChannelsStr = MainLanguage.GetString(section, "HideChannels", "Kanäle nicht anzeigen")
        CreateChildStr = MainLanguage.GetString(section, "CreateChild", "DTM erzeugen")


    End Sub


    ''' <summary>
    ''' FindElements supplies the candidates, and each one is checked again against data before the
    ''' code climbs to its owning element. One FDT_FUNCTION is added per confirmed match whose owner
    ''' is a Function or StandardFunction, so two matches under the same owner produce two entries.
    ''' Owners of any other kind are skipped, and an empty collection is returned when nothing
    ''' matches.
    ''' </summary>
    Public Function GetFuncIDs(ByVal xml As PWUtil4.clsXml, ByVal data As String, ByVal section As String) As Collection
        Dim element As Xml.XmlElement
        Dim appelement As Xml.XmlElement = Nothing
        Dim found As Boolean
        Dim fdtfunction As FDT_FUNCTION
        Dim col As New Collection

        Dim list As Xml.XmlNodeList

        With xml
            list = .FindElements(section, data)
            For Each element In list

                found = False
                If section = CFDT_APPID Then
                    If .GetInformation("applicationId", element, "") = data Then
                        ' When the application id sits inside an appId:FDTApplicationIds wrapper,
                        ' the code climbs past the wrapper first. Either way, the following step
                        ' moves one more level up to reach the owning function.
                        If element.ParentNode.Name = "appId:FDTApplicationIds" Then
                            appelement = element.ParentNode
                        Else
                            appelement = element
                        End If
                        appelement = appelement.ParentNode

                        found = True
                    End If
                Else
                    ' For any section other than application ids, the match is made on the
                    ' function name, and the element itself is taken as the owner.
                    If .GetInformation(CFDT_FUNCTIONNAME, element, "") = data Then
                        found = True
                        appelement = element
                    End If
                End If


                If found Then
                    'appElement zeigt auf den Vorgesetzten
                    Select Case appelement.Name
                        Case "Function", "StandardFunction"
                            If appelement.Name = "Function" Then
                                fdtfunction.label = .GetInformation("label", appelement, "")
                            Else
                                ' fdtfunction is reused across matches. The label is cleared here so
                                ' a StandardFunction never inherits the previous Function's label.
                                fdtfunction.label = ""
                            End If
                            ' Val yields 0 for a missing or non-numeric functionId, and the Double
                            ' it returns is narrowed to Long.
                            fdtfunction.funcid = Val(.GetInformation("functionId", appelement, ""))
                            ' FDT_FUNCTION is a structure, so each Add stores its own copy. Later
                            ' changes to fdtfunction do not affect entries already added.
                            col.Add(fdtfunction)
                        Case Else
                    End Select
                End If

            Next
        End With
        Return col
    End Function

    ''' <summary>
    ''' Linear search over the parallel arrays after trimming the input; it returns "" when no
    ''' application id matches.
    ''' </summary>
    Public Function GetStdAppLabel(ByVal appstr As String) As String
        Dim i As Integer
        appstr = Trim(appstr)

        For i = 0 To UBound(StdAppIdsLabel)
            If appstr = StdAppIds(i) Then
                Return StdAppIdsLabel(i)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' GetTag and GetId convert in both directions: GetTag(7) gives "7" and GetId("7") gives 7. Val
    ''' reads only the leading numeric part, so GetId("12abc") gives 12 and non-numeric text gives
    ''' 0.
    ''' </summary>
    Public Function GetTag(ByVal id As Long) As String
        Return Trim(Str(id))
    End Function

    Public Function GetId(ByVal Tag As String) As Long
        Return Val(Tag)
    End Function

    ''' <summary>
    ''' Returns False for a Nothing array and stops scanning at the first matching GUID.
    ''' </summary>
    Public Function HasFDTCatID(ByVal guids() As Guid, ByVal catid As Guid) As Boolean
        Dim i As Integer
        HasFDTCatID = False
        If Not guids Is Nothing Then
            For i = 0 To guids.Length - 1
                If catid = guids(i) Then
                    HasFDTCatID = True
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Reads the whole file in binary mode into a string. It returns "" both when the file does not
    ''' exist and when any step throws, so callers cannot tell those cases apart.
    ''' </summary>
    Public Function LoadXmlFile(ByVal File As String, Optional ByVal notfoundiserror As Boolean = False, _
                  Optional ByVal usetemplatepath As Boolean = True) As String

        Dim id As Integer
        Dim content As String
        Try
            content = ""
            If usetemplatepath Then
                File = PACTware.XMLTemplatePath & File
            End If

            If clsFile.FileExist(File) Then
                id = FreeFile()

                FileOpen(id, File, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                ' Space(LOF) preallocates a string as long as the file, so FileGet fills exactly
                ' that many characters.
                content = Space(LOF(id))
                FileGet(id, content)
                FileClose(id)
            End If

            Return content

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads flags from the x:Status children of the element. enabled is True unless the value is
    ''' "0", and checked is True only when the value is "1". In printable mode, hidden is forced to
    ''' False; otherwise printable is left untouched.
    ''' </summary>
    Public Sub GetStatusFlags(ByRef xml As PWUtil4.clsXml, ByRef element As Xml.XmlElement, _
                  ByRef showonlyprintables As Boolean, ByRef nodename As String, ByRef caption As String, _
                  ByRef enabled As Boolean, ByRef [checked] As Boolean, ByRef printable As Boolean, _
                  ByRef hidden As Boolean)


        Dim dat As String

        dat = xml.GetInformation("x:Status/enabled", element, "")
        enabled = Not (dat = "0")

        dat = xml.GetInformation("x:Status/checked", element, "")
        [checked] = (dat = "1")


        If showonlyprintables Then
            Select Case nodename
                Case "StandardFunction"
                    ' Standard functions count as printable unless they say otherwise, while plain
                    ' functions below default to "0", so they are printable only when marked with
                    ' "1".
                    dat = xml.GetInformation("printableStandardFunction", element, _
                  "1")
                    printable = (dat = "1")
                Case "Function"
                    dat = xml.GetInformation("printable", element, "0")
                    printable = (dat = "1")
                Case Else

                    printable = False
            End Select
            hidden = False
        Else
            dat = xml.GetInformation("x:Status/hidden", element, "")
            hidden = (dat = "1")
        End If

        ' A separator flag replaces whatever caption came in with "-"; otherwise the caption is
        ' left as it was.
        dat = xml.GetInformation("x:Status/separator", element, "")
        If dat = "1" Then
            caption = "-"
        End If


    End Sub

    ''' <summary>
    ''' Strips at most one leading "{" and one trailing "}", each on its own: "{ABC}" gives "ABC"
    ''' and "ABC}" gives "ABC". An empty string is returned unchanged.
    ''' </summary>
    Friend Function RemoveBraces(ByVal id As String) As String

        Dim s As String

        s = id

        If s <> "" Then

            If Left(s, 1) = "{" Then
                s = Mid(s, 2)
            End If
            If Right(s, 1) = "}" Then
                s = Left(s, s.Length - 1)
            End If
        End If

        Return s

    End Function

    ''' <summary>
    ''' Adds only the missing braces: "ABC" gives "{ABC}" and "{ABC" gives "{ABC}". An empty string
    ''' becomes "{}".
    ''' </summary>
    Friend Function AddBraces(ByVal id As String) As String

        Dim s As String

        s = id

        If Left(s, 1) <> "{" Then
            s = "{" & s
        End If
        If Right(s, 1) <> "}" Then
            s = s & "}"
        End If

        Return s

    End Function

    ''' <summary>
    ''' Parses the XML from GetSupportedProtocols and builds one clsProtocol per BusCategory, keyed
    ''' by the upper-cased category GUID in braces. The name comes from busCategoryName, then from
    ''' the PROTOCOLLNAMES entry in PWFDT.INI, then from the id itself. If the XML is empty, an
    ''' empty collection is returned.
    ''' </summary>
    Friend Function GetChannelProtocols(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As Object) As clsProtocolCollection
        Dim xml As PWUtil4.clsXml
        Dim element As Xml.XmlElement, el As Xml.XmlElement
        Dim xmlstring As String
        Dim busId As String
        Dim busname As String
        Dim prot As clsProtocol
        Dim colProts As clsProtocolCollection

        colProts = Nothing

        colProts = New clsProtocolCollection

        xmlstring = GetSupportedProtocols(projnod, chobj, "")
        If xmlstring <> "" Then

            xml = New PWUtil4.clsXml

            xml.XmlStream = xmlstring
            element = xml.GetFirstElement("x:FDT/fdt:BusCategories/fdt:BusCategory", Nothing)

            Do While Not element Is Nothing
                busId = "{" & UCase(xml.GetInformation(BUS_CATEGORY_ATTRIBUTE_NAME, element, "")) & "}"
                busname = xml.GetInformation("busCategoryName", element, "")
                If busname = "" Then
                    busname = clsInifile.GetSettingIni(PACTware.Path & "\PWFDT.INI", "PROTOCOLLNAMES", busId, "")
                End If
                If busname = "" Then
                    busname = busId
                End If
                prot = New clsProtocol(busId, busname)

                ' if it has communication types then look if required or supported:
                el = xml.GetFirstElement("fdt:CommunicationTypeEntry", element)
                ' Add is called once for each communication type entry that is not "required", so
                ' a category with two such entries is added twice, while a category whose entries
                ' are all "required" is not added at all.
                If Not el Is Nothing Then
                    Do While Not el Is Nothing
                        ' xmlstring is reused here to hold the communication type, because the
                        ' parsed document no longer needs the original text.
                        xmlstring = Trim(xml.GetInformation("communicationType", el, ""))
                        Select Case xmlstring
                            Case "required" 'do not add the entry to collection if the busCategory is required but empty!
                            Case "supported"
                                colProts.Add(prot)
                            Case Else 'add if info is missing or unknown:
                                colProts.Add(prot)
                        End Select
                        el = xml.GetNextElement(el)
                    Loop
                Else
                    'add if no commtype:
                    colProts.Add(prot)
                End If


                element = xml.GetNextElement(element)
            Loop


        End If

        Return colProts

    End Function

    ''' <summary>
    ''' ReleaseComObject returns the remaining reference count of the runtime wrapper, and looping
    ''' until it reaches 0 frees the wrapper however many references it holds. An exception ends the
    ''' loop, and objects that are not COM objects are ignored.
    ''' </summary>
    Friend Sub ReleaseComDtm(ByVal obj As Object)
        Dim refc As Integer

        If Runtime.InteropServices.Marshal.IsComObject(obj) Then
            Do
                Try
                    refc = Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                Catch
                    Exit Do
                End Try
            Loop While refc > 0
        End If

    End Sub

    ''' <summary>
    ''' Returns the channel path as it stands after clsStringUtil.NextString has processed it with
    ''' "/" as the separator; the value placed in found is discarded.
    ''' </summary>
    Friend Function GetChannelName(ByVal channelpath As String) As String

        Dim s As String
        Dim found As String

        s = channelpath
        found = ""
        clsStringUtil.NextString(s, "/", found, False)

        GetChannelName = s

    End Function

End Module
