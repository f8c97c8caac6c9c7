Imports Autodesk.Revit.DB.Structure

''' <summary>J1 and J3: "Start Import" with an .rcbx file, and the checks on the way.</summary>
Public Class RcbxImportTests

    Private Shared Function Material(e As Element) As String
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
        Dim assoc = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(doc)

        Assert.Equal({"Ground Floor 0", "First Floor 3.5", "Roof 7"}, Elements(Of Level)(doc).OrderBy(Function(l) l.Elevation).Select(Function(l) l.Name & " " & Metres(l.Elevation)))
        Dim firstFloor = Named(Of Level)(doc, "First Floor").Id

        Dim mat = Named(Of Autodesk.Revit.DB.Material)(doc, "Branorio_MaterialC32")
        Assert.Equal(30000000.0 * 0.3048, mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD1).AsDouble(), 0)
        Assert.Equal(0.2, mat.get_Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD1).AsDouble(), 6)

        Dim walls = Elements(Of Wall)(doc).OrderBy(Function(w) w.Name).ToList()
        Assert.Equal({"MC_WALL_200 Ground Floor (0,0,0)-(0,5,0) 0.2", "MC_WALL_250 First Floor (6,0,0)-(6,5,0) 0.25"},
                     walls.Select(Function(w) w.WallType.Name & " " & ElementName(doc, w.LevelId) & " " & Metres(CType(w.Location, LocationCurve).Curve) & " " & Metres(w.WallType.GetCompoundStructure().GetLayers()(0).Width)))
        For Each w In walls
            Assert.Equal(3.5, Metres(w.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble()))
            Assert.Equal("Branorio_MaterialC32", Material(w))
            Assert.Equal(mat.Id, w.WallType.GetCompoundStructure().GetLayers()(0).MaterialId)
            Assert.IsType(Of AnalyticalPanel)(doc.GetElement(assoc.GetAssociatedElementId(w.Id)))
        Next

        Dim instances = Elements(Of FamilyInstance)(doc)
        Dim beams = instances.Where(Function(i) i.StructuralType = StructuralType.Beam).OrderBy(Function(b) b.Name).ToList()
        Assert.Equal({"MC_BEAM_300-500 (0,0,3.5)-(6,0,3.5) 0.3x0.5", "MC_BEAM_300-600 (0,5,3.5)-(6,5,3.5) 0.3x0.6"},
                     beams.Select(Function(b) b.Symbol.Name & " " & Metres(CType(b.Location, LocationCurve).Curve) & " " & Metres(b.Symbol.LookupParameter("b").AsDouble()) & "x" & Metres(b.Symbol.LookupParameter("h").AsDouble())))
        Assert.All(beams, Sub(b) Assert.Equal(firstFloor, b.LevelId))

        Dim c1 = instances.Single(Function(i) i.Symbol.Name = "C1")
        Assert.Equal("Concrete-Rectangular-Column", c1.Symbol.FamilyName)
        Assert.Equal({0.4, 0.6}, {Metres(c1.Symbol.LookupParameter("b").AsDouble()), Metres(c1.Symbol.LookupParameter("h").AsDouble())})
        Assert.Equal("(3,0,0)", Metres(CType(c1.Location, LocationPoint).Point))
        Assert.Equal(Math.PI / 6, CType(c1.Location, LocationPoint).Rotation, 5)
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
        Assert.Same(floor, opening.Host)
        Assert.Equal("(2,2,3.5)-(3,2,3.5)", Metres(opening.BoundaryCurves.Cast(Of Curve).First()))
        Dim panel = CType(doc.GetElement(assoc.GetAssociatedElementId(floor.Id)), AnalyticalPanel)
        Assert.Single(panel.GetAnalyticalOpeningsIds())

        Dim lineLoads = Elements(Of LineLoad)(doc)
        Assert.Equal({"(1,1,3.5)-(5,1,3.5) -10000 Dead Load", "(1,4,3.5)-(5,4,3.5) -5000 Live Load"},
                     lineLoads.Select(Function(l) Metres(l.StartPoint) & "-" & Metres(l.EndPoint) & " " & l.ForceVector1.Z & " " & ElementName(doc, l.LoadCaseId)))
        Dim pointLoads = Elements(Of PointLoad)(doc)
        Assert.Equal({"(4.5,2.5,3.5) -65617 Dead Load", "(1.5,3.5,3.5) -49213 LoadCase12"},
                     pointLoads.Select(Function(p) Metres(p.Point) & " " & Math.Round(p.ForceVector.Z) & " " & ElementName(doc, p.LoadCaseId)))
        Dim pressures = Elements(Of AreaLoad)(doc)
        Assert.Equal({"-457.2 Dead Load", "-762 Live Load"}, pressures.Select(Function(a) Math.Round(a.ForceVector1.Z, 1) & " " & ElementName(doc, a.LoadCaseId)))
        Assert.All(lineLoads.Cast(Of LoadBase).Concat(pointLoads).Concat(pressures), Sub(l) Assert.Equal(panel.Id, l.HostElementId))

        Assert.Equal(20, Elements(Of LoadCase)(doc).Count)
        Assert.Contains("Strength 1.2G+1.5Q", Elements(Of LoadCombination)(doc).Select(Function(c) c.Name))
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
                               StartImport("building.rcbx", legacy:=False)
                           End Sub)
        Assert.Equal({Refused}, Messages)
        Assert.Equal(before, Snapshot(doc))

        Dim saved = NewDocument()
        saved.PathName = "/projects/tower.rvt"
        before = Snapshot(saved)
        AddInHost.Run(saved, Sub() StartImport("building.rcbx", legacy:=False))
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
                               StartImport(Nothing, legacy:=False)
                               Assert.True(Form1.ImportRCBButton.Enabled AndAlso Form1.GroupBox1.Enabled)
                               StartImport(other, legacy:=False)
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        Assert.Equal({"File is not RCB data file."}, Messages)
        Assert.Equal(before, Snapshot(doc))
    End Sub

    <Fact>
    Public Sub An_error_while_creating_elements_rolls_the_whole_import_back()
        ' A wall on the top level has no level above it, so creating it throws.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, IO.File.ReadAllText(DataFile("building.rcbx")).Replace("2,W2,6,0,6,5,0.25,0,2,3.5,0,100%,1", "2,W2,6,0,6,5,0.25,0,2,3.5,0,100%,0"))
        Dim doc = NewDocument()
        Dim before = Snapshot(doc)
        AddInHost.Run(doc, Sub()
                               StartImport(file, legacy:=False)
                               Assert.NotEqual("Import successful.", Form1.RichTextBox1.Text)
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        Assert.Empty(Messages)
        Assert.Equal(before, Snapshot(doc))
    End Sub

End Class
