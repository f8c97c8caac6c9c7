Imports Autodesk.Revit.DB.Structure

''' <summary>"Start Import" with the Legacy box checked reads a "BUILDING 2000" .rcb file.</summary>
Public Class RcbImportTests

    <Fact>
    Public Sub Start_Import_builds_the_legacy_rcb_model_in_the_document()
        Dim doc = NewDocument()
        AddInHost.Run(doc, Sub()
                               ' legacy:=True sends the Data file through the BUILDING 2000
                               ' reader.
                               StartImport("building.rcb", legacy:=True)
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                           End Sub)
        ' Messages holds every message box shown during the run, so an empty list means no warning
        ' or error appeared.
        Assert.Empty(Messages)

        ' The collector's order is not asserted, so levels are sorted by elevation; Metres rounds
        ' feet × 0.3048 to 3 places, as 11.4829 ft gives 3.5.
        Assert.Equal({"Ground Floor 0", "First Floor 3.5", "Roof 7"}, Elements(Of Level)(doc).OrderBy(Function(l) l.Elevation).Select(Function(l) l.Name & " " & Metres(l.Elevation)))
        ' The height is read from the wall's user height parameter: 3.5 m for both walls.
        Assert.Equal({"MC_WALL_200 Ground Floor (0,0,0)-(0,5,0) 3.5", "MC_WALL_250 First Floor (6,0,0)-(6,5,0) 3.5"},
                     Elements(Of Wall)(doc).Select(Function(w) w.WallType.Name & " " & ElementName(doc, w.LevelId) & " " & Metres(CType(w.Location, LocationCurve).Curve) & " " & Metres(w.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble())))
        Dim instances = Elements(Of FamilyInstance)(doc)
        Assert.Equal({"MC_BEAM_300-500 First Floor (0,0,3.5)-(6,0,3.5)", "MC_BEAM_300-600 First Floor (0,5,3.5)-(6,5,3.5)"},
                     instances.Where(Function(i) i.StructuralType = StructuralType.Beam).Select(Function(b) b.Symbol.Name & " " & ElementName(doc, b.LevelId) & " " & Metres(CType(b.Location, LocationCurve).Curve)))
        ' Both columns are expected at Z 0, though C2's level is First Floor; b is the type's b
        ' parameter, 0.4 and 0.5 m.
        Assert.Equal({"C1 Concrete-Rectangular-Column Ground Floor (3,0,0) 0.4", "C2 Concrete-Round-Column First Floor (3,5,0) 0.5"},
                     instances.Where(Function(i) i.StructuralType = StructuralType.Column).Select(Function(c) c.Symbol.Name & " " & c.Symbol.FamilyName & " " & ElementName(doc, c.LevelId) & " " & Metres(CType(c.Location, LocationPoint).Point) & " " & Metres(c.Symbol.LookupParameter("b").AsDouble())))

        ' S2 repeats a corner: it is kept as a triangle.
        Assert.Equal({"MC_FLOOR_200 0.2 First Floor (0,0,3.5) (6,0,3.5) (6,5,3.5) (0,5,3.5)", "MC_FLOOR_200 0.2 Ground Floor (0,0,0) (6,0,0) (6,5,0)"},
                     Elements(Of Floor)(doc).Select(Function(f) f.FloorType.Name & " " & Metres(f.FloorType.GetCompoundStructure().GetLayers()(0).Width) & " " & ElementName(doc, f.LevelId) & " " & Metres(f.Profile.Single())))

        Dim lineLoad = Elements(Of LineLoad)(doc).Single()
        ' The file's 10 on this load comes back as a downward Z of -10000.
        Assert.Equal("(1,1,3.5)-(5,1,3.5) -10000 Dead Load", Metres(lineLoad.StartPoint) & "-" & Metres(lineLoad.EndPoint) & " " & lineLoad.ForceVector1.Z & " " & doc.GetElement(lineLoad.LoadCaseId).Name)
        Dim pointLoad = Elements(Of PointLoad)(doc).Single()
        ' 20 kN is 20000 N, and 20000 / 0.3048 ≈ 65616.8 rounds to 65617, since Revit keeps forces
        ' in foot-based units.
        Assert.Equal("(4.5,2.5,3.5) -65617 Live Load", Metres(pointLoad.Point) & " " & Math.Round(pointLoad.ForceVector.Z) & " " & doc.GetElement(pointLoad.LoadCaseId).Name)
        ' The labels remain in the module arrays after the run ends.
        Assert.Equal("B1 S1 S2", BEAMS(1).label & " " & SLABS(1).label & " " & SLABS(2).label)
    End Sub

    <Fact>
    Public Sub A_file_without_BUILDING_2000_is_refused_and_creates_nothing()
        Dim doc = NewDocument()
        Dim before = Snapshot(doc)
        ' The .rcbx file does not start with BUILDING 2000, so the legacy reader refuses it.
        AddInHost.Run(doc, Sub() StartImport("building.rcbx", legacy:=True))
        Assert.Equal({"File is not R/C Building data file."}, Messages)
        ' An unchanged snapshot shows that no element was added or renamed and no level elevation
        ' changed.
        Assert.Equal(before, Snapshot(doc))
    End Sub

    <Fact>
    Public Sub A_short_material_row_is_read_and_a_file_cut_short_is_rolled_back_with_its_error()
        Dim shortRow = Path.GetTempFileName()
        ' The C32 material row loses its last two fields and keeps its label and modulus.
        File.WriteAllText(shortRow, File.ReadAllText(DataFile("building.rcb")).Replace("""C32"",""30000"",""0.2"",""24""", """C32"",""30000"""))
        Dim cut = Path.GetTempFileName()
        ' The copy stops just before the UNITS line, so the reader runs out of input partway
        ' through.
        File.WriteAllLines(cut, File.ReadAllLines(DataFile("building.rcb")).TakeWhile(Function(l) l <> "UNITS [m, KN, T]"))
        Dim doc = NewDocument()
        Dim before = Snapshot(doc)
        AddInHost.Run(doc, Sub()
                               StartImport(cut, legacy:=True)
                               ' After the failure the button is enabled again, so another import
                               ' can be started.
                               Assert.True(Form1.ImportRCBButton.Enabled)
                           End Sub)
        Assert.Single(Messages)
        ' Whatever was read before the cut leaves nothing in the document.
        Assert.Equal(before, Snapshot(doc))

        ' The same document takes the second import, so the failed first one must not block it.
        AddInHost.Run(doc, Sub()
                               StartImport(shortRow, legacy:=True)
                               Assert.Equal("Import successful.", Form1.RichTextBox1.Text)
                           End Sub)
        Assert.Empty(Messages)
        ' The short row still yields its label and E.
        Assert.Equal("C32 30000", BuildingMaterialTypes(1).label & " " & BuildingMaterialTypes(1).E)
    End Sub

End Class
