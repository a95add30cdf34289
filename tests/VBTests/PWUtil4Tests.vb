Imports Xunit
Imports PWUtil4

' The parts keep module globals (kernel, log, error handler): tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PWUtil4Tests
    <Fact>
    Public Sub FilePathsSplitOnBothSeparators()
        Assert.Equal("C:\data\", clsFile.GetPath("C:\data\plant.PW4"))
        Assert.Equal("plant.PW4", clsFile.StripPath("C:\data\plant.PW4"))
        Assert.Equal("PW4", clsFile.GetExtension("C:\data\plant.PW4"))
        Assert.Equal("", clsFile.GetExtension("C:\data.dir\plant"))
        Assert.Equal("x:A/x:B/", clsFile.GetPath("x:A/x:B/attr"))
        Assert.Equal("attr", clsFile.StripPath("x:A/x:B/attr"))
        Assert.Equal("", clsFile.GetPath("attr"))
        Assert.Equal("C:\data\", clsFile.AddDirSep("C:\data"))
        Assert.Equal("/data/", clsFile.AddDirSep("/data/"))
    End Sub

    <Fact>
    Public Sub IniFileReadsSectionKeyWithoutCase()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "[Main]" & vbCrLf & "Language = English" & vbCrLf & "[Other]" & vbCrLf & "Language=Deutsch" & vbCrLf)
        Assert.Equal("English", clsInifile.GetSettingIni(file, "MAIN", "language", "x"))
        Assert.Equal("x", clsInifile.GetSettingIni(file, "Main", "LCID", "x"))
        Assert.Equal("d", clsInifile.GetSettingIni(file & ".missing", "Main", "Language", "d"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub NextStringConsumesTheList()
        Dim list As String = "ab,cd"
        Assert.Equal("ab", clsStringUtil.NextString(list, ","))
        Assert.Equal("cd", list)
        Assert.Equal("cd", clsStringUtil.NextString(list, ","))
        Assert.Equal("", list)
    End Sub

    <Fact>
    Public Sub CollectionCloneKeepsKeys()
        Dim col As New clsCollection()
        col.Add("one", "k1")
        Dim copy As clsCollection = CType(col.Clone(), clsCollection)
        Assert.Equal("one", copy.Item("K1"))
        Assert.True(copy.Remove("k1"))
    End Sub

    <Fact>
    Public Sub DataWriterValuesReadBack()
        Using ms As New IO.MemoryStream()
            Using writer As New Resources.PWDataWriter(ms, "NODE", "2")
                writer.AddData("Name", "Sensor")
                writer.AddData("Visible", True)
                writer.Close()
            End Using
            Using reader As New Resources.PWDataReader(New IO.MemoryStream(ms.ToArray()), True)
                Dim name As Object = Nothing, visible As Object = Nothing, missing As Object = Nothing
                Assert.True(reader.IsValid())
                Assert.True(reader.GetValue("Name", name))
                reader.GetValue("Visible", visible)
                Assert.False(reader.GetValue("Comment", missing, "none"))
                Assert.Equal("Sensor", name)
                Assert.Equal(True, visible)
                Assert.Equal("none", missing)
            End Using
        End Using
    End Sub
End Class
