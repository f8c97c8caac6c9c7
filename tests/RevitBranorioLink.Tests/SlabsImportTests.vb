Imports Autodesk.Revit.DB.Structure

''' <summary>
''' The SLB and SLABS4/SLABS95 readers, called as the program would, and the creation of the SLABS4
''' model in a document.
''' </summary>
Public Class SlabsImportTests

    ''' <summary>Rows 1..n of a model array, each as its values joined by commas.</summary>
    Private Shared Function Rows(n As Integer, row As Func(Of Integer, Object())) As String()
        ' The model arrays are read from index 1 up to n, so slot 0 is never compared; when n is 0
        ' the result is an empty array. Each row becomes one string, so a single Equal call
        ' compares every record and its order at once.
        Return Enumerable.Range(1, n).Select(Function(i) String.Join(",", row(i))).ToArray()
    End Function

    ''' <summary>What building.slb and building.slabs4 hold besides their slab and area load.</summary>
    Private Shared Sub AssertMembersLoadsAndSettings()
        ' The row count comes from NBEAM, so an extra or missing beam fails this check just as a
        ' wrong value would. Both sample files must give these same labels, coordinates, sizes and
        ' types.
        Assert.Equal({"B1,0,0,6,0,0.3,0.5,1", "B2,0,5,6,5,0.3,0.6,1"},
                     Rows(NBEAM, Function(i) {BEAMS(i).label, BEAMS(i).x1, BEAMS(i).y1, BEAMS(i).x2, BEAMS(i).y2, BEAMS(i).width, BEAMS(i).depth, BEAMS(i).type}))
        ' The fixity, Below/Above and partial-fixity fields are compared as the text the reader
        ' stored, so their spelling must survive the read unchanged.
        Assert.Equal({"W1,0,0,0,5,0.2,FixTop_FixBottom,3.5,Below,100%", "W2,6,0,6,5,0.25,FixTop_PinBottom,3.5,Below,100%"},
                     Rows(NWALL, Function(i) {WALLS(i).label, WALLS(i).x1, WALLS(i).y1, WALLS(i).x2, WALLS(i).y2, WALLS(i).thickness, WALLS(i).EndFixity, WALLS(i).Height, WALLS(i).BelowAbove, WALLS(i).PartialFixity}))
        ' C1 carries a 30 degree angle and C2, being circular, has B and Angle of 0; the document
        ' test turns these into a 0.5236 radian rotation and a round family.
        Assert.Equal({"C1,3,0,Rectangular,0.4,0.6,30,3.5,Below", "C2,3,5,Circular,0.5,0,0,3,Above"},
                     Rows(NCOL, Function(i) {COLUMNS(i).label, COLUMNS(i).x, COLUMNS(i).y, COLUMNS(i).Shape, COLUMNS(i).A, COLUMNS(i).B, COLUMNS(i).Angle, COLUMNS(i).Height, COLUMNS(i).BelowAbove}))
        Assert.Equal({"1,1,5,1,10,LC1"}, Rows(NLINELOAD, Function(i) {LINELOADS(i).x1, LINELOADS(i).y1, LINELOADS(i).x2, LINELOADS(i).y2, LINELOADS(i).magnitute, LINELOADS(i).loadcase}))
        Assert.Equal({"4.5,2.5,20,LC2"}, Rows(NPOINTLOAD, Function(i) {POINTLOADS(i).x, POINTLOADS(i).y, POINTLOADS(i).magnitute, POINTLOADS(i).loadcase}))
        ' The corners of area load 1 are walked through ncorner, so the assertion also proves the
        ' corner count is 4.
        Assert.Equal("A1 1,1 2,1 2,2 1,2 5", AREALOADS(1).label & " " & String.Join(" ", Enumerable.Range(1, AREALOADS(1).ncorner).Select(Function(k) AREALOADS(1).x(k) & "," & AREALOADS(1).y(k))) & " " & AREALOADS(1).magnitute)
        Assert.Equal(1, NAREALOAD)
        ' Load case 3 has no nature in the data and must read as "Not Set". Only factors (1,1),
        ' (1,2) and (2,2) are checked.
        Assert.Equal("Dead Load|Live Load|Dead|Live|Not Set|Strength 1.2G+1.5Q|1.2|1.5|Service 1.0G+0.7Q|0.7",
                     String.Join("|", Material.LoadCaseLabels(1), Material.LoadCaseLabels(2), Material.LoadCaseNature(1), Material.LoadCaseNature(2), Material.LoadCaseNature(3),
                                 Material.LoadCombLabels(1), Material.LoadCombFactors(1, 1), Material.LoadCombFactors(1, 2), Material.LoadCombLabels(2), Material.LoadCombFactors(2, 2)))
        ' The "|" separates the concrete settings from the single building material type, whose
        ' label is "C".
        Assert.Equal("32 30000 0.2 2.5 24 | 1 C 30000 0.2 32000 24",
                     String.Join(" ", Material.ConcreteFc, Material.ConcreteE, Material.ConcreteNi, Material.ConcreteDensity, Material.ConcreteGravity, "|", NBuildingMaterialTypes,
                                 BuildingMaterialTypes(1).label, BuildingMaterialTypes(1).E, BuildingMaterialTypes(1).PoissonRatio, BuildingMaterialTypes(1).Strength, BuildingMaterialTypes(1).Weight))
    End Sub

    <Fact>
    Public Sub ImportSLBDatafile_reads_an_SLB_file_and_refuses_one_without_UNITS_CODE()
        ' The error code starts at -1, so a 0 afterwards shows the reader really wrote it rather
        ' than leaving a default.
        Dim ierr = -1
        Dim noUnits = Path.GetTempFileName()
        ' Replacing the "UNITS, CODE" header with "#" removes that section from an otherwise valid
        ' copy, so only the missing header can cause the refusal.
        File.WriteAllText(noUnits, File.ReadAllText(DataFile("building.slb")).Replace("UNITS, CODE", "#"))
        AddInHost.Run(NewDocument(), Sub()
                                         ImportSLBDatafile(DataFile("building.slb"), ierr)
                                         Assert.Equal(0, ierr)
                                         Assert.Equal("Showing in REVIT...", Form1.RichTextBox1.Text)
                                         ' An SLB slab keeps its corners in Profile(1) with
                                         ' nProfile 1. The SLABS4 test below expects them in x/y
                                         ' with nProfile 0.
                                         Assert.Equal("S1 0.2 1 0,0 6,0 6,5 0,5 1.5 2.5", SLABS(1).label & " " & SLABS(1).thickness & " " & SLABS(1).nProfile & " " &
                                                      String.Join(" ", Enumerable.Range(1, 4).Select(Function(k) SLABS(1).Profile(1).x(k) & "," & SLABS(1).Profile(1).y(k))) & " " & SLABS(1).pressure(1) & " " & SLABS(1).pressure(2))
                                         Assert.Equal(1, NSLAB)
                                         AssertMembersLoadsAndSettings()

                                         ' The refused file is read after the good one, inside the
                                         ' same host run, so a refusal cannot be hiding an earlier
                                         ' failure.
                                         ImportSLBDatafile(noUnits, ierr)
                                         Assert.Equal(1, ierr)
                                     End Sub)
        ' Refusing a file without UNITS, CODE adds nothing to Messages, unlike the SLABS4 refusal
        ' below, which adds exactly one.
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ImportSlab4Datafile_reads_a_SLABS4_file_and_refuses_one_without_SLAB_PRESSURE()
        Dim ierr = -1
        Dim noPressure = Path.GetTempFileName()
        File.WriteAllText(noPressure, File.ReadAllText(DataFile("building.slabs4")).Replace("SLAB PRESSURE", "#"))
        Dim twoCombinations = Path.GetTempFileName()
        ' Only the combination count after the header is changed, from 10 to 2. The file is
        ' otherwise valid.
        File.WriteAllText(twoCombinations, File.ReadAllText(DataFile("building.slabs4")).Replace("LOAD COMBINATION LABEL AND FACTORS" & vbLf & "10", "LOAD COMBINATION LABEL AND FACTORS" & vbLf & "2"))
        AddInHost.Run(NewDocument(), Sub()
                                         ImportSlab4Datafile(noPressure, ierr)
                                         Assert.Equal(1, ierr)
                                         ' The missing SLAB PRESSURE section yields error 1 plus
                                         ' one message. The Single check at the end shows that the
                                         ' two later imports add no further message.
                                         Assert.Single(Messages)
                                         ' Fewer combinations than load cases leave the case count as it is.
                                         ImportSlab4Datafile(twoCombinations, ierr)
                                         ' The case count read from the file stays at 10 and is
                                         ' not cut down to the 2 combinations.
                                         Assert.Equal(10, LCASE_MAX_SLABS4)
                                         ImportSlab4Datafile(DataFile("building.slabs4"), ierr)
                                         Assert.Equal("Showing in REVIT...", Form1.RichTextBox1.Text)
                                     End Sub)
        Assert.Single(Messages)
        ' ierr and the model arrays are checked after the host run ends. They therefore hold the
        ' last import, from the unaltered building.slabs4.
        Assert.Equal(0, ierr)
        Assert.Equal("S1 0.2 0 0,0 6,0 6,5 0,5 1.5 2.5", SLABS(1).label & " " & SLABS(1).thickness & " " & SLABS(1).nProfile & " " &
                     String.Join(" ", Enumerable.Range(1, SLABS(1).ncorner).Select(Function(k) SLABS(1).x(k) & "," & SLABS(1).y(k))) & " " & SLABS(1).pressure(1) & " " & SLABS(1).pressure(2))
        Assert.Equal(1, NSLAB)
        AssertMembersLoadsAndSettings()
    End Sub

    <Fact>
    Public Sub ImportSlab4Datafile_reads_a_SLABS95_file()
        Dim ierr = -1
        AddInHost.Run(NewDocument(), Sub() ImportSlab4Datafile(DataFile("building.slabs95"), ierr))
        Assert.Empty(Messages)
        Assert.Equal(0, ierr)
        ' A SLABS95 file gives the same slab outline, but the reader fills fewer fields. Labels
        ' are not checked, the second wall is 0.2 thick instead of 0.25, and both columns are 3.5
        ' high.
        Assert.Equal({"0,0 6,0 6,5 0,5 0.2"}, Rows(NSLAB, Function(i) {String.Join(" ", Enumerable.Range(1, 4).Select(Function(k) SLABS(i).x(k) & "," & SLABS(i).y(k))) & " " & SLABS(i).thickness}))
        Assert.Equal({"0,0,6,0,0.3,0.5", "0,5,6,5,0.3,0.6"}, Rows(NBEAM, Function(i) {BEAMS(i).x1, BEAMS(i).y1, BEAMS(i).x2, BEAMS(i).y2, BEAMS(i).width, BEAMS(i).depth}))
        Assert.Equal({"0,0,0,5,0.2,3.5", "6,0,6,5,0.2,3.5"}, Rows(NWALL, Function(i) {WALLS(i).x1, WALLS(i).y1, WALLS(i).x2, WALLS(i).y2, WALLS(i).thickness, WALLS(i).Height}))
        Assert.Equal({"3,0,Rectangular,0.4,0.6,3.5", "3,5,Circular,0.5,0,3.5"}, Rows(NCOL, Function(i) {COLUMNS(i).x, COLUMNS(i).y, COLUMNS(i).Shape, COLUMNS(i).A, COLUMNS(i).B, COLUMNS(i).Height}))
    End Sub

    <Fact>
    Public Sub CreateElements_fromSLABS4_builds_the_SLABS4_model_in_the_document()
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub()
                               Dim ierr As Integer
                               ImportSlab4Datafile(DataFile("building.slabs4"), ierr)
                               Assert.Equal(0, ierr)
                               ' Revit only allows model changes inside an open transaction, so
                               ' CreateElements_fromSLABS4 is wrapped in one and committed before
                               ' its results are read.
                               Using t As New Transaction(doc, "SLABS4 import")
                                   t.Start()
                                   CreateElements_fromSLABS4()
                                   t.Commit()
                               End Using
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                           End Sub)
        Assert.Empty(Messages)
        Dim mat = Named(Of Autodesk.Revit.DB.Material)(doc, "Branorio_MaterialC")
        ' Revit stores stress in kg/(ft·s²), where 1 Pa is 0.3048 units. 9144000 is 30000 × 1000 ×
        ' 0.3048, matching ConcreteE of 30000 and a Poisson ratio of 0.2.
        Assert.Equal("9144000 0.2", Math.Round(mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD1).AsDouble()) & " " & Math.Round(mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD1).AsDouble(), 6))

        ' The levels come from member heights around the slab at 0: the 3.5 m walls and C1 hang
        ' Below, giving -3.5, and C2 rises 3 m Above, giving 3.
        Assert.Equal({"Level 1 -3.5", "Level 2 0", "Level 3 3"}, Elements(Of Level)(doc).OrderBy(Function(l) l.Elevation).Select(Function(l) l.Name & " " & Metres(l.Elevation)))
        ' Wall type names follow the thickness in millimetres, so 0.2 and 0.25 m become
        ' MC_WALL_200 and MC_WALL_250. Both walls sit on Level 1 with their 3.5 m user height.
        Assert.Equal({"MC_WALL_200 Level 1 (0,0,0)-(0,5,0) 0.2 3.5", "MC_WALL_250 Level 1 (6,0,0)-(6,5,0) 0.25 3.5"},
                     Elements(Of Wall)(doc).Select(Function(w) w.WallType.Name & " " & ElementName(doc, w.LevelId) & " " & Metres(CType(w.Location, LocationCurve).Curve) & " " & Metres(w.WallType.GetCompoundStructure().GetLayers()(0).Width) & " " & Metres(w.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble())))
        Dim instances = Elements(Of FamilyInstance)(doc)
        Assert.Equal({"C1 Concrete-Rectangular-Column Level 1 Level 2 (3,0,0) 0.4", "C2 Concrete-Round-Column Level 2 Level 3 (3,5,0) 0.5"},
                     instances.Where(Function(i) i.StructuralType = StructuralType.Column).Select(Function(c) c.Symbol.Name & " " & c.Symbol.FamilyName & " " & ElementName(doc, c.LevelId) & " " & ElementName(doc, c.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId()) & " " & Metres(CType(c.Location, LocationPoint).Point) & " " & Metres(c.Symbol.LookupParameter("b").AsDouble())))
        Dim c1 = instances.Single(Function(i) i.Symbol.Name = "C1")
        ' 30 degrees × π/180 = 0.5236 radians, so the column angle becomes the instance rotation,
        ' and A = 0.6 becomes depth h.
        Assert.Equal("0.6 0.5236", Metres(c1.Symbol.LookupParameter("h").AsDouble()) & " " & Math.Round(CType(c1.Location, LocationPoint).Rotation, 4))
        ' Beam type names join width and depth in millimetres, 0.3×0.5 giving MC_BEAM_300-500.
        ' Both beams are placed on the slab level, Level 2.
        Assert.Equal({"MC_BEAM_300-500 Level 2 (0,0,0)-(6,0,0)", "MC_BEAM_300-600 Level 2 (0,5,0)-(6,5,0)"},
                     instances.Where(Function(i) i.StructuralType = StructuralType.Beam).Select(Function(b) b.Symbol.Name & " " & ElementName(doc, b.LevelId) & " " & Metres(CType(b.Location, LocationCurve).Curve)))

        Dim floor = Elements(Of Floor)(doc).Single()
        Assert.Equal("MC_FLOOR_200 0.2 Level 2 (0,0,0) (6,0,0) (6,5,0) (0,5,0)", floor.FloorType.Name & " " & Metres(floor.FloorType.GetCompoundStructure().GetLayers()(0).Width) & " " & ElementName(doc, floor.LevelId) & " " & Metres(floor.Profile.Single()))
        ' The loads are hosted on the floor's analytical element, not on the floor itself, so this
        ' lookup supplies the id they are compared with at the end.
        Dim panel = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(doc).GetAssociatedElementId(floor.Id)

        Dim lineLoad = Elements(Of LineLoad)(doc).Single()
        ' 10 kN/m becomes -10000 because N/m equals kg/s² in Revit's internal units. The sign
        ' points the load downwards, and LC1 maps to Dead Load.
        Assert.Equal("(1,1,0)-(5,1,0) -10000 Dead Load", Metres(lineLoad.StartPoint) & "-" & Metres(lineLoad.EndPoint) & " " & lineLoad.ForceVector1.Z & " " & ElementName(doc, lineLoad.LoadCaseId))
        Dim pointLoad = Elements(Of PointLoad)(doc).Single()
        ' 20 kN becomes 20000 N ÷ 0.3048 ≈ 65617 internal force units, acting downwards on the
        ' Live Load case from LC2.
        Assert.Equal("(4.5,2.5,0) -65617 Live Load", Metres(pointLoad.Point) & " " & Math.Round(pointLoad.ForceVector.Z) & " " & ElementName(doc, pointLoad.LoadCaseId))
        Dim areaLoad = Elements(Of AreaLoad)(doc).Single()
        ' 5 kPa becomes 5000 × 0.3048 = 1524 internal units per area. The area load's single loop
        ' keeps the four corners in file order.
        Assert.Equal("(1,1,0) (2,1,0) (2,2,0) (1,2,0) -1524 Dead Load", Metres(areaLoad.GetLoops().Single()) & " " & Math.Round(areaLoad.ForceVector1.Z) & " " & ElementName(doc, areaLoad.LoadCaseId))
        Assert.All({lineLoad.HostElementId, pointLoad.HostElementId, areaLoad.HostElementId}, Sub(h) Assert.Equal(panel, h))
    End Sub

End Class
