' Splits a wall's elevation profile into one panel per band between consecutive levels.
' SplitWallProfileByLevels turns the loop into a point chain with GetProfilePts, converts it to
' metres and picks the LEVELS elevations inside the wall's height range. For each band,
' SplitWallProfileByLevelElevations clips the chain segment by segment through ClipSegment,
' InterpolatePtAtElevation and AddUniquePt, checks that the result reaches both band edges, and
' finds the wall's horizontal direction. CreateWallPanel then trims the top and bottom points,
' closes the loop, checks that it lies in a vertical plane, and records the panel's two plan
' endpoints. GetCurvePts turns a single curve into points and can thin a tessellation.
Imports System.Collections.Specialized.BitVector32
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Imports System.Runtime.CompilerServices.RuntimeHelpers
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports Clipper2Lib
Imports Microsoft.Win32
Imports RevitBranorioLink.Module_Declaration
Imports RevitBranorioLink.Module_ReadElements
Imports RevitBranorioLink.Module_Wall_Element

Partial Module Module_ReadElements


    ''' <summary>
    ''' Returns Nothing when the profile yields fewer than four points or fewer than two level
    ''' elevations fall within the wall's height. Otherwise it returns a list, possibly empty, with
    ''' one panel for each band between consecutive levels that passes validation. Example: a wall
    ''' from 0 to 7 m with levels at 0, 3, 6 and 9 gives bands 0–3 and 3–6, so the part above 6 is
    ''' not covered.
    ''' </summary>
    Public Function SplitWallProfileByLevels(profile As CurveLoop) As List(Of WallPanel_Level)

        'profile must consist of vertical sides
        'check the number of Pts is 4, profile not null

        Dim wall_profile = GetProfilePts(profile)
        ' A closed loop from GetProfilePts repeats its first point at the end, so a rectangular
        ' profile gives five points.
        If wall_profile Is Nothing OrElse wall_profile.Count < 4 Then Return Nothing

        Dim Wall_BottomLevel As Single = Single.MaxValue
        Dim Wall_TopLevel As Single = Single.MinValue
        ' Points are converted in place, so the later clipping, level comparisons and panel
        ' coordinates all work in metres. The height range is tracked in the same pass.
        For ii As Integer = 0 To wall_profile.Count - 1
            'convert to metres
            wall_profile(ii) = New XYZ(
                UnitUtils.ConvertFromInternalUnits(wall_profile(ii).X, UnitTypeId.Meters),
                UnitUtils.ConvertFromInternalUnits(wall_profile(ii).Y, UnitTypeId.Meters),
                UnitUtils.ConvertFromInternalUnits(wall_profile(ii).Z, UnitTypeId.Meters))

            If wall_profile(ii).Z < Wall_BottomLevel Then Wall_BottomLevel = wall_profile(ii).Z
            If wall_profile(ii).Z > Wall_TopLevel Then Wall_TopLevel = wall_profile(ii).Z
        Next

        'split walls into panels based on levels
        Dim Relevant_Levels = LEVELS.Select(Function(l) l.Elevation).Where(Function(z) z >= Wall_BottomLevel AndAlso z <= Wall_TopLevel).OrderBy(Function(z) z).ToList
        ' Levels outside the wall's Z range are dropped, and sorting makes each adjacent pair a
        ' bottom/top band.
        If Relevant_Levels.Count < 2 Then
            Return Nothing
        End If

        Dim list_wall_panels As New List(Of WallPanel_Level)
        For ip As Integer = 0 To Relevant_Levels.Count - 2
            Dim Panel_BottomElevation As Single = Relevant_Levels(ip)
            Dim Panel_TopElevation As Single = Relevant_Levels(ip + 1)
            Dim NewWallPanel = SplitWallProfileByLevelElevations(wall_profile, Panel_BottomElevation, Panel_TopElevation)
            If Not NewWallPanel Is Nothing Then list_wall_panels.Add(NewWallPanel) 'do not add panel if it doesn't contain 3+ points
        Next
        Return list_wall_panels
    End Function


    ''' <summary>
    ''' Returns Nothing when the clipped chain has fewer than three points, misses either band edge,
    ''' or all points share one plan position. Segments are clipped pairwise without wrapping from
    ''' the last point to the first, so closure relies on the chain repeating its start point.
    ''' </summary>
    Private Function SplitWallProfileByLevelElevations(wall_profile As IList(Of XYZ), bottom As Single, top As Single) As WallPanel_Level
        'clip profile into list of pts
        Dim Clipped_profile As New List(Of XYZ)
        For jj As Integer = 0 To wall_profile.Count - 2
            ClipSegment(wall_profile(jj), wall_profile(jj + 1), bottom, top, Clipped_profile)
        Next

        'validate (Wall panel must touch two levels)
        Dim contacts_top As Boolean = False
        Dim contacts_bottom As Boolean = False
        ' A band edge counts as touched when any clipped point lies within ZERO of it. The first
        ' point is tested on its own because the loop otherwise only tests the second point of
        ' each pair.
        For jj As Integer = 0 To Clipped_profile.Count - 2
            Dim p1 As XYZ = Clipped_profile(jj)
            Dim p2 As XYZ = Clipped_profile(jj + 1)
            If jj = 0 Then
                If Math.Abs(p1.Z - bottom) <= ZERO Then contacts_bottom = True
            End If
            If Math.Abs(p2.Z - bottom) <= ZERO Then contacts_bottom = True
            If jj = 0 Then
                If Math.Abs(p1.Z - top) <= ZERO Then contacts_top = True
            End If
            If Math.Abs(p2.Z - top) <= ZERO Then contacts_top = True
        Next

        If Clipped_profile.Count < 3 OrElse contacts_bottom = False OrElse contacts_top = False Then Return Nothing
        'do not add panel if it doesn't contact two levels

        'get wall origin
        Dim Wall_O As XYZ = wall_profile(0)

        'get wall axis
        Dim Wall_Axis As XYZ = Nothing
        ' The axis is the plan direction from the first profile point to the first point that is
        ' offset horizontally from it. Z is dropped, so points straight above the origin are
        ' skipped.
        For Each p As XYZ In wall_profile
            Dim v As XYZ = p - Wall_O
            v = New XYZ(v.X, v.Y, 0)
            If Not v.GetLength <= ZERO Then Wall_Axis = p : Exit For
        Next
        If Wall_Axis Is Nothing Then Return Nothing

        Wall_Axis = Wall_Axis - Wall_O
        If Wall_Axis Is Nothing Then Return Nothing

        Wall_Axis = New XYZ(Wall_Axis.X, Wall_Axis.Y, 0)
        Wall_Axis = Wall_Axis.Normalize()

        Dim max_AnchorPointDotProduct As Double = Double.MinValue
        Dim min_AnchorPointDotProduct As Double = Double.MaxValue
        Dim pointMinY As XYZ = Nothing
        Dim pointMaxY As XYZ = Nothing
        ' Projecting every point onto the axis finds the wall's two plan extremes. Example: a wall
        ' from (0,0) to (5,0) has projections 0 and 5, which give the ends (0,0) and (5,0).
        For Each pt As XYZ In wall_profile
            Dim v3 As XYZ = pt - Wall_O
            v3 = New XYZ(v3.X, v3.Y, 0)

            Dim anchor_dotprod As Double = v3.DotProduct(Wall_Axis)

            If anchor_dotprod > max_AnchorPointDotProduct Then max_AnchorPointDotProduct = anchor_dotprod : pointMaxY = pt
            If anchor_dotprod < min_AnchorPointDotProduct Then min_AnchorPointDotProduct = anchor_dotprod : pointMinY = pt
        Next
        If pointMinY Is Nothing OrElse pointMaxY Is Nothing Then Return Nothing

        pointMinY = New XYZ(pointMinY.X, pointMinY.Y, 0)
        pointMaxY = New XYZ(pointMaxY.X, pointMaxY.Y, 0)
        Wall_O = New XYZ(Wall_O.X, Wall_O.Y, 0)
        Dim pointMin_O As XYZ = pointMinY - Wall_O
        Dim pointMax_O As XYZ = pointMaxY - Wall_O
        ' The extreme nearer the first point becomes the anchor passed on as the panel origin, and
        ' CreateWallPanel measures its projections from it.
        If pointMin_O.GetLength > pointMax_O.GetLength Then pointMinY = pointMaxY

        'create the wall panel
        Return CreateWallPanel(bottom, top, Clipped_profile, pointMinY, Wall_Axis)


    End Function

    ''' <summary>
    ''' Appends to output, in travel order from p1 to p2, the part of the segment inside the band
    ''' widened by ZERO: p1 if it is inside, then any interpolated crossings, then p2 if it is
    ''' inside. A crossing needs the two ends clearly on opposite sides of the edge, so an endpoint
    ''' lying on an edge is not added twice. Example: with band 3–6, Z from 0 to 10 adds points at Z
    ''' 3 and then 6, while Z from 10 down to 0 adds 6 first and then 3.
    ''' </summary>
    Private Sub ClipSegment(
                    p1 As XYZ, p2 As XYZ, bottom As Single, top As Single,
                    ByRef output As List(Of XYZ)
                   )

        Dim elevation1 As Double = p1.Z
        Dim elevation2 As Double = p2.Z

        If elevation1 > bottom - ZERO AndAlso elevation1 < top + ZERO Then _
        AddUniquePt(output, p1)

        ' The order of the two crossing tests follows the segment's direction, so points stay in
        ' sequence along the profile.
        If p1.Z <= p2.Z Then
            'going upwards
            If (elevation1 < bottom - ZERO AndAlso elevation2 > bottom + ZERO) OrElse
            (elevation1 > bottom + ZERO AndAlso elevation2 < bottom - ZERO) Then _
            AddUniquePt(output, InterpolatePtAtElevation(p1, p2, bottom))

            If (elevation1 < top - ZERO AndAlso elevation2 > top + ZERO) OrElse
                (elevation1 > top + ZERO AndAlso elevation2 < top - ZERO) Then _
        AddUniquePt(output, InterpolatePtAtElevation(p1, p2, top))
        Else
            'going downwards
            If (elevation1 < top - ZERO AndAlso elevation2 > top + ZERO) OrElse
            (elevation1 > top + ZERO AndAlso elevation2 < top - ZERO) Then _
            AddUniquePt(output, InterpolatePtAtElevation(p1, p2, top))

            If elevation1 < bottom - ZERO AndAlso elevation2 > bottom + ZERO OrElse
                elevation1 > bottom + ZERO AndAlso elevation2 < bottom - ZERO Then _
        AddUniquePt(output, InterpolatePtAtElevation(p1, p2, bottom))
        End If

        If elevation2 > bottom - ZERO AndAlso elevation2 < top + ZERO Then _
        AddUniquePt(output, p2)

    End Sub

    ''' <summary>
    ''' Interpolates linearly by height fraction: p1 at Z 0, p2 at Z 10 and elevation 3 give t =
    ''' 0.3. Callers only use it when the ends straddle the elevation by more than ZERO, so the
    ''' divisor is never zero.
    ''' </summary>
    Private Function InterpolatePtAtElevation(p1 As XYZ, p2 As XYZ, elevation As Single) As XYZ
        Dim t As Double = (elevation - p1.Z) / (p2.Z - p1.Z)
        Return New XYZ( _
        p1.X + (p2.X - p1.X) * t,
        p1.Y + (p2.Y - p1.Y) * t,
        elevation)
    End Function

    ''' <summary>
    ''' Only the last point is compared. This removes consecutive repeats, such as the shared end of
    ''' adjacent segments, but not a point that repeats an earlier one.
    ''' </summary>
    Private Sub AddUniquePt(ByRef list As List(Of XYZ), pt As XYZ)
        If list.Count = 0 OrElse Not list(list.Count - 1).IsAlmostEqualTo(pt) _
        Then list.Add(pt)
    End Sub

    ''' <summary>
    ''' panel_profile is ByRef, so the reassignments below also replace the caller's list variable.
    ''' </summary>
    Private Function CreateWallPanel(bottom As Single, top As Single, ByRef panel_profile As List(Of XYZ), origin As XYZ, wall_axis As XYZ) As WallPanel_Level
        Dim left As Single = Single.MaxValue
        Dim right As Single = Single.MinValue

        ' Finds the X range of points at the top elevation that adjoin a point not at the top,
        ' which are the ends of the run along the top edge.
        For ii As Integer = 0 To panel_profile.Count - 2
            Dim p1 As XYZ = panel_profile(ii)
            Dim p2 As XYZ = panel_profile(ii + 1)
            If Math.Abs(p1.Z - top) <= ZERO AndAlso Math.Abs(p2.Z - top) > ZERO Then
                'trim top
                If p1.X < left Then left = p1.X
                If p1.X > right Then right = p1.X
            ElseIf Math.Abs(p2.Z - top) <= ZERO AndAlso Math.Abs(p1.Z - top) > ZERO Then
                'trim top
                If p2.X < left Then left = p2.X
                If p2.X > right Then right = p2.X
            End If
        Next

        Dim newProfile1 As New List(Of XYZ)
        For Each p As XYZ In panel_profile
            ' Keeps every point off the top edge, plus the top points whose X lies within that
            ' range widened by ZERO.
            If Not Math.Abs(p.Z - top) <= ZERO OrElse Not Math.Abs(p.Z - top) <= ZERO OrElse Not (p.X < left - ZERO OrElse p.X > right + ZERO) Then newProfile1.Add(p)
        Next
        panel_profile = New List(Of XYZ)(newProfile1)

        left = Single.MaxValue
        right = Single.MinValue

        ' Repeats the same trimming for the bottom edge, working on the list already trimmed at
        ' the top.
        For ii As Integer = 0 To panel_profile.Count - 2
            Dim p1 As XYZ = panel_profile(ii)
            Dim p2 As XYZ = panel_profile(ii + 1)
            If Math.Abs(p1.Z - bottom) <= ZERO AndAlso Math.Abs(p2.Z - bottom) > ZERO Then
                'trim bottom
                If p1.X < left Then left = p1.X
                If p1.X > right Then right = p1.X
            ElseIf Math.Abs(p2.Z - bottom) <= ZERO AndAlso Math.Abs(p1.Z - bottom) > ZERO Then
                'trim bottom
                If p2.X < left Then left = p2.X
                If p2.X > right Then right = p2.X
            End If
        Next

        Dim newProfile2 As New List(Of XYZ)
        For Each p As XYZ In panel_profile
            If Not Math.Abs(p.Z - bottom) <= ZERO OrElse Not Math.Abs(p.Z - bottom) <= ZERO OrElse Not (p.X < left - ZERO OrElse p.X > right + ZERO) Then newProfile2.Add(p)
        Next
        panel_profile = New List(Of XYZ)(newProfile2)

        If panel_profile.Count = 0 Then Return Nothing

        ' Closes the chain so the loop below gets an edge back to the start.
        If Not panel_profile(0).IsAlmostEqualTo(panel_profile(panel_profile.Count - 1)) Then panel_profile.Add(panel_profile(0))

        'make sure it has a normal
        Dim panel_loop As New CurveLoop
        For ii As Integer = 0 To panel_profile.Count - 2
            Dim p1 As XYZ = panel_profile(ii)
            Dim p2 As XYZ = panel_profile(ii + 1)
            panel_loop.Append(Line.CreateBound(p1, p2))
        Next
        If Not panel_loop.Any() Then Return Nothing
        If Not panel_loop.HasPlane Then Return Nothing
        ' Rejects the loop unless its plane normal is horizontal within ZERO, meaning the panel
        ' lies in a vertical plane.
        If Math.Abs(panel_loop.GetPlane.Normal.Normalize().Z) >= ZERO Then Return Nothing

        Dim max_AnchorPointDotProduct As Double = Double.MinValue
        Dim min_AnchorPointDotProduct As Double = Double.MaxValue
        Dim pointMinY As XYZ = Nothing
        Dim pointMaxY As XYZ = Nothing
        ' Uses the same projection as the caller, but on the panel's own points and measured from
        ' the anchor, so each level panel gets its own plan endpoints.
        For Each pt As XYZ In panel_profile
            Dim v3 As XYZ = pt - origin
            v3 = New XYZ(v3.X, v3.Y, 0)

            Dim anchor_dotprod As Double = v3.DotProduct(wall_axis)

            If anchor_dotprod > max_AnchorPointDotProduct Then max_AnchorPointDotProduct = anchor_dotprod : pointMaxY = pt
            If anchor_dotprod < min_AnchorPointDotProduct Then min_AnchorPointDotProduct = anchor_dotprod : pointMinY = pt
        Next

        If pointMinY Is Nothing OrElse pointMaxY Is Nothing Then Return Nothing

        pointMinY = New XYZ(pointMinY.X, pointMinY.Y, 0)
        pointMaxY = New XYZ(pointMaxY.X, pointMaxY.Y, 0)
        origin = New XYZ(origin.X, origin.Y, 0)

        Dim pointMin_O As XYZ = pointMinY - origin
        Dim pointMax_O As XYZ = pointMaxY - origin

        ' The swap puts the end nearer the anchor into x1/y1 and the farther end into x2/y2.
        If pointMin_O.GetLength > pointMax_O.GetLength Then
            Dim A As XYZ = pointMinY
            pointMinY = pointMaxY
            pointMaxY = A
        End If

        Return New WallPanel_Level With {
            .BottomElevation = bottom,
            .TopElevation = top,
            .WallProfile = panel_profile,
            .x1 = pointMinY.X,
            .y1 = pointMinY.Y,
            .x2 = pointMaxY.X,
            .y2 = pointMaxY.Y
        }

    End Function

    ''' <summary>
    ''' Chains the loop's curves into one point list. The first curve contributes its start point,
    ''' and each curve then adds its end point (for lines) or its tessellation points after the
    ''' first. This assumes each curve starts where the previous one ends, so shared vertices appear
    ''' once.
    ''' </summary>
    Private Function GetProfilePts(profile As CurveLoop) As List(Of XYZ)
        If profile Is Nothing OrElse Not profile.Any() Then Return Nothing

        Dim listPoints As New List(Of XYZ)
        For Each c As Curve In profile
            If TypeOf c Is Line Then
                'curve is a line.
                Dim l As Line = CType(c, Line)
                If listPoints.Count = 0 Then listPoints.Add(l.GetEndPoint(0))
                listPoints.Add(l.GetEndPoint(1))
            Else
                'curve is not a line. tessellate.
                Dim tess = c.Tessellate
                If listPoints.Count = 0 Then listPoints.Add(tess(0))
                For ii As Integer = 1 To tess.Count - 1
                    listPoints.Add(tess(ii))
                Next
            End If
        Next

        Return listPoints

    End Function

    ''' <summary>
    ''' Returns a line's two end points or the curve's tessellation. With simplify set, only points
    ''' picked by the rules below are kept, plus the final point.
    ''' </summary>
    Private Function GetCurvePts(c As Curve, Optional simplify As Boolean = False) As List(Of XYZ)
        If c Is Nothing Then Return Nothing

        Dim listPoints As New List(Of XYZ)
        If TypeOf c Is Line Then
            'curve is a line.
            Dim l As Line = CType(c, Line)
            If listPoints.Count = 0 Then listPoints.Add(l.GetEndPoint(0))
            listPoints.Add(l.GetEndPoint(1))
        Else
            'curve is not a line. tessellate.
            Dim tess = c.Tessellate
            If listPoints.Count = 0 Then listPoints.Add(tess(0))

            If simplify Then
                Dim angle_tol As Double = 15 'max 15 degrees deviation from the 1st point towards the last point. if greater than this, then we add a new pt
                ' The integer assignment rounds the quotient, so 12 tessellation points give 2.4,
                ' which rounds to 2, and a point is forced every 2 steps.
                Dim max_pts As Integer = tess.Count / 5
                Dim pt_tally As Integer = 0

                Dim refInnerTangent1 As XYZ = tess(1) - tess(0)
                ' pt_tally counts the steps since the last kept point. Steps whose chord from the
                ' last kept point is shorter than ZERO are skipped and not counted.
                For ii As Integer = 2 To tess.Count - 1
                    Dim v1 As XYZ = tess(ii - 1) - tess(ii - 2)
                    Dim v2 As XYZ = tess(ii) - tess(ii - 1)
                    Dim v3 As XYZ = tess(ii) - listPoints(listPoints.Count - 1)
                    If Not v3.GetLength < ZERO Then
                        Dim angle_change As Double = v3.AngleTo(refInnerTangent1)
                        Dim angle_deviation As Double = v2.AngleTo(v1)
                        pt_tally += 1

                        Dim addPtIndex As Integer = -1
                        ' A sharp turn between consecutive tessellation segments keeps the vertex
                        ' where the turn happens (ii - 1). Otherwise the current point is kept
                        ' when the step count hits the limit, when the chord from the last kept
                        ' point turns more than 15° from the reference direction, or when that
                        ' chord exceeds 1 metre.
                        If angle_deviation > angle_tol * Math.PI / 180 Then
                            addPtIndex = ii - 1
                        ElseIf pt_tally = max_pts OrElse angle_change > angle_tol * Math.PI / 180 OrElse UnitUtils.ConvertFromInternalUnits(v3.GetLength, UnitTypeId.Meters) > 1 Then
                            addPtIndex = ii
                        End If

                        If addPtIndex >= 0 Then
                            ' After each kept point, the reference direction restarts from the
                            ' latest tessellation segment.
                            refInnerTangent1 = tess(ii) - tess(ii - 1)
                            listPoints.Add(tess(addPtIndex))
                            pt_tally = 0
                        End If
                    End If
                Next
                ' Makes the curve's end point the last entry, even when the final step was not
                ' kept.
                If Not listPoints(listPoints.Count - 1).IsAlmostEqualTo(tess(tess.Count - 1)) Then listPoints.Add(tess(tess.Count - 1))
            Else
                For ii As Integer = 1 To tess.Count - 1
                    listPoints.Add(tess(ii))
                Next
            End If
        End If

        Return listPoints
    End Function


End Module
