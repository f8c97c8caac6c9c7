Imports System.Drawing
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports RevitBranorioLink.Command
Imports RevitBranorioLink.MainForm
Imports RevitBranorioLink.Module_Declaration
Imports System.Collections.Generic

Partial Module Module_ReadElements


    ''' <summary>
    ''' useAnalytical chooses between analytical members and physical column family instances.
    ''' </summary>
    Sub readElements_Column()
        If useAnalytical Then
            readElements_Column_AnalyticalModel()
        Else
            readElements_Column_physical()
        End If
    End Sub
    ''' <summary>
    ''' Only members whose StructuralRole is column are read. Non-concrete members are logged and
    ''' skipped, and an exception while reading one member is logged as a Code error without
    ''' stopping the loop.
    ''' </summary>
    Private Sub readElements_Column_AnalyticalModel()
        Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_AnalyticalMember)
        Dim Collector As IList(Of Element) = New FilteredElementCollector(rvtDoc.Document).WherePasses(filter).ToElements

        Dim NProcess As Integer = 0
        Dim Ncount As Integer = Collector.Count

        For Each Elem As Element In Collector
            NProcess += 1
            ' The progress bar is updated only while it is visible.
            If Form1.ProgressBar1.Visible = True Then Call ProgressBarUpdate(NProcess, Ncount, Form1.ProgressBar1)

            Dim element_AnalyticalMember As AnalyticalMember = CType(Elem, AnalyticalMember)
            If element_AnalyticalMember IsNot Nothing Then
                ' Other analytical roles, such as beams and braces, are passed over without any
                ' error entry.
                If element_AnalyticalMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleColumn Then
                    'store material type in structure member properties
                    Dim materialID As ElementId = element_AnalyticalMember.MaterialId
                    Dim material_AnalyticalMember As Material = rvtDoc.Document.GetElement(materialID)

                    'if not concrete
                    If IsMaterialConcrete(material_AnalyticalMember) = False Then
                        Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, element_AnalyticalMember.Id.Value.ToString, ErrorDescription.NotConcrete, 0))
                        Nerror_Column += 1
                    Else
                        Try
                            'properties of analytical model of column type
                            readElements_Column_inner_AnalyticalModel(element_AnalyticalMember)
                        Catch ex As Exception
                            'show errors
                            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, Elem.Id.ToString, ErrorDescription.Code, 0))
                            Nerror_Column += 1
                        End Try
                    End If

                End If
            End If
        Next Elem

    End Sub

    ''' <summary>
    ''' Get column properties if it is an structure model
    ''' </summary>
    ''' <param name="elem"></param>
    Public Sub readElements_Column_inner_AnalyticalModel(ByRef elem As AnalyticalMember)
        Dim eId As Integer = elem.Id.Value

        'if element is neither line nor arc, error
        Dim elemCurve As Curve = elem.GetCurve
        ' Only straight lines or arcs are accepted; any other curve is logged as not_line_arc.
        If Not (TypeOf elemCurve Is Line OrElse TypeOf elemCurve Is Arc) Then
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.not_line_arc, 0))
            Nerror_Column += 1
            Exit Sub
        End If

        'check if it is vertical column
        Dim p1 As XYZ = elemCurve.GetEndPoint(0)
        Dim p2 As XYZ = elemCurve.GetEndPoint(1)
        Dim flag_notVerticalColumn As Boolean = False
        ' Verticality is tested in plan only, against the ZERO tolerance in Revit internal units
        ' (feet). Any plan offset beyond ZERO rejects the member.
        If Math.Abs(p1.X - p2.X) > ZERO OrElse Math.Abs(p1.Y - p2.Y) > ZERO Then flag_notVerticalColumn = True

        If flag_notVerticalColumn Then
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.notVerticalColumn, 0))
            Nerror_Column += 1
            Exit Sub
        End If

        Dim lowestLevel As Level = elem.Document.GetElement(elem.LookupParameter("Lowest Associated Level").AsElementId)
        Dim highestLevel As Level = elem.Document.GetElement(elem.LookupParameter("Highest Associated Level").AsElementId)

        ' Elevations are converted to metres and mapped to storey indices. noFloor is the absolute
        ' index difference, and one COLUMNS entry is written per storey spanned. For example,
        ' indices 2 and 5 give noFloor 3 and entries at levels 2, 3 and 4.
        Dim iFloor1 As Integer = GetLevelID_fromRLEVELS(UnitUtils.ConvertFromInternalUnits(lowestLevel.Elevation, UnitTypeId.Meters))
        Dim noFloor As Integer = Math.Abs(GetLevelID_fromRLEVELS(UnitUtils.ConvertFromInternalUnits(highestLevel.Elevation, UnitTypeId.Meters)) - iFloor1)

        'if both level is the same
        If iFloor1 = 0 OrElse ((Not lowestLevel Is Nothing AndAlso Not highestLevel Is Nothing) AndAlso lowestLevel.Id = highestLevel.Id) Then
            ' Reached when the first level maps to index 0 or both parameters name the same level.
            ' No storey span can be formed, so the member is logged and skipped.
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.not_proper_level, 0))
            Nerror_Column += 1
            Exit Sub
        End If

        'extract cross-section geometry information

        'corresponding common sectionuID
        Dim commonSectionID As ElementId = elem.SectionTypeId
        Dim commonSection As FamilySymbol = elem.Document.GetElement(commonSectionID)

        'check if geometry is circular or rectangular
        Dim geometryShape As Shape = -1 'if -1, shape is not determined yet
        ' Shape is first taken from the family name, case-insensitive in the current culture. It
        ' must contain "Column" and then "Rect" or "Round"; otherwise it stays -1 for geometry to
        ' decide.
        If commonSection.FamilyName.Contains("Column", StringComparison.CurrentCultureIgnoreCase) Then
            If commonSection.FamilyName.Contains("Rect", StringComparison.CurrentCultureIgnoreCase) Then
                geometryShape = Shape.Rectangular
            ElseIf commonSection.FamilyName.Contains("Round", StringComparison.CurrentCultureIgnoreCase) Then
                geometryShape = Shape.Circular
            End If
        End If

        'get out cross-section vertices
        Dim secPointF As List(Of PointF) = Nothing
        ' GetGeometryPts may set geometryShape through ByRef when it is still -1. A cylindrical
        ' face gives Circular, and four rectangle corners give Rectangular. Points come back in
        ' metres.
        secPointF = GetGeometryPts(commonSection.get_Geometry(rvtApp.Application.Create.NewGeometryOptions), geometryShape)

        'if breadth and depth are available
        Dim secBreadth As Double = -1
        Dim secDepth As Double = -1
        'search FamilyInstance parameters named "b" and "d"
        Dim parameter_breadth As New List(Of String)({"b", "column b", "w", "width"})
        If geometryShape <> Shape.Rectangular Then 'circular
            parameter_breadth.AddRange({"dia", "diameter", "column dia", "column diameter"})
        End If
        Dim parameter_depth As New List(Of String)({"h", "column h", "d", "depth", "column depth"})

        For Each eParam As Parameter In commonSection.Parameters

            If parameter_breadth.Any(Function(entry) eParam.Definition.Name = entry) Then
                secBreadth = Math.Round(UnitUtils.ConvertFromInternalUnits(eParam.AsDouble, UnitTypeId.Meters), 2)
            End If

            If parameter_depth.Any(Function(entry) eParam.Definition.Name = entry) Then
                secDepth = Math.Round(UnitUtils.ConvertFromInternalUnits(eParam.AsDouble, UnitTypeId.Meters), 2)
            End If
            ' Stops once both are positive; otherwise a later matching name would overwrite an
            ' earlier value.
            If secBreadth > 0 AndAlso secDepth > 0 Then Exit For
        Next

        'if no width or depth value
        'if cross-section is not shown as parameter
        'if it's circular column or rectangular with either breadth or depth is zero
        If geometryShape = -1 OrElse (((secBreadth <= 0 AndAlso secDepth <= 0) OrElse (geometryShape = Shape.Circular AndAlso Math.Max(secDepth, secBreadth) <= 0)) OrElse ((geometryShape = Shape.Rectangular AndAlso secBreadth <= 0) OrElse (geometryShape = Shape.Rectangular AndAlso secDepth <= 0))) Then
            'check secpointF value
            If Not secPointF Is Nothing AndAlso secPointF.Count > 0 Then
                ' Fallback used when the family parameters did not give usable dimensions. For a
                ' circular section, the larger X or Y gap between the first two vertices becomes
                ' the diameter.
                If geometryShape = Shape.Circular Then
                    '!!! diameter from secPointF has an issue when it is a circular column
                    'the secDepth might not be the right value
                    secDepth = Math.Round(Math.Max(Math.Abs(secPointF(0).X - secPointF(1).X), Math.Abs(secPointF(0).Y - secPointF(1).Y)), 2)
                ElseIf geometryShape = Nothing Then 'rectangular
                    'if rectangular of both breadth and depth are zero
                    Dim eLength As Double = Module_Numeric.get_distance_two_points_DP(secPointF(0).X, secPointF(0).Y, secPointF(1).X, secPointF(1).Y)
                    ' Side lengths from vertices 0-1 and 1-2; breadth takes the longer and depth
                    ' the shorter. For example, (0,0), (0.6,0), (0.6,0.3) gives breadth 0.6 and
                    ' depth 0.3. At least three points are needed here.
                    Dim eHeight As Double = Module_Numeric.get_distance_two_points_DP(secPointF(1).X, secPointF(1).Y, secPointF(2).X, secPointF(2).Y)
                    secBreadth = Math.Round(Math.Max(eLength, eHeight), 2)
                    secDepth = Math.Round(Math.Min(eLength, eHeight), 2)
                Else
                    'If secPointF is complex and have either breadth/depth zero
                    'the case is not covered
                    geometryShape = Shape.Complex

                End If
            Else
                'error -> cross-section dimensions
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.NotRectangular, 0))
                ' No vertices to fall back on, so the section is logged as NotRectangular.
                Nerror_Column += 1
                Exit Sub
            End If
        End If

        'check secShape again
        If geometryShape = -1 OrElse (((secBreadth <= 0 AndAlso secDepth <= 0) OrElse geometryShape = Shape.Circular AndAlso Math.Max(secDepth, secBreadth) <= 0) OrElse ((geometryShape = Shape.Rectangular AndAlso secBreadth <= 0) OrElse (geometryShape = Shape.Rectangular AndAlso secDepth <= 0))) Then
            ' Second check after the vertex fallback. A shape still -1, or both dimensions
            ' non-positive, is rejected even for Complex, so Complex passes only with at least one
            ' positive dimension.
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.NotRectangular, 0))
            Nerror_Column += 1
            Exit Sub
        End If

        'complex cross-section needs its vertices
        If geometryShape = Shape.Complex Then
            'check if secpointF is complex -> check if secPointF has value
            If secPointF Is Nothing OrElse secPointF.Count = 0 Then
                'error -> cross-section dimensions
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, elem.Id.Value.ToString, ErrorDescription.NotRectangular, 0))
                Nerror_Column += 1
                Exit Sub
            End If
        End If

        'check ROT considering fixed points rounding
        'positive value for CCW and negative for CW
        Dim rotAngle As Double = -elem.CrossSectionRotation * 180 / Math.PI

        ' CrossSectionRotation is in radians and is negated into degrees, e.g. 0.5236 rad gives
        ' -30. The vertices are rotated about the origin by that angle.
        TransformPoints_PointF(secPointF, rotAngle, 0, 0)

        'the upper node is smaller z-value than the lower node
        Dim Is_FlippedColumn As Boolean = False
        ' startReleaseType always comes from the lower end point and endReleaseType from the upper
        ' one, whichever way the curve runs. When p1 is higher, the start/end arguments to
        ' GetReleaseType are swapped.
        If p1.Z > p2.Z Then Is_FlippedColumn = True

        Dim startReleaseType As ReleaseType = elem.GetReleaseType(Not Is_FlippedColumn)
        Dim endReleaseType As ReleaseType = elem.GetReleaseType(Is_FlippedColumn)

        'material: assuming only concrete
        Dim materialID As ElementId = elem.MaterialId
        Dim material_AnalyticalMember As Material = rvtDoc.Document.GetElement(materialID)

        Dim poi As Double 'poisson ratio
        Dim ymod As Double 'young's modulus
        Dim gamma As Double 'unit weight
        Dim strength As Double 'strength
        Dim materialExtra As Double
        ' Material values are read once per member and reused for every storey entry below.
        ReadMaterialPro(rvtDoc.Document, material_AnalyticalMember, poi, ymod, gamma, strength, materialExtra)

        'increase depending on the number of floors
        For iFloor As Integer = 1 To noFloor
            ' NCOL is a running count shared across members, so COLUMNS must already hold every
            ' entry added here.
            NCOL += 1 'increase by 1

            'level of column (index)
            COLUMNS(NCOL).levelID = iFloor1 + (iFloor - 1)

            '-------------------------------------------------------------------
            'location, cross-section orientation, cross-section dimensions
            COLUMNS(NCOL).x = UnitUtils.ConvertFromInternalUnits(p1.X, UnitTypeId.Meters)
            COLUMNS(NCOL).y = UnitUtils.ConvertFromInternalUnits(p1.Y, UnitTypeId.Meters)
            COLUMNS(NCOL).Shape = geometryShape

            Select Case geometryShape
                Case Shape.Rectangular
                    COLUMNS(NCOL).A = secBreadth
                    COLUMNS(NCOL).B = secDepth

                Case Shape.Circular
                    COLUMNS(NCOL).A = Math.Max(secDepth, secBreadth)

                Case Shape.Complex

                    'NOTE: x: positive on the direction of local x (revit)
                    'case of non-one line | NoCurves=1
                    '.ncorner = number of vertex... different reading way
                    COLUMNS(NCOL).NoCurves = 1

                    Dim cornerCount As Integer = secPointF.Count

                    ' Arrays are sized one larger because entries are read from index 1. Index 0
                    ' is left unused, and only CurveArray(1) is filled.
                    ReDim COLUMNS(NCOL).CurveArray(cornerCount + 1)

                    'distance from node
                    COLUMNS(NCOL).CurveArray(1).ncorner = cornerCount
                    ReDim COLUMNS(NCOL).CurveArray(1).x(COLUMNS(NCOL).CurveArray(1).ncorner)
                    ReDim COLUMNS(NCOL).CurveArray(1).y(COLUMNS(NCOL).CurveArray(1).ncorner)

                    For itCorner As Integer = 0 To cornerCount - 1

                        ' Each corner is stored as the column position minus the rotated vertex,
                        ' both in metres.
                        COLUMNS(NCOL).CurveArray(1).x(itCorner + 1) = COLUMNS(NCOL).x - secPointF(itCorner).X
                        COLUMNS(NCOL).CurveArray(1).y(itCorner + 1) = COLUMNS(NCOL).y - secPointF(itCorner).Y

                    Next
            End Select

            'In IDEA, the column is slanted -> angle != 0 (only during export)
            COLUMNS(NCOL).Angle = rotAngle

            'start node is not pinned
            If Not startReleaseType = ReleaseType.Pinned AndAlso Not startReleaseType = ReleaseType.Pinned Then COLUMNS(NCOL).EndFixity = EndFixity.FixTop_FixBottom

            'both ends are pinned
            If startReleaseType = ReleaseType.Pinned AndAlso endReleaseType = ReleaseType.Pinned Then COLUMNS(NCOL).EndFixity = EndFixity.PinTop_PinBottom

            'only top node (start node) is free
            If startReleaseType = ReleaseType.Pinned AndAlso Not endReleaseType = ReleaseType.Pinned Then COLUMNS(NCOL).EndFixity = EndFixity.PinTop_FixBottom

            'only bottom node (end node) is free
            If Not startReleaseType = ReleaseType.Pinned AndAlso endReleaseType = ReleaseType.Pinned Then COLUMNS(NCOL).EndFixity = EndFixity.FixTop_PinBottom

            'material properties
            COLUMNS(NCOL).Material.Type = MaterialType.Concrete
            COLUMNS(NCOL).Material.Name = material_AnalyticalMember.Name

            'Youngs modulus
            COLUMNS(NCOL).Material.ModulusElasticity = ymod / (10 ^ 6 * factor_Foot2Meter)

            COLUMNS(NCOL).Material.Poisson = poi
            ' Unit weight is scaled by factor_UnitWeight.
            COLUMNS(NCOL).Material.UnitWeight = gamma * factor_UnitWeight

            ' Scaled the same way as the modulus, so strength and modulus end up in the same
            ' units.
            COLUMNS(NCOL).Material.Strength = strength / (10 ^ 6 * factor_Foot2Meter)

        Next iFloor
    End Sub


