' Reads per-DTM behaviour switches from the LocalMachine registry under the core path plus
' "DtmBehavior\", keyed by the DTM ProgId given to the constructor. Each property reads its value
' once and caches it in a private tri-state field, so later registry changes are not seen by the
' same instance. Values are compared case-insensitively. Most switches are on only for "yes",
' ScanList is off only for "no", and ChannelInitialVisible has four outcomes. FrameCommunication
' also looks the DTM up in the catalogue and compares its version with an optional minimum.
Imports PWUtil4

Public Class clsDtmBehavior
  Inherits clsBase

  Private Const CREG_DTMBEHAVIOR As String = "DtmBehavior\"

  Private m_DtmProgId As String
  ''' <summary>
  ''' Every cache field starts at NotInitialized, which makes the first read of each property go to
  ''' the registry.
  ''' </summary>
  Private m_ClipboardValidateAdd As enumYesNo = enumYesNo.NotInitialized
  Private m_FrameCommunication As enumYesNo = enumYesNo.NotInitialized
  Private m_ChannelInitialVisible As enumYesNoDynamicInt = enumYesNoDynamicInt.NotInitialized
  Private m_IsGeneric As enumYesNo = enumYesNo.NotInitialized
  Private m_UploadAfterTopologyScanAdd As enumYesNo = enumYesNo.NotInitialized
  Private m_ScanList As enumYesNo = enumYesNo.NotInitialized
  Private m_PrivateNode As enumYesNo = enumYesNo.NotInitialized

  Public Sub New(ByVal dtmprogid As String)

    MyBase.New()

    m_DtmProgId = dtmprogid

  End Sub

  Public ReadOnly Property PrivatNode() As Boolean
    Get

      ' A missing value reads as the default "no". "YES" or "Yes" count as yes, and any other
      ' text, such as "true", caches No.
      If m_PrivateNode = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "PrivateNode", "no").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "yes" Then
          m_PrivateNode = enumYesNo.Yes
        Else
          m_PrivateNode = enumYesNo.No
        End If
      End If

      Return m_PrivateNode = enumYesNo.Yes
    End Get
  End Property
  Public ReadOnly Property UploadAfterTopologyScanAdd() As Boolean
    Get

      If m_UploadAfterTopologyScanAdd = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "UploadAfterTopologyScanAdd", "no").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "yes" Then
          m_UploadAfterTopologyScanAdd = enumYesNo.Yes
        Else
          m_UploadAfterTopologyScanAdd = enumYesNo.No
        End If
      End If

      Return m_UploadAfterTopologyScanAdd = enumYesNo.Yes
    End Get
  End Property

  Public ReadOnly Property IsGeneric() As Boolean
    Get

      If m_IsGeneric = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "IsGeneric", "no").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "yes" Then
          m_IsGeneric = enumYesNo.Yes
        Else
          m_IsGeneric = enumYesNo.No
        End If
      End If

      Return m_IsGeneric = enumYesNo.Yes
    End Get
  End Property


  Public ReadOnly Property ClipboardValidateAdd() As Boolean
    Get

      If m_ClipboardValidateAdd = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "ClipboardValidateAdd", "no").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "yes" Then
          m_ClipboardValidateAdd = enumYesNo.Yes
        Else
          m_ClipboardValidateAdd = enumYesNo.No
        End If
      End If

      Return m_ClipboardValidateAdd = enumYesNo.Yes
    End Get
  End Property

  ''' <summary>
  ''' If True, DTM shall be listed in Scan List
  ''' </summary>
  ''' <remarks>Default True/yes</remarks>
  Public ReadOnly Property ScanList() As Boolean
    Get

      ' Opposite default: a missing value, or any value other than "no", keeps the DTM in the scan
      ' list.
      If m_ScanList = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "ScanList", "yes").ToString.ToLower = "no" Then
          m_ScanList = enumYesNo.No
        Else
          m_ScanList = enumYesNo.Yes
        End If
      End If

      Return m_ScanList = enumYesNo.Yes
    End Get
  End Property


  Public ReadOnly Property FrameCommunication() As Boolean
    Get
      Dim version, fcminversion As String
      Dim dtmversionnumber As Long
      Dim fcminv As Long
      Dim i As Integer

      ' Outcome: if the registry value is not "yes", the result is No. A "yes" without
      ' FrameCommunicationMinVersion gives Yes. A "yes" with a minimum gives Yes only when the
      ' DTM's catalogue version converts and is at least that minimum.
      If m_FrameCommunication = enumYesNo.NotInitialized Then
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                   m_DtmProgId, "FrameCommunication", "no").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "yes" Then
          'FrameCommunication for this DTM is basically activated 
          '-------------------------------------------------------------
          'check if minimum version is recorded in registry

          'Holt den regKeyTest wert aus Registry
          fcminversion = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & CREG_DTMBEHAVIOR, _
                                                 m_DtmProgId, "FrameCommunicationMinVersion", "").ToString
          ' No is cached up front, so failing to find the DTM, its version or a valid conversion
          ' leaves frame communication off.
          If fcminversion <> "" Then
            'FrameCommunicationMinVersion is recorded
            '--------------------------------------
            'read DTM version

            m_FrameCommunication = enumYesNo.No

            Dim Katalog As PWID.IPACTwareCatalogueNodeCollection
            Dim Eintrag As clsCatalogueNode

            Dim dtminfo As String = ""
            version = ""


            Katalog = PWBO.Catalogue()
            ' Walks the catalogue from index 1 and takes the first clsCatalogueNode whose class
            ' name matches the ProgId, ignoring case, and whose FullDTMInformation is not empty.
            For i = 1 To Katalog.Count
              If TypeOf (Katalog.Item(i)) Is clsCatalogueNode Then
                Eintrag = DirectCast(Katalog.Item(i), clsCatalogueNode)

                If String.Compare(Eintrag.Classname, m_DtmProgId, True) = 0 Then
                  dtminfo = Eintrag.FullDTMInformation

                  If dtminfo <> "" Then Exit For
                End If
              End If
            Next i

            If dtminfo <> "" Then
              Dim node As PWUtil4.clsXml = New PWUtil4.clsXml
              Dim fdt12_path As String
              With node
                .XmlStream = dtminfo

                ' A BTM description carries its version under BtmInfo and a DTM under DtmInfo; the
                ' presence of the CFDT_BTM_MAIN_INFO element chooses the path.
                If .GetFirstElement(CFDT_BTM_MAIN_INFO) IsNot Nothing Then fdt12_path = "x:FDT/x:BtmInfo/" Else fdt12_path = "x:FDT/x:DtmInfo/"

                version = .GetInformation(fdt12_path & "fdt:VersionInformation/version")
              End With
            End If

            If version <> "" Then
              'DTM seam to be registered in catalog
              '------------------------------------
              'convert version to long number with 3 digits per number e.g.
              '1.2.3.4 --> 1002003004
              dtmversionnumber = 0
              ' Each of the four dotted parts shifts the running number by 1000. Val reads only
              ' leading digits, so "4beta" counts as 4.
              For i = 0 To 3
                Try
                  dtmversionnumber = CLng(dtmversionnumber * 1000 + Val(clsStringUtil.NextString(version, ".", "", False)))
                Catch
                  dtmversionnumber = -1
                  Exit For
                End Try
              Next i

              ' Text still left in version after the four parts marks the version as not
              ' convertible.
              If version <> "" Then
                'wrong conversion
                dtmversionnumber = -1
              End If

              If dtmversionnumber > 0 Then
                'Get the minimal version number as a integer value
                '--------------------------------------
                fcminv = 0
                For i = 0 To 3
                  Try
                    fcminv = CLng(fcminv * 1000 + Val(clsStringUtil.NextString(fcminversion, ".", "", False)))
                  Catch
                    fcminv = -1
                    Exit For
                  End Try
                Next i

                If fcminversion <> "" Then
                  'wrong conversion
                  fcminv = -1
                End If

                'only do the rest, if version conversion is correct
                If fcminv > 0 Then
                  ' Equality passes, so a DTM exactly at the minimum version gets frame
                  ' communication.
                  If dtmversionnumber >= fcminv Then
                    'Dtm version is valid
                    m_FrameCommunication = enumYesNo.Yes
                  End If
                End If
              End If

            End If

          Else
            'No minimum version is recorded
            'FrameCommunication should be set to active
            m_FrameCommunication = enumYesNo.Yes
          End If

        Else
          'Frame-communication is deactivated by registry
          m_FrameCommunication = enumYesNo.No
        End If
      End If

      Return m_FrameCommunication = enumYesNo.Yes
    End Get
  End Property

  Public ReadOnly Property ChannelInitialVisible() As enumYesNoDynamic
    Get
      If m_ChannelInitialVisible = enumYesNoDynamicInt.NotInitialized Then
        ' An empty default lets an absent value be told apart from an explicit "no".
        Dim s As String = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryCorePath & _
            CREG_DTMBEHAVIOR, m_DtmProgId, "ChannelInitialVisible", "").ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture)

        ' "yes" and "dynamic" map to their own states, an absent or empty value maps to NotSet,
        ' and any other text maps to No.
        If s = "yes" Then
          m_ChannelInitialVisible = enumYesNoDynamicInt.Yes
        ElseIf s = "dynamic" Then
          m_ChannelInitialVisible = enumYesNoDynamicInt.Dynamic
        ElseIf s = "" Then
          m_ChannelInitialVisible = enumYesNoDynamicInt.NotSet
        Else
          m_ChannelInitialVisible = enumYesNoDynamicInt.No
        End If
      End If

      ' The internal state is translated to the public enumYesNoDynamic. NotInitialized cannot
      ' reach this point, because the block above always replaces it.
      Select Case m_ChannelInitialVisible
        Case enumYesNoDynamicInt.Dynamic
          Return enumYesNoDynamic.Dynamic
        Case enumYesNoDynamicInt.Yes
          Return enumYesNoDynamic.Yes
        Case enumYesNoDynamicInt.NotSet
          Return enumYesNoDynamic.NotSet
        Case Else
          Return enumYesNoDynamic.No
      End Select

    End Get
  End Property

    ''' <summary>
    ''' NotInitialized is the first member, so it is also the default value of any field of this
    ''' type.
    ''' </summary>
    Private Enum enumYesNo
        NotInitialized
        Yes
        No
    End Enum

    ''' <summary>
    ''' Kept separate from enumYesNoDynamic so the cache can hold NotInitialized, which callers
    ''' never see.
    ''' </summary>
    Private Enum enumYesNoDynamicInt
        NotInitialized
        Yes
        No
        Dynamic
        NotSet
    End Enum


End Class
