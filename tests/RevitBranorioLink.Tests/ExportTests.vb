''' <summary>The writers, called after a reader has filled the model data.</summary>
Public Class ExportTests

    ''' <summary>Runs a reader on a data file inside a transaction, as the import does, then steps.</summary>
    Friend Shared Sub AfterReading(read As Action(Of String), file As String, steps As Action)
        ' Each call gets a fresh document with the form open. The reader runs in its own committed
        ' transaction, and steps run after the commit, still inside the form session, so a failing
        ' assertion in steps comes out of Run wrapped in a TargetInvocationException. DataFile
        ' puts file under the Data folder, but Path.Combine returns a rooted last part unchanged,
        ' so a full temp path works too.
        AddInHost.Run(NewDocument(), Sub()
                                         Dim t As New Transaction(Command.rvtDoc.Document, "read")
                                         t.Start()
                                         read(DataFile(file))
                                         t.Commit()
                                         steps()
                                     End Sub)
    End Sub

    ''' <summary>The geometry, sizes and loads that the readers fill, one line per item.</summary>
    Friend Shared Function ModelData() As List(Of String)
        ' Flattens the module-level arrays into text so that two readings can be compared with
        ' Assert.Equal. Each array is read from index 1 up to its count, so a count of 0 adds no
        ' lines for that kind. The interpolations format doubles in the thread's current culture.
        Dim m As New List(Of String)
        For i = 1 To NLEVEL : m.Add($"level {LEVELS(i).Name} {LEVELS(i).Elevation}") : Next
        For i = 1 To NCOL : m.Add($"column {COLUMNS(i).levelID} {COLUMNS(i).x},{COLUMNS(i).y} {COLUMNS(i).Shape} {COLUMNS(i).A}x{COLUMNS(i).B} {COLUMNS(i).Angle}") : Next
        For i = 1 To NWALL : m.Add($"wall {WALLS(i).levelID} {WALLS(i).x1},{WALLS(i).y1}-{WALLS(i).x2},{WALLS(i).y2} {WALLS(i).thickness}") : Next
        For i = 1 To NBEAM : m.Add($"beam {BEAMS(i).levelID} {BEAMS(i).x1},{BEAMS(i).y1}-{BEAMS(i).x2},{BEAMS(i).y2} {BEAMS(i).width}x{BEAMS(i).depth}") : Next
        ' Corners 1 to ncorner are joined with spaces, so a four-corner slab gives "0,0 6,0 6,5
        ' 0,5" between its level id and its thickness.
        For i = 1 To NSLAB : m.Add($"slab {SLABS(i).levelID} {String.Join(" ", Enumerable.Range(1, SLABS(i).ncorner).Select(Function(k) $"{SLABS(i).x(k)},{SLABS(i).y(k)}"))} {SLABS(i).thickness}") : Next
        For i = 1 To NLINELOAD : m.Add($"line load {LINELOADS(i).levelID} {LINELOADS(i).x1},{LINELOADS(i).y1}-{LINELOADS(i).x2},{LINELOADS(i).y2} {LINELOADS(i).magnitute} case {LINELOADS(i).loadcase}") : Next
        For i = 1 To NPOINTLOAD : m.Add($"point load {POINTLOADS(i).levelID} {POINTLOADS(i).x},{POINTLOADS(i).y} {POINTLOADS(i).magnitute} case {POINTLOADS(i).loadcase}") : Next
        m.Add($"geometry lines {NSLABGEOMETRYLINE} in groups {NSLABGEOMETRYLINEGROUP}")
        ' Label 0 is skipped, and labels 1 to 3 are trimmed; the next line takes the factors of
        ' combination 1 for the same three cases.
        m.Add("cases " & String.Join(",", Material.LoadCaseLabels.Skip(1).Take(3).Select(Function(l) Trim(l))))
        m.Add("factors " & String.Join(",", Enumerable.Range(1, 3).Select(Function(c) Material.LoadCombFactors(1, c))))
        Return m
    End Function

    Private Shared Function TempFile() As String
        ' GetTempFileName creates an empty file, so each writer here writes to a path that already
        ' exists.
        Return Path.GetTempFileName()
    End Function

    <Fact>
    Public Sub Export2RCBuilding_writes_a_BUILDING_2000_file_that_reads_back()
        Dim file = TempFile(), ierr As Integer
        Dim before As List(Of String) = Nothing, after As List(Of String) = Nothing
        AfterReading(Sub(f) ImportRCBuildingDataFile(f, ierr), "building.rcb",
                     Sub()
                         before = ModelData()
                         Export2RCBuilding(file, ierr)
                         ' The writer reports success only through the status text.
                         Assert.Equal("Export successfully.", Form1.RichTextBox1.Text)
                         ImportRCBuildingDataFile(file, ierr)
                         after = ModelData()
                     End Sub)
        Dim text = IO.File.ReadAllLines(file)
        Assert.Equal("BUILDING 2000", text(0))
        ' Each slab record is an index, a blank label, four corner pairs, the thickness 0.2 and
        ' one more field; in the second record the fourth corner repeats the first, 0,0.
        Assert.Equal({"SLABS", "2", "1, ,0,0,6,0,6,5,0,5,0.2,1", "2, ,0,0,6,0,6,5,0,0,0.2,1"}, text.SkipWhile(Function(l) l <> "SLABS").Take(4))
        Assert.Equal({"LINE LOAD", "1", "1, ,1,1,5,1,10,1"}, text.SkipWhile(Function(l) l <> "LINE LOAD").Take(3))
        Assert.Equal({"POINT LOAD", "1", "1, ,4.5,2.5,20,2"}, text.SkipWhile(Function(l) l <> "POINT LOAD").Take(3))
        ' The reader skips a fixed block of lines before it looks for LINE LOAD, which this file
        ' does not hold, so line loads do not come back.
        Assert.Equal(before.Where(Function(l) Not l.StartsWith("line load")), after)
        ' The ModelData slab line is level id, corners, thickness: the read-back slab keeps its
        ' four distinct corners.
        Assert.Contains("slab 2 0,0 6,0 6,5 0,5 0.2", after)
        ' The file's point record ends in 2, and after reading it back the case field holds LC2.
        Assert.Contains("point load 2 4.5,2.5 20 case LC2", after)
    End Sub

    <Fact>
    Public Sub Export2RCBuilding2009_writes_the_sectioned_file()
        Dim file = TempFile(), ierr As Integer
        Dim commaFile = TempFile()
        AfterReading(Sub(f) ImportRCBDatafile_2016(f, ierr), "building.rcbx",
                     Sub()
                         Export2RCBuilding2009(file, ierr)
                         ' The second export runs under de-DE, whose decimal separator is a comma;
                         ' the culture is restored before the assertions that follow.
                         Dim culture = Threading.Thread.CurrentThread.CurrentCulture
                         Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                         Export2RCBuilding2009(commaFile, ierr)
                         Threading.Thread.CurrentThread.CurrentCulture = culture
                         ' ierr is only checked after the second export, so it reflects that call
                         ' alone.
                         Assert.Equal(0, ierr)
                         ' A file that cannot be opened sets ierr and shows why.
                         Form1.RichTextBox1.Text = ""
                         ' The temp path is a file, so a path below it cannot be opened for
                         ' writing, and the writer must fail.
                         Export2RCBuilding2009(Path.Combine(file, "none.rcb"), ierr)
                         Assert.Equal(1, ierr)
                         ' On this failure the status text stays empty; the reason goes to a
                         ' message box, which AddInHost answers and records.
                         Assert.Equal("", Form1.RichTextBox1.Text)
                     End Sub)
        ' Exactly one message box in the whole run: the two good exports show none.
        Assert.Single(Messages)
        Dim text = IO.File.ReadAllLines(file)
        Assert.Equal("BUILDING 2009", text(0))
        Assert.Equal({"Level Info", " 3, 2", "Ground Floor", "0", "3.5"}, text.SkipWhile(Function(l) l <> "Level Info").Take(5))
        ' The 2009 sections write numbers with a leading space and without a leading zero, as .3
        ' and .5, and the comparison is on that exact text.
        Assert.Equal({"BEAMS 2009", " 2", " 1,B1, 0, 0, 6, 0, .3, .5, 0, 2, 0, 1", " 2,B2, 0, 5, 6, 5, .3, .6, 0, 2, 0, 1"}, text.SkipWhile(Function(l) l <> "BEAMS 2009").Take(4))
        Assert.Contains(" 2,W2, 6, 0, 6, 5, .25, 0, 2, 3.5, 0, 100%, 1, 0, 0, 3", text)
        Assert.Equal({"Door/Windows", "1,1", "1,0,0.9,2.1", "#"}, text.SkipWhile(Function(l) l <> "Door/Windows").Take(4))
        Assert.Contains(" 1,C1, 3, 0, 0, .4, .6, 30,  0, 2, 3.5, 0, 100%, 2, 0", text)
        Assert.Contains(" 2,C2, 3, 5, 1, .5, 0, 0,  0, 2, 3.5, 0, 100%, 1, 0", text)
        Assert.Equal({"LINE LOAD 2009", "2", " 1,L1,1,1,5,1,10, 1, 0, 1", " 2,L2,1,4,5,4,5, 2, 0, 1"}, text.SkipWhile(Function(l) l <> "LINE LOAD 2009").Take(4))
        Assert.Equal({"POINT LOAD 2009", "2", " 1,P1,4.5,2.5,20, 1, 0, 1", " 2,P2,1.5,3.5,15, 12, 0, 1"}, text.SkipWhile(Function(l) l <> "POINT LOAD 2009").Take(4))
        Assert.Equal({"LOAD CASE LABEL 2009", "1", "Dead Load", "Live Load", "Wind Load"}, text.SkipWhile(Function(l) l <> "LOAD CASE LABEL 2009").Take(5))
        ' Only the start of the first combination record is fixed; the factors after 1.2 are not
        ' checked.
        Assert.StartsWith(" 1,Strength 1.2G+1.5Q,1.2", text.SkipWhile(Function(l) l <> "LOAD COMBINATION LABEL AND FACTORS 2009").ElementAt(2))
        ' Written where the decimal separator is a comma, the records hold the same values.
        For Each section In {"Level Info", "POINT LOAD 2009"}
            ' Five lines of each section must match the file written in the original culture, so
            ' no comma may enter the numbers.
            Assert.Equal(text.SkipWhile(Function(l) l <> section).Take(5), IO.File.ReadAllLines(commaFile).SkipWhile(Function(l) l <> section).Take(5))
        Next
    End Sub

    <Fact>
    Public Sub Export2SLABS_writes_the_selected_level_as_a_SLABS4_file_that_reads_back()
        Dim file = TempFile(), ierr As Integer
        Dim before As List(Of String) = Nothing, after As List(Of String) = Nothing
        ' The slab outline also as four slab geometry lines in one group.
        Dim data = TempFile()
        ' The appended text uses LF line endings and ends with one; its four lines trace the 6 m
        ' by 5 m outline edge by edge, each with 2,2 before its end points.
        IO.File.WriteAllText(data, IO.File.ReadAllText(DataFile("building.slabs4")) & String.Join(vbLf, "SLAB GEOMETRY LINE", "4", "1,G1,2,2,0,0,6,0", "2,G2,2,2,6,0,6,5",
                                                                                                    "3,G3,2,2,6,5,0,5", "4,G4,2,2,0,5,0,0", "#", "SLAB Geometry Line Group", "1", "2", "1,2,3,4,", "#", ""))
        ' data is a full temp path, which DataFile passes through unchanged.
        AfterReading(Sub(f) ImportSlab4Datafile(f, ierr), data,
                     Sub()
                         before = ModelData()
                         ' SELECTED_LEVELINDEX picks the level that Export2SLABS writes; 0 matches
                         ' the level id 0 that the read-back slab and point load carry.
                         SELECTED_LEVELINDEX = 0
                         Export2SLABS(file, ierr)
                         Assert.Equal(0, ierr)
                         ' MakeZero empties the model data first, so before and after can only
                         ' match if the exported file alone holds all of it.
                         MakeZero()
                         ImportSlab4Datafile(file, ierr)
                         after = ModelData()
                     End Sub)
        Dim text = IO.File.ReadAllLines(file)
        ' The panel record gives the index and the corner count 4 ahead of the label S1, then the
        ' corners and the thickness .2.
        Assert.Equal({"SLAB PANELS", " 1", " 1, 4,S1, 0, 0, 6, 0, 6, 5, 0, 5, .2, 0, 1, 0, 0, 0"}, text.SkipWhile(Function(l) l <> "SLAB PANELS").Take(3))
        ' The line load record begins with 0 and leaves its label empty.
        Assert.Equal({"LINE LOAD", "1", " 0,,1,1,5,1,10, 1"}, text.SkipWhile(Function(l) l <> "LINE LOAD").Take(3))
        Assert.Equal(before, after)
        ' Geometry line records keep a comma after the last coordinate.
        Assert.Equal({"SLAB GEOMETRY LINE", "4", " 1,G1,2,2, 0, 0, 6, 0,"}, text.SkipWhile(Function(l) l <> "SLAB GEOMETRY LINE").Take(3))
        Assert.Contains("geometry lines 4 in groups 1", after)
        Assert.Contains("slab 0 0,0 6,0 6,5 0,5 0.2", after)
        Assert.Contains("point load 0 4.5,2.5 20 case LC2", after)
    End Sub

    <Fact>
    Public Sub PanelsPlus_file_holds_the_walls_and_openings_and_a_second_save_writes_the_same()
        Dim first = TempFile(), second = TempFile(), ierr As Integer
        AfterReading(Sub(f) ImportRCBDatafile_2016(f, ierr), "building.rcbx",
                     Sub()
                         ' Set_up_PanelsPlus runs once, before both saves, so the two files come
                         ' from the same prepared data.
                         Set_up_PanelsPlus()
                         file_save_PanelsPlus(first, ierr)
                         file_save_PanelsPlus(second, ierr)
                     End Sub)
        Dim text = IO.File.ReadAllLines(first)
        ' Panels are in inches: index, corner count, thickness, "P" + label, 1.
        Assert.Equal({"PANELS", "2", "1", "0", "7.874016", "PW1", "1", "2", "0", "9.84252", "PW2", "1", "#"}, text.Skip(1).SkipWhile(Function(l) l <> "PANELS").Take(13))
        ' The void corners in inches: 39.37008 is 1 m, 74.80315 is 1.9 m and 82.67716 is 2.1 m,
        ' each divided by 0.0254.
        Assert.Equal({"PANEL VOIDS", "1", "1", "1", "0", "39.37008,0", "74.80315,0", "74.80315,82.67716", "39.37008,82.67716", "#"}, text.SkipWhile(Function(l) l <> "PANEL VOIDS").Take(10))
        ' Only the time and the file name (lines 3 and 4) differ.
        Assert.Equal(text.Skip(4), IO.File.ReadAllLines(second).Skip(4))
    End Sub

End Class
