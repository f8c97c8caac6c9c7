' Projects wall panel pieces and structural analytical openings onto one vertical plane and
' describes each resulting cutout as a rectangle relative to its panel piece.
' GetWallOpeningsInPanel picks a horizontal reference point and direction from the panel data. It
' maps every panel profile and opening contour into 2D coordinates (position along the wall,
' height) and takes each panel's bounding rectangle. GetCutouts then finds, for each rectangle,
' the area the panel profile leaves uncovered plus the area covered by openings, using Clipper2 at
' two decimal places. Those regions become offsets and sizes within the panel's rectangle, one
' entry per input panel in input order.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Clipper2Lib

Partial Module Module_ReadElements
#Region "WallPanel"
    ''' <summary>
    ''' Returns Nothing when there are no panels or no horizontal direction can be found. Otherwise
    ''' it returns one item per panel: Nothing when a panel has no cutout regions, and an empty list
    ''' when every region of that panel is rejected below.
    ''' </summary>
    Private Function GetWallOpeningsInPanel(SplitPanels As List(Of WallPanel_Level), iAnalyticalOpenings As ISet(Of ElementId)) As List(Of List(Of AnalyticalPanel_Openings))
        Dim WallPanelOpenings As List(Of List(Of AnalyticalPanel_Openings)) = New List(Of List(Of AnalyticalPanel_Openings))()
        If SplitPanels Is Nothing OrElse SplitPanels.Count = 0 Then
            Return Nothing
        End If
        Dim U As XYZ = Nothing
        'Step 1:  Find the reference vector subject to filtering a tiny edge line
        Dim refX As Double = Double.MaxValue
        Dim refY As Double = 0
        'Get a reference point
        For Each splitPanel In SplitPanels
            If splitPanel.x1 < refX Then
                refX = splitPanel.x1
                refY = splitPanel.y1
            End If
        Next
        ' The panel with the smallest x1 supplies the origin. Its z is fixed at 0, so projected
        ' heights are the points' own Z values.
        Dim refPoint As XYZ = New XYZ(refX, refY, 0)

        For Each splitPanel In SplitPanels
            Dim WPprofile As List(Of XYZ) = splitPanel.WallProfile
            If WPprofile Is Nothing OrElse WPprofile.Count = 0 Then Continue For
            'Step 1: Generate a reference unit shiftedVector
            Dim selectedPoint As XYZ = Nothing
            For Each p As XYZ In WPprofile
                Dim shiftedVector As XYZ = p - refPoint
                shiftedVector = New XYZ(shiftedVector.X, shiftedVector.Y, 0)
                ' The first profile point lying horizontally farther than ZERO from refPoint sets
                ' the direction. Points straight above or below the origin are skipped because
                ' they would give a zero-length horizontal vector.
                If shiftedVector.GetLength > ZERO Then
                    selectedPoint = p
                    Exit For
                End If
            Next
            If selectedPoint IsNot Nothing Then
                U = selectedPoint - refPoint
                U = New XYZ(U.X, U.Y, 0)
                U = U.Normalize
                ' Once a direction is found, the search over later panels stops, so every panel
                ' shares the U taken from the earliest usable profile.
                If U IsNot Nothing Then
                    Exit For
                End If
            End If
        Next

        If U Is Nothing Then
            Return Nothing
        End If
        Dim WallPanelPaths As PathsD = New PathsD()

        'Step 4: Project the wallPanels based on the reference Point and XYZ unit

        For Each splitPanel In SplitPanels

            Dim wp_profile As List(Of XYZ) = splitPanel.WallProfile
            Dim simplePathD As PathD = New PathD()

            For Each p In wp_profile
                Dim projectedVector = p - refPoint
                ' Each 3D point becomes a 2D point. Its x comes from GeomUtil.DotMatrix with U,
                ' and its y is the height above refPoint; the horizontal offset across U is not
                ' kept.
                Dim projectedU_Length = GeomUtil.DotMatrix(projectedVector, U)
                Dim projectedZ_Length = projectedVector.Z
                simplePathD.Add(New PointD(projectedU_Length, projectedZ_Length))
            Next

            WallPanelPaths.Add(simplePathD)
        Next

        'Step 5: round the coordinates, make some assertive correction
        Dim RectPathsD As PathsD = New PathsD()
        Dim SimpleRectanglesList = New List(Of Single())
        For Each wallPath In WallPanelPaths
            Dim rectPathD As PathD = New PathD()
            Dim minX As Double = Double.MaxValue
            Dim minY As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim maxY As Double = Double.MinValue
            For Each p In wallPath
                ' Comparisons carry the ZERO tolerance, so a value replaces the current extreme
                ' only when it passes it by more than ZERO.
                If p.x < minX - ZERO Then
                    minX = p.x
                End If
                If p.y < minY - ZERO Then
                    minY = p.y
                End If
                If p.x > maxX + ZERO Then
                    maxX = p.x
                End If
                If p.y > maxY + ZERO Then
                    maxY = p.y
                End If
            Next
            ' Corners go up the left side, across the top and down the right side, forming the
            ' panel's bounding rectangle in the u-z plane.
            rectPathD.Add(New PointD(minX, minY))
            rectPathD.Add(New PointD(minX, maxY))
            rectPathD.Add(New PointD(maxX, maxY))
            rectPathD.Add(New PointD(maxX, minY))
            RectPathsD.Add(rectPathD)
            ' Stored as Single in the order minX, minY, maxX, maxY. Later code reads items 2 and 3
            ' as wp_maxX and wp_maxY.
            SimpleRectanglesList.Add({CSng(minX), CSng(minY), CSng(maxX), CSng(maxY)})
        Next

        'Step 6: Now it is to find the corresponding openings of these pathsD (storing the openings with codes)
        ' Transform all the openings coordinates from the current plane into the new u-z plane
        Dim OpeningsPathsD As PathsD = New PathsD()
        For Each AnalyticalOpeningId In iAnalyticalOpenings
            Dim openingElement = CType(Command.rvtDoc.Document.GetElement(AnalyticalOpeningId), AnalyticalOpening)
            Dim openingCurveLoop As CurveLoop = openingElement.GetOuterContour()
            ' Contours with fewer than three curves cannot enclose an area and are left out.
            If openingCurveLoop.NumberOfCurves() < 3 Then Continue For
            Dim openingPathD As PathD = New PathD()
            For Each curveA1 In openingCurveLoop
                ' Only each curve's start point is used, so an arc in the contour becomes a
                ' straight chord between its ends.
                Dim openingPointA1 As XYZ = curveA1.GetEndPoint(0)
                ' Revit internal units are converted to meters, then projected with the same
                ' refPoint and U as the panels.
                openingPointA1 = New XYZ(UnitUtils.ConvertFromInternalUnits(openingPointA1.X, UnitTypeId.Meters), UnitUtils.ConvertFromInternalUnits(openingPointA1.Y, UnitTypeId.Meters), UnitUtils.ConvertFromInternalUnits(openingPointA1.Z, UnitTypeId.Meters))
                Dim projectedVector As XYZ = openingPointA1 - refPoint
                Dim projectedU_Length As Double = GeomUtil.DotMatrix(projectedVector, U)
                Dim projectedZ_Length As Double = projectedVector.Z
                openingPathD.Add(New PointD(projectedU_Length, projectedZ_Length))
            Next
            OpeningsPathsD.Add(openingPathD)
        Next

        ' here for every small rectangle region that represents a section of a wallPanel, analyse if it contains any openings
        Dim AnalyticalPanelCroppedOpenings_Level As List(Of PathsD) = New List(Of PathsD)
        For index = 0 To RectPathsD.Count - 1
            Dim simpleRect As PathD = RectPathsD(index)
            Dim simplePanel As PathD = WallPanelPaths(index)
            ' Every opening is passed for every panel; the clipping in GetCutouts keeps only the
            ' parts inside this panel's rectangle.
            Dim CroppedAPOpenings = GetCutouts(simpleRect, simplePanel, OpeningsPathsD)
            AnalyticalPanelCroppedOpenings_Level.Add(CroppedAPOpenings)
        Next

        'Put the polygonD to the attribute values of all analyticalPanels and openings
        'This is now putting it into the property of the AnalyticalOpenings
        For index = 0 To RectPathsD.Count - 1
            Dim simpleApCroppedOpenings As PathsD = AnalyticalPanelCroppedOpenings_Level(index)
            If simpleApCroppedOpenings Is Nothing OrElse simpleApCroppedOpenings.Count = 0 Then
                ' Adding Nothing keeps the output index aligned with SplitPanels.
                WallPanelOpenings.Add(Nothing)
            Else
                Dim analyticalPanelOpenings As List(Of AnalyticalPanel_Openings) = New List(Of AnalyticalPanel_Openings)
                For Each path In simpleApCroppedOpenings
                    Dim apOpening As AnalyticalPanel_Openings = New AnalyticalPanel_Openings()
                    Dim minX As Double = Double.MaxValue
                    Dim minY As Double = Double.MaxValue
                    Dim maxX As Double = Double.MinValue
                    Dim maxY As Double = Double.MinValue
                    For Each p In path
                        If p.x < minX - ZERO Then
                            minX = p.x
                        End If
                        If p.y < minY - ZERO Then
                            minY = p.y
                        End If
                        If p.x > maxX + ZERO Then
                            maxX = p.x
                        End If
                        If p.y > maxY + ZERO Then
                            maxY = p.y
                        End If
                    Next
                    ' convert back into each openings
                    Dim wp_minX As Single = SimpleRectanglesList(index)(0)
                    Dim wp_minY As Single = SimpleRectanglesList(index)(1)
                    Dim wp_maxX As Single = SimpleRectanglesList(index)(2)
                    Dim wp_maxY As Single = SimpleRectanglesList(index)(3)
                    ' Offsets are taken from the panel rectangle's lower-left corner and rounded
                    ' to two decimals. For example, a region spanning u 2.0 to 3.2 and z 0.9 to
                    ' 2.1, in a panel whose rectangle starts at (1.0, 0), gives x0 1.0, y0 0.9,
                    ' width 1.2 and height 1.2.
                    apOpening.x0 = CSng(Math.Round(minX - wp_minX, 2))
                    apOpening.y0 = CSng(Math.Round(minY - wp_minY, 2))
                    ' Offsets within ZERO of zero are snapped to exactly 0, so rounding noise does
                    ' not leave tiny negative values.
                    If apOpening.x0 >= -ZERO AndAlso apOpening.x0 <= ZERO Then
                        apOpening.x0 = 0
                    End If
                    If apOpening.y0 >= -ZERO AndAlso apOpening.y0 <= ZERO Then
                        apOpening.y0 = 0
                    End If
                    ' Regions whose lower-left corner lies outside the panel rectangle, beyond the
                    ' tolerance, are dropped.
                    If apOpening.x0 < -ZERO OrElse apOpening.x0 > wp_maxX - wp_minX - ZERO OrElse apOpening.y0 < -ZERO OrElse apOpening.y0 > wp_maxY - wp_minY - ZERO Then
                        Continue For
                    End If
                    apOpening.width = CSng(Math.Round(Math.Abs(maxX - minX), 2))
                    'Again if x is 3.99999999999998 but we expect 4 
                    If apOpening.width < -ZERO Then
                        Continue For
                    End If
                    apOpening.height = CSng(Math.Round(Math.Abs(maxY - minY), 2))
                    If apOpening.height < -ZERO Then
                        Continue For
                    End If

                    Dim maxOpeningWidth As Double = wp_maxX - wp_minX
                    Dim maxOpeningheight As Double = wp_maxY - wp_minY
                    ' Width is clamped so the opening ends at the panel edge. With panel width 4.0
                    ' and x0 3.0, a width of 1.0 meets the edge test and is reset to 4.0 minus
                    ' 3.0. Height is clamped the same way, but against the panel height rounded to
                    ' two decimals.
                    If apOpening.x0 + apOpening.width > maxOpeningWidth - ZERO Then
                        apOpening.width = CSng(maxOpeningWidth - apOpening.x0)
                    End If
                    If apOpening.y0 + apOpening.height > maxOpeningheight - ZERO Then
                        apOpening.height = CSng(Math.Round(maxOpeningheight, 2) - apOpening.y0)
                    End If
                    analyticalPanelOpenings.Add(apOpening)
                Next
                WallPanelOpenings.Add(analyticalPanelOpenings)
            End If
        Next
        Return WallPanelOpenings
    End Function
#End Region
    Public Function GetCutouts(wall As PathD, profile As PathD, openings As PathsD) As PathsD
        Dim readyPaths = New PathsD()

        ' ClipperD(2) works at two decimal places of precision. The difference leaves the parts of
        ' the bounding rectangle not covered by the panel profile, such as notches in a
        ' non-rectangular panel.
        Dim wallCropper As ClipperD = New ClipperD(2)
        wallCropper.AddSubject(wall)
        wallCropper.AddClip(profile)
        wallCropper.Execute(ClipType.Difference, FillRule.NonZero, readyPaths)
        Dim openingPaths = New PathsD()
        Dim openingCroppers = New ClipperD(2)
        ' A second pass intersects the rectangle with all opening outlines under the NonZero fill
        ' rule, keeping only the opening area inside this rectangle.
        openingCroppers.AddSubject(wall)
        openingCroppers.AddClip(openings)
        openingCroppers.Execute(ClipType.Intersection, FillRule.NonZero, openingPaths)


        ' Both result sets are returned in one list, uncovered panel area first and then opening
        ' areas, and the caller treats every path alike as a cutout.
        If openingPaths IsNot Nothing AndAlso openingPaths.Count > 0 Then
            readyPaths.AddRange(openingPaths)
        End If
        Return readyPaths
    End Function

End Module
