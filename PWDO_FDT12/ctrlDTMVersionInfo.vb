''' <summary>
''' zeigt Informationen (Name, Vendor, Version,...) zum DTM und der Device an
''' </summary>
Partial Public Class ctrlDTMVersionInfo

    ''' <summary>
    ''' Lays out the designer controls first, then creates a language helper only when a main
    ''' language object exists, with this control as the helper's target.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        If Not (MainLanguage Is Nothing) Then
            m_Language = New PWUtil4.clsControlLanguageHelper(MainLanguage, Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Set only in the constructor, and only when MainLanguage is set; SetLanguage calls Update on
    ''' it.
    ''' </summary>
    Private m_Language As PWUtil4.clsControlLanguageHelper

    ''' <summary>
    ''' passt die Textbox-Längen an jeweiligen Text-Inhalt an
    ''' </summary>
    Private Sub DoResize()
        ' Each DTM text box is stretched to the frame's right edge, leaving a right margin equal
        ' to the label's left offset; for example, frame width 400, box left 120 and label left 8
        ' give width 272. Any exception while resizing is ignored and leaves the layout as it was.
        Try
            With txtDtm
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With
            With txtDtmVendor
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With
            With txtDtmVersion
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With
            With txtFdtVersion
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With
            With txtComponent
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With
            With txtFile
                .Width = frameDtm.Width - .Left - lblDtm.Left
            End With


            ' The picture panel is right-aligned, using its own Top as the right margin, so it
            ' moves before the device boxes below are sized against its Left.
            With pnlPicDevice
                .Left = frameDevice.Width - .Top - .Width
            End With
            With txtDevice
                .Width = pnlPicDevice.Left - .Left - lblDevice.Left
            End With
            With txtVariants
                .Width = pnlPicDevice.Left - .Left - lblDevice.Left
            End With
            With txtVendor
                .Width = pnlPicDevice.Left - .Left - lblDevice.Left
            End With
            With txtVersion
                .Width = pnlPicDevice.Left - .Left - lblDevice.Left
            End With
            ' The info box spans the full frame width and fills the remaining height, with a
            ' bottom margin equal to the label's left offset.
            With txtInfo
                .Width = frameDevice.Width - .Left - lblDevice.Left
                .Height = frameDevice.Height - .Top - lblDevice.Left
            End With
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' passt die Textbox-Längen an jeweiligen Text-Inhalt an
    ''' </summary>
    ''' <param name="text">anzupassender Text</param>
    ''' <param name="maxsize">maximales/erlaubtes Textfeld</param>
    ''' <returns>passender Text</returns>
    Private Function GetBoundText(ByVal text As String, ByVal maxsize As Integer) As String
        ' Shortens the text by removing two characters around the middle on each pass until the
        ' text, shown with " ... " in the middle, fits within maxsize minus 6 pixels. Text that
        ' fits at once, and any text of 8 characters or fewer (including an empty one), is
        ' returned unchanged.
        Dim g As Drawing.Graphics = Me.CreateGraphics
        Dim s As String = text
        While s.Length > 8
            Dim textSize As SizeF


            ' The first pass measures the untouched text; later passes measure it with the
            ' ellipsis inserted, as it will be displayed.
            If s.Length = text.Length Then
                textSize = g.MeasureString(s, Me.Font)
            Else
                textSize = g.MeasureString(s.Substring(0, CInt(s.Length / 2)) & " ... " & s.Substring(CInt(s.Length / 2)), Me.Font)
            End If
            If textSize.Width <= maxsize - 6 Then
                ' The ellipsis is added only when characters were actually removed.
                If s.Length > 8 And s.Length < text.Length Then
                    s = s.Substring(0, CInt(s.Length / 2)) & " ... " & s.Substring(CInt(s.Length / 2))
                End If
                Exit While
            End If
            ' For length 20, CInt(10) keeps characters 0 to 8 and 11 onward, giving 18; CInt on
            ' x.5 uses banker's rounding, so length 21 also splits at 10.
            s = s.Substring(0, CInt(s.Length / 2) - 1) & s.Substring(CInt(s.Length / 2) + 1)

        End While
        g.Dispose()
        g = Nothing
        Return s
    End Function

    Friend Sub SetLanguage()
        m_Language.Update()
    End Sub

    ''' <summary>
    ''' zeigt Informationen (Name, Vendor, Version,...) zur DTM und der Device an
    ''' </summary>
    Friend Sub SetDtmInfo(ByVal catnode As PWID.IPACTwareCatalogueNode, ByVal prjnode As PWID.IPACTwareProjectNode)
        ' Device name, description, version and vendor come from the catalogue node's DeviceTypeid
        ' XML.
        Dim xml As New PWUtil4.clsXml

        With xml
            .XmlStream = catnode.DeviceTypeid
            ' With a project node, its instance name is shown instead of the catalogue device
            ' name.
            If prjnode Is Nothing Then
                txtDevice.Text = .GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/name", Nothing, "")
            Else
                txtDevice.Text = prjnode.DeviceName
            End If

            ' LF becomes CRLF, and then CR CR collapses to CR, so "a\r\nb" becomes "a\r\r\nb" and
            ' finally "a\r\nb" again.
            txtInfo.Text = Replace(Replace(.GetInformation("fdt:DtmDeviceType/deviceTypeInformation", Nothing, ""), vbLf, vbCrLf), vbCr & vbCr, vbCr)
            ' Version and date are joined with " / "; if both are missing, the box shows just " /
            ' ".
            txtVersion.Text = .GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/version", Nothing, "") & " / " & .GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/date", Nothing, "")
            txtVendor.Text = .GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/vendor", Nothing, "")
        End With

        ' DirectCast throws if the node is not a clsCatalogueNode.
        Dim cknode As clsCatalogueNode = DirectCast(catnode, clsCatalogueNode)

        Dim strVersion As String
        ' The three known FDT levels are shown as dotted numbers; any other value is shown by its
        ' enum name.
        Select Case cknode.FDTVersion
            Case FDT_VERSION.FDT_1_2_0
                strVersion = "1.2.0"
            Case FDT_VERSION.FDT_1_2_0_ADDENDUM
                strVersion = "1.2.0 Addendum"
            Case FDT_VERSION.FDT_1_2_1
                strVersion = "1.2.1"
            Case Else
                strVersion = cknode.FDTVersion.ToString
        End Select
        txtFdtVersion.Text = strVersion

        Dim strDtmInfo As String
        strDtmInfo = cknode.FullDTMInformation

        ' If this node carries no DTM info, the catalogue is scanned from index 1 for a
        ' clsCatalogueNode with the same class name, compared case-insensitively, and the first
        ' non-empty info found is used.
        If strDtmInfo = "" Then
            Dim cat As PWID.IPACTwareCatalogueNodeCollection = PWBO.Catalogue
            Dim Classname As String = cknode.Classname
            For i As Integer = 1 To cat.Count
                If TypeOf cat.Item(i) Is clsCatalogueNode Then
                    cknode = DirectCast(cat.Item(i), clsCatalogueNode)

                    If String.Compare(cknode.Classname, Classname, True) = 0 Then
                        strDtmInfo = cknode.FullDTMInformation
                        If strDtmInfo <> "" Then
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        If strDtmInfo <> "" Then
            With xml
                .XmlStream = strDtmInfo

                Dim strX As String
                ' The presence of the BTM main element selects the BtmInfo path; otherwise the
                ' DtmInfo path is read.
                If Not .GetFirstElement(CFDT_BTM_MAIN_INFO, Nothing) Is Nothing Then
                    strX = "x:FDT/x:BtmInfo/"
                Else
                    strX = "x:FDT/x:DtmInfo/"
                End If

                txtDtm.Text = .GetInformation(strX & "fdt:VersionInformation/name", Nothing, "")
                txtDtmVendor.Text = .GetInformation(strX & "fdt:VersionInformation/vendor", Nothing, "")
                txtDtmVersion.Text = .GetInformation(strX & "fdt:VersionInformation/version", Nothing, "") & " / " & .GetInformation(strX & "fdt:VersionInformation/date", Nothing, "")
            End With
        End If

        ' Bitmap, variants, component and file are filled in only for nodes that also expose the
        ' info interface; otherwise these boxes keep their previous contents.
        If TypeOf catnode Is PWID.IPACTwareCatalogueNodeInfo Then
            Dim infonode As PWID.IPACTwareCatalogueNodeInfo = DirectCast(catnode, PWID.IPACTwareCatalogueNodeInfo)
            If Not infonode.DeviceBitmap Is Nothing Then
                Dim picHeight As Single
                Dim bitmapHeight As Single
                Dim bitmapWidth As Single
                Dim picWidth As Single

                bitmapHeight = infonode.DeviceBitmap.Height
                bitmapWidth = infonode.DeviceBitmap.Width

                ' The image is scaled to keep its aspect ratio; a 200x100 bitmap in a 64x64 box
                ' gives width 64 and height 32.
                If bitmapWidth > bitmapHeight Then
                    picWidth = picDevice.Width
                    picHeight = (bitmapHeight * picWidth) / bitmapWidth
                Else
                    picHeight = picDevice.Height
                    picWidth = (picHeight * bitmapWidth) / bitmapHeight
                End If
                picDevice.Width = CInt(picWidth)
                picDevice.Height = CInt(picHeight)
                picDevice.Image = infonode.DeviceBitmap
            End If

            ' The variants are listed one per line, each prefixed with "- " and followed by the
            ' order code in parentheses when it is present.
            strDtmInfo = ""
            For i As Integer = 1 To infonode.DeviceVariants.Count
                Dim [variant] As PWID.IPACTwareDeviceVariant = infonode.DeviceVariants.Item(i)
                If strDtmInfo <> "" Then strDtmInfo = strDtmInfo & vbCrLf
                strDtmInfo = strDtmInfo & "- " & [variant].Name
                If [variant].OrderCode <> "" Then
                    strDtmInfo = strDtmInfo & " (" & [variant].OrderCode & ")"
                End If
            Next
            txtVariants.Text = strDtmInfo
            strDtmInfo = ""

            ' The control's font is set to the file box's font, so GetBoundText, which measures
            ' with Me.Font, matches what the box shows.
            Font = txtFile.Font

            txtComponent.Text = infonode.ProgId
            ' The file path is resolved through the registry: ProgId to Clsid, then
            ' InprocServer32's CodeBase value, or its default value if CodeBase is empty. It stays
            ' empty if no Clsid is found.
            Dim strClsId As String = CStr(PWUtil4.clsRegistry.GetRegValue(Microsoft.Win32.Registry.ClassesRoot, infonode.ProgId, "Clsid", "", ""))
            If Not strClsId = "" Then
                strDtmInfo = CStr(PWUtil4.clsRegistry.GetRegValue(Microsoft.Win32.Registry.ClassesRoot, "CLSID\" & strClsId, "InprocServer32", "CodeBase", ""))
                If strDtmInfo = "" Then
                    strDtmInfo = CStr(PWUtil4.clsRegistry.GetRegValue(Microsoft.Win32.Registry.ClassesRoot, "CLSID\" & strClsId, "InprocServer32", "", ""))
                End If
            End If
            With txtFile
                ' The shortened path fits the box, and the tooltip keeps the full path.
                .Text = GetBoundText(strDtmInfo, .Width)
            End With
            ToolTip.SetToolTip(txtFile, strDtmInfo)
        End If
    End Sub

    ''' <summary>
    ''' Any size change re-runs the layout, so the text boxes follow the frame widths.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)

        DoResize()
    End Sub

    ''' <summary>
    ''' The layout is also recalculated when the control becomes visible, since the frame sizes may
    ''' have changed while it was hidden.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)

        DoResize()
    End Sub

End Class
