Imports PWCategoryInfo
Imports fdt = Jigfdt.Fdt100

''' <summary>
''' The in-process catalogue scan: each DTM class registered under the FDT component categories is
''' created, asked for its information and gives one catalogue node per device type; progress,
''' nodes and errors go to the helper.
''' </summary>
Friend Class clsCreateCatalogueIntern
    Inherits PWUtil4.clsPWBase

    ''' <summary>
    ''' The ProgId the scan resumes after. The constructor sets it and nothing here changes it
    ''' later.
    ''' </summary>
    Private m_LastProgId As String
    ''' <summary>
    ''' Dispose sets this flag and nothing here clears it. Once set, the loop stops before the next
    ''' ProgId and ScanDone is skipped.
    ''' </summary>
    Private m_Cancel As Boolean = False

    ''' <param name="lastprogid">The scan starts after this ProgId; "" scans all.</param>
    Public Sub New(ByVal lastprogid As String)
        MyBase.New()
        m_LastProgId = lastprogid
    End Sub

    ''' <summary>
    ''' Disposing stops a running scan after the current ProgId.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_Cancel = True
        Return MyBase.Dispose(disposing)
    End Function

    ''' <summary>
    ''' Scans the ProgIds in order and ends with helper.ScanDone unless stopped.
    ''' </summary>
    Friend Function CreateCatalogue(ByVal helper As clsCreateCatalogueHelper) As Boolean
        Dim progids As New List(Of String)
        Dim dtm As fdt.IDtm
        Dim errstr As String

        ' A class registered under several of the four categories is listed only once, because of
        ' the Contains check.
        For Each catid As String In New String() {CCATID_DTM, CCATID_DTM_DOTNET2, CCATID_BTM, CCATID_COMMUNICATION}
            For Each progid As String In clsCategoryInfo.GetProgIds(catid)
                If Not progids.Contains(progid) Then progids.Add(progid)
            Next
        Next
        ' RemoveRange below relies on this order to drop exactly the ProgIds up to and including
        ' the last one scanned.
        progids.Sort(StringComparer.OrdinalIgnoreCase)
        ' For example, with {A, B, C, D} and "B", IndexOf gives 1 and two entries are removed, so
        ' the scan starts at C. If the ProgId is absent, IndexOf gives -1, nothing is removed and
        ' all are scanned. IndexOf compares with exact case.
        If m_LastProgId <> "" Then progids.RemoveRange(0, progids.IndexOf(m_LastProgId) + 1)

        ' The maximum counts only the remaining ProgIds, so the state runs from 0 to Count - 1.
        helper.SetProgressMax(progids.Count)
        For i As Integer = 0 To progids.Count - 1
            ' A False from SetProgressState ends the loop without setting m_Cancel, so ScanDone is
            ' still called.
            If m_Cancel OrElse Not helper.SetProgressState(i, progids(i)) Then Exit For
            ' Reset so that the error text shown belongs to this ProgId only.
            errstr = ""
            dtm = LoadDtm(progids(i), errstr)
            If dtm Is Nothing Then
                ' A DTM that cannot be created is reported and the scan goes on with the next
                ' ProgId.
                helper.ShowError(progids(i) & ": " & errstr)
            Else
                ' If GetCatalogueNodes throws, no node of this ProgId is added. If
                ' AddCatalogueNode throws, the nodes added before it stay.
                Try
                    For Each catnode As clsCatalogueNode In GetCatalogueNodes(progids(i), dtm)
                        helper.AddCatalogueNode(catnode)
                    Next
                Catch ex As Exception
                    helper.ShowError(progids(i) & ": " & ex.Message)
                End Try
                ' This sits outside the Try, so the DTM is released after an exception as well.
                ReleaseComDtm(dtm)
            End If
            ' Called for each ProgId the loop reaches, whether or not it loaded.
            helper.ProgidDone(progids(i))
        Next
        If Not m_Cancel Then helper.ScanDone()
        ' The result is True whether the scan completed, was cancelled or failed per ProgId.
        Return True
    End Function

    ''' <summary>
    ''' One node per fdt:DtmDeviceType of the DTM's information: names from fdt:VersionInformation
    ''' (description: deviceTypeInformation),
    ''' protocols from fdt:BusCategories ("required" ones as required, the others as supported),
    ''' group from the first classificationId (of the device type or below), classifications from all of them,
    ''' device identification per protocol from IDtmInformation2.
    ''' </summary>
    Private Function GetCatalogueNodes(ByVal progid As String, ByVal dtm As fdt.IDtm) As List(Of clsCatalogueNode)
        Dim nodes As New List(Of clsCatalogueNode)
        Dim info As String = modFdtCall.GetInformation(Nothing, dtm)
        Dim xml As New PWUtil4.clsXml
        Dim fdtversion As FDT_VERSION = FDT_VERSION.FDT_1_2_0
        Dim vers As System.Xml.XmlElement
        Dim suppcol As PWUtil4.clsProtocolCollection
        Dim reqcol As PWUtil4.clsProtocolCollection
        Dim prot As PWUtil4.clsProtocol

        ' A DTM without information yields an empty list and no error.
        If info = "" Then Return nodes
        xml.XmlStream = info
        vers = CType(xml.SelectSingleNode("//*[local-name()='FDTVersion']"), System.Xml.XmlElement)
        ' Without FDTVersion or its release attribute the version stays 1.2.0. Val turns a missing
        ' or non-numeric release into 0, while "1" or higher gives 1.2.1.
        If vers IsNot Nothing AndAlso Val(xml.GetInformationByElement(vers, "release", "0")) >= 1 Then fdtversion = FDT_VERSION.FDT_1_2_1
        ' Version and date are read once and shared by every device type of this DTM.
        Dim dtmversion As String = xml.GetInformation(CFDT_MAIN_INFO & "/" & CFDT_VERSIONINFO_VERSION)
        Dim dtmdate As String = xml.GetInformation(CFDT_MAIN_INFO & "/" & CFDT_VERSIONINFO_DATE)

        For Each devtype As System.Xml.XmlElement In xml.SelectNodes(CFDT_DEVICES & "/" & CFDT_DEVICETYPE, xml.NamespaceManager)
            suppcol = New PWUtil4.clsProtocolCollection
            reqcol = New PWUtil4.clsProtocolCollection
            For Each bus As System.Xml.XmlElement In devtype.SelectNodes("fdt:BusCategories/fdt:BusCategory", xml.NamespaceManager)
                ' The category id loses its braces, is upper-cased and is wrapped in braces again.
                ' For example, "{ab12}" and "ab12" both become "{AB12}".
                prot = New PWUtil4.clsProtocol("{" & UCase(Replace(Replace(xml.GetInformationByElement(bus, BUS_CATEGORY_ATTRIBUTE_NAME), "{", ""), "}", "")) & "}", _
                                               xml.GetInformationByElement(bus, "busCategoryName"))
                ' Only the exact text "required" makes a protocol required. A missing entry or any
                ' other value makes it supported.
                If xml.GetInformation("fdt:CommunicationTypeEntry/communicationType", bus) = "required" Then reqcol.Add(prot) Else suppcol.Add(prot)
            Next
            ' This is the first element in document order, at the device type or below, that
            ' carries the attribute. It supplies the group.
            Dim classification As System.Xml.XmlElement = CType(devtype.SelectSingleNode("descendant-or-self::*[@" & CFDT_DEVICETYPE_CLASSIFICATION & "]"), System.Xml.XmlElement)
            Dim classcol As New clsClassificationCollection
            Dim identcol As New PWUtil4.clsCollection
            ' Every such attribute is collected, including the one the group came from.
            For Each cl As System.Xml.XmlAttribute In devtype.SelectNodes("descendant-or-self::*/@" & CFDT_DEVICETYPE_CLASSIFICATION)
                classcol.Add(New clsClassification(cl.Value))
            Next
            ' Without IDtmInformation2 the loop runs zero times and identcol stays empty. Indices
            ' cover supported protocols first, then required ones. For example, with 2 supported
            ' and 1 required, i = 3 reads reqcol.Item(1).
            For i As Integer = 1 To If(TypeOf dtm Is fdt.IDtmInformation2, suppcol.Count + reqcol.Count, 0)
                Dim p As PWID.IPACTwareProtocol = If(i <= suppcol.Count, suppcol.Item(i), reqcol.Item(i - suppcol.Count))
                Dim ident As String = modFdtCall.GetDeviceIdentificationInformation(Nothing, dtm, devtype.OuterXml, p.Id)
                ' Protocols that return no identification are left out. The rest are keyed by
                ' protocol id.
                If ident <> "" Then identcol.Add(New clsDeviceIdentification(p.Id, ident), p.Id)
            Next
            ' Each node gets a fresh GUID and carries both the whole information XML and its own
            ' device type XML.
            nodes.Add(New clsCatalogueNode(progid, xml.GetInformation(CFDT_VERSIONINFO_DEVICE, devtype), _
                                           xml.GetInformationByElement(devtype, CFDT_DEVICETYPE_INFORMATION), _
                                           xml.GetInformation(CFDT_VERSIONINFO_VENDOR, devtype), _
                                           xml.GetInformationByElement(classification, CFDT_DEVICETYPE_CLASSIFICATION), Nothing, _
                                           suppcol, reqcol, fdtversion, TypeOf dtm Is fdt.IDtmOnlineParameter, info, devtype.OuterXml, _
                                           New clsDocumentCollection, New clsDeviceVariantCollection, Nothing, Nothing, New clsDatasetFormatCollection, _
                                           classcol, "", PWUtil4.clsGuid.GetGuid(), identcol, _
                                           xml.GetInformation("fdt:DeviceIcon/path", devtype), dtmversion, dtmdate))
        Next
        Return nodes
    End Function
End Class
