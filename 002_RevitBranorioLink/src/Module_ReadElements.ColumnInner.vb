' Reads one Revit column instance into the shared COLUMNS array and takes its plan section from
' the coarse geometry. The section starts as the end points of its lines and is replaced by the
' vertices of the largest horizontal planar face of the first usable solid. The section is then
' typed as rectangular, as circular (by type or family name) or as complex (more than five
' points). Its size comes from the type parameters "b", "h" or "Col_dia", and is replaced by
' measured side lengths when exactly four corners with equal diagonals remain. Base and top levels
' are matched against LEVELS: equal level indices give one record, and a top index lower than the
' base index gives one record per level interval. Each record increments NCOL and the caller's
' icount, and any exception is logged to Errorlist as a geometry error for the element.
Imports System.Drawing
Imports Autodesk.Revit.DB

Partial Module Module_ReadElements

    '######################################################################################################################
    '   get COLUMNS data
    '######################################################################################################################
    Private Sub readElements_Column_inner(ByRef elem As Element, ByRef icount As Integer)
        ' The id is taken before the Try so the Catch at the end can still report which element
        ' failed.
        Dim id As Integer = elem.Id.Value
        Try
            'Load geometry
            '----------------
            Dim geoOptions = Command.rvtApp.Application.Create.NewGeometryOptions
            ' Geometry is requested at coarse detail, and every outline read below comes from that
            ' representation.
            geoOptions.DetailLevel = ViewDetailLevel.Coarse
            Dim geometryElement As GeometryElement = elem.get_Geometry(geoOptions)
            ' An unmodified instance wraps its geometry in a GeometryInstance, so its instance
            ' geometry is read instead.
            For Each geoObj As GeometryObject In geometryElement
                If TypeOf geoObj Is GeometryInstance Then
                    geometryElement = CType(geoObj, GeometryInstance).GetInstanceGeometry()
                    ' Only the first GeometryInstance is unwrapped. The passes below then walk its
                    ' geometry instead of the element's own.
                    Exit For
                End If
            Next
            Dim PointSet() As PointF = Nothing
            Dim Npoint As Integer = 0
            Dim Is_Rectangular = True
            ' The element must be a FamilyInstance. Any other element raises here and is logged by
            ' the Catch as a geometry error.
            Dim INPUT = CType(elem, FamilyInstance)
            Dim IS_CIRCLE As Boolean = False
            ' Contains is case-sensitive, so only the listed spellings count, and a name with
            ' "round" in lower case is not detected. A match marks the section circular whatever
            ' its geometry is.
            If INPUT.Symbol.Name.Contains("ROUND") OrElse INPUT.Symbol.Name.Contains("Round") OrElse INPUT.Symbol.Name.Contains("Circular") OrElse
               INPUT.Symbol.Name.Contains("CIRCULAR") OrElse INPUT.Symbol.Family.Name.Contains("ROUND") OrElse INPUT.Symbol.Family.Name.Contains("Round") OrElse
               INPUT.Symbol.Family.Name.Contains("CIRCULAR") OrElse INPUT.Symbol.Family.Name.Contains("Circular") Then
                Is_Rectangular = False
                IS_CIRCLE = True
            End If
            Dim num_line = 0
            Dim IsComplex = 0
            ' First pass: the tessellated points of each Line, which for a straight line are its
            ' two end points, are appended to PointSet. The first Arc stops the pass and marks the
            ' section non-rectangular, and the points gathered before it are kept.
            For Each geoObj As GeometryObject In geometryElement
                If TypeOf geoObj Is Line Then
                    num_line = num_line + 1
                    For Each point As XYZ In CType(geoObj, Curve).Tessellate()
                        'store points
                        Call InsertPoint2PointSet(Npoint, PointSet, point.X, point.Y)
                    Next
                End If
                If TypeOf geoObj Is Arc Then
                    Is_Rectangular = False

                    Exit For
                End If
            Next
            ' Second pass, run only for sections still rectangular or named circular: the outline
            ' is replaced by the vertices of the largest horizontal planar face.
            If Is_Rectangular Or IS_CIRCLE Then
                For Each geoObj As GeometryObject In geometryElement
                    If TypeOf geoObj Is Solid Then
                        Dim solid As Solid = CType(geoObj, Solid)
                        ' Solids with no faces or no edges are skipped. The first solid that
                        ' passes is the only one examined, because both branches below leave the
                        ' loop.
                        If solid Is Nothing Or solid.Faces.Size < 1 Or solid.Edges.Size < 1 Then Continue For
                        '  Collect all faces
                        ' Find the biggest face
                        Dim vBiggestArea As Double = 0
                        For Each face As Face In solid.Faces
                            Dim planarFace As PlanarFace = TryCast(face, PlanarFace)
                            If planarFace Is Nothing Then Continue For
                            ' A face counts as horizontal when its normal, rounded to 4 decimals,
                            ' is (0, 0, 1) or (0, 0, -1). Side faces are ignored.
                            If Not (Math.Round(planarFace.FaceNormal.X, 4) = 0 And Math.Round(planarFace.FaceNormal.Y, 4) = 0 And (Math.Round(planarFace.FaceNormal.Z, 4) = 1 Or Math.Round(planarFace.FaceNormal.Z, 4) = -1)) Then Continue For
                            ' Equal or smaller areas are skipped, so when two faces have the same
                            ' area the first one found is kept.
                            If planarFace.Area <= vBiggestArea Then Continue For
                            ' triangulate the biggest face
                            Dim mesh As Mesh = face.Triangulate()
                            vBiggestArea = planarFace.Area
                            ' PointSet and Npoint are reset so the set holds only the vertices of
                            ' the current largest face, not those of earlier faces or of the line
                            ' pass.
                            PointSet = Nothing
                            Npoint = 0
                            For Each vertice As XYZ In mesh.Vertices
                                Call InsertPoint2PointSet(Npoint, PointSet, vertice.X, vertice.Y)
                            Next
                        Next
                        ' Five or fewer points count as a simple section, and more points mark it
                        ' complex. If no horizontal face was found, this count is the one left by
                        ' the line pass.
                        If Npoint <= 5 Then
                            Exit For
                        Else
                            IsComplex = 1
                            Exit For
                        End If
                    End If
                Next
            End If

            ' With no points from either pass, the column is skipped silently: nothing is added to
            ' COLUMNS and no error is logged.
            If PointSet Is Nothing Then Exit Sub

            ' The outline and its count go to SimplifyColumnSection before any shape test. Every
            ' test below reads PointSet and Npoint as they stand after that call.
            Call SimplifyColumnSection(PointSet, Npoint)
            'check if the column cross section is rectangu;lar after simplifying
            If Npoint = 4 And IsComplex = 1 Then
                ' A complex section left with four corners that is_rectangle accepts is
                ' reclassified as a plain rectangle.
                If is_rectangle(PointSet, Npoint) Then
                    Is_Rectangular = True
                    IsComplex = 0
                End If
            End If
            ' A circular name wins over the point count; a round face triangulated into many
            ' vertices would otherwise be complex.
            If IS_CIRCLE Then
                IsComplex = 0
            End If
            Dim LevelBase As Level = Nothing
            ' A missing level parameter or a failed lookup leaves the level as Nothing instead of
            ' ending the read.
            Try
                LevelBase =
                    Command.rvtDoc.Document.GetElement(elem.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM).AsElementId())
            Catch ex As Exception
                LevelBase = Nothing
            End Try

            Dim LevelTop As Level = Nothing
            Try
                LevelTop = Command.rvtDoc.Document.GetElement(elem.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId())
            Catch ex As Exception
                LevelTop = Nothing
            End Try

            ' When the base or top level is missing both indices stay 0, so the column is recorded
            ' as a single element.
            Dim IDTop = 0, IDBase = 0
            ' Both Revit elevations are scaled by factor_Foot2Meter and compared with LEVELS
            ' within ZERO. If several entries match, the last index wins, and an elevation with no
            ' match leaves its index at 0.
            If Not LevelBase Is Nothing And Not LevelTop Is Nothing Then
                For ID_LEVEL As Integer = 1 To NLEVEL
                    If Math.Abs(LEVELS(ID_LEVEL).Elevation - LevelTop.Elevation * factor_Foot2Meter) <= ZERO Then
                        IDTop = ID_LEVEL
                    End If
                    If Math.Abs(LEVELS(ID_LEVEL).Elevation - LevelBase.Elevation * factor_Foot2Meter) <= ZERO Then
                        IDBase = ID_LEVEL
                    End If
                Next
            End If
            ' Release parameters are matched by exact name and read as integers. Only the values 0
            ' and 1 are mapped to an end fixity further down.
            Dim BeamStart_Release = 0, BeamEnd_Release = 0
            For Each param As Parameter In elem.Parameters
                Select Case param.Definition.Name
                    Case "Top Release"
                        BeamEnd_Release = param.AsInteger
                    Case "Bottom Release"
                        BeamStart_Release = param.AsInteger
                End Select
            Next
            ' One record is written when both indices are equal. This covers the same level at top
            ' and base, and also the case where either level is missing or unmatched, since both
            ' indices then stay 0.
            If IDTop = IDBase Then
                NCOL = NCOL + 1
                icount = icount + 1
                Dim sectionOutline As ClosedLine_Structure
                ' The outline arrays are 1-based: index i holds PointSet(i - 1) scaled by
                ' factor_Foot2Meter, and slot 0 is unused.
                ReDim sectionOutline.x(Npoint), sectionOutline.y(Npoint)

                For i = 1 To Npoint
                    sectionOutline.x(i) = PointSet(i - 1).X * factor_Foot2Meter
                    sectionOutline.y(i) = PointSet(i - 1).Y * factor_Foot2Meter
                Next
                sectionOutline.ncorner = Npoint
                Dim xlocal As Single, ylocal As Single
                ' The centroid of the outline becomes the column position. For complex sections it
                ' is recomputed from CurveArray below.
                Call sectionOutline.GetCentroid(xlocal, ylocal)
                COLUMNS(NCOL).x = xlocal
                COLUMNS(NCOL).y = ylocal
                COLUMNS(NCOL).label = INPUT.Name
                'save closed curve array
                If IsComplex = 1 Then
                    ' A complex section keeps its full outline as one closed curve, together with
                    ' each corner's offset from the centroid in xrelative and yrelative.
                    COLUMNS(NCOL).NoCurves = 1
                    ReDim COLUMNS(NCOL).CurveArray(1)
                    COLUMNS(NCOL).CurveArray(1).ncorner = Npoint
                    ReDim COLUMNS(NCOL).CurveArray(1).x(Npoint), COLUMNS(NCOL).CurveArray(1).y(Npoint)
                    For i = 1 To Npoint
                        COLUMNS(NCOL).CurveArray(1).x(i) = PointSet(i - 1).X * factor_Foot2Meter
                        COLUMNS(NCOL).CurveArray(1).y(i) = PointSet(i - 1).Y * factor_Foot2Meter
                    Next
                    ' The centroid is recomputed from CurveArray, and the relative offsets below
                    ' are measured from that point.
                    Call COLUMNS(NCOL).CurveArray(1).GetCentroid(xlocal, ylocal)
                    COLUMNS(NCOL).x = xlocal
                    COLUMNS(NCOL).y = ylocal
                    ReDim COLUMNS(NCOL).CurveArray(1).xrelative(COLUMNS(NCOL).CurveArray(1).ncorner)
                    ReDim COLUMNS(NCOL).CurveArray(1).yrelative(COLUMNS(NCOL).CurveArray(1).ncorner)
                    For i = 1 To COLUMNS(NCOL).CurveArray(1).ncorner
                        COLUMNS(NCOL).CurveArray(1).xrelative(i) = COLUMNS(NCOL).CurveArray(1).x(i) - xlocal
                        COLUMNS(NCOL).CurveArray(1).yrelative(i) = COLUMNS(NCOL).CurveArray(1).y(i) - ylocal
                    Next
                End If

                Dim LevelStart As Level = elem.Document.GetElement(elem.LevelId)
                ' Height is the Z extent of the bounding box of the whole geometry, not the
                ' distance between levels. The level ID comes from the elevation of the element's
                ' own LevelId.
                COLUMNS(NCOL).Height = (geometryElement.GetBoundingBox().Max.Z - geometryElement.GetBoundingBox().Min.Z) * factor_Foot2Meter
                COLUMNS(NCOL).levelID = GetLevelID_fromRLEVELS(LevelStart.Elevation * factor_Foot2Meter)
                Dim elemTypeInstance As Element = Command.rvtDoc.Document.GetElement(elem.GetTypeId())
                COLUMNS(NCOL).objectType = elemTypeInstance.Name

                'Get Parameter of Section
                Dim BeamParam_List(100) As String
                ' Type parameters give the first guess at the size: "b" sets A and "h" sets B, and
                ' a later parameter of the same name overwrites an earlier one. For circular
                ' sections "Col_dia" sets A to the diameter and B to 0 and ends the scan, so a b
                ' or h listed after it is not read. BeamParam_List holds at most 100 names; a type
                ' with more raises and is logged by the Catch.
                Dim i_param = 0
                Dim parameters As ParameterSet = elemTypeInstance.Parameters
                For Each param As Parameter In parameters
                    Dim paramName As String = param.Definition.Name
                    i_param = i_param + 1
                    BeamParam_List(i_param) = paramName
                    If paramName = "b" Then
                        COLUMNS(NCOL).A = CSng(param.AsDouble) * factor_Foot2Meter
                    End If
                    If paramName = "h" Then
                        COLUMNS(NCOL).B = CSng(param.AsDouble) * factor_Foot2Meter
                    End If
                    If IS_CIRCLE Then
                        If paramName = "Col_dia" Then
                            COLUMNS(NCOL).A = CSng(param.AsDouble) * factor_Foot2Meter
                            COLUMNS(NCOL).B = 0
                            Exit For
                        End If
                    End If
                Next
                ' Only four-corner sections are measured. Any other count keeps the parameter
                ' sizes and jumps straight to the shape checks.
                If Not Npoint = 4 Then GoTo CHECK_CROSS_SECTION_RECT
                ' The diagonals from corner 1 to 3 and from 2 to 4 must match within ZERO. A
                ' quadrilateral that fails this keeps the parameter sizes.
                Dim EdgeLength1 As Single = get_distance_two_points(sectionOutline.x(1), sectionOutline.y(1), sectionOutline.x(3), sectionOutline.y(3))
                Dim EdgeLength2 As Single = get_distance_two_points(sectionOutline.x(2), sectionOutline.y(2), sectionOutline.x(4), sectionOutline.y(4))
                If Math.Abs(EdgeLength1 - EdgeLength2) > ZERO Then GoTo CHECK_CROSS_SECTION_RECT
                Dim FloorList As List(Of Single) = New List(Of Single)
                For i As Int16 = 1 To 4
                    FloorList.Add(sectionOutline.y(i))
                Next
                ' From here nLowest counts the corners at the lowest y. The caller's running
                ' count in icount is left as it is.
                Dim minY As Single = MinValue(FloorList)
                ' Corners are compared with the lowest y by exact equality. ID_Str collects their
                ' indices, for example "1,2," for two corners on the bottom edge, and the trailing
                ' comma is removed next.
                Dim nLowest As Integer = 0
                Dim ID_Str As String = ""
                For i As Int16 = 1 To 4
                    If sectionOutline.y(i) = minY Then
                        nLowest = nLowest + 1
                        ID_Str += i.ToString + ","
                    End If
                Next
                ID_Str = ID_Str.Remove(ID_Str.Length - 1)
                ' Two or more corners at the lowest y mean an edge lies along x, so the side
                ' lengths are read from consecutive corners at GET_LENGTH. With exactly one,
                ' ID_Str is a single index and Val turns it into that corner number.
                If Not nLowest = 1 Then GoTo GET_LENGTH
                Dim AL(3) As Single
                Dim Lo(3) As Single
                Dim hash As New Hashtable()
                Dim index = 0
                ' For each other corner the key is AL / Lo, the cosine of the direction from the
                ' lowest corner, and the value is the corner index; SortedList orders the keys
                ' ascending. Example: lowest corner (0,0) and others at (4,3), (2.5,5) and
                ' (-1.5,2) give the keys 0.8, 0.447 and -0.6.
                For i2 As Int16 = 1 To 4
                    If i2 = Val(ID_Str) Then Continue For

                    index += 1
                    Lo(index) = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(i2), sectionOutline.y(i2))
                    AL(index) = sectionOutline.x(i2) - sectionOutline.x(Val(ID_Str))
                    hash.Add(AL(index) / Lo(index), i2)
                Next
                Dim SortedArray As IList
                SortedArray = New SortedList(hash).GetValueList()
                ' SortedArray(2) is the corner with the largest cosine and SortedArray(0) the one
                ' with the smallest; these are the two neighbours of the lowest corner. The middle
                ' one is the diagonal corner. In the example, Length1 = 5 to (4,3) and Length2 =
                ' 2.5 to (-1.5,2).
                Dim Length1 = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(SortedArray(2)), sectionOutline.y(SortedArray(2)))
                Dim Length2 = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(SortedArray(0)), sectionOutline.y(SortedArray(0)))
                ' Both lengths are rounded to three decimal places.
                Length1 = Math.Round(Length1 * 1000) / 1000
                Length2 = Math.Round(Length2 * 1000) / 1000

                ' Jumps over the edge-based fallback, which would otherwise overwrite these
                ' lengths.
                GoTo SAVE_COLUMN
