Imports Xunit
Imports PWUtil4

' The parts keep module globals (kernel, log, error handler): tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PWUtil4Tests
    <Fact>
    Public Sub FilePathsSplitOnBothSeparators()
        ' GetPath keeps the trailing separator, and StripPath returns the rest.
        Assert.Equal("C:\data\", clsFile.GetPath("C:\data\plant.PW4"))
        Assert.Equal("plant.PW4", clsFile.StripPath("C:\data\plant.PW4"))
        Assert.Equal("PW4", clsFile.GetExtension("C:\data\plant.PW4"))
        ' A dot in a folder name does not count as an extension.
        Assert.Equal("", clsFile.GetExtension("C:\data.dir\plant"))
        ' Paths with "/" split the same way, including XPath-like strings.
        Assert.Equal("x:A/x:B/", clsFile.GetPath("x:A/x:B/attr"))
        Assert.Equal("attr", clsFile.StripPath("x:A/x:B/attr"))
        ' Without any separator the path part is empty.
        Assert.Equal("", clsFile.GetPath("attr"))
        Assert.Equal("C:\data\", clsFile.AddDirSep("C:\data"))
        ' A path that already ends in "/" gets no second separator.
        Assert.Equal("/data/", clsFile.AddDirSep("/data/"))
    End Sub

    <Fact>
    Public Sub IniFileReadsSectionKeyWithoutCase()
        Dim file As String = IO.Path.GetTempFileName()
        ' Both sections hold the same key, so the section decides the value.
        IO.File.WriteAllText(file, "[Main]" & vbCrLf & "Language = English" & vbCrLf & "[Other]" & vbCrLf & "Language=Deutsch" & vbCrLf)
        ' Section and key are matched regardless of case, and the spaces around "=" are not part
        ' of the value.
        Assert.Equal("English", clsInifile.GetSettingIni(file, "MAIN", "language", "x"))
        ' Both a missing key and a missing file give the supplied default.
        Assert.Equal("x", clsInifile.GetSettingIni(file, "Main", "LCID", "x"))
        Assert.Equal("d", clsInifile.GetSettingIni(file & ".missing", "Main", "Language", "d"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub NextStringConsumesTheList()
        Dim list As String = "ab,cd"
        ' NextString returns the part before the separator and removes that part and the separator
        ' from list, which is passed ByRef.
        Assert.Equal("ab", clsStringUtil.NextString(list, ","))
        Assert.Equal("cd", list)
        ' The last item has no separator, so it is returned and list becomes empty.
        Assert.Equal("cd", clsStringUtil.NextString(list, ","))
        Assert.Equal("", list)
    End Sub

    <Fact>
    Public Sub CollectionCloneKeepsKeys()
        Dim col As New clsCollection()
        col.Add("one", "k1")
        Dim copy As clsCollection = CType(col.Clone(), clsCollection)
        ' The clone keeps the keys, and lookup ignores case ("K1" finds "k1").
        Assert.Equal("one", copy.Item("K1"))
        Assert.True(copy.Remove("k1"))
    End Sub

    <Fact>
    Public Sub DataWriterValuesReadBack()
        Using ms As New IO.MemoryStream()
            Using writer As New Resources.PWDataWriter(ms, "NODE", "2")
                writer.AddData("Name", "Sensor")
                writer.AddData("Visible", True)
                writer.AddData("Created", New Date(2020, 5, 17, 8, 30, 0))
                writer.AddData("Icon", SystemIcons.Information)
                ' Closing before the streams end makes the data complete in ms before ToArray
                ' copies it.
                writer.Close()
            End Using
            ' The reader works on a copy of the written bytes.
            Using reader As New Resources.PWDataReader(New IO.MemoryStream(ms.ToArray()), True)
                Dim name As Object = Nothing
                Dim visible As Object = Nothing
                Dim missing As Object = Nothing
                Assert.True(reader.IsValid())
                ' GetValue returns True when the entry exists.
                Assert.True(reader.GetValue("Name", name))
                reader.GetValue("Visible", visible)
                Dim created As Object = Nothing
                Dim icon As Object = Nothing
                reader.GetValue("Created", created)
                reader.GetValue("Icon", icon)
                Assert.Equal(New Date(2020, 5, 17, 8, 30, 0), created)
                Assert.Equal(SystemIcons.Information.Size, CType(icon, Icon).Size)
                ' A missing entry returns False and fills in the given default "none".
                Assert.False(reader.GetValue("Comment", missing, "none"))
                Assert.Equal("Sensor", name)
                Assert.Equal(True, visible)
                Assert.Equal("none", missing)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LanguageHelperTakesTextsFromTheLanguageFile()
        ' A random folder ending in "/", with a LANGUAGE subfolder below it.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"
        IO.Directory.CreateDirectory(dir & "LANGUAGE")
        ' Lines end in vbLf; the UserControl section holds the control texts.
        IO.File.WriteAllText(dir & "LANGUAGE/TESTLNG.ENG", "[Main]" & vbLf & "Language=English" & vbLf & "File=TESTLNG.ENG" & vbLf & "LCID=409" & vbLf &
                             "[UserControl]" & vbLf & "lblName=Name" & vbLf & "Title=Device" & vbLf)
        ' Points the program's PATH value at the temp folder, so clsLanguage looks for the
        ' language file there.
        clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, New clsPACTware().LocalMachineRegistryPath, "", "PATH", dir)
        Dim lang As New clsLanguage(New clsPACTware(), "TESTLNG", "")
        Assert.True(lang.SetLanguageLcid(&H409))
        Dim ctrl As New UserControl()
        Dim lbl As New Label With {.Name = "lblName", .Text = "Bezeichnung"}
        ctrl.Controls.Add(lbl)
        ' Creating the helper translates the control's children: lblName's text changes from
        ' "Bezeichnung" to "Name".
        Dim helper As New clsControlLanguageHelper(lang, ctrl, Nothing)
        Assert.Equal("Name", lbl.Text)
        ' A key found in the file wins over the default; a missing key gives the default.
        Assert.Equal("Device", helper.GetString("Title", "Gerät"))
        Assert.Equal("Typ", helper.GetString("Missing", "Typ"))
    End Sub

    <Fact>
    Public Sub XmlReadsAnAttributeByItsPath()
        Dim xml As New clsXml()
        ' The document has a default namespace, and paths address it with the prefix x.
        xml.XmlStream = "<Root xmlns='urn:test'><Device><Info name='PT-101'/></Device></Root>"
        ' The last path segment is the attribute name.
        Assert.Equal("PT-101", xml.GetInformation("x:Root/x:Device/x:Info/name"))
        ' A missing element gives the default passed as the third argument.
        Assert.Equal("none", xml.GetInformation("x:Root/x:Device/x:Other/name", Nothing, "none"))
    End Sub
End Class
