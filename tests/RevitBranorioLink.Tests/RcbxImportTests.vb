Imports Autodesk.Revit.DB.Structure

''' <summary>"Start Import" with an .rcbx file, and the checks on the way.</summary>
Public Class RcbxImportTests

    Private Shared Function Material(e As Element) As String
        ' LookupParameter gives null when no parameter has this name, which ends the test with a
        ' NullReferenceException; otherwise the element id is turned into the material's name.
        Return e.Document.GetElement(e.LookupParameter("Structural Material").AsElementId()).Name
    End Function

    <Fact>
    Public Sub Start_Import_builds_the_rcbx_model_in_the_document()
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub()
                               StartImport("building.rcbx", legacy:=False)
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        Assert.Empty(Messages)
        ' The manager maps each physical element to its analytical counterpart.
        Dim assoc = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(doc)

        Assert.Equal({"Ground Floor 0", "First Floor 3.5", "Roof 7"}, Elements(Of Level)(doc).OrderBy(Function(l) l.Elevation).Select(Function(l) l.Name & " " & Metres(l.Elevation)))
        ' Named uses Single, so exactly one level may carry this name.
        Dim firstFloor = Named(Of Level)(doc, "First Floor").Id

        Dim mat = Named(Of Autodesk.Revit.DB.Material)(doc, "Branorio_MaterialC32")
        ' Precision 0 compares after rounding to whole numbers; the stored modulus is the file
        ' value times 0.3048, the same factor the pressures get.
        Assert.Equal(30000000.0 * 0.3048, mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD1).AsDouble(), 0)
        Assert.Equal(0.2, mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD1).AsDouble(), 6)

        ' Sorting by name keeps the expected order independent of the collector.
        Dim walls = Elements(Of Wall)(doc).OrderBy(Function(w) w.Name).ToList()
        Assert.Equal({"MC_WALL_200 Ground Floor (0,0,0)-(0,5,0) 0.2", "MC_WALL_250 First Floor (6,0,0)-(6,5,0) 0.25"},
                     walls.Select(Function(w) w.WallType.Name & " " & ElementName(doc, w.LevelId) & " " & Metres(CType(w.Location, LocationCurve).Curve) & " " & Metres(w.WallType.GetCompoundStructure().GetLayers()(0).Width)))
        For Each w In walls
            Assert.Equal(3.5, Metres(w.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble()))
            Assert.Equal("Branorio_MaterialC32", Material(w))
            Assert.Equal(mat.Id, w.WallType.GetCompoundStructure().GetLayers()(0).MaterialId)
            ' Each wall must have an AnalyticalPanel as its associated element.
            Assert.IsType(Of AnalyticalPanel)(doc.GetElement(assoc.GetAssociatedElementId(w.Id)))
        Next

        Dim instances = Elements(Of FamilyInstance)(doc)
        Dim beams = instances.Where(Function(i) i.StructuralType = StructuralType.Beam).OrderBy(Function(b) b.Name).ToList()
        Assert.Equal({"MC_BEAM_300-500 (0,0,3.5)-(6,0,3.5) 0.3x0.5", "MC_BEAM_300-600 (0,5,3.5)-(6,5,3.5) 0.3x0.6"},
                     beams.Select(Function(b) b.Symbol.Name & " " & Metres(CType(b.Location, LocationCurve).Curve) & " " & Metres(b.Symbol.LookupParameter("b").AsDouble()) & "x" & Metres(b.Symbol.LookupParameter("h").AsDouble())))
        ' Both beams must sit on First Floor.
        Assert.All(beams, Sub(b) Assert.Equal(firstFloor, b.LevelId))

        Dim c1 = instances.Single(Function(i) i.Symbol.Name = "C1")
        Assert.Equal("Concrete-Rectangular-Column", c1.Symbol.FamilyName)
        Assert.Equal({0.4, 0.6}, {Metres(c1.Symbol.LookupParameter("b").AsDouble()), Metres(c1.Symbol.LookupParameter("h").AsDouble())})
        Assert.Equal("(3,0,0)", Metres(CType(c1.Location, LocationPoint).Point))
        ' The file gives C1 30 degrees, which is π/6 ≈ 0.52360 rad, compared to 5 decimal places.
        Assert.Equal(Math.PI / 6, CType(c1.Location, LocationPoint).Rotation, 5)
        ' Base level and top level: C1 spans Ground Floor to First Floor, and C2 spans First Floor
        ' to Roof.
        Assert.Equal("Ground Floor First Floor", ElementName(doc, c1.LevelId) & " " & ElementName(doc, c1.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId()))
        Dim c2 = instances.Single(Function(i) i.Symbol.Name = "C2")
        Assert.Equal("Concrete-Round-Column", c2.Symbol.FamilyName)
        Assert.Equal(0.5, Metres(c2.Symbol.LookupParameter("b").AsDouble()))
        Assert.Equal("First Floor Roof", ElementName(doc, c2.LevelId) & " " & ElementName(doc, c2.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId()))

        Dim floor = Elements(Of Floor)(doc).Single()
        Assert.Equal(firstFloor, floor.LevelId)
        Assert.Equal("MC_FLOOR_200 0.2 Branorio_MaterialC32", floor.FloorType.Name & " " & Metres(floor.FloorType.GetCompoundStructure().GetLayers()(0).Width) & " " & Material(floor))
        Assert.Equal("(0,0,3.5) (6,0,3.5) (6,5,3.5) (0,5,3.5)", Metres(floor.Profile.Single()))
        Dim opening = Elements(Of Opening)(doc).Single()
        ' Assert.Same requires the opening's host to be the very floor object returned by the
        ' collector.
        Assert.Same(floor, opening.Host)
        Assert.Equal("(2,2,3.5)-(3,2,3.5)", Metres(opening.BoundaryCurves.Cast(Of Curve).First()))
        Dim panel = CType(doc.GetElement(assoc.GetAssociatedElementId(floor.Id)), AnalyticalPanel)
        ' The floor's analytical panel holds one analytical opening, matching the one physical
        ' opening.
        Assert.Single(panel.GetAnalyticalOpeningsIds())

        Dim lineLoads = Elements(Of LineLoad)(doc)
        Assert.Equal({"(1,1,3.5)-(5,1,3.5) -10000 Dead Load", "(1,4,3.5)-(5,4,3.5) -5000 Live Load"},
                     lineLoads.Select(Function(l) Metres(l.StartPoint) & "-" & Metres(l.EndPoint) & " " & l.ForceVector1.Z & " " & ElementName(doc, l.LoadCaseId)))
        Dim pointLoads = Elements(Of PointLoad)(doc)
        ' 15 kN gives 15000 / 0.3048 ≈ 49212.6, rounded to 49213; the second point load's case is
        ' named LoadCase12.
        Assert.Equal({"(4.5,2.5,3.5) -65617 Dead Load", "(1.5,3.5,3.5) -49213 LoadCase12"},
                     pointLoads.Select(Function(p) Metres(p.Point) & " " & Math.Round(p.ForceVector.Z) & " " & ElementName(doc, p.LoadCaseId)))
        Dim pressures = Elements(Of AreaLoad)(doc)
        ' The stored pressure is a value times 0.3048: -457.2 / 0.3048 = -1500 and -762 / 0.3048 =
        ' -2500.
        Assert.Equal({"-457.2 Dead Load", "-762 Live Load"}, pressures.Select(Function(a) Math.Round(a.ForceVector1.Z, 1) & " " & ElementName(doc, a.LoadCaseId)))
        ' Every line, point and area load is hosted by the floor's analytical panel.
        Assert.All(lineLoads.Cast(Of LoadBase).Concat(pointLoads).Concat(pressures), Sub(l) Assert.Equal(panel.Id, l.HostElementId))

        ' Exactly 20 load cases must exist after the import.
        Assert.Equal(20, Elements(Of LoadCase)(doc).Count)
        ' Combinations that the file leaves out keep their default labels.
        Assert.Equal({"Strength 1.2G+1.5Q", "Service 1.0G+0.7Q", "Service Load: 1.0G+0.7Q"}, Elements(Of LoadCombination)(doc).Take(3).Select(Function(c) c.Name))
    End Sub

    Private Const Refused As String = "There is a model opened. Please manually close it first."

    <Fact>
    Public Sub Start_Import_is_refused_while_a_model_is_read_or_a_saved_model_is_open()
        Dim doc = NewDocument()
        Dim before As List(Of String) = Nothing
        AddInHost.Run(doc, Sub()
                               StartImport("building.rcbx", legacy:=False)
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                               before = Snapshot(doc)
                               ' This second import comes after a model was read in the same
                               ' session, so it must be refused with a message and change nothing.
                               StartImport("building.rcbx", legacy:=False)
                           End Sub)
        Assert.Equal({Refused}, Messages)
        Assert.Equal(before, Snapshot(doc))

        Dim saved = NewDocument()
        ' A non-empty PathName makes the document count as saved, and the import must be refused
        ' for it.
        saved.PathName = "/projects/tower.rvt"
        before = Snapshot(saved)
        AddInHost.Run(saved, Sub() StartImport("building.rcbx", legacy:=False))
        ' Messages is cleared at the start of each Run, so it holds only this run's message.
        Assert.Equal({Refused}, Messages)
        Assert.Equal(before, Snapshot(saved))
    End Sub

    <Fact>
    Public Sub Start_Import_changes_nothing_when_the_dialog_is_cancelled_or_the_file_is_not_rcbx()
        Dim doc = NewDocument()
        Dim before = Snapshot(doc)
        Dim other = Path.GetTempFileName()
        File.WriteAllText(other, "BUILDING 2000" & vbLf & "#" & vbLf)
        AddInHost.Run(doc, Sub()
                               ' Nothing makes AddInHost cancel the file dialog; afterwards the
                               ' button and the group box must both be enabled.
                               StartImport(Nothing, legacy:=False)
                               Assert.True(Form1.ImportRCBButton.Enabled AndAlso Form1.GroupBox1.Enabled)
                               ' A BUILDING 2000 file offered with Legacy unchecked must be
                               ' refused.
                               StartImport(other, legacy:=False)
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        ' A single message: the cancelled dialog shows none.
        Assert.Equal({"File is not RCB data file."}, Messages)
        Assert.Equal(before, Snapshot(doc))
    End Sub

    ''' <summary>A copy of building.rcbx with one row replaced.</summary>
    Private Shared Function Changed(row As String, newRow As String) As String
        Dim file = Path.GetTempFileName()
        ' String.Replace changes every occurrence, and if row is not found the copy is unchanged.
        IO.File.WriteAllText(file, IO.File.ReadAllText(DataFile("building.rcbx")).Replace(row, newRow))
        Return file
    End Function

    <Fact>
    Public Sub A_wall_on_the_top_level_is_reported_and_the_rest_is_built()
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub()
                               ' Only the last field of W2's row changes, from 1 to 0.
                               StartImport(Changed("2,W2,6,0,6,5,0.25,0,2,3.5,0,100%,1", "2,W2,6,0,6,5,0.25,0,2,3.5,0,100%,0"), legacy:=False)
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                           End Sub)
        ' The failing wall gives one message with its number, and the import still reports
        ' success.
        Assert.Equal({"Creating wall failed: wall no. 2"}, Messages)
        ' Only W1's wall type is left.
        Assert.Equal("MC_WALL_200", Elements(Of Wall)(doc).Single().WallType.Name)
        Assert.Single(Elements(Of Floor)(doc))
    End Sub

    <Fact>
    Public Sub A_read_error_rolls_the_whole_import_back()
        Dim doc = NewDocument()
        Dim before = Snapshot(doc)
        AddInHost.Run(doc, Sub()
                               ' An x in place of a coordinate makes the reader fail.
                               StartImport(Changed("2,W2,6,0,6,5,", "2,W2,6,0,x,5,"), legacy:=False)
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        Assert.Single(Messages)
        ' After a read error the document is back as it was, with no element kept.
        Assert.Equal(before, Snapshot(doc))
    End Sub

    <Fact>
    Public Sub A_slab_without_profile_leaves_the_pressure_loads_of_the_next_slab()
        ' Twenty fields of 0 make a pressure row whose values are all zero.
        Dim zeros = String.Join(",", Enumerable.Repeat("0", 20))
        ' The edits insert a slab S0 with its own mesh group ahead of S1 and give it the profile
        ' entry 1,0. They move S1 and its profile row to index 2 and put the zero pressure row
        ' first.
        Dim file = Changed("SLAB Mesh Group" & vbLf & "1" & vbLf, String.Join(vbLf, "SLAB PANELS 2009", "1", "1,4,S0,0,0,6,0,6,5,0,5,0.2,0,2,0,0,1,1", "#",
                                                                        "SLAB Mesh Group", "2", "1,S0,0.2,0,2,0,0,1,3,2.5,1", ""))
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("SLAB Mesh Group Profile" & vbLf, "SLAB Mesh Group Profile" & vbLf & "1,0" & vbLf).Replace("1,S1,", "2,S1,").Replace("1,2" & vbLf & "4,2,2", "2,2" & vbLf & "4,2,2") _
                             .Replace("MESH GROUP PRESSURE" & vbLf & "1" & vbLf, "MESH GROUP PRESSURE" & vbLf & "1" & vbLf & "1," & zeros & vbLf))
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub() StartImport(file, legacy:=False))
        ' Both slabs become floors, and two area loads are still made, as many as the unedited
        ' file gives.
        Assert.Equal(2, Elements(Of Floor)(doc).Count)
        Assert.Equal(2, Elements(Of AreaLoad)(doc).Count)
    End Sub

    <Fact>
    Public Sub Walls_columns_and_slabs_of_material_type_0_are_built_with_their_panels()
        ' For W1, C1 and S1 the field after the first 0 following the sizes changes from 2 to 0;
        ' the later Replace calls edit the column and the slab the same way.
        Dim file = Changed("1,W1,0,0,0,5,0.2,0,2,", "1,W1,0,0,0,5,0.2,0,0,")
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("1,C1,3,0,0,0.4,0.6,30,0,2,", "1,C1,3,0,0,0.4,0.6,30,0,0,").Replace("1,S1,0.2,0,2,", "1,S1,0.2,0,0,"))
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub() StartImport(file, legacy:=False))
        Assert.Empty(Messages)
        Dim assoc = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(doc)
        Dim made = Elements(Of Wall)(doc).Cast(Of Element).Concat(Elements(Of Floor)(doc)).Concat(Elements(Of FamilyInstance)(doc).Where(Function(i) i.StructuralType = StructuralType.Column)).ToList()
        ' Two walls, one floor and two columns make five elements.
        Assert.Equal(5, made.Count)
        ' Each of the five must still have an analytical element associated with it.
        Assert.All(made, Sub(e) Assert.NotEqual(ElementId.InvalidElementId, assoc.GetAssociatedElementId(e.Id)))
    End Sub

End Class