GET_LENGTH:
                ' Fallback for a section with an edge along x: corner 1 to 2 and corner 2 to 3 are
                ' taken as the two sides. This relies on the corners being stored in order around
                ' the outline.
                Length1 = get_distance_two_points(sectionOutline.x(1), sectionOutline.y(1), sectionOutline.x(2), sectionOutline.y(2))
                Length2 = get_distance_two_points(sectionOutline.x(2), sectionOutline.y(2), sectionOutline.x(3), sectionOutline.y(3))
                Length1 = Math.Round(Length1 * 1000) / 1000
                Length2 = Math.Round(Length2 * 1000) / 1000
SAVE_COLUMN:
                ' The measured sides replace the parameter sizes in both the rotated and the
                ' axis-aligned case.
                COLUMNS(NCOL).Shape = Shape.Rectangular
                COLUMNS(NCOL).A = Length1
                COLUMNS(NCOL).B = Length2
CHECK_CROSS_SECTION_RECT:
                ' A zero B, as when only "b" or only "Col_dia" was found, makes the section square
                ' with side A before the shape is decided.
                If COLUMNS(NCOL).B = 0 Then
                    COLUMNS(NCOL).B = COLUMNS(NCOL).A
                End If
                COLUMNS(NCOL).Angle = 0

                ' A section that met an Arc or has a circular name is forced to B = 0, which the
                ' next test turns into Circular.
                If Is_Rectangular = False Then
                    COLUMNS(NCOL).B = 0
                End If
                If COLUMNS(NCOL).B = 0 Then
                    COLUMNS(NCOL).Shape = Shape.Circular
                Else
                    COLUMNS(NCOL).Shape = Shape.Rectangular
                    ' 999 marks an edge as not vertical. 0 marks edge P0-P1 (BETAx) or edge P1-P2
                    ' (BETAz) as vertical within ZERO, read from the simplified outline in
                    ' PointSet.
                    Dim BETAx As Single = 999, BETAz As Single = 999
                    If Math.Abs(PointSet(1).X * factor_Foot2Meter - PointSet(0).X * factor_Foot2Meter) <= ZERO Then
                        BETAx = 0
                    End If
                    If Math.Abs(PointSet(1).X * factor_Foot2Meter - PointSet(2).X * factor_Foot2Meter) <= ZERO Then
                        BETAz = 0
                    End If
                    ' Lcol1 is the length of edge P0-P1 and Lcol2 the length of edge P1-P2. They
                    ' decide which side A belongs to.
                    Dim Lcol1 As Single = get_distance_two_points(PointSet(0).X * factor_Foot2Meter, PointSet(0).Y * factor_Foot2Meter, PointSet(1).X * factor_Foot2Meter, PointSet(1).Y * factor_Foot2Meter)
                    Dim Lcol2 As Single = get_distance_two_points(PointSet(1).X * factor_Foot2Meter, PointSet(1).Y * factor_Foot2Meter, PointSet(2).X * factor_Foot2Meter, PointSet(2).Y * factor_Foot2Meter)
                    ' Axis-aligned case: the angle is 0, and A is swapped with B when needed so
                    ' that A equals the length of the edge running along x. Example: A = 0.3, B =
                    ' 0.6, P0-P1 vertical and Lcol2 = 0.6 give A = 0.6 and B = 0.3.
                    If BETAx = 0 Or BETAz = 0 Then
                        COLUMNS(NCOL).Angle = 0
                        If BETAx = 0 Then
                            If Math.Abs(Lcol2 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                            End If
                        End If
                        If BETAz = 0 Then
                            If Math.Abs(Lcol1 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                            End If
                        End If
                    Else
                        ' Rotated case: both x differences exceed ZERO, so the slopes are finite.
                        ' BETAx and BETAz are the slopes of P0-P1 and P1-P2 in degrees, and for
                        ' perpendicular edges one is positive and one negative. Example: P0 (0,0),
                        ' P1 (0.866,0.5) and P2 (0.616,0.933) give BETAx = 30 and BETAz = -60.
                        BETAx = 0
                        BETAz = 0
                        BETAx = Math.Atan((PointSet(1).Y * factor_Foot2Meter - PointSet(0).Y * factor_Foot2Meter) / (PointSet(1).X * factor_Foot2Meter - PointSet(0).X * factor_Foot2Meter)) * 180 / Math.PI
                        BETAz = Math.Atan((PointSet(1).Y * factor_Foot2Meter - PointSet(2).Y * factor_Foot2Meter) / (PointSet(1).X * factor_Foot2Meter - PointSet(2).X * factor_Foot2Meter)) * 180 / Math.PI

                        ' The positive slope gives the angle. If its edge is not A long, A and B
                        ' are swapped and the angle becomes 90 minus the slope. In the example
                        ' Lcol1 = 1, so A = 1 keeps 30, while A = 0.5 and B = 1 give a swap and an
                        ' angle of 60.
                        If BETAx > 0 Then
                            COLUMNS(NCOL).Angle = BETAx
                            If Math.Abs(Lcol1 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                                COLUMNS(NCOL).Angle = 90.0 - BETAx
                            End If
                        End If
                        If BETAz > 0 Then
                            COLUMNS(NCOL).Angle = BETAz
                            If Math.Abs(Lcol2 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                                COLUMNS(NCOL).Angle = 90.0 - BETAz
                            End If
                        End If
                    End If
                    ' The final angle is rounded to three decimal places.
                    COLUMNS(NCOL).Angle = Math.Round(COLUMNS(NCOL).Angle, 3)
                End If
                ' A circular name overrides every measured size and shape set above.
                If IS_CIRCLE Then
                    COLUMNS(NCOL).B = 0
                    COLUMNS(NCOL).Shape = Shape.Circular
                End If
                ' Complex outranks the rectangular or circular shape set above. Circular names
                ' cannot reach here as complex, because IsComplex was cleared for them.
                If IsComplex = 1 Then COLUMNS(NCOL).Shape = Shape.Complex
                ' Release pairs map to end fixity, with the top taken from "Top Release" and the
                ' bottom from "Bottom Release" (1 pinned, 0 fixed). Any other value leaves
                ' EndFixity as it was.
                If BeamEnd_Release = 0 And BeamStart_Release = 0 Then
                    COLUMNS(NCOL).EndFixity = EndFixity.FixTop_FixBottom
                End If
                If BeamEnd_Release = 1 And BeamStart_Release = 1 Then
                    COLUMNS(NCOL).EndFixity = EndFixity.PinTop_PinBottom
                End If
                If BeamEnd_Release = 1 And BeamStart_Release = 0 Then
                    COLUMNS(NCOL).EndFixity = EndFixity.PinTop_FixBottom
                End If
                If BeamEnd_Release = 0 And BeamStart_Release = 1 Then
                    COLUMNS(NCOL).EndFixity = EndFixity.FixTop_PinBottom
                End If
                'Loading material(Concrete or Steel)
                '-----------------------------------
                Dim Material_element As Autodesk.Revit.DB.Material = GetMaterial(Command.rvtDoc.Document, elem)
                ' Without a material, the record gets no material data but is still counted.
                If Not Material_element Is Nothing Then
                    Dim Material_Class_param As Parameter = Material_element.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_STRUCTURAL_ASSET)
                    Dim Poissons_ratio, Youngs_modulus, density As Double
                    Dim concrete_compressive_strength, shear_modulus As Double
                    ' ReadMaterialPro supplies the mechanical values. Modulus and strength are
                    ' divided by 10^6 * factor_Foot2Meter, and density is scaled by
                    ' factor_UnitWeight, before each is narrowed to Single.
                    ReadMaterialPro(Command.rvtDoc.Document, Material_element, Poissons_ratio, Youngs_modulus, density, concrete_compressive_strength, shear_modulus)
                    COLUMNS(NCOL).Material.Name = Material_element.Name
                    COLUMNS(NCOL).Material.ModulusElasticity =
                        CSng(Youngs_modulus / (10 ^ 6 * factor_Foot2Meter))
                    COLUMNS(NCOL).Material.Poisson = CSng(Poissons_ratio)
                    COLUMNS(NCOL).Material.UnitWeight = CSng(density * factor_UnitWeight)
                    ' The storage type of the structural asset parameter decides the class.
                    ' Integer or ElementId is read as concrete with a compressive strength. Double
                    ' is logged as a material error, but the record is kept. Any other storage type
                    ' leaves Type unchanged.
                    If Material_Class_param.StorageType = StorageType.Integer OrElse Material_Class_param.StorageType = StorageType.ElementId Then
                        COLUMNS(NCOL).Material.Type = MaterialType.Concrete
                        COLUMNS(NCOL).Material.Strength =
                            CSng(concrete_compressive_strength / (10 ^ 6 * factor_Foot2Meter))

                    ElseIf Material_Class_param.StorageType = StorageType.Double Then
                        ' The error carries NCOL so it can be tied to the record, which stays in
                        ' COLUMNS with an unknown material type.
                        Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Column, elem.Id.Value.ToString, ErrorDescription.MaterialClass, NCOL))
                        Nerror_Column = Nerror_Column + 1
                        COLUMNS(NCOL).Material.Type = MaterialType.NotKnown
                    End If
                End If
            End If
            ' Split case: one record is written per level interval from IDTop up to IDBase - 1,
            ' each spanning LEVELS(k) to LEVELS(k + 1). Example: IDTop = 2 and IDBase = 5 give
            ' three records, for k = 2, 3 and 4. When IDTop equals IDBase the loop does not run,
            ' and when IDTop is greater than IDBase neither branch records anything.
            For ID_LEVEL As Integer = IDTop To IDBase - 1
                NCOL = NCOL + 1
                icount = icount + 1
                Dim sectionOutline As ClosedLine_Structure
                ' Each segment rebuilds the same outline, position, label and complex curve as the
                ' single-record branch.
                ReDim sectionOutline.x(Npoint), sectionOutline.y(Npoint)

                For i = 1 To Npoint
                    sectionOutline.x(i) = PointSet(i - 1).X * factor_Foot2Meter
                    sectionOutline.y(i) = PointSet(i - 1).Y * factor_Foot2Meter
                Next
                sectionOutline.ncorner = Npoint
                Dim xlocal As Single, ylocal As Single
                Call sectionOutline.GetCentroid(xlocal, ylocal)
                COLUMNS(NCOL).x = xlocal
                COLUMNS(NCOL).y = ylocal
                COLUMNS(NCOL).label = INPUT.Name
                If IsComplex = 1 Then
                    COLUMNS(NCOL).NoCurves = 1
                    ReDim COLUMNS(NCOL).CurveArray(1)
                    COLUMNS(NCOL).CurveArray(1).ncorner = Npoint
                    ReDim COLUMNS(NCOL).CurveArray(1).x(Npoint), COLUMNS(NCOL).CurveArray(1).y(Npoint)
                    For i = 1 To Npoint
                        COLUMNS(NCOL).CurveArray(1).x(i) = PointSet(i - 1).X * factor_Foot2Meter
                        COLUMNS(NCOL).CurveArray(1).y(i) = PointSet(i - 1).Y * factor_Foot2Meter
                    Next
                    Call COLUMNS(NCOL).CurveArray(1).GetCentroid(xlocal, ylocal)
                    COLUMNS(NCOL).x = xlocal
                    COLUMNS(NCOL).y = ylocal
                    ReDim COLUMNS(NCOL).CurveArray(1).xrelative(COLUMNS(NCOL).CurveArray(1).ncorner)
                    ReDim COLUMNS(NCOL).CurveArray(1).yrelative(COLUMNS(NCOL).CurveArray(1).ncorner)
                    For i = 1 To COLUMNS(NCOL).CurveArray(1).ncorner
                        COLUMNS(NCOL).CurveArray(1).xrelative(i) = COLUMNS(NCOL).CurveArray(1).x(i) - xlocal
                        COLUMNS(NCOL).CurveArray(1).yrelative(i) = COLUMNS(NCOL).CurveArray(1).y(i) - ylocal
                    Next
                End If
                ' Height and level come from LEVELS, whose elevations are already in the scaled
                ' units, so no factor is applied here.
                COLUMNS(NCOL).Height = Math.Abs(LEVELS(ID_LEVEL + 1).Elevation - LEVELS(ID_LEVEL).Elevation)
                COLUMNS(NCOL).levelID = GetLevelID_fromRLEVELS(LEVELS(ID_LEVEL).Elevation)
                Dim elemTypeInstance As Element = Command.rvtDoc.Document.GetElement(elem.GetTypeId())
                COLUMNS(NCOL).objectType = elemTypeInstance.Name
                Dim BeamParam_List(100) As String
                Dim i_param = 0
                Dim parameters As ParameterSet = elemTypeInstance.Parameters
                For Each param As Parameter In parameters
                    Dim paramName As String = param.Definition.Name
                    i_param = i_param + 1
                    BeamParam_List(i_param) = paramName
                    If paramName = "b" Then
                        COLUMNS(NCOL).A = CSng(param.AsDouble) * factor_Foot2Meter
                    End If
                    If paramName = "h" Then
                        COLUMNS(NCOL).B = CSng(param.AsDouble) * factor_Foot2Meter
                    End If
                    If IS_CIRCLE Then
                        If paramName = "Col_dia" Then
                            COLUMNS(NCOL).A = CSng(param.AsDouble) * factor_Foot2Meter
                            COLUMNS(NCOL).B = 0
                            Exit For
                        End If
                    End If
                Next
                ' The sizing, corner and angle steps repeat those of the single-record branch and
                ' jump to the labels ending in 2.
                If Not Npoint = 4 Then GoTo CHECK_CROSS_SECTION_RECT2
                Dim EdgeLength1 As Single = get_distance_two_points(sectionOutline.x(1), sectionOutline.y(1), sectionOutline.x(3), sectionOutline.y(3))
                Dim EdgeLength2 As Single = get_distance_two_points(sectionOutline.x(2), sectionOutline.y(2), sectionOutline.x(4), sectionOutline.y(4))
                If Math.Abs(EdgeLength1 - EdgeLength2) > ZERO Then GoTo CHECK_CROSS_SECTION_RECT2
                Dim FloorList As List(Of Single) = New List(Of Single)
                For i As Int16 = 1 To 4
                    FloorList.Add(sectionOutline.y(i))
                Next
                Dim minY As Single = MinValue(FloorList)
                Dim nLowest As Integer = 0
                Dim ID_Str As String = ""
                For i As Int16 = 1 To 4
                    If sectionOutline.y(i) = minY Then
                        nLowest = nLowest + 1
                        ID_Str += i.ToString + ","
                    End If
                Next
                ID_Str = ID_Str.Remove(ID_Str.Length - 1)
                If Not nLowest = 1 Then GoTo GET_LENGTH2
                Dim AL(3) As Single
                Dim Lo(3) As Single
                Dim hash As New Hashtable()
                Dim index = 0
                For i2 As Int16 = 1 To 4
                    If i2 = Val(ID_Str) Then Continue For

                    index += 1
                    Lo(index) = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(i2), sectionOutline.y(i2))
                    AL(index) = sectionOutline.x(i2) - sectionOutline.x(Val(ID_Str))
                    hash.Add(AL(index) / Lo(index), i2)
                Next
                Dim SortedArray As IList
                SortedArray = New SortedList(hash).GetValueList()
                Dim Length1 = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(SortedArray(2)), sectionOutline.y(SortedArray(2)))
                Dim Length2 = get_distance_two_points(sectionOutline.x(Val(ID_Str)), sectionOutline.y(Val(ID_Str)), sectionOutline.x(SortedArray(0)), sectionOutline.y(SortedArray(0)))
                Length1 = Math.Round(Length1 * 1000) / 1000
                Length2 = Math.Round(Length2 * 1000) / 1000

                GoTo SAVE_COLUMN2
