Imports Autodesk.Revit.DB

''' <summary>
''' Geometry, array and text helpers shared by the import, export and drawing modules. Polygons
''' and corner lists are 1-based, as everywhere in the model arrays.
''' </summary>
Module Module_Utility

    Public Function get_distance_two_points(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function

    ''' <summary>
    ''' Area (always positive) and centroid of the polygon xy(1..n, 1..2). The edge from corner n
    ''' back to corner 1 closes it. The two reserved arguments are passed as 0 by every caller.
    ''' </summary>
    Public Sub AreaPolygon(ByVal n As Integer, ByVal xy(,) As Single, ByVal reserved1 As Single, ByRef area As Single, ByVal reserved2 As Single, ByRef xc As Single, ByRef yc As Single)
        Dim a As Double = 0, cx As Double = 0, cy As Double = 0
        For i = 1 To n
            Dim j As Integer = If(i = n, 1, i + 1)
            Dim cross As Double = CDbl(xy(i, 1)) * xy(j, 2) - CDbl(xy(j, 1)) * xy(i, 2)
            a += cross
            cx += (CDbl(xy(i, 1)) + xy(j, 1)) * cross
            cy += (CDbl(xy(i, 2)) + xy(j, 2)) * cross
        Next
        area = Math.Abs(a / 2)
        If a <> 0 Then
            xc = cx / (3 * a)
            yc = cy / (3 * a)
        ElseIf n > 0 Then
            ' A degenerate polygon has no area; its centroid is the mean of its corners.
            cx = 0 : cy = 0
            For i = 1 To n
                cx += xy(i, 1) : cy += xy(i, 2)
            Next
            xc = cx / n
            yc = cy / n
        End If
    End Sub

    Public Function MinValue(ByVal list As List(Of Single)) As Single
        Return list.Min()
    End Function

    Public Function MaxValue(ByVal list As List(Of Single)) As Single
        Return list.Max()
    End Function

    ''' <summary>
    ''' Clears the model data of a previous read: every element, load and level table and its
    ''' count.
    ''' </summary>
    Public Sub MakeZero()
        NLEVEL = 0 : NSLAB = 0 : NBEAM = 0 : NWALL = 0 : NCOL = 0
        NLINELOAD = 0 : NPOINTLOAD = 0 : NMOMENTLOAD = 0 : NAREALOAD = 0
        NGEOMETRYLINEGROUP = 0 : NSLABGEOMETRYLINE = 0 : NSLABGEOMETRYLINEGROUP = 0 : NDoorWindow = 0
        Array.Clear(LEVELS, 0, LEVELS.Length)
        Array.Clear(SLABS, 0, SLABS.Length)
        Array.Clear(BEAMS, 0, BEAMS.Length)
        Array.Clear(WALLS, 0, WALLS.Length)
        Array.Clear(COLUMNS, 0, COLUMNS.Length)
        Array.Clear(LINELOADS, 0, LINELOADS.Length)
        Array.Clear(POINTLOADS, 0, POINTLOADS.Length)
        Array.Clear(MOMENTLOADS, 0, MOMENTLOADS.Length)
        Array.Clear(AREALOADS, 0, AREALOADS.Length)
        Array.Clear(GEOMETRYLINEGROUPS, 0, GEOMETRYLINEGROUPS.Length)
        Array.Clear(SLABGEOMETRYLINES, 0, SLABGEOMETRYLINES.Length)
        Array.Clear(SLABGEOMETRYLINEGROUP, 0, SLABGEOMETRYLINEGROUP.Length)
    End Sub

    ''' <summary>
    ''' True when (x, y) lies inside the plan outline of the loop. A point on an edge counts as
    ''' inside when onBoundaryIsInside is True.
    ''' </summary>
    Public Function IsPointInCurveLoop_DP(ByVal x As Double, ByVal y As Double, ByVal curveLoop As CurveLoop, ByVal onBoundaryIsInside As Boolean) As Boolean
        Dim pts As New List(Of XYZ)
        For Each c As Curve In curveLoop
            pts.Add(c.GetEndPoint(0))
        Next
        Dim inside As Boolean = False
        For i = 0 To pts.Count - 1
            Dim p As XYZ = pts(i), q As XYZ = pts((i + 1) Mod pts.Count)
            Dim dx As Double = q.X - p.X, dy As Double = q.Y - p.Y
            Dim len2 As Double = dx * dx + dy * dy
            Dim t As Double = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((x - p.X) * dx + (y - p.Y) * dy) / len2)))
            If get_distance_two_points(x, y, p.X + t * dx, p.Y + t * dy) <= 0.000001 Then Return onBoundaryIsInside
            If (p.Y > y) <> (q.Y > y) AndAlso x < p.X + (y - p.Y) * dx / dy Then inside = Not inside
        Next
        Return inside
    End Function

    ''' <summary>
    ''' A triangle is kept in four corner slots with corner 4 repeating corner 1, so its corner list
    ''' is already closed.
    ''' </summary>
    Public Function isTriangle(ByVal islab As Integer) As Boolean
        Return SLABS(islab).ncorner = 4 AndAlso get_distance_two_points(SLABS(islab).x(1), SLABS(islab).y(1), SLABS(islab).x(4), SLABS(islab).y(4)) <= ZERO
    End Function

    ''' <summary>
    ''' The same test for a group of slab geometry lines, each line giving its start point as a
    ''' corner.
    ''' </summary>
    Public Function isTriangle_SlabGemetrylinegroup(ByVal igroup As Integer) As Boolean
        Dim nn As Integer = 0
        Dim iItem() As Integer = Nothing
        GetGeometryGroupElement(igroup, nn, iItem)
        Return nn = 4 AndAlso get_distance_two_points(SLABGEOMETRYLINES(iItem(1)).x(1), SLABGEOMETRYLINES(iItem(1)).y(1), SLABGEOMETRYLINES(iItem(4)).x(1), SLABGEOMETRYLINES(iItem(4)).y(1)) <= ZERO
    End Function

    ''' <summary>
    ''' Removes arr(index), moving the later entries down one slot and shortening the array by one.
    ''' </summary>
    Public Sub ArrayDeleteElement(Of T)(ByRef arr() As T, ByVal index As Integer)
        For i = index To UBound(arr) - 1
            arr(i) = arr(i + 1)
        Next
        ReDim Preserve arr(UBound(arr) - 1)
    End Sub

    ''' <summary>
    ''' Labels are written into comma-separated files, so their own commas are dropped.
    ''' </summary>
    Public Function removeCommas(ByVal s As String) As String
        Return If(s, "").Replace(",", "")
    End Function

    ''' <summary>
    ''' Copies the points xyIn(1..n) into xyOut(1..nOut), leaving out every point within ZERO of
    ''' one already copied.
    ''' </summary>
    Public Sub delete_duplicate_elements_in_array_Type2(ByVal n As Integer, ByVal xyIn(,) As Single, ByRef nOut As Integer, ByVal xyOut(,) As Single)
        nOut = 0
        For i = 1 To n
            Dim found As Boolean = False
            For k = 1 To nOut
                If get_distance_two_points(xyIn(i, 1), xyIn(i, 2), xyOut(k, 1), xyOut(k, 2)) <= ZERO Then found = True
            Next
            If Not found Then
                nOut += 1
                xyOut(nOut, 1) = xyIn(i, 1)
                xyOut(nOut, 2) = xyIn(i, 2)
            End If
        Next
    End Sub

End Module
