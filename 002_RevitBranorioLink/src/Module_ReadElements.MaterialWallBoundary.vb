' Reads structural properties from a material's structural asset. It rebuilds a wall's outline in
' wall-local coordinates once the edges of its doors and windows have been merged into the wall
' rectangle. It also turns beams into rectangular closed geometry line groups and then empties the
' beam list. The procedures work on the shared module arrays WALLS, BEAMS and GEOMETRYLINEGROUPS
' and their counters rather than returning results. They rely on helper routines for segment
' intersection, polyline search, convex hull and polygon area, and most of the arrays are filled
' from index 1, leaving index 0 unused.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Visual
Imports Autodesk.Revit.UI
Imports System.Collections.Generic
Imports System.Reflection
Imports RevitBranorioLink.Module_Declaration

Partial Module Module_ReadElements

    ''' <summary>
    ''' Writes material values into the ByRef arguments only when the material has a valid
    ''' structural asset with isotropic behaviour; in every other case the caller's values are left
    ''' exactly as they were passed in.
    ''' </summary>
    Private Sub ReadMaterialPro(ByVal document As Document, ByVal material As Material, ByRef poisson As Double, ByRef youngmod As Double, ByRef unitweight As Double, ByRef concCompress As Double, ByRef yieldStress As Double)
        Dim StructuralMatID As ElementId = material.StructuralAssetId
        ' A missing or invalid StructuralAssetId means no structural asset is attached, so nothing
        ' is read.
        If StructuralMatID IsNot Nothing AndAlso (StructuralMatID <> ElementId.InvalidElementId) Then
            Dim propSet As PropertySetElement = CType(document.GetElement(StructuralMatID), PropertySetElement)
            If propSet IsNot Nothing Then
                Dim StrucAsset As StructuralAsset = propSet.GetStructuralAsset()
                If StrucAsset.Behavior = StructuralBehavior.Isotropic Then
                    Dim strucuturalAssetClass As StructuralAssetClass = StrucAsset.StructuralAssetClass
                    ' For isotropic behaviour the X component of the Poisson ratio and Young
                    ' modulus vectors is taken as the value for every direction.
                    poisson = StrucAsset.PoissonRatio.X
                    youngmod = StrucAsset.YoungModulus.X
                    unitweight = StrucAsset.Density
                    ' Only one of the two strength values can be set, chosen by the asset class;
                    ' for other classes neither concCompress nor yieldStress is touched.
                    If strucuturalAssetClass = StructuralAssetClass.Concrete Then concCompress = StrucAsset.ConcreteCompression
                    If strucuturalAssetClass = StructuralAssetClass.Metal Then yieldStress = StrucAsset.MinimumYieldStress
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds the outline of wall iwall in its own plane, with x running from 0 to length and y
    ''' from 0 to Height. It starts from the four rectangle edges and merges in every edge of every
    ''' door or window. When the result is still four lines, the plain rectangle is stored. When
    ''' there are more, the lines are chained into polylines, and the polyline whose convex hull has
    ''' the largest area becomes BoundaryCorners. With fewer than four lines, BoundaryCorners is
    ''' left unchanged.
    ''' </summary>
    Public Sub ReviseWallBoundaryCorners(ByVal iwall As Integer)
        Dim Lines() As Line_Structure

        ' Lines is used from index 1, and each ReDim Preserve grows it by one slot while keeping
        ' earlier entries; the four edges go in as bottom, right, top and left.
        Dim nL As Integer = 0
        nL += 1
        ReDim Preserve Lines(nL)
        Lines(nL).x1 = 0
        Lines(nL).y1 = 0
        Lines(nL).x2 = WALLS(iwall).length
        Lines(nL).y2 = 0
        nL += 1
        ReDim Preserve Lines(nL)
        Lines(nL).x1 = WALLS(iwall).length
        Lines(nL).y1 = 0
        Lines(nL).x2 = WALLS(iwall).length
        Lines(nL).y2 = WALLS(iwall).Height
        nL += 1
        ReDim Preserve Lines(nL)
        Lines(nL).x1 = 0
        Lines(nL).y1 = WALLS(iwall).Height
        Lines(nL).x2 = WALLS(iwall).length
        Lines(nL).y2 = WALLS(iwall).Height
        nL += 1
        ReDim Preserve Lines(nL)
        Lines(nL).x1 = 0
        Lines(nL).y1 = 0
        Lines(nL).x2 = 0
        Lines(nL).y2 = WALLS(iwall).Height
        Dim iflag As Integer = 0
        With WALLS(iwall)
            For idoor As Integer = 1 To .nDoorWindows
                With .DoorWindows(idoor)
                    ' The opening's four edges are built in order: bottom, right, top and left,
                    ' using x0 and y0 as the lower-left corner.
                    For i As Integer = 1 To 4
                        Dim xx0 As Single = Nothing, xx1 As Single = Nothing, yy0 As Single = Nothing, yy1 As Single = Nothing
                        If i = 1 Then
                            xx0 = .x0
                            yy0 = .y0
                            xx1 = .x0 + .width
                            yy1 = .y0
                        End If
                        If i = 2 Then
                            xx0 = .x0 + .width
                            yy0 = .y0
                            xx1 = .x0 + .width
                            yy1 = .y0 + .height
                        End If
                        If i = 3 Then
                            xx0 = .x0
                            yy0 = .y0 + .height
                            xx1 = .x0 + .width
                            yy1 = .y0 + .height
                        End If
                        If i = 4 Then
                            xx0 = .x0
                            yy0 = .y0
                            xx1 = .x0
                            yy1 = .y0 + .height
                        End If
                        ' iflag records whether this edge was absorbed into an existing line; it
                        ' is reset for each of the opening's four edges.
                        iflag = 0
                        For iL As Integer = 1 To nL
                            Dim Seg1 As Segment = Nothing, Seg2 As Segment = Nothing
                            Seg1.P0.X = Lines(iL).x1
                            Seg1.P0.Y = Lines(iL).y1
                            Seg1.P1.X = Lines(iL).x2
                            Seg1.P1.Y = Lines(iL).y2

                            Seg2.P0.X = xx0
                            Seg2.P0.Y = yy0
                            Seg2.P1.X = xx1
                            Seg2.P1.Y = yy1
                            Dim Pint_1 As PointF, Pint_2 As PointF
                            ' A result of 2 is treated as a two-point overlap between an existing
                            ' line and the opening edge.
                            Dim npoint As Integer = intersect2D_Segments(Seg1, Seg2, Pint_1, Pint_2)
                            If npoint = 2 Then
                                Dim d1 As Single = get_distance_two_points(Pint_1.X, Pint_1.Y, Pint_2.X, Pint_2.Y)
                                Dim d2 As Single = get_distance_two_points(xx0, yy0, xx1, yy1)
                                ' If the overlap is as long as the opening edge, within ZERO, the
                                ' whole edge lies on the existing line. Example: on a wall of
                                ' length 5, a door with x0 = 1, width = 1 and y0 = 0 has its
                                ' bottom edge (1,0)-(2,0) fully on the wall's bottom line
                                ' (0,0)-(5,0).
                                If Math.Abs(d1 - d2) <= ZERO Then
                                    ' Marks the opening itself with iflag = 2 when one of its
                                    ' edges lies on the current outline.
                                    .iflag = 2
                                    ' The host line is removed and the loop is left at once, so
                                    ' the shifted indices are never visited during this pass; the
                                    ' leftover parts are appended at the end of Lines.
                                    ArrayDeleteElement(Of Line_Structure)(Lines, iL)
                                    nL -= 1
                                    ' The overlap points may come back in either order, so the one
                                    ' nearer to P0 of the host line decides which piece attaches
                                    ' to which end. In the door example, (0,0)-(5,0) is replaced
                                    ' by (0,0)-(1,0) and (2,0)-(5,0).
                                    If get_distance_two_points(Seg1.P0.X, Seg1.P0.Y, Pint_2.X, Pint_2.Y) > get_distance_two_points(Seg1.P0.X, Seg1.P0.Y, Pint_1.X, Pint_1.Y) Then
                                        ' A leftover piece shorter than ZERO is not added, so an
                                        ' opening edge that reaches a wall corner does not leave a
                                        ' zero-length line behind.
                                        If get_distance_two_points(Seg1.P0.X, Seg1.P0.Y, Pint_1.X, Pint_1.Y) > ZERO Then
                                            nL += 1
                                            ReDim Preserve Lines(nL)
                                            Lines(nL).x1 = Seg1.P0.X
                                            Lines(nL).y1 = Seg1.P0.Y
                                            Lines(nL).x2 = Pint_1.X
                                            Lines(nL).y2 = Pint_1.Y
                                        End If
                                        If get_distance_two_points(Seg1.P1.X, Seg1.P1.Y, Pint_2.X, Pint_2.Y) > ZERO Then
                                            nL += 1
                                            ReDim Preserve Lines(nL)
                                            Lines(nL).x1 = Pint_2.X
                                            Lines(nL).y1 = Pint_2.Y
                                            Lines(nL).x2 = Seg1.P1.X
                                            Lines(nL).y2 = Seg1.P1.Y
                                        End If
                                    Else
                                        If get_distance_two_points(Seg1.P0.X, Seg1.P0.Y, Pint_2.X, Pint_2.Y) > ZERO Then
                                            nL += 1
                                            ReDim Preserve Lines(nL)
                                            Lines(nL).x1 = Seg1.P0.X
                                            Lines(nL).y1 = Seg1.P0.Y
                                            Lines(nL).x2 = Pint_2.X
                                            Lines(nL).y2 = Pint_2.Y
                                        End If
                                        If get_distance_two_points(Seg1.P1.X, Seg1.P1.Y, Pint_1.X, Pint_1.Y) > ZERO Then
                                            nL += 1
                                            ReDim Preserve Lines(nL)
                                            Lines(nL).x1 = Pint_1.X
                                            Lines(nL).y1 = Pint_1.Y
                                            Lines(nL).x2 = Seg1.P1.X
                                            Lines(nL).y2 = Seg1.P1.Y
                                        End If
                                    End If
                                    iflag = 1
                                    Exit For
                                End If
                            End If
                        Next
                        ' An edge that lies on no existing line is added as a new line. In the
                        ' door example, the right, top and left edges are added this way, which
                        ' gives nL = 4 - 1 + 2 + 3 = 8.
                        If iflag = 0 Then
                            nL += 1
                            ReDim Preserve Lines(nL)
                            Lines(nL).x1 = xx0
                            Lines(nL).y1 = yy0
                            Lines(nL).x2 = xx1
                            Lines(nL).y2 = yy1
                        End If
                    Next
                End With
            Next
        End With

        ' Four lines remain only when no edge changed the net count, so the plain rectangle is
        ' stored counter-clockwise from the origin.
        If nL = 4 Then
            WALLS(iwall).nBoundadryCorner = 4
            ReDim WALLS(iwall).BoundaryCorners(WALLS(iwall).nBoundadryCorner)
            WALLS(iwall).BoundaryCorners(1).X = 0
            WALLS(iwall).BoundaryCorners(1).Y = 0
            WALLS(iwall).BoundaryCorners(2).X = WALLS(iwall).length
            WALLS(iwall).BoundaryCorners(2).Y = 0
            WALLS(iwall).BoundaryCorners(3).X = WALLS(iwall).length
            WALLS(iwall).BoundaryCorners(3).Y = WALLS(iwall).Height
            WALLS(iwall).BoundaryCorners(4).X = 0
            WALLS(iwall).BoundaryCorners(4).Y = WALLS(iwall).Height
        End If

        If nL > 4 Then
            ' Als copies Lines into Segment form with the same 1-based indexing that FindPolylines
            ' is given together with nL.
            Dim Als As Segment() = Nothing
            For iL As Integer = 1 To nL
                ReDim Preserve Als(iL)
                Als(iL).P0.X = Lines(iL).x1
                Als(iL).P0.Y = Lines(iL).y1
                Als(iL).P1.X = Lines(iL).x2
                Als(iL).P1.Y = Lines(iL).y2
            Next
            Dim Polylines As Polyline_Structure() = Nothing
            Dim npolyline As Integer = 0
            FindPolylines(nL, Als, npolyline, Polylines)
            If npolyline > 0 Then
                Dim npol As Integer = 0
                ' The very low starting value means the first polyline is always accepted, so npol
                ' is valid whenever npolyline > 0.
                Dim Max_Area As Single = -1.0E+20F
                For ip As Integer = 1 To npolyline
                    Dim n1 As Integer = Polylines(ip).ncorner
                    Dim ArrayPoints As PointF()
                    ' ArrayPoints is filled from index 0 for the hull routine, while Apolygon
                    ' below is filled from index 1 for AreaPolygon.
                    ReDim ArrayPoints(n1)
                    For i As Integer = 1 To n1
                        ArrayPoints(i - 1).X = Polylines(ip).x(i)
                        ArrayPoints(i - 1).Y = Polylines(ip).y(i)
                    Next
                    Dim ConvexPointSet As PointF() = Nothing
                    Dim nconvex As Integer
                    ' The area is measured on the convex hull of each polyline's corners, not on
                    ' the polyline itself, to choose the outer outline.
                    CreateConvexPointSet_version2(ArrayPoints, n1, ConvexPointSet, nconvex)
                    Dim Apolygon(,) As Single
                    ReDim Apolygon(nconvex, 2)
                    For i As Integer = 1 To nconvex
                        Apolygon(i, 1) = ConvexPointSet(i - 1).X
                        Apolygon(i, 2) = ConvexPointSet(i - 1).Y
                    Next
                    Dim CGX As Single
                    Dim CGY As Single
                    Dim Area As Single
                    AreaPolygon(nconvex, Apolygon, 0, Area, 0, CGX, CGY)
                    If Area > Max_Area Then
                        Max_Area = Area
                        npol = ip
                    End If
                Next
                ' One corner fewer than the polyline's ncorner is copied, so the last stored
                ' polyline point is not included in BoundaryCorners.
                WALLS(iwall).nBoundadryCorner = Polylines(npol).ncorner - 1
                ReDim WALLS(iwall).BoundaryCorners(WALLS(iwall).nBoundadryCorner)
                For i As Integer = 1 To WALLS(iwall).nBoundadryCorner
                    WALLS(iwall).BoundaryCorners(i).X = Polylines(npol).x(i)
                    WALLS(iwall).BoundaryCorners(i).Y = Polylines(npol).y(i)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the "import beam as line" checkbox is ticked. Each beam becomes a four-corner
    ''' closed geometry line group with the beam's width, centred on its axis. The group takes the
    ''' beam's depth as its thickness and zero pressure for each of the load cases 1 to ilcase_max.
    ''' All beams are then removed from BEAMS.
    ''' </summary>
    Public Sub TurnBeamtoGeometryLine(ByVal ilcase_max As Integer)
        If Form1.ImportBeamAsLineCheckbox.Checked = True Then
            For ib As Integer = 1 To NBEAM
                ' Only indices 1 to 4 of X and Y are used.
                Dim X() As Single = New Single(4) {}, Y() As Single = New Single(4) {}
                Dim x11 As Single = BEAMS(ib).x1
                Dim y11 As Single = BEAMS(ib).y1
                Dim x21 As Single = BEAMS(ib).x2
                Dim y21 As Single = BEAMS(ib).y2
                Dim width As Single = BEAMS(ib).width
                Dim l As Single = get_distance_two_points(x11, y11, x21, y21)
                ' SINN and COSS are the direction cosines of the beam axis, and the corners are
                ' shifted by half the width along the normal (-SINN, COSS).
                Dim SINN As Single = (y21 - y11) / l
                Dim COSS As Single = (x21 - x11) / l
                ' Example: a beam from (0,0) to (4,0) with width 0.2 gives SINN = 0 and COSS = 1.
                ' The corners are then (0,0.1), (0,-0.1), (4,-0.1) and (4,0.1), which walk around
                ' the rectangle in order.
                Y(1) = y11 + width / 2.0F * COSS
                X(1) = x11 - width / 2.0F * SINN
                Y(2) = y11 - width / 2.0F * COSS
                X(2) = x11 + width / 2.0F * SINN
                Y(3) = y21 - width / 2.0F * COSS
                X(3) = x21 + width / 2.0F * SINN
                Y(4) = y21 + width / 2.0F * COSS
                X(4) = x21 - width / 2.0F * SINN
                Dim ncorner As Integer = 4
                ' Each beam is appended after any geometry line groups already stored, with
                ' NGEOMETRYLINEGROUP counting them.
                NGEOMETRYLINEGROUP += 1
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).closed_line_groupNo = 1
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).levelID = BEAMS(ib).levelID
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).ncorner = ncorner
                ReDim GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).x(ncorner)
                ReDim GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).y(ncorner)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).x(1) = X(1)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).y(1) = Y(1)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).x(2) = X(2)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).y(2) = Y(2)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).x(3) = X(3)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).y(3) = Y(3)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).x(4) = X(4)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).y(4) = Y(4)
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).thickness = BEAMS(ib).depth
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).type = BEAMS(ib).type
                GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).offset = BEAMS(ib).offset
                ' The pressure array is sized for load cases 1 to ilcase_max, and each entry is
                ' set to zero.
                ReDim GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).pressure(ilcase_max)
                For ic As Integer = 1 To ilcase_max
                    GEOMETRYLINEGROUPS(NGEOMETRYLINEGROUP).pressure(ic) = 0
                Next
            Next
            Dim iflag As Integer
            ' Each pass deletes the current first beam and decrements NBEAM. Once NBEAM reaches 0,
            ' the For loop does not run, iflag stays 0, and the Do loop stops with BEAMS empty.
            Do
                iflag = 0
                For ib As Integer = 1 To NBEAM
                    iflag = 1
                    ArrayDeleteElement(Of Beam_Structure)(BEAMS, ib)
                    NBEAM -= 1
                    Exit For
                Next
            Loop Until iflag = 0
        End If
    End Sub

    ''' <summary>
    ''' Holds one wall panel's bottom and top elevations, its profile points, and its plan endpoints
    ''' (x1, y1) and (x2, y2).
    ''' </summary>
    Public Class WallPanel_Level
        Public Property BottomElevation As Single
        Public Property TopElevation As Single
        Public Property WallProfile As List(Of XYZ)
        Public Property x1 As Single
        Public Property y1 As Single
        Public Property x2 As Single
        Public Property y2 As Single
    End Class

    ''' <summary>
    ''' Holds an opening rectangle by its lower-left corner (x0, y0) and its width and height, the
    ''' same fields used for door and window edges in ReviseWallBoundaryCorners.
    ''' </summary>
    Private Class AnalyticalPanel_Openings
        Public Property x0 As Single
        Public Property y0 As Single
        Public Property height As Single
        Public Property width As Single
    End Class

End Module