GET_LENGTH2:
                Length1 = get_distance_two_points(sectionOutline.x(1), sectionOutline.y(1), sectionOutline.x(2), sectionOutline.y(2))
                Length2 = get_distance_two_points(sectionOutline.x(2), sectionOutline.y(2), sectionOutline.x(3), sectionOutline.y(3))
                Length1 = Math.Round(Length1 * 1000) / 1000
                Length2 = Math.Round(Length2 * 1000) / 1000
SAVE_COLUMN2:
                COLUMNS(NCOL).Shape = Shape.Rectangular
                COLUMNS(NCOL).A = Length1
                COLUMNS(NCOL).B = Length2
CHECK_CROSS_SECTION_RECT2:
                If COLUMNS(NCOL).B = 0 Then
                    COLUMNS(NCOL).B = COLUMNS(NCOL).A
                End If
                If Is_Rectangular = False Then
                    COLUMNS(NCOL).B = 0
                End If
                ' Here the non-rectangular check comes before the angle reset, which gives the
                ' same result as in the single-record branch.
                COLUMNS(NCOL).Angle = 0
                If COLUMNS(NCOL).B = 0 Then
                    COLUMNS(NCOL).Shape = Shape.Circular
                Else
                    COLUMNS(NCOL).Shape = Shape.Rectangular
                    Dim BETAx As Single = 999, BETAz As Single = 999
                    If Math.Abs(PointSet(1).X * factor_Foot2Meter - PointSet(0).X * factor_Foot2Meter) <= ZERO Then
                        BETAx = 0
                    End If
                    If Math.Abs(PointSet(1).X * factor_Foot2Meter - PointSet(2).X * factor_Foot2Meter) <= ZERO Then
                        BETAz = 0
                    End If
                    Dim Lcol1 As Single = get_distance_two_points(PointSet(0).X * factor_Foot2Meter, PointSet(0).Y * factor_Foot2Meter, PointSet(1).X * factor_Foot2Meter, PointSet(1).Y * factor_Foot2Meter)
                    Dim Lcol2 As Single = get_distance_two_points(PointSet(1).X * factor_Foot2Meter, PointSet(1).Y * factor_Foot2Meter, PointSet(2).X * factor_Foot2Meter, PointSet(2).Y * factor_Foot2Meter)
                    If BETAx = 0 Or BETAz = 0 Then
                        COLUMNS(NCOL).Angle = 0
                        If BETAx = 0 Then
                            If Math.Abs(Lcol2 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                            End If
                        End If
                        If BETAz = 0 Then
                            If Math.Abs(Lcol1 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                            End If
                        End If
                    Else
                        BETAx = 0
                        BETAz = 0
                        BETAx = Math.Atan((PointSet(1).Y * factor_Foot2Meter - PointSet(0).Y * factor_Foot2Meter) / (PointSet(1).X * factor_Foot2Meter - PointSet(0).X * factor_Foot2Meter)) * 180 / Math.PI
                        BETAz = Math.Atan((PointSet(1).Y * factor_Foot2Meter - PointSet(2).Y * factor_Foot2Meter) / (PointSet(1).X * factor_Foot2Meter - PointSet(2).X * factor_Foot2Meter)) * 180 / Math.PI

                        If BETAx > 0 Then
                            COLUMNS(NCOL).Angle = BETAx
                            If Math.Abs(Lcol1 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                                COLUMNS(NCOL).Angle = 90.0 - BETAx
                            End If
                        End If
                        If BETAz > 0 Then
                            COLUMNS(NCOL).Angle = BETAz
                            If Math.Abs(Lcol2 - COLUMNS(NCOL).A) > ZERO Then
                                Dim sw = COLUMNS(NCOL).A
                                COLUMNS(NCOL).A = COLUMNS(NCOL).B
                                COLUMNS(NCOL).B = sw
                                COLUMNS(NCOL).Angle = 90.0 - BETAz
                            End If
                        End If
                    End If
                    COLUMNS(NCOL).Angle = Math.Round(COLUMNS(NCOL).Angle, 3)
                End If
                ' Complex is applied before the circular override here. Since IsComplex is 0 for
                ' circular names, the order does not change the outcome.
                If IsComplex = 1 Then COLUMNS(NCOL).Shape = Shape.Complex
                If IS_CIRCLE Then
                    COLUMNS(NCOL).B = 0
                    COLUMNS(NCOL).Shape = Shape.Circular
                End If
                ' Every segment is fixed at both ends; the element's release parameters are
                ' applied only in the single-record branch.
                COLUMNS(NCOL).EndFixity = EndFixity.FixTop_FixBottom
                'Loading material(Concrete or Steel)
                '-----------------------------------
                Dim Material_element As Autodesk.Revit.DB.Material = GetMaterial(Command.rvtDoc.Document, elem)
                ' Material handling is the same as in the single-record branch, including the
                ' error entry tied to this segment's NCOL.
                If Not Material_element Is Nothing Then
                    Dim Material_Class_param As Parameter = Material_element.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_STRUCTURAL_ASSET)
                    Dim Poissons_ratio, Youngs_modulus, density As Double
                    Dim concrete_compressive_strength, shear_modulus As Double
                    ReadMaterialPro(Command.rvtDoc.Document, Material_element, Poissons_ratio, Youngs_modulus, density, concrete_compressive_strength, shear_modulus)
                    COLUMNS(NCOL).Material.Name = Material_element.Name
                    COLUMNS(NCOL).Material.ModulusElasticity =
                        CSng(Youngs_modulus / (10 ^ 6 * factor_Foot2Meter))
                    COLUMNS(NCOL).Material.Poisson = CSng(Poissons_ratio)
                    COLUMNS(NCOL).Material.UnitWeight = CSng(density * factor_UnitWeight)
                    If Material_Class_param.StorageType = StorageType.Integer OrElse Material_Class_param.StorageType = StorageType.ElementId Then
                        COLUMNS(NCOL).Material.Type = MaterialType.Concrete
                        COLUMNS(NCOL).Material.Strength =
                            CSng(concrete_compressive_strength / (10 ^ 6 * factor_Foot2Meter))

                    ElseIf Material_Class_param.StorageType = StorageType.Double Then
                        Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Column, elem.Id.Value.ToString, ErrorDescription.MaterialClass, NCOL))
                        Nerror_Column = Nerror_Column + 1
                        COLUMNS(NCOL).Material.Type = MaterialType.NotKnown
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the read for this element and logs a geometry error with index 0.
            ' Records already added to NCOL before the failure stay in COLUMNS.
            Errorlist.Add(New _
            ErrorList_Structure(Enum_StructureType.Column,
            id.ToString, ErrorDescription.GeometryData, 0))
            Nerror_Column = Nerror_Column + 1
        End Try

    End Sub

End Module
