' Turns one Revit wall into one or more entries of the shared WALLS array, with optional door and
' window records and a material, and records problems in Errorlist. The exterior side face's edge
' loops are tessellated into point lists shifted by half the wall's summed layer width. The wall's
' base and top constraint levels are then matched by elevation against the shared LEVELS table,
' giving indices IL1 and IL2. A wall whose two indices are equal, or that spans storeys while
' PanelsPlusCheckbox is checked, becomes a single entry; with that checkbox cleared, one entry is
' written per storey from IL1 up to IL2. When ImportDoorUsingGeometryLineOption is checked,
' horizontal outline edges and four-point inner loops become opening records, and any exception
' ends the wall with an UndefinedError record.
Imports System.Collections.Generic
Imports System.Linq
Imports System
Imports System.Drawing

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure

Partial Module Module_ReadElements
    ''' <summary>
    ''' elem is cast to Wall and its Location to LocationCurve below, so only walls with a location
    ''' line can be read; elem itself is never reassigned. All results go into module-level state:
    ''' WALLS and NWALL, Errorlist and Nerror_Wall. The early Returns (no geometry, no curve array,
    ''' same top and base level names) add nothing to any of them.
    ''' </summary>
    Private Sub readElements_Wall_inner(ByRef elem As Element)

        Dim ElementID As Integer

        ElementID = CInt(elem.Id.Value)

        ' Every step below is inside this Try, so a failed cast, an empty face list, a missing
        ' LEVELS entry or any Revit API exception jumps to the Catch at the end. WALLS entries
        ' already counted in NWALL by then stay in the array.
        Try

            Dim re As Reference = Nothing
            Dim curveArray As CurveArray = Nothing

            Dim readGeometry As New ReadGeometry()

            ' GetWallGeom fills re and curveArray through its ByRef arguments. Only its False
            ' result and a Nothing curveArray are used here, and both skip the wall without
            ' logging an error.
            If readGeometry.GetWallGeom(elem, re, curveArray) = False Then
                Return
            End If

            If curveArray Is Nothing Then
                Return
            End If

            ' Holds one inner list per edge loop of the exterior face, in the order the face
            ' returns its loops. The opening search treats index 0 as the wall outline and later
            ' indices as candidate openings. The list stays empty when no face is found, which
            ' turns that search off.
            Dim GeometryListPoints As New List(Of List(Of XYZ))

            Dim listFace As IList(Of Reference)
            Dim face As Face = Nothing
            Dim elem_ As Element

            ' Only the first exterior side face reference is used; if the list is empty, Item(0)
            ' throws and the wall is reported through the Catch. The reference is resolved through
            ' the element that owns it, because GetGeometryObjectFromReference is called on that
            ' element.
            listFace = HostObjectUtils.GetSideFaces(elem, ShellLayerType.Exterior)
            elem_ = Command.rvtDoc.Document.GetElement(listFace.Item(0))
            ' TryCast gives Nothing when the referenced geometry is not a Face. The wall is then
            ' still read, but without any openings.
            face = TryCast(elem_.GetGeometryObjectFromReference(listFace(0)), Face)

            If face IsNot Nothing Then

                ' The wall's location line, in feet; DirectCast throws, and so reaches the Catch,
                ' when the location is not a LocationCurve.
                Dim loc = DirectCast(elem.Location, LocationCurve)
                Dim startPoint = loc.Curve.GetEndPoint(0)
                Dim endPoint = loc.Curve.GetEndPoint(1)
                ' This is the chord from start to end, so for an arc-shaped wall it is the
                ' straight line between the endpoints, not a tangent.
                Dim wallDirection = (endPoint - startPoint)
                wallDirection = wallDirection.Normalize()
                ' Z cross direction gives the horizontal normal to the left of the start-to-end
                ' direction; for a wall running along +X it is +Y. A flipped wall gets the
                ' opposite sign, so the normal follows the wall's flip state.
                Dim wallExternalDirection As XYZ = XYZ.BasisZ.CrossProduct(wallDirection).Normalize()

                If CType(elem, Wall).Flipped = True Then
                    wallExternalDirection = -wallExternalDirection
                End If

                ' Summed width of all layers of the type's compound structure, in feet, held in a
                ' Single. It only feeds baseOffset; the stored thickness is computed again further
                ' down.
                Dim wallThickness As Single
                wallThickness = 0
                For k As Integer = 0 To CType(elem, Wall).WallType.GetCompoundStructure.LayerCount - 1 Step +1
                    wallThickness += CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(k).Width
                Next k

                ' Every tessellated face point is moved by this vector: half the thickness along
                ' the signed normal. Example: layers of 0.5 ft and 0.3 ft give 0.8 ft, so each
                ' point moves 0.4 ft along the normal.
                Dim baseOffset As XYZ = 0.5 * wallThickness * wallExternalDirection
                ' i counts edge loops and j counts edges within a loop, both starting at 1.
                Dim i As Integer = 1
                Dim j As Integer
                Dim nPoints As Integer

                ' Each edge loop of the face becomes one list of points.
                For Each loop0 As EdgeArray In face.EdgeLoops

                    Dim points As New List(Of XYZ)
                    j = 1

                    For Each e As Edge In loop0

                        ' Tessellate returns points along the edge including both of its
                        ' endpoints; a straight edge gives two points.
                        Dim arrTessel As IList(Of XYZ) = e.Tessellate

                        ' This reassigns startPoint, so from here on it no longer holds the wall's
                        ' start point. The opening search later declares a startPoint of its own.
                        startPoint = arrTessel(0)

                        If i = 1 Then
                            If j = 1 Then
                                Dim tempVal = arrTessel(1).Subtract(startPoint)
                            End If
                        End If

                        If i > 1 Then
                            If j = 1 Then
                                Dim tempVal2 = arrTessel(1).Subtract(startPoint)
                            End If
                        End If

                        nPoints = arrTessel.Count

                        ' The last point of each edge is dropped, so edges that meet end to start
                        ' do not repeat the shared vertex. Example: a loop of four straight edges,
                        ' each tessellated to two points, yields exactly four points; an arc edge
                        ' tessellated into n points contributes n - 1.
                        For l As Integer = 0 To nPoints - 2 Step +1

                            Dim offsetShift As XYZ = arrTessel(l)
                            offsetShift += baseOffset
                            points.Add(offsetShift)

                        Next l

                        j += 1

                    Next e

                    ' The list is added even when empty. Its point count later decides how a loop
                    ' is read: 4 points as a rectangle, any other count as free geometry.
                    GeometryListPoints.Add(points)

                    i += 1

                Next loop0

            End If


            ' LEVEL1 receives the top constraint and LEVEL2 the base constraint. Parameters are
            ' matched by display name, so where the names differ from these English strings the
            ' values keep these defaults.
            Dim LEVEL1 As Level = Nothing
            Dim LEVEL2 As Level = Nothing
            Dim WHEIGHT As Single = 0
            Dim WLABEL As String = ""
            Dim param As ParameterSet = elem.Parameters
            For Each p As Parameter In param
                Select Case p.Definition.Name
                    Case "Top Constraint"
                        ' If the id resolves to no element, CType of Nothing leaves LEVEL1
                        ' Nothing, and the level matching further down is skipped.
                        LEVEL1 = CType(Command.rvtDoc.Document.GetElement(p.AsElementId), Level)

                    Case "Base Constraint"
                        LEVEL2 = CType(Command.rvtDoc.Document.GetElement(p.AsElementId), Level)

                    Case "Unconnected Height"
                        ' Stored in metres. It becomes the Height of a single-entry wall, while
                        ' per-storey entries use level differences instead.
                        WHEIGHT = CSng(p.AsDouble * factor_Foot2Meter)

                    Case "Mark"
                        WLABEL = p.AsString

                End Select
            Next p

            ' A wall whose top and base constraints carry the same level name is dropped, with no
            ' entry and no error.
            If LEVEL1 IsNot Nothing Then
                If LEVEL2 IsNot Nothing Then
                    If LEVEL1.Name = LEVEL2.Name Then Return
                End If
            End If


            ' IL1 and IL2 are LEVELS indices for the base and top levels. 0 means not found, and
            ' both stay 0 when there is no top constraint level.
            Dim IL1 As Integer = 0
            Dim IL2 As Integer = 0

            ' LEVELS is scanned from 1 to NLEVEL, and its Elevation is compared with Revit
            ' elevations after factor_Foot2Meter, so those entries hold metres. LEVEL2 is used
            ' here without a check of its own, so a top constraint without a base constraint ends
            ' in the Catch. If several LEVELS entries lie within ZERO of one elevation, the last
            ' one wins.
            If LEVEL1 IsNot Nothing Then
                For i As Integer = 1 To NLEVEL Step +1
                    ' Example: with LEVELS elevations 0, 3 and 6 m, a base level at 0 and a top
                    ' level whose converted elevation is 6 m give IL1 = 1 and IL2 = 3.
                    If ((Math.Abs(LEVELS(i).Elevation - LEVEL2.Elevation * factor_Foot2Meter) <= ZERO)) Then IL1 = i
                    If ((Math.Abs(LEVELS(i).Elevation - LEVEL1.Elevation * factor_Foot2Meter) <= ZERO)) Then IL2 = i
                Next i
            End If

            ' Single-entry path: taken when both indices match (same storey, or both 0 because no
            ' top level was found), or when the wall spans storeys and PanelsPlusCheckbox is
            ' checked. With that checkbox cleared and IL1 < IL2, this block is skipped and the
            ' per-storey loop at the end writes the entries. With IL1 > IL2, neither path writes
            ' anything.
            If ((IL1 = IL2) Or (IL1 < IL2 And Form1.PanelsPlusCheckbox.Checked = True)) Then

                ' NWALL is advanced before the entry is filled, so it points at the slot being
                ' written, and every WALLS access in this method is at index 1 or above.
                NWALL += 1
                WALLS(NWALL).label = WLABEL

                Dim p As LocationCurve = CType(elem.Location, LocationCurve)

                ' Endpoints are converted from feet to metres; the z values set here are
                ' overwritten just below.
                WALLS(NWALL).x1 = CSng(p.Curve.GetEndPoint(0).X * factor_Foot2Meter)
                WALLS(NWALL).y1 = CSng(p.Curve.GetEndPoint(0).Y * factor_Foot2Meter)
                WALLS(NWALL).z1 = CSng(p.Curve.GetEndPoint(0).Z * factor_Foot2Meter)

                WALLS(NWALL).x2 = CSng(p.Curve.GetEndPoint(1).X * factor_Foot2Meter)
                WALLS(NWALL).y2 = CSng(p.Curve.GetEndPoint(1).Y * factor_Foot2Meter)
                WALLS(NWALL).z2 = CSng(p.Curve.GetEndPoint(1).Z * factor_Foot2Meter)

                WALLS(NWALL).RevitElementNo = CInt(elem.Id.Value)

                Dim Z As Level = CType(elem.Document.GetElement(elem.LevelId), Level)
                ' Both ends take the ProjectElevation of the wall's own level, so a location line
                ' with differing end heights is flattened to that one height.
                WALLS(NWALL).z1 = CSng(Z.ProjectElevation * factor_Foot2Meter)
                WALLS(NWALL).z2 = CSng(Z.ProjectElevation * factor_Foot2Meter)

                Dim Th As Single
                Th = 0

                For k As Integer = 0 To CType(elem, Wall).WallType.GetCompoundStructure.LayerCount - 1 Step +1
                    Th += CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(k).Width
                Next k

                ' Computed the same way as wallThickness above, then converted to metres.
                WALLS(NWALL).thickness = Th * factor_Foot2Meter
                ' levelID comes from the level's Elevation, while z1 and z2 above came from its
                ' ProjectElevation; GetLevelID_fromRLEVELS receives metres.
                WALLS(NWALL).levelID = GetLevelID_fromRLEVELS(CSng(Z.Elevation * factor_Foot2Meter))
                ' When the wall spans storeys under PanelsPlusCheckbox, the end level is the
                ' LEVELS entry just below the top constraint, which is the last storey the wall
                ' fills. Example: IL1 = 1 and IL2 = 3 use the elevation of LEVELS(2).
                If ((IL1 < IL2) And (Form1.PanelsPlusCheckbox.Checked = True)) Then
                    WALLS(NWALL).levelID_END = GetLevelID_fromRLEVELS(LEVELS(IL2 - 1).Elevation)
                Else
                    WALLS(NWALL).levelID_END = WALLS(NWALL).levelID
                End If
                Dim wallType As Element = Command.rvtDoc.Document.GetElement(elem.GetTypeId)
                WALLS(NWALL).objectType = wallType.Name

                ' Height is the Unconnected Height parameter in metres, even when the wall spans
                ' storeys. It also serves as the upper bound for openings below.
                WALLS(NWALL).Height = WHEIGHT

                WALLS(NWALL).EndFixity = EndFixity.FixTop_FixBottom

                ' The opening search runs only when the option is checked and the exterior face
                ' produced at least one loop.
                If Form1.ImportDoorUsingGeometryLineOption.Checked Then
                    If GeometryListPoints.Count > 0 Then

                        ' startPoint is the wall start at the level height written to z1,
                        ' converted back to feet. lineDirection is the horizontal, unnormalised
                        ' vector from start to end at that height. Projections below divide by its
                        ' length, which gives the distance along the wall from the start, in feet.
                        Dim startPoint As New XYZ(p.Curve.GetEndPoint(0).X, p.Curve.GetEndPoint(0).Y, (WALLS(NWALL).z1 / factor_Foot2Meter))
                        Dim lineDirection As XYZ = (New XYZ(p.Curve.GetEndPoint(1).X, p.Curve.GetEndPoint(1).Y, (WALLS(NWALL).z1 / factor_Foot2Meter))) - startPoint

                        Dim o As Integer

                        ' o is 1-based, so every list access uses o - 1. Only two cases do
                        ' anything: the first loop with a point count other than 4, and any later
                        ' loop with exactly 4 points.
                        For o = 1 To GeometryListPoints.Count Step +1

                            'recognize a rectangle only but does not recognize the joint of two wall

                            'Here A B C D are named according to the 4 points
                            '                              B-----------A
                            '                              |           |
                            '                              |           |
                            '                              |           |
                            '                              |           |
                            '						C-------------------- D

                            Dim edge As Integer

                            If o = 1 Then
                                ' Free-geometry branch: a horizontal outline edge running along
                                ' the wall is read as the head of an opening that starts at the
                                ' base. Every opening found here therefore gets y0 = 0 and a
                                ' height equal to the edge's height above the base.
                                If (GeometryListPoints(o - 1).Count <> 4) Then
                                    'not handle rectangle but handle free geometry

                                    Dim P0 As XYZ
                                    Dim P1 As XYZ
                                    Dim pxy As Double
                                    Dim stDistance As Double
                                    Dim pline As XYZ
                                    Dim pAngle As Double
                                    Dim zdoor As Double = 0
                                    Dim lDoor As Double = 0

                                    'POSSIBLE ERROR FOR NON RECTANGULAR CURVES
                                    edge = 0
                                    ' Walks consecutive point pairs (j2 - 1, j2). The closing
                                    ' pair, from the last point back to the first, is handled
                                    ' after this loop.
                                    For j2 As Integer = 1 To GeometryListPoints(o - 1).Count - 1 Step +1

                                        P0 = GeometryListPoints(o - 1)(j2 - 1)
                                        P1 = (GeometryListPoints(o - 1))(j2)

                                        edge = 0
                                        stDistance = Double.MaxValue
                                        ' Scalar projection of each end onto the wall axis, in
                                        ' feet from the wall start. pxy keeps the smaller
                                        ' projection, and edge = 1 swaps P0 and P1 so that P0 is
                                        ' the end nearer the start; that projection becomes the
                                        ' opening's x0.
                                        pxy = GeomUtil.DotMatrix(P0 - startPoint, lineDirection) / lineDirection.GetLength()
                                        stDistance = pxy
                                        pxy = GeomUtil.DotMatrix(P1 - startPoint, lineDirection) / lineDirection.GetLength()
                                        If pxy < stDistance Then
                                            edge = 1
                                            stDistance = pxy
                                        End If

                                        pxy = stDistance

                                        If edge = 1 Then
                                            P1 = GeometryListPoints(o - 1)(j2 - 1)
                                            P0 = (GeometryListPoints(o - 1))(j2)
                                        End If

                                        pline = P0 - P1
                                        ' AngleTo returns an angle between 0 and pi, so a value
                                        ' near 0 or near pi means the edge runs parallel to the
                                        ' wall axis. Vertical and sloped edges are ignored.
                                        pAngle = pline.AngleTo(lineDirection)

                                        If (0.0001 > pAngle) Or (Math.Abs(pAngle - Math.PI) <= 0.0001) Then

                                            ' The edge must lie strictly above the base and below
                                            ' Height, which is converted from metres back to feet
                                            ' for this comparison.
                                            If (P0.Z > startPoint.Z) AndAlso (P0.Z - startPoint.Z) < (WALLS(NWALL).Height / factor_Foot2Meter) Then

                                                zdoor = P0.Z - startPoint.Z
                                                lDoor = pline.GetLength

                                                ' The empty branches are rejections: an edge within
                                                ' 0.3 m of the wall top, shorter than 0.2 m, or less
                                                ' than 0.4 m above the base adds no opening.
                                                ' Example: with Height 3.0 m, an edge 0.9 m long at
                                                ' 2.1 m passes all three tests and gives width 0.9
                                                ' and height 2.1.
                                                If Math.Abs(WALLS(NWALL).Height - zdoor * factor_Foot2Meter) <= 300 / 1000 Then
                                                ElseIf Math.Abs(lDoor * factor_Foot2Meter) < 200 / 1000 Then
                                                ElseIf Math.Abs(zdoor * factor_Foot2Meter) < 400 / 1000 Then
                                                Else

                                                    If zdoor = 0 Or lDoor = 0 Then
                                                    Else

                                                        ' hasDoorWindow is set only on the first opening.
                                                        ' ReDim Preserve grows DoorWindows to nDoorWindows,
                                                        ' so slot 0 stays unused and openings occupy 1 to
                                                        ' nDoorWindows. All values are rounded to
                                                        ' millimetres.
                                                        If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = 1
                                                        WALLS(NWALL).nDoorWindows += 1
                                                        ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lDoor * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(zdoor * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(pxy * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = 0


                                                    End If 'Length=0

                                                End If 'data correct
                                            End If 'ok
                                        End If

                                    Next j2

                                    ' Close the loop
                                    P0 = (GeometryListPoints(o - 1))(GeometryListPoints(o - 1).Count - 1)
                                    ' Closing edge, from the last point back to the first, tested
                                    ' the same way as the pairs above.
                                    P1 = (GeometryListPoints(o - 1))(0)

                                    'POSSIBLE ERROR FOR NON RECTANGULAR CURVES
                                    edge = 0
                                    stDistance = Double.MaxValue

                                    pxy = GeomUtil.DotMatrix(P0 - startPoint, lineDirection) / lineDirection.GetLength()
                                    stDistance = pxy
                                    pxy = GeomUtil.DotMatrix(P1 - startPoint, lineDirection) / lineDirection.GetLength()
                                    If pxy < stDistance Then
                                        edge = 1
                                        stDistance = pxy
                                    End If
                                    pxy = stDistance
                                    If (edge = 1) Then
                                        P1 = (GeometryListPoints(o - 1))(GeometryListPoints(o - 1).Count - 1)
                                        P0 = (GeometryListPoints(o - 1))(0)

                                    End If

                                    pline = P0 - P1

                                    pAngle = pline.AngleTo(lineDirection)
                                    If ((0.0001 > pAngle) Or ((Math.Abs(pAngle - Math.PI) <= 0.0001))) Then

                                        ' Unlike the pairs above, this test also needs lDoor and
                                        ' zdoor above 0. They still hold the values of the last
                                        ' parallel edge that lay within the height range (0 if
                                        ' there was none), so the closing edge is considered only
                                        ' after such an edge.
                                        If (P0.Z > startPoint.Z) AndAlso (P0.Z - startPoint.Z) < (WALLS(NWALL).Height / factor_Foot2Meter) AndAlso lDoor > 0 AndAlso zdoor > 0 Then

                                            zdoor = P0.Z - startPoint.Z
                                            lDoor = pline.GetLength

                                            ' The same three rejections as above, written as a
                                            ' single positive condition.
                                            If (Math.Abs(WALLS(NWALL).Height - zdoor * factor_Foot2Meter) > 300 / 1000) AndAlso
                                                    (Math.Abs(lDoor * factor_Foot2Meter) >= 200 / 1000) AndAlso
                                                    (Math.Abs(zdoor * factor_Foot2Meter) >= 400 / 1000) AndAlso
                                                    zdoor > 0 AndAlso lDoor > 0 Then


                                                If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = CSByte(1)
                                                WALLS(NWALL).nDoorWindows += 1
                                                ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lDoor * factor_Foot2Meter, 3))
                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(zdoor * factor_Foot2Meter, 3))
                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(pxy * factor_Foot2Meter, 3))
                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = 0

                                            End If 'data correct

                                        End If 'ok
                                    End If

                                End If 'more than 4 sides in openings
                            Else 'o>1

                                ' Rectangle branch for inner loops: four points with a right angle
                                ' at B and either AB or CB horizontal are read as a rectangular
                                ' opening. Its offset along the wall and its sill height both come
                                ' from one corner.
                                If (GeometryListPoints(o - 1).Count = 4) Then
                                    'handle rectangle

                                    '//            A-----------
                                    '//            |          A
                                    '//            |          |
                                    '//            |          |
                                    '//     B------C          |
                                    '//     |                 |
                                    '//     |                 |
                                    '//     D--------------- -D

                                    Dim A As XYZ = GeometryListPoints(o - 1)(0)
                                    Dim B As XYZ = GeometryListPoints(o - 1)(1)
                                    Dim C As XYZ = GeometryListPoints(o - 1)(2)
                                    Dim D As XYZ = GeometryListPoints(o - 1)(3)


                                    Dim PA As XYZ = A - startPoint
                                    Dim PB As XYZ = B - startPoint
                                    Dim PC As XYZ = C - startPoint
                                    Dim PD As XYZ = D - startPoint

                                    ' Finds the corner nearest in 3D to startPoint; the strict <
                                    ' keeps the earlier corner on ties. That corner's projection
                                    ' on the wall axis becomes x0, and its height above the base
                                    ' becomes y0.
                                    Dim iMin As Integer = 1
                                    Dim dmin As Double = Double.MaxValue

                                    If (PA.GetLength() < dmin) Then
                                        dmin = PA.GetLength()
                                        iMin = 1
                                    End If
                                    If (PB.GetLength() < dmin) Then
                                        dmin = PB.GetLength()
                                        iMin = 2
                                    End If

                                    If (PC.GetLength() < dmin) Then
                                        dmin = PC.GetLength()
                                        iMin = 3
                                    End If

                                    If (PD.GetLength() < dmin) Then
                                        dmin = PD.GetLength()
                                        iMin = 4
                                    End If

                                    Dim vAB As XYZ = A - B
                                    Dim vBC As XYZ = C - B

                                    ' The corner at B must be a right angle, within a tolerance
                                    ' of 0.0001 on the cosine of the angle.
                                    If (Math.Abs(GeomUtil.DotMatrix(vAB.Normalize(), vBC.Normalize())) < 0.0001) Then
                                        ' One of the two edges meeting at B must be horizontal
                                        ' within ZERO; that test decides which side gives the
                                        ' width.
                                        If ((Math.Abs(A.Z - B.Z) < ZERO) OrElse (Math.Abs(C.Z - B.Z) < ZERO)) Then


                                            Dim zdoorofs As Double

                                            If (iMin = 1) Then zdoorofs = (GeomUtil.DotMatrix(A - startPoint, lineDirection) / lineDirection.GetLength())
                                            If (iMin = 2) Then zdoorofs = (GeomUtil.DotMatrix(B - startPoint, lineDirection) / lineDirection.GetLength())
                                            If (iMin = 3) Then zdoorofs = (GeomUtil.DotMatrix(C - startPoint, lineDirection) / lineDirection.GetLength())
                                            If (iMin = 4) Then zdoorofs = (GeomUtil.DotMatrix(D - startPoint, lineDirection) / lineDirection.GetLength())

                                            Dim lenDoor1 As Double = 0
                                            Dim lenDoor2 As Double = 0

                                            ' lenDoor2 is the horizontal side, stored as the
                                            ' width, and lenDoor1 the vertical side, stored as the
                                            ' height. If AB is horizontal the height comes from
                                            ' DA; if CB is horizontal it comes from AB. When both
                                            ' test horizontal, the second assignment wins.
                                            If (Math.Abs(A.Z - B.Z) < ZERO) Then
                                                lenDoor2 = (B - A).GetLength()
                                                lenDoor1 = (D - A).GetLength()
                                            End If

                                            If (Math.Abs(C.Z - B.Z) < ZERO) Then
                                                lenDoor2 = (B - C).GetLength()
                                                lenDoor1 = (B - A).GetLength()
                                            End If


                                            Dim zdoor As Double = 0

                                            If (iMin = 1) Then zdoor = A.Z - startPoint.Z
                                            If (iMin = 2) Then zdoor = B.Z - startPoint.Z
                                            If (iMin = 3) Then zdoor = C.Z - startPoint.Z
                                            If (iMin = 4) Then zdoor = D.Z - startPoint.Z

                                            ' Continue For moves on to the next loop o. A sill
                                            ' below the base, or at or above Height converted to
                                            ' feet, is rejected.
                                            If ((zdoor < 0) OrElse (zdoor >= (WALLS(NWALL).Height / factor_Foot2Meter))) Then Continue For


                                            ' Zero-length sides, a width under 0.2 m and a height
                                            ' under 0.4 m also reject the loop.
                                            If (lenDoor1 = 0 OrElse lenDoor2 = 0) Then Continue For

                                            'door constraint

                                            If (Math.Abs(lenDoor2 * factor_Foot2Meter) < 200.0 / 1000) Then
                                                Continue For
                                            End If

                                            If (Math.Abs(lenDoor1 * factor_Foot2Meter) < 400.0 / 1000) Then
                                                Continue For
                                            End If

                                            ' Example: a rectangle 0.9 m wide and 1.2 m high whose
                                            ' nearest corner sits 0.9 m above the base and 2.0 m
                                            ' along the wall gives width 0.9, height 1.2, x0 2.0
                                            ' and y0 0.9.
                                            If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = 1
                                            WALLS(NWALL).nDoorWindows += 1
                                            ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                            WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lenDoor2 * factor_Foot2Meter, 3))
                                            WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(lenDoor1 * factor_Foot2Meter, 3))
                                            WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(zdoorofs * factor_Foot2Meter, 3))
                                            WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = CSng(Math.Round(zdoor * factor_Foot2Meter, 3))

                                        End If
                                    End If

                                End If


                            End If

                        Next o

                    End If 'door light

                End If

                ' For the single entry, the material comes from the first layer whose function is
                ' Structure. If no layer has that function, nlayer stays 0 and the first layer is
                ' used.
                Dim Mat As Material = Nothing
                Dim nlayer As Integer = 0
                For k As Integer = 1 To CType(elem, Wall).WallType.GetCompoundStructure.LayerCount Step +1
                    If (CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(k - 1).Function = MaterialFunctionAssignment.Structure) Then
                        nlayer = k - 1
                        Exit For
                    End If
                Next k

                Mat = CType(Command.rvtDoc.Document.GetElement(CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(nlayer).MaterialId), Material)

                ' When that layer's material id resolves to nothing, the type's structural
                ' material parameter is tried instead.
                If (Mat Is Nothing) Then

                    Dim typeParam = CType(Command.rvtDoc.Document.GetElement(elem.GetTypeId), Autodesk.Revit.DB.ElementType).Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)

                    If (typeParam IsNot Nothing) Then

                        Dim typeId = typeParam.AsElementId

                        Mat = TryCast(Command.rvtDoc.Document.GetElement(typeId), Material)

                    End If

                End If

                ' A wall with no material, or with a non-concrete material (below), keeps its
                ' WALLS entry. It is logged under index NWALL and marked NotKnown.
                If (Mat Is Nothing) Then

                    Errorlist.Add(New ErrorList_Structure(CSByte(Enum_StructureType.Wall), CStr(elem.Id.Value), ErrorDescription.NotDefined_aMaterial, NWALL))
                    Nerror_Wall += 1
                    WALLS(NWALL).Material.Type = MaterialType.NotKnown
                Else

                    ' Only a MaterialClass containing "Concrete" (a case-sensitive match) gets
                    ' properties. ReadMaterialPro returns them through its ByRef arguments.
                    If (Mat.MaterialClass.Contains("Concrete")) Then


                        Dim poisson As Double
                        Dim [mE] As Double
                        Dim unitWeight As Double
                        Dim fC As Double
                        Dim additionalProp As Double

                        ReadMaterialPro(Command.rvtDoc.Document, Mat, poisson, [mE],
                                        unitWeight, fC, additionalProp)

                        WALLS(NWALL).Material.Name = Mat.Name
                        ' Modulus and strength use the same scaling, so a change to one of these
                        ' conversions needs the matching change in the other; unit weight uses
                        ' factor_UnitWeight.
                        WALLS(NWALL).Material.ModulusElasticity = CSng([mE] / (Math.Pow(10, 6) * factor_Foot2Meter))
                        WALLS(NWALL).Material.Poisson = CSng(poisson)


                        WALLS(NWALL).Material.UnitWeight = CSng(unitWeight * factor_UnitWeight)
                        WALLS(NWALL).Material.Strength = CSng(fC / (Math.Pow(10, 6) * factor_Foot2Meter))

                        WALLS(NWALL).Material.Type = MaterialType.Concrete

                    Else

                        Errorlist.Add(New ErrorList_Structure(CSByte(Enum_StructureType.Wall), CStr(elem.Id.Value),
                                                            ErrorDescription.NotDefined_aMaterial, NWALL))
                        Nerror_Wall += 1
                        WALLS(NWALL).Material.Type = MaterialType.NotKnown

                    End If

                End If
            End If

            'structural concrete walls

            If (Form1.PanelsPlusCheckbox.Checked = False) Then

                ' Per-storey path, taken only with PanelsPlusCheckbox cleared: one WALLS entry for
                ' each storey from LEVELS(IL1) up to the storey below LEVELS(IL2). With IL1 = IL2
                ' the range is empty, so a wall already written by the single-entry block is not
                ' written twice. Example: IL1 = 1 and IL2 = 3 give two entries, for i = 1 and i =
                ' 2.
                For i As Integer = IL1 To IL2 - 1 Step +1

                    NWALL += 1

                    ' The Mark label is not copied here, unlike on the single-entry path.
                    WALLS(NWALL).RevitElementNo = CInt(elem.Id.Value)

                    Dim p As LocationCurve = CType(elem.Location, LocationCurve)

                    WALLS(NWALL).x1 = CSng(p.Curve.GetEndPoint(0).X * factor_Foot2Meter)
                    WALLS(NWALL).y1 = CSng(p.Curve.GetEndPoint(0).Y * factor_Foot2Meter)
                    WALLS(NWALL).z1 = CSng(p.Curve.GetEndPoint(0).Z * factor_Foot2Meter)

                    WALLS(NWALL).x2 = CSng(p.Curve.GetEndPoint(1).X * factor_Foot2Meter)
                    WALLS(NWALL).y2 = CSng(p.Curve.GetEndPoint(1).Y * factor_Foot2Meter)
                    WALLS(NWALL).z2 = CSng(p.Curve.GetEndPoint(1).Z * factor_Foot2Meter)


                    Dim Z As Level = CType(elem.Document.GetElement(elem.LevelId), Level)
                    ' Every storey entry keeps the wall's own level height in z1 and z2, while
                    ' levelID and Height follow storey i.
                    WALLS(NWALL).z1 = CSng(Z.ProjectElevation * factor_Foot2Meter)
                    WALLS(NWALL).z2 = CSng(Z.ProjectElevation * factor_Foot2Meter)

                    Dim Th As Single = 0
                    For k As Integer = 0 To CType(elem, Wall).WallType.GetCompoundStructure.LayerCount - 1 Step +1
                        Th += CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(k).Width
                    Next k

                    WALLS(NWALL).thickness = Th * factor_Foot2Meter
                    WALLS(NWALL).levelID = GetLevelID_fromRLEVELS(LEVELS(i).Elevation)
                    Dim wallType As Element = Command.rvtDoc.Document.GetElement(elem.GetTypeId)
                    WALLS(NWALL).objectType = wallType.Name

                    ' Storey height in metres, from consecutive LEVELS entries. Example: LEVELS(1)
                    ' = 0 and LEVELS(2) = 3.2 give 3.2 for i = 1.
                    WALLS(NWALL).Height = LEVELS(i + 1).Elevation - LEVELS(i).Elevation
                    WALLS(NWALL).EndFixity = EndFixity.FixTop_FixBottom

                    If Form1.ImportDoorUsingGeometryLineOption.Checked Then
                        ' Always true inside this loop, because i runs only while IL1 < IL2.
                        If ((IL2 - IL1) >= 1) Then
                            If GeometryListPoints.Count > 0 Then

                                ' startPoint uses the wall's own base level for every storey, so
                                ' zdoor is always measured from the wall base. LEVELS(i) is used
                                ' in the storey checks below and to make the sill storey-relative.
                                Dim startPoint As New XYZ(p.Curve.GetEndPoint(0).X, p.Curve.GetEndPoint(0).Y,
                                     (WALLS(NWALL).z1 / factor_Foot2Meter))
                                Dim lineDirection As XYZ = (New XYZ(p.Curve.GetEndPoint(1).X, p.Curve.GetEndPoint(1).Y, (WALLS(NWALL).z1 / factor_Foot2Meter))) - startPoint

                                ' j takes the role that o has in the single-entry search. The same
                                ' free-geometry and rectangle branches follow, with extra checks
                                ' that assign each opening to one storey.
                                For j As Integer = 1 To GeometryListPoints.Count Step +1

                                    'recognize a rectangle only but does not recognize the joint of two wall

                                    'Here A B C D are named according to the 4 points
                                    '                              B-----------A
                                    '                              |           |
                                    '                              |           |
                                    '                              |           |
                                    '                              |           |
                                    '						C-------------------- D

                                    Dim edge As Integer

                                    If j = 1 Then
                                        If (GeometryListPoints(j - 1).Count <> 4) Then
                                            'not handle rectangle but handle free geometry

                                            Dim P0 As XYZ
                                            Dim P1 As XYZ
                                            Dim pxy As Double
                                            Dim stDistance As Double
                                            Dim pline As XYZ
                                            Dim pAngle As Double
                                            Dim zdoor As Double
                                            Dim lDoor As Double

                                            'POSSIBLE ERROR FOR NON RECTANGULAR CURVES
                                            edge = 0
                                            For j2 As Integer = 1 To GeometryListPoints(j - 1).Count - 1 Step +1

                                                P0 = GeometryListPoints(j - 1)(j2 - 1)
                                                P1 = (GeometryListPoints(j - 1))(j2)

                                                edge = 0
                                                stDistance = Double.MaxValue
                                                pxy = GeomUtil.DotMatrix(P0 - startPoint, lineDirection) / lineDirection.GetLength()
                                                stDistance = pxy
                                                pxy = GeomUtil.DotMatrix(P1 - startPoint, lineDirection) / lineDirection.GetLength()
                                                If pxy < stDistance Then
                                                    edge = 1
                                                    stDistance = pxy
                                                End If

                                                pxy = stDistance

                                                If edge = 1 Then
                                                    P1 = GeometryListPoints(j - 1)(j2 - 1)
                                                    P0 = (GeometryListPoints(j - 1))(j2)
                                                End If

                                                pline = P0 - P1
                                                pAngle = pline.AngleTo(lineDirection)

                                                If (0.0001 > pAngle) Or (Math.Abs(pAngle - Math.PI) <= 0.0001) Then

                                                    ' The lower bound here is ZERO above the base rather
                                                    ' than strictly above it. The upper bound is this
                                                    ' storey's height, measured from the wall base.
                                                    If (P0.Z - startPoint.Z) > ZERO AndAlso (P0.Z - startPoint.Z) < (WALLS(NWALL).Height / factor_Foot2Meter) Then

                                                        zdoor = P0.Z - startPoint.Z
                                                        lDoor = pline.GetLength

                                                        If Math.Abs(WALLS(NWALL).Height - zdoor * factor_Foot2Meter) <= 300 / 1000 Then
                                                        ElseIf Math.Abs(lDoor * factor_Foot2Meter) < 200 / 1000 Then
                                                        ElseIf Math.Abs(zdoor * factor_Foot2Meter) < 400 / 1000 Then
                                                        Else

                                                            ' Besides the shared rejections, the opening's
                                                            ' mid-height (half of zdoor above the base, in
                                                            ' metres) must fall within storey i, from
                                                            ' LEVELS(i).Elevation up to that plus the storey
                                                            ' height. Example: with storeys 0 to 3 m and 3 to 6
                                                            ' m and the wall base at 0 m, an edge at zdoor 2.1 m
                                                            ' has mid-height 1.05 m and is written only to the
                                                            ' first storey's entry.
                                                            If zdoor = 0 Or lDoor = 0 Then
                                                            ElseIf (zdoor / 2 + startPoint.Z) * factor_Foot2Meter < LEVELS(i).Elevation Then
                                                            ElseIf (zdoor / 2 + startPoint.Z) * factor_Foot2Meter > LEVELS(i).Elevation + WALLS(NWALL).Height Then
                                                            Else

                                                                If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = 1
                                                                WALLS(NWALL).nDoorWindows += 1
                                                                ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lDoor * factor_Foot2Meter, 3))
                                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(zdoor * factor_Foot2Meter, 3))
                                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(pxy * factor_Foot2Meter, 3))
                                                                WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = 0

                                                            End If

                                                        End If
                                                    End If 'ok
                                                End If

                                            Next j2

                                            ' Close the loop
                                            P0 = (GeometryListPoints(j - 1))(GeometryListPoints(j - 1).Count - 1)
                                            P1 = (GeometryListPoints(j - 1))(0)

                                            'POSSIBLE ERROR FOR NON RECTANGULAR CURVES
                                            edge = 0
                                            stDistance = Double.MaxValue

                                            pxy = GeomUtil.DotMatrix(P0 - startPoint, lineDirection) / lineDirection.GetLength()
                                            stDistance = pxy
                                            pxy = GeomUtil.DotMatrix(P1 - startPoint, lineDirection) / lineDirection.GetLength()
                                            If pxy < stDistance Then
                                                edge = 1
                                                stDistance = pxy
                                            End If
                                            pxy = stDistance
                                            If (edge = 1) Then
                                                P1 = (GeometryListPoints(j - 1))(GeometryListPoints(j - 1).Count - 1)
                                                P0 = (GeometryListPoints(j - 1))(0)

                                            End If

                                            pline = P0 - P1

                                            pAngle = pline.AngleTo(lineDirection)
                                            If ((0.0001 > pAngle) Or ((Math.Abs(pAngle - Math.PI) <= 0.0001))) Then

                                                ' Closing edge. Unlike the single-entry version, it
                                                ' does not depend on earlier lDoor and zdoor values,
                                                ' and the storey check runs before the size
                                                ' rejections.
                                                If (P0.Z > startPoint.Z) AndAlso (P0.Z - startPoint.Z) < (WALLS(NWALL).Height / factor_Foot2Meter) Then

                                                    zdoor = P0.Z - startPoint.Z
                                                    lDoor = pline.GetLength

                                                    If (zdoor / 2 + startPoint.Z) * factor_Foot2Meter < LEVELS(i).Elevation Then
                                                    ElseIf (zdoor / 2 + startPoint.Z) * factor_Foot2Meter > LEVELS(i).Elevation + WALLS(NWALL).Height Then
                                                    ElseIf (Math.Abs(WALLS(NWALL).Height - zdoor * factor_Foot2Meter) > 300 / 1000) AndAlso
                                                                            (Math.Abs(lDoor * factor_Foot2Meter) >= 200 / 1000) AndAlso
                                                                            (Math.Abs(zdoor * factor_Foot2Meter) >= 400 / 1000) AndAlso
                                                                            zdoor > 0 AndAlso lDoor > 0 Then

                                                        If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = CSByte(1)
                                                        WALLS(NWALL).nDoorWindows += 1
                                                        ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lDoor * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(zdoor * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(pxy * factor_Foot2Meter, 3))
                                                        WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = 0

                                                    End If


                                                End If 'ok
                                            End If

                                        End If 'more than 4 sides in openings
                                    Else

                                        ' Same rectangle recognition as in the single-entry
                                        ' search; only the height checks and y0 differ.
                                        If (GeometryListPoints(j - 1).Count = 4) Then
                                            'handle rectangle

                                            '//            A-----------
                                            '//            |          A
                                            '//            |          |
                                            '//            |          |
                                            '//     B------C          |
                                            '//     |                 |
                                            '//     |                 |
                                            '//     D--------------- -D

                                            Dim A As XYZ = GeometryListPoints(j - 1)(0)
                                            Dim B As XYZ = GeometryListPoints(j - 1)(1)
                                            Dim C As XYZ = GeometryListPoints(j - 1)(2)
                                            Dim D As XYZ = GeometryListPoints(j - 1)(3)


                                            Dim PA As XYZ = A - startPoint
                                            Dim PB As XYZ = B - startPoint
                                            Dim PC As XYZ = C - startPoint
                                            Dim PD As XYZ = D - startPoint

                                            Dim iMin As Integer = 1
                                            Dim dmin As Double = Double.MaxValue

                                            If (PA.GetLength() < dmin) Then
                                                dmin = PA.GetLength()
                                                iMin = 1
                                            End If
                                            If (PB.GetLength() < dmin) Then
                                                dmin = PB.GetLength()
                                                iMin = 2
                                            End If

                                            If (PC.GetLength() < dmin) Then
                                                dmin = PC.GetLength()
                                                iMin = 3
                                            End If

                                            If (PD.GetLength() < dmin) Then
                                                dmin = PD.GetLength()
                                                iMin = 4
                                            End If

                                            Dim vAB As XYZ = A - B
                                            Dim vBC As XYZ = C - B

                                            If (Math.Abs(GeomUtil.DotMatrix(vAB.Normalize(), vBC.Normalize())) < 0.0001) Then
                                                If ((Math.Abs(A.Z - B.Z) < ZERO) OrElse (Math.Abs(C.Z - B.Z) < ZERO)) Then

                                                    Dim zdoorofs As Double

                                                    If (iMin = 1) Then zdoorofs = (GeomUtil.DotMatrix(A - startPoint, lineDirection) / lineDirection.GetLength())
                                                    If (iMin = 2) Then zdoorofs = (GeomUtil.DotMatrix(B - startPoint, lineDirection) / lineDirection.GetLength())
                                                    If (iMin = 3) Then zdoorofs = (GeomUtil.DotMatrix(C - startPoint, lineDirection) / lineDirection.GetLength())
                                                    If (iMin = 4) Then zdoorofs = (GeomUtil.DotMatrix(D - startPoint, lineDirection) / lineDirection.GetLength())

                                                    Dim lenDoor1 As Double = 0
                                                    Dim lenDoor2 As Double = 0

                                                    If (Math.Abs(A.Z - B.Z) < ZERO) Then
                                                        lenDoor2 = (B - A).GetLength()
                                                        lenDoor1 = (D - A).GetLength()
                                                    End If

                                                    If (Math.Abs(C.Z - B.Z) < ZERO) Then
                                                        lenDoor2 = (B - C).GetLength()
                                                        lenDoor1 = (B - A).GetLength()
                                                    End If


                                                    Dim zdoor As Double = 0

                                                    If (iMin = 1) Then zdoor = A.Z - startPoint.Z
                                                    If (iMin = 2) Then zdoor = B.Z - startPoint.Z
                                                    If (iMin = 3) Then zdoor = C.Z - startPoint.Z
                                                    If (iMin = 4) Then zdoor = D.Z - startPoint.Z

                                                    ' The sill must lie between the wall base and the
                                                    ' full span from LEVELS(IL1) to LEVELS(IL2),
                                                    ' converted to feet. The two checks after this one
                                                    ' then require the sill itself, not its mid-height,
                                                    ' to lie within storey i.
                                                    If ((zdoor < 0) Or (zdoor >= ((LEVELS(IL2).Elevation - LEVELS(IL1).Elevation) / factor_Foot2Meter))) Then Continue For

                                                    'check that the door is inside the floor
                                                    If ((zdoor + startPoint.Z) * factor_Foot2Meter) < LEVELS(i).Elevation Then Continue For

                                                    If ((zdoor + startPoint.Z) * factor_Foot2Meter) > (LEVELS(i).Elevation + WALLS(NWALL).Height) Then Continue For

                                                    ' Same zero-length, 0.2 m width and 0.4 m height
                                                    ' rejections as in the single-entry rectangle
                                                    ' branch.
                                                    If (lenDoor1 = 0 OrElse lenDoor2 = 0) Then Continue For

                                                    'door constraint

                                                    If (Math.Abs(lenDoor2 * factor_Foot2Meter) < 200.0 / 1000) Then
                                                        Continue For
                                                    End If

                                                    If (Math.Abs(lenDoor1 * factor_Foot2Meter) < 400.0 / 1000) Then
                                                        Continue For
                                                    End If

                                                    If (WALLS(NWALL).nDoorWindows = 0) Then WALLS(NWALL).hasDoorWindow = 1
                                                    WALLS(NWALL).nDoorWindows += 1
                                                    ReDim Preserve WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows)

                                                    WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).width = CSng(Math.Round(lenDoor2 * factor_Foot2Meter, 3))
                                                    WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).height = CSng(Math.Round(lenDoor1 * factor_Foot2Meter, 3))
                                                    WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).x0 = CSng(Math.Round(zdoorofs * factor_Foot2Meter, 3))
                                                    ' Example: with LEVELS at 0, 3 and 6 m, the wall
                                                    ' base at 0 m and a sill 4.0 m up, storey i = 1
                                                    ' rejects the opening (4.0 > 3), and storey i = 2
                                                    ' accepts it with y0 = 4.0 - (3.0 - 0) = 1.0.
                                                    WALLS(NWALL).DoorWindows(WALLS(NWALL).nDoorWindows).y0 = CSng(Math.Round(zdoor * factor_Foot2Meter - (LEVELS(i).Elevation - LEVELS(IL1).Elevation), 3))

                                                End If
                                            End If

                                        End If


                                    End If

                                Next j


                            End If 'door light

                        End If
                    End If

                    Dim Mat2 As Material = Nothing

                    ' Unlike the single-entry path, the material is always taken from layer 0,
                    ' whatever its function; the type's structural material parameter is the
                    ' fallback.
                    Mat2 = CType(Command.rvtDoc.Document.GetElement(CType(elem, Wall).WallType.GetCompoundStructure.GetLayers.Item(0).MaterialId), Material)

                    If (Mat2 Is Nothing) Then

                        Dim typeParam = CType(Command.rvtDoc.Document.GetElement(elem.GetTypeId), Autodesk.Revit.DB.ElementType).Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)

                        If (typeParam IsNot Nothing) Then

                            Dim typeId = typeParam.AsElementId

                            Mat2 = TryCast(Command.rvtDoc.Document.GetElement(typeId), Material)

                        End If

                    End If

                    If (Mat2 Is Nothing) Then
                        ' Errors are logged against the current NWALL, which is the storey entry
                        ' just written.
                        Errorlist.Add(New ErrorList_Structure(CSByte(Enum_StructureType.Wall), CStr(elem.Id.Value), ErrorDescription.NotDefined_aMaterial, NWALL))
                        Nerror_Wall += 1
                        WALLS(NWALL).Material.Type = MaterialType.NotKnown
                    Else

                        If (Mat2.MaterialClass.Contains("Concrete")) Then

                            ' Type is set to Concrete before ReadMaterialPro runs, so if that call
                            ' throws, this entry stays marked Concrete while the Catch logs the
                            ' wall.
                            WALLS(NWALL).Material.Type = MaterialType.Concrete

                            Dim poisson As Double
                            Dim [mE] As Double
                            Dim unitWeight As Double
                            Dim fC As Double
                            Dim additionalProp As Double

                            ReadMaterialPro(Command.rvtDoc.Document, Mat2, poisson, [mE], unitWeight, fC, additionalProp)

                            WALLS(NWALL).Material.Name = Mat2.Name
                            WALLS(NWALL).Material.ModulusElasticity = CSng([mE] / (Math.Pow(10, 6) * factor_Foot2Meter))
                            WALLS(NWALL).Material.Poisson = CSng(poisson)


                            WALLS(NWALL).Material.UnitWeight = CSng(unitWeight * factor_UnitWeight)
                            WALLS(NWALL).Material.Strength = CSng(fC / (Math.Pow(10, 6) * factor_Foot2Meter))

                        Else


                            Errorlist.Add(New ErrorList_Structure(CSByte(Enum_StructureType.Wall), CStr(elem.Id.Value), ErrorDescription.NotDefined_aMaterial, NWALL))
                            Nerror_Wall += 1
                            WALLS(NWALL).Material.Type = MaterialType.NotKnown

                        End If

                    End If

                Next i

            End If

        Catch ex As Exception

            ' Any exception is logged once per wall, with index 0 instead of a WALLS index, and
            ' Nerror_Wall is incremented. Entries already added keep whatever fields were filled
            ' before the failure.
            Errorlist.Add(New ErrorList_Structure(CSByte(Enum_StructureType.Wall), CStr(elem.Id.Value), ErrorDescription.UndefinedError, 0))
            Nerror_Wall += 1

        End Try

    End Sub
End Module
