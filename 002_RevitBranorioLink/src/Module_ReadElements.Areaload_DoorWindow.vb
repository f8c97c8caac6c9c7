' Reads area loads and door/window openings from the active Revit document into the module's
' global arrays. readElements_Areaload turns each closed loop of every area-load instance into an
' AREALOADS entry in metres, with a level, magnitude, load case and nature.
' readElements_DoorWindow builds DoorWindow records from door instances, then attaches each record
' to the WALLS entry whose Revit id matches its host and measures its offsets from that wall's
' start. readElements_DoorWindow_newversion instead finds each wall's doors and windows through a
' rolled-back delete of the wall. Both door routines need WALLS and NWALL filled beforehand. The
' counters NAREALOAD and NDoorWindow are not reset here, so each continues from whatever value it
' holds on entry.
#Region "Imports"

Imports System.Drawing
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

#End Region

Partial Module Module_ReadElements

    ''' <summary>
    ''' Walks every area-load instance and keeps one AREALOADS entry per closed loop that has at
    ''' least three points; an element with no usable loop or no level it can resolve is skipped,
    ''' and an element whose entry throws is listed in the error text instead.
    ''' </summary>
    Sub readElements_Areaload()

        'fiter categories of the "FloorCoveringsAndAreaLoads"
        Dim CatId_AreaLoad As Int64 = -2005203
        ' The category is chosen by its raw integer id, and WhereElementIsNotElementType keeps
        ' only placed instances.
        Dim myOutlineCatFilter As New ElementCategoryFilter(CatId_AreaLoad)
        Dim ListOfElements As Collections.Generic.IList(Of Element) = New FilteredElementCollector(Command.rvtDoc.Document).WherePasses(myOutlineCatFilter).WhereElementIsNotElementType.ToElements

        ' ErrNum and ErrList collect the ids of elements whose entry failed; c counts elements for
        ' the progress bar.
        Dim ErrNum As Int32 = 0
        Dim ErrList = ""
        Dim c As Int32 = 0
        Dim levelID As Int32
        For Each e As Element In ListOfElements
            c += 1
            'update progress bar
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(c, ListOfElements.Count, Form1.ProgressBar1)

            ' The implicit conversion assumes every collected element is an AreaLoad.
            Dim myAreaLoad As AreaLoad = e

            'Read Profile
            Dim lstlst_pts As New List(Of List(Of XYZ))
            For Each oCurveLoop As CurveLoop In myAreaLoad.GetLoops()
                ' Open loops are ignored; GetProfilePts supplies the points of each closed loop,
                ' and empty results are dropped.
                If Not oCurveLoop.IsOpen Then
                    Dim lst_pts As List(Of XYZ) = GetProfilePts(oCurveLoop)
                    If lst_pts IsNot Nothing AndAlso lst_pts.Count > 0 Then lstlst_pts.Add(lst_pts)
                End If
            Next
            ' With no usable loop, the element is skipped through the label at the end of the loop
            ' body, before any level lookup or counter change.
            If lstlst_pts Is Nothing OrElse lstlst_pts.Count = 0 Then GoTo skeepOutlineADD

            'Get level ID
            levelID = 0
            ' The level comes from the element's own LevelId; when that gives no Level and the
            ' load is hosted, the host element's level is used instead.
            Dim myLevel As Level = e.Document.GetElement(e.LevelId)
            If myLevel Is Nothing AndAlso myAreaLoad.IsHosted AndAlso myAreaLoad.HostElementId IsNot Nothing Then myLevel = e.Document.GetElement(e.Document.GetElement(myAreaLoad.HostElementId).LevelId)
            ' The elevation is converted from Revit's internal feet to metres before the lookup; a
            ' result of zero or less is treated as no match.
            If myLevel IsNot Nothing Then levelID = GetLevelID_fromRLEVELS(UnitUtils.ConvertFromInternalUnits(myLevel.Elevation, UnitTypeId.Meters))
            ' As a fallback, the Z of the first point of the first loop, in metres, is matched
            ' with GetLevelID_fromRLEVELS_Loading, which is passed 1 as its second argument.
            If levelID <= 0 Then
                Dim lstProfile As List(Of XYZ) = lstlst_pts(0)
                levelID = GetLevelID_fromRLEVELS_Loading(UnitUtils.ConvertFromInternalUnits(lstProfile(0).Z, UnitTypeId.Meters), 1)
            End If
            ' If neither lookup gives a positive id, no entry is added for this element.
            If levelID <= 0 Then GoTo skeepOutlineADD

            For Each lstProfile As List(Of XYZ) In lstlst_pts

                Dim N = lstProfile.Count
                If N < 3 Then Continue For 'the minimum number of points is 3

                'add an areaLoad
                NAREALOAD += 1
                ' NAREALOAD is raised before the Try so that the Catch can lower it again and the
                ' next loop reuses the failed slot; AREALOADS is not resized here, so it must
                ' already hold the new index.
                Try
                    'allocate memory 
                    AREALOADS(NAREALOAD).ncorner = N
                    ' Arrays sized N have indices 0 to N; points are stored 1-based, so slot 0
                    ' stays unused.
                    ReDim Preserve AREALOADS(NAREALOAD).x(N), AREALOADS(NAREALOAD).y(N), AREALOADS(NAREALOAD).z(N)

                    'get data
                    For j = 1 To N
                        AREALOADS(NAREALOAD).x(j) = CSng(UnitUtils.ConvertFromInternalUnits(lstProfile(j - 1).X, UnitTypeId.Meters))
                        AREALOADS(NAREALOAD).y(j) = CSng(UnitUtils.ConvertFromInternalUnits(lstProfile(j - 1).Y, UnitTypeId.Meters))
                        AREALOADS(NAREALOAD).z(j) = CSng(UnitUtils.ConvertFromInternalUnits(lstProfile(j - 1).Z, UnitTypeId.Meters))
                    Next
                    AREALOADS(NAREALOAD).levelID = levelID
                    ' ForceVector1.Z is negated, so a downward load becomes a positive magnitude:
                    ' a Z of −5 kN/m² is stored as 5.
                    AREALOADS(NAREALOAD).magnitute = CSng(UnitUtils.ConvertFromInternalUnits(-myAreaLoad.ForceVector1.Z, UnitTypeId.KilonewtonsPerSquareMeter))
                    ' The load case is the first index whose label equals the trimmed case name;
                    ' with no match, this loop sets nothing.
                    For j = 1 To LCASE_MAX_RCBuilding
                        If Trim(myAreaLoad.LoadCaseName) = Module_Declaration.Material.LoadCaseLabels(j) Then
                            AREALOADS(NAREALOAD).loadcase = CShort(j)
                            Exit For
                        End If
                    Next
                    AREALOADS(NAREALOAD).nature = CShort(getLoadnatureIndex(myAreaLoad.LoadNatureName))
                    AREALOADS(NAREALOAD).label = ""
                Catch ex As Exception
                    ' The element id is added once per failing loop, so an element with two
                    ' failing loops appears twice.
                    ErrNum += 1
                    ErrList &= e.Id.ToString & ", "
                    NAREALOAD -= 1
                End Try
            Next

skeepOutlineADD:

        Next

        ' Failures are reported as one line, appended to the form's text box after every element
        ' has been read.
        If ErrNum > 0 Then
            Form1.RichTextBox1.Text &= "Error reading areaload element: " + ErrList + vbNewLine
        End If

    End Sub

    ''' <summary>
    ''' Builds DoorWindow records from door family instances, then gives each record to the WALLS
    ''' entry whose RevitElementNo equals its host id and stores its offsets along that wall.
    ''' </summary>
    Sub readElements_DoorWindow()

        Dim elementList As New List(Of ElementFilter)(2)
        elementList.Add(New ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance)))
        elementList.Add(New ElementCategoryFilter(BuiltInCategory.OST_Doors))
        ' The LogicalAndFilter keeps only elements that are both family instances and in the doors
        ' category.
        Dim ListOfElements As IList(Of Element) = New FilteredElementCollector(Command.rvtDoc.Document).WherePasses(New LogicalAndFilter(elementList)).ToElements()

        Dim c As Int32 = 0
        For Each e As Element In ListOfElements
            c += 1
            'update progress bar
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(c, ListOfElements.Count, Form1.ProgressBar1)

            If Not e Is Nothing Then

                ' The category display name is checked again; Or evaluates both Contains calls.
                If e.Category.Name.Contains("Doors") Or e.Category.Name.Contains("Rectangular Straight Wall Opening") Then

                    Dim myOpen As FamilyInstance = TryCast(e, FamilyInstance)
                    Dim ElementLocation As LocationPoint
                    ElementLocation = CType(myOpen.Location, LocationPoint)
                    ' A door's location is the middle of its sill; its two lower corners lie half
                    ' the door width either side along the hand direction.
                    Dim dwWidth As Double = myOpen.Symbol.get_Parameter(BuiltInParameter.DOOR_WIDTH).AsDouble
                    Dim dwHeight As Double = myOpen.Symbol.get_Parameter(BuiltInParameter.DOOR_HEIGHT).AsDouble
                    ' Example: a location at (10, 0, 0) with hand direction (1, 0, 0) and width 3
                    ' gives ends (8.5, 0, 0) and (11.5, 0, 0), still in feet.
                    Dim dwEnd0 As XYZ = ElementLocation.Point - myOpen.HandOrientation * (dwWidth / 2)
                    Dim dwEnd1 As XYZ = ElementLocation.Point + myOpen.HandOrientation * (dwWidth / 2)

                    NDoorWindow += 1
                    ' Each door grows the array by one slot; entries are 1-based, like the other
                    ' arrays here.
                    ReDim Preserve DoorWindow(NDoorWindow)

                    ' The host id is kept so the second pass below can match it against
                    ' WALLS(iw).RevitElementNo.
                    DoorWindow(NDoorWindow).hostID = myOpen.Host.Id.Value 'external wall
                    'lower corners  
                    DoorWindow(NDoorWindow).x1 = (dwEnd0.X * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).y1 = (dwEnd0.Y * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).z1 = (dwEnd0.Z * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).x2 = (dwEnd1.X * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).y2 = (dwEnd1.Y * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).z2 = (dwEnd1.Z * factor_Foot2Meter)
                    ' Width and height are converted to metres the same way as the corners and
                    ' narrowed to Single.
                    DoorWindow(NDoorWindow).width = CSng(dwWidth * factor_Foot2Meter)
                    DoorWindow(NDoorWindow).height = CSng(dwHeight * factor_Foot2Meter)
                    ' Profile in metres: the two lower corners, then the two upper ones above them.
                    DoorWindow(NDoorWindow).nPointProfile = 4
                    ' ReDim without Preserve; slots 1 to 4 hold the profile and slot 0 is unused.
                    ReDim DoorWindow(NDoorWindow).Profile(4)
                    DoorWindow(NDoorWindow).Profile(1) = New XYZ(DoorWindow(NDoorWindow).x1, DoorWindow(NDoorWindow).y1, DoorWindow(NDoorWindow).z1)
                    DoorWindow(NDoorWindow).Profile(2) = New XYZ(DoorWindow(NDoorWindow).x2, DoorWindow(NDoorWindow).y2, DoorWindow(NDoorWindow).z2)
                    ' The upper corners add height only to Z, so the profile is a vertical
                    ' rectangle over the bottom edge.
                    DoorWindow(NDoorWindow).Profile(3) = New XYZ(DoorWindow(NDoorWindow).x2, DoorWindow(NDoorWindow).y2, DoorWindow(NDoorWindow).z2 + DoorWindow(NDoorWindow).height)
                    DoorWindow(NDoorWindow).Profile(4) = New XYZ(DoorWindow(NDoorWindow).x1, DoorWindow(NDoorWindow).y1, DoorWindow(NDoorWindow).z1 + DoorWindow(NDoorWindow).height)

                End If
            End If
        Next

        'add door/window to lhe host wall
        For iw = 1 To NWALL
            ' Each wall's Revit id is checked against every unassigned opening, and nDoorWindows
            ' is rebuilt from zero for each wall.
            Dim wID As Int32 = WALLS(iw).RevitElementNo
            WALLS(iw).nDoorWindows = 0

            For idw = 1 To NDoorWindow  'number of openings on external wall faces
                ' Setting iflag to 1 marks an opening as assigned, so at most one wall takes it:
                ' the first in WALLS order whose id matches. Openings hosted by no listed wall
                ' stay unflagged.
                If DoorWindow(idw).iflag <> 1 AndAlso DoorWindow(idw).hostID = wID Then
                    DoorWindow(idw).iflag = 1
                    WALLS(iw).hasDoorWindow = 1
                    WALLS(iw).nDoorWindows += 1
                    ReDim Preserve WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows)
                    WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).nPointProfile = DoorWindow(idw).nPointProfile
                    ReDim Preserve WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).Profile(DoorWindow(idw).nPointProfile)

                    For j = 1 To DoorWindow(idw).nPointProfile
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).Profile(j) = DoorWindow(idw).Profile(j)
                    Next

                    'relocate the door(opening) to the new wall (old wall)
                    If DoorWindow(idw).nPointProfile = 4 Then
                        ' Ind becomes 1 when the opening's bottom edge, running from corner 1 to
                        ' corner 2, points the opposite way to the wall in x or in y.
                        Dim Ind As Int32 = 0
                        Dim xc1 = CSng(DoorWindow(idw).Profile(1).X)
                        Dim yc1 = CSng(DoorWindow(idw).Profile(1).Y)
                        Dim xc2 = CSng(DoorWindow(idw).Profile(2).X)
                        Dim yc2 = CSng(DoorWindow(idw).Profile(2).Y)

                        Dim W_x1 = WALLS(iw).x1
                        Dim W_y1 = WALLS(iw).y1
                        Dim W_x2 = WALLS(iw).x2
                        Dim W_y2 = WALLS(iw).y2

                        ' Example: a wall from (0,0) to (5,0) with corners (3,0) then (2,0) gives
                        ' x signs +1 and −1, so Ind = 1 and corner 2, at x = 2, is used.
                        If (
                            Math.Sign(xc1 - xc2) <> Math.Sign(W_x1 - W_x2) _
                            Or Math.Sign(yc1 - yc2) <> Math.Sign(W_y1 - W_y2)
                            ) Then
                            Ind = 1
                        End If

                        If Ind = 0 Then
                            ' x0 is the get_distance_two_points result from the chosen corner to
                            ' the wall start (x1, y1), and y0 is that corner's height above wall
                            ' z1; the opening's iflag records which corner was used, 0 for corner
                            ' 1 and 1 for corner 2.
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).x0 = get_distance_two_points(DoorWindow(idw).Profile(1).X, DoorWindow(idw).Profile(1).Y, WALLS(iw).x1, WALLS(iw).y1)
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).y0 = CSng(DoorWindow(idw).Profile(1).Z - WALLS(iw).z1)
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).iflag = 0
                        Else
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).x0 = get_distance_two_points(DoorWindow(idw).Profile(2).X, DoorWindow(idw).Profile(2).Y, WALLS(iw).x1, WALLS(iw).y1)
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).y0 = CSng(DoorWindow(idw).Profile(2).Z - WALLS(iw).z1)
                            WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).iflag = 1
                        End If
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).width = DoorWindow(idw).width
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).height = DoorWindow(idw).height

                    End If

                End If
            Next
            ' ReviseWallBoundaryCorners runs for every wall, including walls that received no
            ' opening.
            ReviseWallBoundaryCorners(iw)

        Next

    End Sub


    ''' <summary>
    ''' Fills each wall's DoorWindows straight from the document, without using the DoorWindow
    ''' array, by finding the doors and windows that would be removed together with the wall.
    ''' </summary>
    Sub readElements_DoorWindow_newversion()
        ' add door/window to the host wall
        For iw = 1 To NWALL
            ' Example: wall 3 of 8 gives Int(37.5) = 37, shown as 37%.
            Dim pct As Integer = CInt(Int((100 * iw / NWALL)))
            Form1.Label4.Text = " Importing structural elements: door/window... " & pct.ToString & "%"
            Form1.Label4.Refresh()
            Dim wID As New ElementId(WALLS(iw).RevitElementNo)
            Dim wallElement As Element = Command.rvtDoc.Document.GetElement(wID)
            ' A wall whose id no longer resolves is left untouched and keeps its previous opening
            ' data.
            If wallElement IsNot Nothing Then
                Dim coll As New List(Of ElementId) 'Elements: Windows, Doors
                Try
                    ' Delete returns the ids of the wall and of everything removed with it, such
                    ' as hosted doors and windows; RollBack then undoes the deletion, so the model
                    ' is unchanged. Any exception is swallowed and leaves coll empty, so the wall
                    ' gets no openings.
                    Using t As New Transaction(Command.rvtDoc.Document, "Delete Wall")
                        t.Start()
                        coll = Command.rvtDoc.Document.Delete(wallElement.Id)
                        t.RollBack() 'RollBack to prevent the wall from Delete 
                    End Using
                Catch ex As Exception
                End Try

                WALLS(iw).nDoorWindows = 0

                ' Offsets are measured from the start point of the wall's location curve, in feet
                ' until they are converted.
                Dim point1 As XYZ = TryCast(wallElement.Location, LocationCurve).Curve.GetEndPoint(0)
                For Each familyId As ElementId In coll
                    Dim fi As FamilyInstance = TryCast(Command.rvtDoc.Document.GetElement(familyId), FamilyInstance)
                    ' Dependents are picked by their category display name; any other dependent in
                    ' the list is ignored.
                    If fi IsNot Nothing AndAlso fi.Category.Name = "Doors" Then
                        Dim point2 As XYZ = TryCast(fi.Location, LocationPoint).Point
                        ' Doors and windows use the horizontal distance to the wall start only.
                        Dim dis As Double = Math.Sqrt(Math.Pow((point2.X - point1.X), 2) + Math.Pow((point2.Y - point1.Y), 2))
                        If WALLS(iw).nDoorWindows = 0 Then WALLS(iw).hasDoorWindow = 1
                        WALLS(iw).nDoorWindows += 1
                        ReDim Preserve WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows)
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).width = CSng(Math.Round(fi.Symbol.get_Parameter(BuiltInParameter.DOOR_WIDTH).AsDouble * factor_Foot2Meter, 3))
                        ' The location point is treated as the opening's centre, so half the width
                        ' is subtracted to reach its near edge: a distance of 10 ft is 3.048 m,
                        ' and a width of 0.9 m gives x0 = 2.598.
                        Dim Offset As Double = WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).width / 2
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).x0 = CSng(Math.Round(dis * factor_Foot2Meter - Offset, 3))
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).height = CSng(Math.Round(fi.Symbol.get_Parameter(BuiltInParameter.DOOR_HEIGHT).AsDouble * factor_Foot2Meter, 3))
                        ' Doors are placed at the wall base, with y0 = 0.
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).y0 = 0
                    End If
                    If fi IsNot Nothing AndAlso fi.Category.Name = "Windows" Then
                        Dim point2 As XYZ = TryCast(fi.Location, LocationPoint).Point
                        Dim dis As Double = Math.Sqrt(Math.Pow((point2.X - point1.X), 2) + Math.Pow((point2.Y - point1.Y), 2))
                        If WALLS(iw).nDoorWindows = 0 Then WALLS(iw).hasDoorWindow = 1
                        WALLS(iw).nDoorWindows += 1
                        ReDim Preserve WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows)
                        ' Windows read the family width and height parameters instead of the door
                        ' ones.
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).width = CSng(Math.Round(fi.Symbol.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).AsDouble * factor_Foot2Meter, 3))
                        Dim Offset As Double = WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).width / 2
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).x0 = CSng(Math.Round(dis * factor_Foot2Meter - Offset, 3))
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).height = CSng(Math.Round(fi.Symbol.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM).AsDouble * factor_Foot2Meter, 3))
                        ' The sill height is the vertical offset, in metres, of the window's
                        ' location point above the wall start; a zero or negative offset leaves y0
                        ' at 0.
                        Dim sillHeight As Double = Math.Round((point2.Z - point1.Z) * factor_Foot2Meter, 3)
                        WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).y0 = 0
                        If sillHeight > 0 Then WALLS(iw).DoorWindows(WALLS(iw).nDoorWindows).y0 = CSng(sillHeight)
                    End If
                Next
            End If
        Next
        For iw = 1 To NWALL
            If WALLS(iw).nDoorWindows > 0 Then
                For idw = 1 To WALLS(iw).nDoorWindows
                    ' Array.Sort with no comparer orders the openings by the element type's own
                    ' comparison and sorts the whole array, slot 0 included; the call runs once
                    ' per opening on the wall.
                    Array.Sort(WALLS(iw).DoorWindows)
                Next idw
            End If
        Next iw
    End Sub

End Module