#Region "subprocedure"

    ''' <summary>
    ''' get cross-section vertices from the family geometry
    ''' </summary>
    ''' <param name="famGeometry"></param>
    ''' <param name="geometryShape"></param>
    ''' <returns></returns>
    Private Function GetGeometryPts(famGeometry As GeometryElement, ByRef geometryShape As Shape) As List(Of PointF)
        ' Returns Nothing when there is no geometry, no solid with faces, no planar face with edge
        ' loops, or too few points.
        If famGeometry Is Nothing Then Return Nothing

        'store geometry information involved in geometry information to get out cross-section
        Dim actualGeometrySolid As Solid = Nothing
        Dim solidFace As FaceArray = Nothing

        ' Only the first solid that has faces is used; any further solids are ignored.
        For Each geomObj As GeometryObject In famGeometry
            actualGeometrySolid = TryCast(geomObj, Solid)
            If actualGeometrySolid IsNot Nothing AndAlso actualGeometrySolid.Faces IsNot Nothing Then
                solidFace = actualGeometrySolid.Faces
                Exit For
            End If
        Next
        If actualGeometrySolid Is Nothing OrElse solidFace Is Nothing Then
            Return Nothing
        End If

        Dim geometryPlanarFace As PlanarFace = Nothing
        Dim solidEdgeArrArr As EdgeArrayArray = Nothing
        For Each curFace As Face In solidFace
            'if the geometry is circular geometry
            If geometryShape = -1 AndAlso TypeOf curFace Is CylindricalFace Then
                geometryShape = Shape.Circular
                If solidEdgeArrArr IsNot Nothing Then Exit For
            End If
            geometryPlanarFace = TryCast(curFace, PlanarFace)

            ' The edge loops of the first planar face found are kept, and only the first loop is
            ' read below.
            If geometryPlanarFace IsNot Nothing AndAlso geometryPlanarFace.EdgeLoops IsNot Nothing AndAlso solidEdgeArrArr Is Nothing Then
                solidEdgeArrArr = geometryPlanarFace.EdgeLoops
            End If

            If solidEdgeArrArr IsNot Nothing AndAlso geometryShape = Nothing Then Exit For
        Next

        If solidEdgeArrArr Is Nothing Then
            Return Nothing
        End If

        If Not solidEdgeArrArr Is Nothing AndAlso Not solidEdgeArrArr.IsEmpty Then

            Dim geometryPts As List(Of PointF) = New List(Of PointF)
            'rectangular cross-section -> just take first array for corner points
            Dim edgeArr As EdgeArray = solidEdgeArrArr(0)

            For Each curEdge As Edge In edgeArr
                Dim geometryCurve As Curve = curEdge.AsCurve
                Dim curveStPt As XYZ = geometryCurve.GetEndPoint(0)
                Dim ptx As Double = UnitUtils.ConvertFromInternalUnits(curveStPt.X, UnitTypeId.Meters)
                Dim pty As Double = UnitUtils.ConvertFromInternalUnits(curveStPt.Y, UnitTypeId.Meters)
                Dim newPt As New PointF(ptx, pty)
                ' Only the start point of each edge is kept, with Z dropped. Duplicates are
                ' removed by exact Single equality, so nearly equal points stay separate.
                If Not geometryPts.Contains(newPt) Then geometryPts.Add(newPt)
            Next

            'check if the cross-section is not circular but rectangular cross-section (if shape is not determined yet)
            If geometryShape = -1 AndAlso geometryPts.Count = 4 AndAlso CheckPtsIsRectangle(geometryPts.ToArray) Then
                geometryShape = Shape.Rectangular
            End If

            'consider circular cross-section -> just diameter
            If geometryPts.Count > 2 OrElse (geometryPts.Count = 2 AndAlso geometryShape = Shape.Circular) Then
                Return geometryPts

            Else
                Return Nothing
            End If
        Else
            'either not rectangular geometry or no geometry values
            Return Nothing
        End If

    End Function
#End Region

    Private Sub readElements_Column_physical()
        Dim listFilterFamilyInstance As IList(Of ElementFilter) = New List(Of ElementFilter)(2)
        listFilterFamilyInstance.Clear()
        listFilterFamilyInstance.Add(New ElementClassFilter(GetType(FamilyInstance))) '(1) family instance
        listFilterFamilyInstance.Add(New ElementCategoryFilter(BuiltInCategory.OST_Columns)) '(2)

        'if no elements in the category
        'try with the structural columns
        Dim Collector As IList(Of Element) = New FilteredElementCollector(rvtDoc.Document).WherePasses(New LogicalAndFilter(listFilterFamilyInstance)).ToElements

        ' Category fallback chain: OST_Columns, then OST_StructuralColumns, then column usage with
        ' concrete material. Each step runs only if the previous one found nothing.
        If Collector.Count = 0 Then
            'try with the structural columns
            listFilterFamilyInstance.Clear()
            listFilterFamilyInstance.Add(New ElementClassFilter(GetType(FamilyInstance))) '(1) family instance
            listFilterFamilyInstance.Add(New ElementCategoryFilter(BuiltInCategory.OST_StructuralColumns)) '(2)

            'if no elements in the category
            Collector = New FilteredElementCollector(rvtDoc.Document).WherePasses(New LogicalAndFilter(listFilterFamilyInstance)).ToElements
        End If

        If Collector.Count = 0 Then
            'try with the structural usage and concrete material
            listFilterFamilyInstance.Clear()
            listFilterFamilyInstance.Add(New StructuralInstanceUsageFilter(StructuralInstanceUsage.Column)) '(2)
            listFilterFamilyInstance.Add(New StructuralMaterialTypeFilter(StructuralMaterialType.Concrete))

            'if no elements in the category
            Collector = New FilteredElementCollector(rvtDoc.Document).WherePasses(New LogicalAndFilter(listFilterFamilyInstance)).ToElements

        End If




        Dim NProcess As Integer = 0
        Dim Ncount As Integer = 0

        For Each Elem As Element In Collector
            NProcess += 1
            If Form1.ProgressBar1.Visible = True Then Call ProgressBarUpdate(NProcess, Collector.Count, Form1.ProgressBar1)

            '[1] only concrete element will be analysed
            Dim elemMaterial As Material = GetMaterial(rvtDoc.Document, Elem)

            If Not elemMaterial Is Nothing Then
                ' The name check is for "Concrete" or "concrete" only. A column with no material
                ' is not rejected here and goes on to be read.
                If Not (elemMaterial.Name.Contains("Concrete") OrElse elemMaterial.Name.Contains("concrete")) Then
                    Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, Elem.Id.Value, ErrorDescription.NotConcrete, 0))
                    Nerror_Column += 1
                    Continue For
                End If
            End If


            'try to read as many as possible
            Try


                'properties of _column
                readElements_Column_inner(Elem, Ncount)


            Catch ex As Exception

                'display error of this member
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.StructureColumn, Elem.Id.ToString, ErrorDescription.Code, 0))
                Nerror_Column += 1
            End Try

        Next
    End Sub

End Module
