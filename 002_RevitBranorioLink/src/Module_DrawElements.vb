' Builds the structural model in the active Revit document from the module-level input arrays.
' Columns, beams, walls and slabs get a physical element and, except in
' CreateSlab_fromGeometryLines, an analytical member or panel tied to it; load cases,
' combinations, loads and materials are created alongside. The get...Type procedures must run
' first: they fill the 1-based Available lists and column templates that the creation routines
' search by name, duplicating a template when a name is missing and appending the result for
' reuse. Slabs must be drawn before the loads on their level, and load cases must exist before
' loads ask for their case Ids.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports DB = Autodesk.Revit.DB
Imports UI = Autodesk.Revit.UI

Module Module_DrawElements
    ''' <summary>
    ''' Filled by create_Newloadcase at the load-case number it was given. Point, line and area
    ''' loads read slot loadcase + 1, while pressure loads read the slot number directly. VB array
    ''' bounds are inclusive, so slots 0 through LCASE_MAX_SLABS4 exist; create_Newloadcase adds
    ''' slots for higher case numbers.
    ''' </summary>
    Public AvailableLoadCases(LCASE_MAX_SLABS4) As LoadCase
    ''' <summary>
    ''' Template column symbols chosen by getColumnType: the first rectangular match and the first
    ''' round match. NewColumn duplicates them when a named column type is missing. getColumnType
    ''' resets both to Nothing before it searches again.
    ''' </summary>
    Public iColumnSymbolType_RectangularShape As FamilySymbol = Nothing
    Public iColumnSymbolType_CircularShape As FamilySymbol = Nothing
    ''' <summary>
    ''' Each count/array pair below keeps its items in slots 1 through the count, and slot 0 is
    ''' never filled. The matching get... procedure clears and refills the pair from the document.
    ''' The creation routines append the types they duplicate, so a name made once is found by name
    ''' on later calls.
    ''' </summary>
    Public nAvailableMaterialConcreteType As Integer = 0
    Public AvailableMaterialConcreteType() As Material = Nothing
    Public nAvailableFloorType As Integer = 0
    Public AvailableFloorType() As FloorType = Nothing
    Public nAvailableWallType As Integer = 0
    Public AvailableWallType() As WallType = Nothing
    Public nAvailableColumnType As Integer = 0
    Public AvailableColumnType() As FamilySymbol = Nothing
    Public nAvailableBeamType As Integer = 0
    Public AvailableBeamType() As FamilySymbol = Nothing
    Public nAvailableLineloadType As Integer = 0
    Public AvailableLineloadType() As LineLoadType = Nothing
    Public nAvailablePointloadType As Integer = 0
    Public AvailablePointloadType() As PointLoadType = Nothing
    Public nAvailableArealoadType As Integer = 0
    Public AvailableArealoadType() As AreaLoadType = Nothing

    ''' <summary>
    ''' Builds the LoadCase for input case iloadcase and stores it in AvailableLoadCases(iloadcase).
    ''' Callers read the created case from that slot, not from the Boolean result. An empty label
    ''' becomes "LoadCase" plus the number, so an unlabeled case 3 is named LoadCase3.
    ''' </summary>
    Function create_Newloadcase(ByVal iloadcase As Integer, ByVal iapp As UIApplication) As Boolean
        Dim doc As Document = Command.rvtDoc.Document

        'Load case name 
        Dim loadcaselabel As String
        loadcaselabel = Module_Declaration.Material.LoadCaseLabels(iloadcase)

        If loadcaselabel = "" Then
            loadcaselabel = "LoadCase" & iloadcase.ToString
        End If

        'Load case nature
        Dim LoadCasenature As String
        LoadCasenature = Module_Declaration.Material.LoadCaseNature(iloadcase)
        Dim caseCategory As LoadCaseCategory

        ' This TryParse overload is case-sensitive and also accepts numeric text. "Live" gives
        ' LoadCaseCategory.Live, while "live" or an unknown word falls back to Dead. In the
        ' fallback the nature text is rewritten to "Dead", so the LoadNature element found or made
        ' below matches the category.
        If Not System.Enum.TryParse(LoadCasenature, caseCategory) Then
            caseCategory = LoadCaseCategory.Dead
            LoadCasenature = "Dead"
        End If

        ' Find an existing load nature with the specified name
        Dim loadNaturecollector As ICollection(Of Element) = New FilteredElementCollector(doc).OfClass(GetType(DB.Structure.LoadNature)).ToElements()
        Dim loadNatureEntity As DB.Structure.LoadNature = Nothing

        ' Nature names are matched exactly. The first element with that text is reused, so
        ' repeated calls for one nature share a single element, and a new one is created only when
        ' none exists.
        For Each nat As DB.Structure.LoadNature In loadNaturecollector
            If nat.Name = LoadCasenature Then
                loadNatureEntity = nat
                Exit For
            End If
        Next

        'If the nature is not found, create a new load nature with the specified name
        If loadNatureEntity Is Nothing Then
            loadNatureEntity = DB.Structure.LoadNature.Create(doc, LoadCasenature)
        End If

        If iloadcase > UBound(AvailableLoadCases) Then ReDim Preserve AvailableLoadCases(iloadcase)
        ' The slot is overwritten only when Create succeeds. If Create throws, the exception is
        ' swallowed and the slot keeps what it held before, possibly Nothing. Loads that later
        ' read that slot then fail to get a case Id and report a failure.
        Try
            Dim loadcaseEntity As LoadCase = LoadCase.Create(doc, loadcaselabel, loadNatureEntity.Id, caseCategory)
            AvailableLoadCases(iloadcase) = loadcaseEntity
        Catch ex As Exception
            Dim error1 = ex
        End Try

    End Function

    ''' <summary>
    ''' Creates an Envelope combination in the Ultimate state, named from LoadCombLabels. An empty
    ''' label becomes "LoadComb" plus the number, so unlabeled combination 2 is named LoadComb2. Any
    ''' exception from LoadCombination.Create, for example for a name already in use, is swallowed,
    ''' and nothing is reported back to the caller.
    ''' </summary>
    Function create_Newloadcombination_SLABS4(ByVal iloadcombination As Integer, ByVal iApp As UIApplication) As Boolean
        Dim doc As Document = Command.rvtDoc.Document

        'Load combination name
        Dim loadcombinationlabel As String
        loadcombinationlabel = Module_Declaration.Material.LoadCombLabels(iloadcombination)

        If loadcombinationlabel = "" Then
            loadcombinationlabel = "LoadComb" & iloadcombination.ToString
        End If

        'Load combination nature
        Dim LoadCombEnvelope As String
        LoadCombEnvelope = Module_Declaration.Material.LoadCombEnvelope(iloadcombination)

        Try
            LoadCombination.Create(doc, loadcombinationlabel, LoadCombinationType.Envelope, LoadCombinationState.Ultimate)
        Catch ex As Exception
            Dim error1 = ex
        End Try
    End Function

    ''' <summary>
    ''' Runs the same steps as create_Newloadcombination_SLABS4: an Envelope, Ultimate combination
    ''' named from the same label list, with the same fallback name and the same swallowed
    ''' exceptions.
    ''' </summary>
    Function create_Newloadcombination_RCBuilding(ByVal iloadcombination As Integer, ByVal iApp As UIApplication) As Boolean
        Dim doc As Document = Command.rvtDoc.Document

        'Load combination name
        Dim loadcombinationlabel As String
        loadcombinationlabel = Module_Declaration.Material.LoadCombLabels(iloadcombination)

        If loadcombinationlabel = "" Then
            loadcombinationlabel = "LoadComb" & iloadcombination.ToString
        End If

        'Load combination nature
        Dim LoadCombEnvelope As String
        LoadCombEnvelope = Module_Declaration.Material.LoadCombEnvelope(iloadcombination)

        Try
            LoadCombination.Create(doc, loadcombinationlabel, LoadCombinationType.Envelope, LoadCombinationState.Ultimate)
        Catch ex As Exception
            Dim error1 = ex
        End Try
    End Function

    ''' <summary>
    ''' Draws column icolumn between bLevel and tLevel through NewColumn and, on success, keeps the
    ''' FamilyInstance in COLUMNS(icolumn).Entity. It shows a message and returns False when no
    ''' instance comes back or any step throws.
    ''' </summary>
    Function CreateColumn(ByVal bLevel As Level, tLevel As Level, ByVal icolumn As Integer, ByVal project As UIDocument) As Boolean
        ' Only the plan position matters here. NewColumn places the instance on the base level and
        ' builds the analytical line from the two level elevations, so the Z of 0 is not a height.
        Dim colLocation As New XYZ(COLUMNS(icolumn).x / factor_Foot2Meter, COLUMNS(icolumn).y / factor_Foot2Meter, 0)
        Dim colWidth As Single = COLUMNS(icolumn).A / factor_Foot2Meter
        Dim colHeigth As Single = COLUMNS(icolumn).B / factor_Foot2Meter
        Dim angle As Single = COLUMNS(icolumn).Angle
        ' Writes the height back into the input array as the absolute elevation difference, scaled
        ' back by factor_Foot2Meter. Because the absolute value is taken, swapping the two levels
        ' does not change the sign.
        COLUMNS(icolumn).Height = Math.Abs(tLevel.Elevation - bLevel.Elevation) * factor_Foot2Meter
        Dim ele As Single = tLevel.Elevation
        ' colLocate is 1 only for an Above column. CreatedFromBuilding forces it back to 0
        ' whatever the column's position.
        Dim colLocate As Integer = 0
        If COLUMNS(icolumn).BelowAbove = sLocation.Above Then colLocate = 1
        If CreatedFromBuilding Then colLocate = 0

        Try
            Dim colEntity As FamilyInstance = Nothing

            ' The shape selects the code NewColumn understands: Rectangular passes 1, Circular 0
            ' and Complex 2. A shape outside these three leaves colEntity Nothing and ends in the
            ' failure message below.
            If COLUMNS(icolumn).Shape = Shape.Rectangular Then colEntity = NewColumn(project, icolumn, colLocation, bLevel, tLevel, colWidth, colHeigth, ele, 1, angle, colLocate)
            If COLUMNS(icolumn).Shape = Shape.Circular Then colEntity = NewColumn(project, icolumn, colLocation, bLevel, tLevel, colWidth, colHeigth, ele, 0, angle, colLocate)
            If COLUMNS(icolumn).Shape = Shape.Complex Then colEntity = NewColumn(project, icolumn, colLocation, bLevel, tLevel, colWidth, colHeigth, ele, 2, angle, colLocate)
            If colEntity Is Nothing Then
                MessageBox.Show("Creating column failed: column no. " + icolumn.ToString)
                Return False
            Else
                COLUMNS(icolumn).Entity = colEntity
            End If
        Catch ex As Exception
            MessageBox.Show("Creating column failed: column no. " + icolumn.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' True when the slab has been drawn and its panel lies at iLevel's elevation, i.e. the slab
    ''' was drawn on that level.
    ''' </summary>
    Private Function IsSlabOnLevel(ByVal item As Slabs_Structure, ByVal iLevel As Level) As Boolean
        ' The test is exact floating-point equality on the Z of the first contour curve's start
        ' point. CreateSlab and CreateSlab_SLABMeshGroups build their panels from points at
        ' iLevel.Elevation itself, and the slab's height offset is applied to the floor only.
        Return item.CreatedRevitElement IsNot Nothing AndAlso item.CreatedRevitElement.GetOuterContour().First().GetEndPoint(0).Z = iLevel.Elevation
    End Function

    ''' <summary>
    ''' Places line load iLineload on level iLevel. It is hosted on the first analytical slab panel
    ''' of that level whose outer contour holds either end point. When no panel qualifies, nothing
    ''' is created and the method still returns True.
    ''' </summary>
    Function CreateLineload(ByVal iLevel As Level, ByVal iLineload As Integer, ByVal project As UIDocument) As Boolean
        Dim loadLine As New XYZ(LINELOADS(iLineload).x1 / factor_Foot2Meter, LINELOADS(iLineload).y1 / factor_Foot2Meter, iLevel.Elevation)
        Dim loadLine2 As New XYZ(LINELOADS(iLineload).x2 / factor_Foot2Meter, LINELOADS(iLineload).y2 / factor_Foot2Meter, iLevel.Elevation)
        Dim line_Elem As Line = Line.CreateBound(loadLine, loadLine2)
        ' Positive magnitudes point down: the magnitute is multiplied by 1000 and negated on Z.
        ' For example, 2.5 gives the force vector (0, 0, -2500), with a zero moment.
        Dim loadValue As New XYZ(0, 0, -LINELOADS(iLineload).magnitute * 1000.0F)
        Dim loadMoment As New XYZ(0, 0, 0)

        Dim lineloadlabel As String = "Lineload_A"
        Dim lineloadType As LineLoadType = Nothing

        ' Linear search by exact name. The get... procedures add each name once and the duplicate
        ' step adds a name only when it is missing, so at most one slot matches.
        For i = 1 To nAvailableLineloadType
            If AvailableLineloadType(i).Name = lineloadlabel Then
                lineloadType = AvailableLineloadType(i)
            End If
        Next

        ' When "Lineload_A" is missing, it is duplicated from slot 1, the first line load type
        ' getLineloadType kept. Here the append sits inside the Try, so the list grows only when
        ' Duplicate succeeds.
        If lineloadType Is Nothing Then
            Try
                lineloadType = AvailableLineloadType(1).Duplicate(lineloadlabel)
                nAvailableLineloadType += 1
                ReDim Preserve AvailableLineloadType(nAvailableLineloadType)
                AvailableLineloadType(nAvailableLineloadType) = lineloadType
            Catch ex As Exception
                Dim error1 = ex
            End Try
        End If

        Dim eLineload As LineLoad = Nothing

        Try
            Dim refPanel As AnalyticalPanel = Nothing

            ' Slabs are visited in SLABS order and the first one containing either end wins. A
            ' load crossing two panels therefore goes to whichever of the two slabs comes first in
            ' SLABS.
            For Each item As Slabs_Structure In SLABS
                If IsSlabOnLevel(item, iLevel) Then

                    If Not item.CreatedRevitElement Is Nothing Then
                        Dim lo As CurveLoop = CType(item.CreatedRevitElement, AnalyticalSurfaceBase).GetOuterContour()

                        If IsPointInCurveLoop_DP(loadLine.X, loadLine.Y, lo, True) Then
                            refPanel = item.CreatedRevitElement
                            Exit For
                        Else

                            If IsPointInCurveLoop_DP(loadLine2.X, loadLine2.Y, lo, True) Then
                                refPanel = item.CreatedRevitElement
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next

            If refPanel IsNot Nothing Then
                eLineload = LineLoad.Create(project.Document, refPanel.Id, line_Elem, loadValue, loadMoment, lineloadType)

                If eLineload Is Nothing Then

                    MessageBox.Show("Creating line load failed: line load no. " + iLineload.ToString)
                    Return False
                Else
                    ' A line load stored with loadcase 0 takes the case in AvailableLoadCases(1),
                    ' the one built by create_Newloadcase(1, ...). If that slot is Nothing,
                    ' reading Id throws and the catch reports the failure.
                    eLineload.LoadCaseId = AvailableLoadCases(LINELOADS(iLineload).loadcase + 1).Id
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Creating line load failed: line load no. " + iLineload.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Places point load ipointload at its plan point on level iLevel. It is hosted on the first
    ''' slab panel of that level whose outer contour contains the point. With no such panel, nothing
    ''' is created and True is returned.
    ''' </summary>
    Function CreatePointload(ByVal iLevel As Level, ByVal ipointload As Integer, ByVal project As UIDocument) As Boolean
        Dim loadPoint As New XYZ(POINTLOADS(ipointload).x / factor_Foot2Meter, POINTLOADS(ipointload).y / factor_Foot2Meter, iLevel.Elevation)
        ' The force is the magnitute times 1000, negated so that positive values push down, then
        ' divided by factor_Foot2Meter. A magnitute of 10 gives Z = -10000 / factor_Foot2Meter.
        Dim loadValue As New XYZ(0, 0, -POINTLOADS(ipointload).magnitute * 1000.0F / factor_Foot2Meter)
        Dim loadMoment As New XYZ(0, 0, 0)
        Dim pointloadlabel As String = "Pointload_A"
        Dim pointloadType As PointLoadType = Nothing

        For i = 1 To nAvailablePointloadType
            If AvailablePointloadType(i).Name = pointloadlabel Then
                pointloadType = AvailablePointloadType(i)
            End If
        Next

        ' The new type is appended whether or not Duplicate succeeded, so the count rises by one
        ' either way.
        If pointloadType Is Nothing Then
            Try
                pointloadType = AvailablePointloadType(1).Duplicate(pointloadlabel)
            Catch ex As Exception
                Dim error1 = ex
            End Try
            nAvailablePointloadType += 1
            ReDim Preserve AvailablePointloadType(nAvailablePointloadType)
            AvailablePointloadType(nAvailablePointloadType) = pointloadType
        End If

        Dim refPanel As AnalyticalPanel = Nothing

        ' The host search runs outside the Try below. An exception while reading a slab's contour
        ' therefore propagates to the caller instead of producing the failure message.
        For Each item As Slabs_Structure In SLABS
            If IsSlabOnLevel(item, iLevel) Then

                If Not item.CreatedRevitElement Is Nothing Then
                    Dim lo As CurveLoop = CType(item.CreatedRevitElement, AnalyticalSurfaceBase).GetOuterContour()

                    If IsPointInCurveLoop_DP(loadPoint.X, loadPoint.Y, lo, True) Then
                        refPanel = item.CreatedRevitElement
                        Exit For
                    End If
                End If
            End If
        Next

        Try
            If refPanel IsNot Nothing Then
                Dim ePointload As PointLoad = PointLoad.Create(project.Document, refPanel.Id, loadPoint, loadValue, loadMoment, pointloadType)

                If ePointload Is Nothing Then
                    MessageBox.Show("Creating point load failed: point load no. " + ipointload.ToString)
                    Return False
                Else
                    ePointload.LoadCaseId = AvailableLoadCases(POINTLOADS(ipointload).loadcase + 1).Id
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Creating point load failed: point load no. " + ipointload.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Places area load iareaload as a polygon on level iLevel. It is hosted on the first slab
    ''' panel of that level that contains at least two of the polygon's edge start points. A zero
    ''' magnitute skips everything and returns True.
    ''' </summary>
    Function CreateAreaload(ByVal iLevel As Level, ByVal iareaload As Integer, ByVal project As UIDocument) As Boolean
        ' Corners go in slots 1 to ncorner, matching the 1-based input arrays, and slot 0 stays
        ' empty.
        Dim loadpoint(AREALOADS(iareaload).ncorner) As XYZ
        Dim loadvalue As XYZ

        For i = 1 To AREALOADS(iareaload).ncorner
            loadpoint(i) = New XYZ(AREALOADS(iareaload).x(i) / factor_Foot2Meter, AREALOADS(iareaload).y(i) / factor_Foot2Meter, iLevel.Elevation)
        Next

        Dim Loaded As New CurveLoop

        ' Normally every corner is joined to the next and the last back to the first, so four
        ' corners give edges 1-2, 2-3, 3-4 and 4-1. When isTriangle returns True, only consecutive
        ' corners are joined, giving ncorner - 1 edges and no closing edge.
        If Not isTriangle(iareaload) Then

            For i = 1 To AREALOADS(iareaload).ncorner

                If i <> AREALOADS(iareaload).ncorner Then
                    Dim load_line As Line = Line.CreateBound(loadpoint(i), loadpoint(i + 1))
                    Loaded.Append(load_line)
                Else
                    Dim load_Line1 As Line = Line.CreateBound(loadpoint(i), loadpoint(1))
                    Loaded.Append(load_Line1)
                End If
            Next
        Else

            For i = 1 To AREALOADS(iareaload).ncorner - 1
                Dim load_line As Line = Line.CreateBound(loadpoint(i), loadpoint(i + 1))
                Loaded.Append(load_line)
            Next
        End If

        ' Area values are the magnitute times 1000, negated and multiplied (not divided) by
        ' factor_Foot2Meter. A magnitute of 0 makes Z zero, and the whole placement below is
        ' skipped.
        loadvalue = New XYZ(0, 0, -AREALOADS(iareaload).magnitute * 1000.0F * factor_Foot2Meter)

        If loadvalue.Z <> 0 Then
            Dim areaload_label As String = "Areaload_A"
            Dim arealoadType As AreaLoadType = Nothing

            For i = 1 To nAvailableArealoadType
                If AvailableArealoadType(i).Name = areaload_label Then
                    arealoadType = AvailableArealoadType(i)
                End If
            Next

            ' "Areaload_A" is duplicated from slot 1 of the area-load list when missing. As in
            ' CreatePointload, the slot is appended and counted even when Duplicate fails.
            If arealoadType Is Nothing Then
                Try
                    arealoadType = AvailableArealoadType(1).Duplicate(areaload_label)
                Catch ex As Exception
                    Dim error1 = ex
                End Try
                nAvailableArealoadType += 1
                ReDim Preserve AvailableArealoadType(nAvailableArealoadType)
                AvailableArealoadType(nAvailableArealoadType) = arealoadType
            End If

            Try
                Dim refPanel As AnalyticalPanel = Nothing
                Dim ncount As Integer

                For Each item As Slabs_Structure In SLABS

                    If IsSlabOnLevel(item, iLevel) Then

                        If Not item.CreatedRevitElement Is Nothing Then
                            ' ncount is reset for each slab and counts the load's edge start
                            ' points that fall inside that slab's outer contour. The slab is taken
                            ' as soon as a second point lands inside. A rectangle with corners 1
                            ' and 2 on slab A and corners 3 and 4 on slab B goes to whichever of A
                            ' and B comes first. A load with at most one corner on every slab gets
                            ' no host.
                            ncount = 0
                            Dim lo As CurveLoop = CType(item.CreatedRevitElement, AnalyticalSurfaceBase).GetOuterContour()

                            For Each c As Curve In Loaded
                                Dim pt As XYZ = c.GetEndPoint(0)

                                If IsPointInCurveLoop_DP(pt.X, pt.Y, lo, True) Then
                                    ncount += 1
                                End If

                                If ncount > 1 Then
                                    refPanel = item.CreatedRevitElement
                                    Exit For
                                End If
                            Next

                            If refPanel IsNot Nothing Then
                                Exit For
                            End If
                        End If
                    End If
                Next

                If refPanel IsNot Nothing Then
                    ' This overload passes the outline loop, so the load covers only that polygon
                    ' on the host panel. The pressure load instead covers the whole panel.
                    Dim eAreaload As AreaLoad = AreaLoad.Create(project.Document, refPanel.Id, New List(Of CurveLoop) From {Loaded}, loadvalue, arealoadType)

                    If eAreaload Is Nothing Then

                        MessageBox.Show("Creating area load failed: area load no. " + iareaload.ToString)
                        Return False
                    Else
                        eAreaload.LoadCaseId = AvailableLoadCases(AREALOADS(iareaload).loadcase + 1).Id
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show("Creating area load failed: area load no. " + iareaload.ToString)
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies slab islab's pressure for load case iloadcase to the analytical panel made for that
    ''' slab. iloadcase indexes both SLABS(islab).pressure and AvailableLoadCases.
    ''' </summary>
    Function CreatePressureload(ByVal iloadcase As Integer, ByVal iLevel As Level, ByVal islab As Integer, ByVal project As UIDocument) As Boolean
        Dim loadvalue As XYZ

        ' A slab with no profiles returns False before anything is created. A zero pressure for
        ' this case skips creation and returns True. A slab whose CreatedRevitElement is Nothing
        ' is also passed over with True.
        If SLABS(islab).nProfile = 0 Then Return False
        ' A pressure of 5 gives Z = -5000 * factor_Foot2Meter, the same scaling area loads use.
        loadvalue = New XYZ(0, 0, -SLABS(islab).pressure(iloadcase) * 1000.0F * factor_Foot2Meter)

        If loadvalue.Z <> 0 Then
            ' Pressure loads use their own type name, "Pressureload_A". It is found, or duplicated
            ' from slot 1 of the area-load list and appended even when Duplicate fails.
            Dim areaload_label As String = "Pressureload_A"
            Dim arealoadType As AreaLoadType = Nothing

            For i = 1 To nAvailableArealoadType
                If AvailableArealoadType(i).Name = areaload_label Then
                    arealoadType = AvailableArealoadType(i)
                End If
            Next

            If arealoadType Is Nothing Then
                Try
                    arealoadType = AvailableArealoadType(1).Duplicate(areaload_label)
                Catch ex As Exception
                    Dim error1 = ex
                End Try
                nAvailableArealoadType += 1
                ReDim Preserve AvailableArealoadType(nAvailableArealoadType)
                AvailableArealoadType(nAvailableArealoadType) = arealoadType
            End If

            Try

                If Not SLABS(islab).CreatedRevitElement Is Nothing Then
                    Dim refPanel As AnalyticalPanel = SLABS(islab).CreatedRevitElement
                    ' This AreaLoad.Create overload takes no outline and hosts the load on the
                    ' panel as a whole.
                    Dim eAreaload As AreaLoad = AreaLoad.Create(project.Document, refPanel.Id, loadvalue, arealoadType)

                    If eAreaload Is Nothing Then

                        MessageBox.Show("Creating pressure load failed: slab no. " & islab.ToString & " (load case no. " & iloadcase.ToString & ")")
                        Return False
                    Else
                        eAreaload.LoadCaseId = AvailableLoadCases(iloadcase).Id
                    End If
                End If
            Catch ex As Exception

                MessageBox.Show("Creating pressure load failed: slab no. " & islab.ToString & " (load case no. " & iloadcase.ToString & ")")
                Return False
            End Try
        End If

        Return True
    End Function


    ''' <summary>
    ''' Draws beam iBeam on iLevel through NewBeam. It shows a message and returns False when no
    ''' instance is made or anything throws.
    ''' </summary>
    Public Function CreateBeam(ByVal iLevel As Level, ByVal iBeam As Integer, ByVal project As UIDocument) As Boolean
        ' The z values given here do not reach the model, because NewBeam rebuilds both points at
        ' the level's elevation. A negative depth passes through unchanged and is handled in
        ' NewBeam.
        Dim BeamStart As XYZ = New XYZ(BEAMS(iBeam).x1 / factor_Foot2Meter, BEAMS(iBeam).y1 / factor_Foot2Meter, BEAMS(iBeam).z1)
        Dim BeamEnd As XYZ = New XYZ(BEAMS(iBeam).x2 / factor_Foot2Meter, BEAMS(iBeam).y2 / factor_Foot2Meter, BEAMS(iBeam).z2)
        Dim B As Single = BEAMS(iBeam).width / factor_Foot2Meter
        Dim h As Single = BEAMS(iBeam).depth / factor_Foot2Meter

        Try
            Dim BeamEntity As FamilyInstance = NewBeam(project, iBeam, BeamStart, BeamEnd, iLevel, B, h)

            If BeamEntity Is Nothing Then

                MessageBox.Show("Creating beam failed: beam no. " + iBeam.ToString)
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("Creating beam failed: beam no. " + iBeam.ToString)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Draws wall iwall as a physical wall along its plan line and, separately, as an analytical
    ''' panel spanning iLevel to iTopLevel, then associates the two. The wall's type is shared and
    ''' is named from the rounded thickness, and the material and layer widths are set on that type.
    ''' </summary>
    Function CreateWall(ByVal iLevel As Level, iTopLevel As Level, ByVal iwall As Integer, ByVal project As UIDocument) As Boolean
        'Line in Plan View
        Dim outlinePoint1 As XYZ = New XYZ(WALLS(iwall).x1 / factor_Foot2Meter, WALLS(iwall).y1 / factor_Foot2Meter, WALLS(iwall).z1)
        Dim outlinePoint2 As XYZ = New XYZ(WALLS(iwall).x2 / factor_Foot2Meter, WALLS(iwall).y2 / factor_Foot2Meter, WALLS(iwall).z2)
        Dim thickness As Single = WALLS(iwall).thickness / factor_Foot2Meter
        Dim Height As Single = WALLS(iwall).Height / factor_Foot2Meter
        Dim wallLine As Line = Line.CreateBound(outlinePoint1, outlinePoint2)
        Dim loop1 As New CurveLoop()

        ' The panel outline is a vertical rectangle over the plan line. Its bottom edge lies at
        ' iLevel's elevation and its top edge at iTopLevel's, visited 1, 2, 3, 4 and back to 1,
        ' independent of the Height used for the physical wall.
        Dim panelPoint1 As XYZ = New XYZ(WALLS(iwall).x1 / factor_Foot2Meter, WALLS(iwall).y1 / factor_Foot2Meter, iLevel.Elevation)
        Dim panelPoint2 As XYZ = New XYZ(WALLS(iwall).x2 / factor_Foot2Meter, WALLS(iwall).y2 / factor_Foot2Meter, iLevel.Elevation)
        Dim panelPoint3 As XYZ = New XYZ(WALLS(iwall).x2 / factor_Foot2Meter, WALLS(iwall).y2 / factor_Foot2Meter, iTopLevel.Elevation)
        Dim panelPoint4 As XYZ = New XYZ(WALLS(iwall).x1 / factor_Foot2Meter, WALLS(iwall).y1 / factor_Foot2Meter, iTopLevel.Elevation)
        Dim panelEdge As Line = Nothing
        panelEdge = Line.CreateBound(panelPoint1, panelPoint2)
        loop1.Append(panelEdge)
        panelEdge = Line.CreateBound(panelPoint2, panelPoint3)
        loop1.Append(panelEdge)
        panelEdge = Line.CreateBound(panelPoint3, panelPoint4)
        loop1.Append(panelEdge)
        panelEdge = Line.CreateBound(panelPoint4, panelPoint1)
        loop1.Append(panelEdge)
        ' The thickness is scaled back by factor_Foot2Meter, multiplied by 1000 and rounded, so a
        ' stored 0.2 gives "MC_WALL_200". Walls with the same rounded thickness share one type.
        Dim wallLabel As String = "MC_WALL_" & System.Math.Round(thickness * 1000.0F * factor_Foot2Meter).ToString
        Dim newWallType As WallType = Nothing

        For i = 1 To nAvailableWallType
            If AvailableWallType(i).Name = wallLabel Then
                newWallType = AvailableWallType(i)
            End If
        Next

        ' A missing type is duplicated from slot 1, the first qualifying type getWallType
        ' collected. It is appended and counted even when Duplicate fails.
        If newWallType Is Nothing Then
            Try
                newWallType = AvailableWallType(1).Duplicate(wallLabel)
            Catch ex As Exception
                Dim error1 = ex
            End Try
            nAvailableWallType += 1
            ReDim Preserve AvailableWallType(nAvailableWallType)
            AvailableWallType(nAvailableWallType) = newWallType
        End If

        Dim mat As Material = Nothing

        ' When materials were collected, the wall's type number indexes the list directly. Type 0
        ' reads slot 0, which is never filled, so mat stays Nothing and no material is applied.
        ' When none were collected, slot 1 is tried only if the array exists.
        If nAvailableMaterialConcreteType > 0 Then
            mat = AvailableMaterialConcreteType(WALLS(iwall).type)
        Else

            If Not AvailableMaterialConcreteType Is Nothing Then
                mat = AvailableMaterialConcreteType(1)
            End If
        End If

        ' GetCompoundStructure returns a copy, so the changes to layer 0 take effect only when
        ' SetCompoundStructure writes them back. Because the type is shared, this also changes
        ' every wall already using it.
        Dim wallStructure As CompoundStructure = newWallType.GetCompoundStructure()

        If thickness > 0 Then
            wallStructure.SetLayerWidth(0, thickness)
        End If

        If Not mat Is Nothing Then
            wallStructure.SetMaterialId(0, mat.Id)
        End If

        newWallType.SetCompoundStructure(wallStructure)

        ' CreatedFromBuilding forces every wall to Above, so the Else branch below runs only when
        ' that flag is False.
        If CreatedFromBuilding Then
            WALLS(iwall).BelowAbove = sLocation.Above
        End If

        Try
            Dim NewWall As Wall = Nothing
            Dim revPanel As AnalyticalPanel = Nothing

            ' Above walls take iTopLevel as their base, except on the building path, where they
            ' take iLevel. Below walls start at iLevel. Wall.Create gets zero offset, no flip and
            ' the structural flag set.
            If WALLS(iwall).BelowAbove = sLocation.Above Then

                If CreatedFromBuilding Then
                    NewWall = Wall.Create(project.Document, wallLine, newWallType.Id, iLevel.Id, Height, 0, False, True)
                Else
                    NewWall = Wall.Create(project.Document, wallLine, newWallType.Id, iTopLevel.Id, Height, 0, False, True)
                End If

                ' Widths are rewritten starting at the type's first core layer index, with one
                ' write for each layer in the structure, and the structure is stored back on the
                ' wall's type.
                Dim idLayerToChange = newWallType.GetCompoundStructure().GetFirstCoreLayerIndex()
                Dim cs = NewWall.WallType.GetCompoundStructure()

                For Each layer As CompoundStructureLayer In cs.GetLayers()

                    If thickness > 0 Then
                        cs.SetLayerWidth(idLayerToChange, CType(thickness, Double))
                    End If

                    idLayerToChange += 1
                Next

                NewWall.WallType.SetCompoundStructure(cs)
            Else

                ' This is reached only with CreatedFromBuilding False, since that flag forces
                ' Above earlier. Unlike the Above branch, the layer widths here are written even
                ' when the thickness is 0.
                If Not (CreatedFromBuilding) Then
                    NewWall = Wall.Create(project.Document, wallLine, newWallType.Id, iLevel.Id, Height, 0, False, True)
                    Dim idLayerToChange = newWallType.GetCompoundStructure().GetFirstCoreLayerIndex()
                    Dim cs = NewWall.WallType.GetCompoundStructure()

                    For Each layer As CompoundStructureLayer In cs.GetLayers()
                        cs.SetLayerWidth(idLayerToChange, CType(thickness, Double))
                        idLayerToChange += 1
                    Next

                    NewWall.WallType.SetCompoundStructure(cs)
                End If
            End If

            ' The analytical panel is made before the wall is checked. It therefore exists even
            ' when no wall was created and the method returns False.
            revPanel = AnalyticalPanel.Create(project.Document, loop1)
            revPanel.StructuralRole = AnalyticalStructuralRole.StructuralRolePanel
            ' Type 0 leaves the panel's material unchanged, as for the wall below.
            If WALLS(iwall).type > 0 Then revPanel.MaterialId = AvailableMaterialConcreteType(WALLS(iwall).type).Id
            revPanel.Thickness = CType(thickness, Double)

            If NewWall Is Nothing Then
                MessageBox.Show("Creating wall failed: wall no. " & iwall.ToString)
                Return False
            Else

                ' The parameter is found by its displayed name "Structural Material". Type 0
                ' leaves the instance's material as it was.
                For Each p As Parameter In (NewWall.Parameters)

                    If p.Definition.Name = "Structural Material" Then

                        If WALLS(iwall).type > 0 Then
                            p.Set(AvailableMaterialConcreteType(WALLS(iwall).type).Id)
                        End If
                    End If
                Next
            End If

            AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(project.Document).AddAssociation(revPanel.Id, NewWall.Id)
        Catch ex As Exception
            MessageBox.Show("Creating wall failed: wall no. " & iwall.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Draws slab islab as a floor on iLevel from its own corner list, plus an analytical panel on
    ''' the same outline. The panel is stored in SLABS(islab).CreatedRevitElement, which is how the
    ''' load routines find their host.
    ''' </summary>
    Function CreateSlab(ByVal project As UIDocument, ByVal iLevel As Level, ByVal islab As Integer) As Boolean
        Dim ncorner As Integer = SLABS(islab).ncorner
        Dim CreationData(ncorner) As XYZ

        For i = 1 To ncorner
            CreationData(i) = New XYZ(SLABS(islab).x(i) / factor_Foot2Meter, SLABS(islab).y(i) / factor_Foot2Meter, iLevel.Elevation)
        Next

        Dim Loop1 As New CurveLoop
        Dim createdLine As Line = Nothing

        ' The outline rule matches the area loads: a closing last-to-first edge, or ncorner - 1
        ' edges with no closing edge when isTriangle returns True.
        If Not isTriangle(islab) Then

            For i = 1 To ncorner

                If i <> ncorner Then
                    createdLine = Line.CreateBound(CreationData(i), CreationData(i + 1))
                    Loop1.Append(createdLine)
                Else
                    createdLine = Line.CreateBound(CreationData(i), CreationData(1))
                    Loop1.Append(createdLine)
                End If
            Next
        Else

            For i = 1 To ncorner - 1
                createdLine = Line.CreateBound(CreationData(i), CreationData(i + 1))
                Loop1.Append(createdLine)
            Next
        End If

        Try
            Dim thickness As Single = SLABS(islab).thickness / factor_Foot2Meter

            ' This label is not rounded, unlike the wall label. Floors whose thickness prints the
            ' same share one type, and its layer 0 width and material are rewritten for all of
            ' them.
            Dim floorLabel As String = "MC_FLOOR_" + (thickness * 1000.0F * factor_Foot2Meter).ToString
            Dim newFloorType As FloorType = Nothing

            For i = 1 To nAvailableFloorType
                If AvailableFloorType(i).Name = floorLabel Then
                    newFloorType = AvailableFloorType(i)
                End If
            Next

            If newFloorType Is Nothing Then
                Try
                    newFloorType = AvailableFloorType(1).Duplicate(floorLabel)
                Catch ex As Exception
                    Dim error1 = ex
                End Try
                nAvailableFloorType += 1
                ReDim Preserve AvailableFloorType(nAvailableFloorType)
                AvailableFloorType(nAvailableFloorType) = newFloorType
            End If

            Dim mat As Material = Nothing

            ' Material choice works as in CreateWall: slab type 0 reads the never-filled slot 0
            ' and sets no material.
            If nAvailableMaterialConcreteType > 0 Then
                mat = AvailableMaterialConcreteType(SLABS(islab).type)
            Else

                If Not AvailableMaterialConcreteType Is Nothing Then
                    mat = AvailableMaterialConcreteType(1)
                End If
            End If

            Dim floorStructure As CompoundStructure = newFloorType.GetCompoundStructure()

            If thickness > 0 Then
                floorStructure.SetLayerWidth(0, thickness)
            End If

            If Not mat Is Nothing Then
                floorStructure.SetMaterialId(0, mat.Id)
            End If

            newFloorType.SetCompoundStructure(floorStructure)

            ' The panel is built from the same loop and stored before the floor is checked. A slab
            ' whose floor fails still leaves a host panel for later loads.
            Dim newFloor As Floor = Floor.Create(project.Document, New List(Of CurveLoop) From {Loop1}, newFloorType.Id, iLevel.Id)
            Dim revPanel As AnalyticalPanel = AnalyticalPanel.Create(project.Document, Loop1)
            SLABS(islab).CreatedRevitElement = revPanel
            revPanel.StructuralRole = AnalyticalStructuralRole.StructuralRolePanel
            If SLABS(islab).type > 0 Then revPanel.MaterialId = AvailableMaterialConcreteType(SLABS(islab).type).Id

            If newFloor Is Nothing Then
                MessageBox.Show("Creating floor failed: slab no. " & islab.ToString)
                Return False
            End If

            ' The offset moves only the physical floor, through its height-above-level parameter,
            ' and the analytical panel stays at iLevel's elevation. The parameter is written only
            ' when it exists, holds a Double and is writable.
            Dim offset As Single = SLABS(islab).offset / factor_Foot2Meter
            Dim heightOffsetParam As Parameter = newFloor.Parameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM)

            If Not heightOffsetParam Is Nothing Then

                If Not heightOffsetParam.StorageType = StorageType.Double Then
                Else

                    If Not heightOffsetParam.IsReadOnly Then
                        heightOffsetParam.Set(offset)
                    End If
                End If
            End If

            For Each p As Parameter In (newFloor.Parameters)

                If p.Definition.Name = "Structural Material" Then

                    If SLABS(islab).type > 0 Then
                        p.Set(AvailableMaterialConcreteType(SLABS(islab).type).Id)
                    End If
                End If
            Next

            AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(project.Document).AddAssociation(revPanel.Id, newFloor.Id)
        Catch ex As Exception
            MessageBox.Show("Creating floor failed: slab no. " & islab.ToString)

            Return True
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Draws slab islab from its profile list. The profile numbered nProfile is the outer boundary,
    ''' and profiles 1 to nProfile - 1 become openings in both the floor and its analytical panel. A
    ''' zero thickness draws nothing. Errors show a message, and no result is returned.
    ''' </summary>
    Sub CreateSlab_SLABMeshGroups(ByVal project As UIDocument, ByVal iLevel As Level, ByVal islab As Integer)

        If SLABS(islab).thickness <> 0.0F Then
            Dim ncorner As Integer = SLABS(islab).Profile(SLABS(islab).nProfile).ncorner
            Dim CreationData(ncorner) As XYZ

            For i = 1 To ncorner
                CreationData(i) = New XYZ(SLABS(islab).Profile(SLABS(islab).nProfile).x(i) / factor_Foot2Meter, SLABS(islab).Profile(SLABS(islab).nProfile).y(i) / factor_Foot2Meter, iLevel.Elevation)
            Next

            Dim ichange As Integer = 0

            ' Each pass looks for the first pair of consecutive corners closer than ZERO, hands
            ' that index to ArrayDeleteElement, lowers ncorner by one and starts over. The loop
            ' ends when a full pass finds no such pair. The last-to-first pair is not checked
            ' here.
            Do

                ichange = 0

                For i = 2 To ncorner

                    If get_distance_two_points(CreationData(i - 1).X, CreationData(i - 1).Y, CreationData(i).X, CreationData(i).Y) <= ZERO Then
                        ArrayDeleteElement(CreationData, i)
                        ncorner -= 1
                        ichange = 1
                        Exit For
                    End If
                Next
            Loop While ichange <> 0

            Dim Loop1 As New CurveLoop
            Dim createdLine As Line = Nothing

            If Not isTriangle(islab) Then

                For i = 1 To ncorner

                    If i <> ncorner Then
                        createdLine = Line.CreateBound(CreationData(i), CreationData(i + 1))

                        ' Edges not longer than ZERO are left out, including a closing edge whose
                        ' last corner sits on the first. Loop1 can therefore hold fewer edges than
                        ' corners, and an empty loop skips creation entirely.
                        If get_distance_two_points(CreationData(i).X, CreationData(i).Y, CreationData(i + 1).X, CreationData(i + 1).Y) > ZERO Then
                            Loop1.Append(createdLine)
                        End If
                    Else
                        createdLine = Line.CreateBound(CreationData(i), CreationData(1))

                        If get_distance_two_points(CreationData(i).X, CreationData(i).Y, CreationData(1).X, CreationData(1).Y) > ZERO Then
                            Loop1.Append(createdLine)
                        End If
                    End If
                Next
            Else

                For i = 1 To ncorner - 1
                    createdLine = Line.CreateBound(CreationData(i), CreationData(i + 1))
                    Loop1.Append(createdLine)
                Next
            End If

            If Not Loop1.Count = 0 Then
                Dim loopList = New List(Of CurveLoop) From {Loop1}

                Try
                    Dim thickness As Single = SLABS(islab).thickness / factor_Foot2Meter

                    Dim floorLabel As String = "MC_FLOOR_" + (thickness * 1000.0F * factor_Foot2Meter).ToString
                    Dim newFloorType As FloorType = Nothing

                    For i = 1 To nAvailableFloorType
                        If AvailableFloorType(i).Name = floorLabel Then
                            newFloorType = AvailableFloorType(i)
                        End If
                    Next

                    If newFloorType Is Nothing Then
                        Try
                            newFloorType = AvailableFloorType(1).Duplicate(floorLabel)
                        Catch ex As Exception
                            Dim error1 = ex
                        End Try
                        nAvailableFloorType += 1
                        ReDim Preserve AvailableFloorType(nAvailableFloorType)
                        AvailableFloorType(nAvailableFloorType) = newFloorType
                    End If

                    Dim mat As Material = Nothing

                    If nAvailableMaterialConcreteType > 0 Then
                        mat = AvailableMaterialConcreteType(SLABS(islab).type)
                    Else

                        If Not AvailableMaterialConcreteType Is Nothing Then
                            mat = AvailableMaterialConcreteType(1)
                        End If
                    End If

                    Dim floorStructure As CompoundStructure = newFloorType.GetCompoundStructure()

                    If Not mat Is Nothing Then
                        floorStructure.SetMaterialId(0, mat.Id)
                    End If

                    ' Here the thickness goes into the first core layer rather than layer 0 as in
                    ' CreateSlab, while the material still goes into layer 0.
                    Dim idLayerToChange = floorStructure.GetFirstCoreLayerIndex()

                    If thickness > 0 Then
                        floorStructure.SetLayerWidth(idLayerToChange, CType(thickness, Double))
                    End If

                    newFloorType.SetCompoundStructure(floorStructure)

                    Dim newFloor As Floor = Floor.Create(project.Document, loopList, newFloorType.Id, iLevel.Id)
                    Dim revPanel As AnalyticalPanel = AnalyticalPanel.Create(project.Document, Loop1)
                    SLABS(islab).CreatedRevitElement = revPanel
                    revPanel.StructuralRole = AnalyticalStructuralRole.StructuralRolePanel
                    If SLABS(islab).type > 0 Then revPanel.MaterialId = AvailableMaterialConcreteType(SLABS(islab).type).Id
                    ' The panel receives the thickness explicitly, whereas CreateSlab leaves the
                    ' panel's thickness as created.
                    revPanel.Thickness = CType(thickness, Double)

                    If Not newFloor Is Nothing Then
                        Dim offset As Single = SLABS(islab).offset / factor_Foot2Meter
                        Dim heightOffsetParam As Parameter = newFloor.Parameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM)

                        If Not heightOffsetParam Is Nothing Then

                            If Not heightOffsetParam.StorageType = StorageType.Double Then
                            Else

                                If Not heightOffsetParam.IsReadOnly Then
                                    heightOffsetParam.Set(offset)
                                End If
                            End If
                        End If

                        ' Once the floor exists, its type's layers are rewritten again from the
                        ' first core index, with one write per layer and the same thickness.
                        Dim acm As CompoundStructure = newFloor.FloorType.GetCompoundStructure()

                        For Each layer As CompoundStructureLayer In acm.GetLayers()
                            acm.SetLayerWidth(idLayerToChange, CType(thickness, Double))
                            idLayerToChange += 1
                        Next

                        newFloor.FloorType.SetCompoundStructure(acm)

                        For Each p As Parameter In (newFloor.Parameters)

                            If p.Definition.Name = "Structural Material" Then

                                If SLABS(islab).type > 0 Then
                                    p.Set(AvailableMaterialConcreteType(SLABS(islab).type).Id)
                                End If
                            End If
                        Next

                        AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(project.Document).AddAssociation(revPanel.Id, newFloor.Id)

                        ' Each inner profile with corners is closed last-to-first, with no
                        ' short-edge filter. It is fed both to a CurveArray, for the floor
                        ' opening, and to a CurveLoop, for the analytical opening on revPanel.
                        ' Profiles with zero corners are skipped.
                        For j = 1 To SLABS(islab).nProfile - 1
                            ncorner = SLABS(islab).Profile(j).ncorner

                            If ncorner = 0 Then
                                Continue For
                            End If

                            Dim ProfileData(ncorner) As XYZ

                            For i = 1 To ncorner
                                ProfileData(i) = New XYZ(SLABS(islab).Profile(j).x(i) / factor_Foot2Meter, SLABS(islab).Profile(j).y(i) / factor_Foot2Meter, iLevel.Elevation)
                            Next

                            Dim oArray As CurveArray = Command.rvt_createApp.NewCurveArray
                            Dim Loop2 As New CurveLoop

                            For i = 1 To ncorner
                                Dim CreatedProfileLine As Line = Nothing

                                If i <> ncorner Then
                                    CreatedProfileLine = Line.CreateBound(ProfileData(i), ProfileData(i + 1))
                                    oArray.Append(CreatedProfileLine)
                                    Loop2.Append(CreatedProfileLine)
                                Else
                                    CreatedProfileLine = Line.CreateBound(ProfileData(i), ProfileData(1))
                                    oArray.Append(CreatedProfileLine)
                                    Loop2.Append(CreatedProfileLine)
                                End If
                            Next

                            project.Document.Regenerate()
                            project.Document.Create.NewOpening(newFloor, oArray, False)
                            AnalyticalOpening.Create(project.Document, Loop2, revPanel.Id)
                        Next
                    End If
                Catch ex As Exception
                    MessageBox.Show("Creating floor failed: slab no. " & islab.ToString)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one floor per closed slab geometry line group, at a fixed thickness of 0.3 input
    ''' units, on the level whose ID matches the group's level. Groups that are not closed are
    ''' skipped, and no analytical panel is made on this path.
    ''' </summary>
    Function CreateSlab_fromGeometryLines(ByVal project As UIDocument) As Boolean
        Dim nCorners As Integer = 0
        Dim iCurrentCorner As Integer = 1
        Dim iStartCorner As Integer = 1
        Dim iItem() As Integer = Nothing
        Dim nn As Integer = 0
        Dim nntotal As Integer = 0
        Dim cLevel As Level = Nothing

        For igroup = 1 To NSLABGEOMETRYLINEGROUP

            ' If no level matches, cLevel keeps the previous group's level, or Nothing for the
            ' first group.
            For ilevel = 1 To NLEVEL

                If SLABGEOMETRYLINEGROUP(igroup).level = LEVELS(ilevel).ID Then
                    cLevel = LEVELS(ilevel).Level
                    Exit For
                End If
            Next

            ' iCurrentCorner runs on across groups, while CreationData is rebuilt at the running
            ' total size, so each group's corners fill slots iStartCorner to iCurrentCorner - 1. A
            ' closed group of 4 lines fills slots 1 to 4; a following group of 3 gets an array of
            ' size 7 and fills slots 5 to 7.
            iStartCorner = iCurrentCorner
            nn = 0
            iItem = Nothing

            If check_SLABGEOMETRYLINEGROUP_ClosedPolygoneOrNot(igroup) Then
                GetGeometryGroupElement(igroup, nn, iItem)
                nntotal += nn
                nCorners = nn
                Dim ncorner As Integer = nntotal
                Dim CreationData(ncorner) As XYZ

                If nCorners >= 3 Then

                    For i = 1 To nCorners
                        ' Each corner is the start point of one line of the group, placed at the
                        ' level's elevation.
                        CreationData(iCurrentCorner) = New XYZ(SLABGEOMETRYLINES(iItem(i)).x(1) / factor_Foot2Meter, SLABGEOMETRYLINES(iItem(i)).y(1) / factor_Foot2Meter, cLevel.Elevation)
                        iCurrentCorner += 1
                    Next
                End If

                Dim Loop1 As New CurveLoop

                If Not isTriangle_SlabGemetrylinegroup(igroup) Then

                    For i = iStartCorner To iCurrentCorner - 1

                        If i <> iCurrentCorner - 1 Then
                            Dim createdLine As Line = Line.CreateBound(CreationData(i), CreationData(i + 1))
                            Loop1.Append(createdLine)
                        Else
                            Dim createdLine As Line = Line.CreateBound(CreationData(i), CreationData(iStartCorner))
                            Loop1.Append(createdLine)
                        End If
                    Next
                Else
                    ' For triangle groups the counter steps back one, so edges join consecutive
                    ' filled slots with no closing edge: slots 1 to 4 give 1-2, 2-3 and 3-4. The
                    ' next group then starts one slot earlier.
                    iCurrentCorner = iCurrentCorner - 1

                    For i = iStartCorner To iCurrentCorner - 1
                        Dim createdLine As Line = Line.CreateBound(CreationData(i), CreationData(i + 1))
                        Loop1.Append(createdLine)
                    Next
                End If

                Dim thickness As Single = 0.3 / factor_Foot2Meter

                Try
                    Dim floorLabel As String = "MC_FLOOR_" + (thickness * 1000.0F * factor_Foot2Meter).ToString
                    Dim newFloorType As FloorType = Nothing

                    For i = 1 To nAvailableFloorType
                        If AvailableFloorType(i).Name = floorLabel Then
                            newFloorType = AvailableFloorType(i)
                        End If
                    Next

                    If newFloorType Is Nothing Then
                        Try
                            newFloorType = AvailableFloorType(1).Duplicate(floorLabel)
                        Catch ex As Exception
                            Dim error1 = ex
                        End Try
                        nAvailableFloorType += 1
                        ReDim Preserve AvailableFloorType(nAvailableFloorType)
                        AvailableFloorType(nAvailableFloorType) = newFloorType
                    End If

                    newFloorType.GetCompoundStructure().GetLayers()(0).Width = CType(thickness, Double)
                    Dim newFloor As Floor = Floor.Create(project.Document, New List(Of CurveLoop) From {Loop1}, newFloorType.Id, cLevel.Id)
                    Dim floorTypeParams As ParameterSet = newFloor.FloorType.Parameters
                    ' After the floor is made, its type's layers are rewritten from the first core
                    ' index, one write per layer, and stored back on the type.
                    Dim idLayerToChange = newFloorType.GetCompoundStructure().GetFirstCoreLayerIndex()
                    Dim acm As CompoundStructure = newFloor.FloorType.GetCompoundStructure()

                    For Each layer As CompoundStructureLayer In acm.GetLayers()
                        acm.SetLayerWidth(idLayerToChange, CType(thickness, Double))
                        idLayerToChange += 1
                    Next

                    newFloor.FloorType.SetCompoundStructure(acm)
                Catch ex As Exception
                    MessageBox.Show("Creating floor failed ")
                End Try
            End If
        Next
    End Function

    Function check_SLABGEOMETRYLINEGROUP_ClosedPolygoneOrNot(ByVal igroup As Integer) As Boolean
        check_SLABGEOMETRYLINEGROUP_ClosedPolygoneOrNot = False
        Dim item() As String = SLABGEOMETRYLINEGROUP(igroup).elementList.Split(",")

        If item.Length >= 4 Then
            ' The string items index the arrays through implicit conversion, so a non-numeric
            ' entry throws.
            Dim x1 As Single = SLABGEOMETRYLINES(item(0)).x(1)
            Dim y1 As Single = SLABGEOMETRYLINES(item(0)).y(1)
            Dim x2 As Single = SLABGEOMETRYLINES(item(item.Length - 2)).x(2)
            Dim y2 As Single = SLABGEOMETRYLINES(item(item.Length - 2)).y(2)

            If get_distance_two_points(x1, y1, x2, y2) <= ZERO Then
                check_SLABGEOMETRYLINEGROUP_ClosedPolygoneOrNot = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills iItem(1..nn) with the group's line indices, skipping the final split item as the
    ''' closed-polygon check does; "3,7,9," gives nn = 3 and iItem(1..3) = 3, 7, 9. ReDim Preserve
    ''' keeps earlier contents, which is why the caller sets iItem to Nothing first.
    ''' </summary>
    Sub GetGeometryGroupElement(ByVal igroup As Integer, ByRef nn As Integer, ByRef iItem() As Integer)
        nn = 0
        Dim item() As String = SLABGEOMETRYLINEGROUP(igroup).elementList.Split(",")

        For i = 0 To item.Length - 2
            nn += 1
            ReDim Preserve iItem(nn)
            iItem(nn) = item(i)
        Next
    End Sub

    ''' <summary>
    ''' Creates a beam instance and an analytical member between the two plan points at topLevel's
    ''' elevation, using a type named from b and h, and links them. Returns the instance, or Nothing
    ''' when none is made.
    ''' </summary>
    Private Function NewBeam(ByVal project As UIDocument, ByVal ibeam As Integer, ByVal point2D1 As XYZ, ByVal point2D2 As XYZ, ByVal topLevel As Level, ByVal b As Single, ByVal h As Single) As FamilyInstance
        Dim reversedBeam As Boolean = False

        ' A negative depth marks a reversed beam. The type is sized with the positive value, and
        ' the instance's "z Offset Value" parameter is set to it below, so h = -0.5 uses the same
        ' type as 0.5 plus that offset.
        If h < 0 Then
            reversedBeam = True
            h = System.Math.Abs(h)
        End If

        Dim eleTop As Double = topLevel.Elevation
        Dim beamPT1 As XYZ = New XYZ(point2D1.X, point2D1.Y, eleTop)
        Dim beamPT2 As XYZ = New XYZ(point2D2.X, point2D2.Y, eleTop)
        'Types
        Dim beamType As FamilySymbol = Nothing
        ' The label joins b and |h|, each scaled back and multiplied by 1000 without rounding,
        ' with a hyphen. Beams whose sizes print the same share one type.
        Dim finalSymbol = "MC_BEAM_" & (b * 1000.0F * factor_Foot2Meter).ToString & "-" & (System.Math.Abs(h) * 1000.0F * factor_Foot2Meter).ToString

        For i = 1 To nAvailableBeamType
            If AvailableBeamType(i).Name = finalSymbol Then
                beamType = AvailableBeamType(i)
            End If
        Next

        If beamType Is Nothing Then
            Try
                beamType = AvailableBeamType(1).Duplicate(finalSymbol)
            Catch ex As Exception
                Dim error1 = ex
            End Try
            nAvailableBeamType += 1
            ReDim Preserve AvailableBeamType(nAvailableBeamType)
            AvailableBeamType(nAvailableBeamType) = beamType
        End If

        ' The instance is placed at the first point on topLevel and then given its full line
        ' through SetLocationLine. The analytical member is created from the same two points
        ' whether or not the instance was made.
        Dim familyInstance1 As FamilyInstance = project.Document.Create.NewFamilyInstance(beamPT1, beamType, topLevel, StructuralType.Beam)
        Dim revMember As AnalyticalMember = AnalyticalMember.Create(project.Document, Line.CreateBound(beamPT1, beamPT2))

        If Not familyInstance1 Is Nothing Then
            SetLocationLine(familyInstance1, beamPT1, beamPT2)

            For Each p As Parameter In (familyInstance1.Parameters)

                If p.Definition.Name = "Structural Material" Then

                    If BEAMS(ibeam).type > 0 Then
                        p.Set(AvailableMaterialConcreteType(BEAMS(ibeam).type).Id)
                    End If
                End If

                If p.Definition.Name = "z Offset Value" Then

                    If reversedBeam Then
                        p.Set(h)
                    End If
                End If
            Next

            ' "b" and "h" are written on the type, not the instance, so every beam of this type
            ' takes these sizes.
            For Each param As Parameter In (familyInstance1.Symbol.Parameters)

                If param.Definition.Name = "b" Then
                    param.Set(b)
                End If

                If param.Definition.Name = "h" Then
                    param.Set(h)
                End If
            Next

            revMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleBeam
            revMember.SectionTypeId = beamType.Id
            AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(project.Document).AddAssociation(revMember.Id, familyInstance1.Id)
        End If

        Return familyInstance1
    End Function

    ''' <summary>
    ''' Creates the column instance on baseLevel with its top tied to topLevel, plus an analytical
    ''' member on the vertical line from the base elevation to the top elevation, and links them.
    ''' colShape 1 is rectangular, 0 round and 2 complex.
    ''' </summary>
    Private Function NewColumn(ByVal project As UIDocument, ByVal icol As Integer, ByVal point2D As XYZ, ByVal baseLevel As Level, ByVal topLevel As Level, ByVal b As Single, ByVal h As Single, ByVal ele As Single, ByVal colShape As Integer, ByVal angle As Single, ByVal colLocation As Integer) As FamilyInstance
        Dim belowRef As XYZ = New XYZ(point2D.X, point2D.Y, 0)
        Dim topBF As XYZ = New XYZ(point2D.X, point2D.Y, baseLevel.Elevation)
        Dim topEF As XYZ = New XYZ(point2D.X, point2D.Y, topLevel.Elevation)
        'Types
        Dim columnType As FamilySymbol = Nothing
        Dim finalSymbol As String

        ' The type name is the column's own label when one is set, otherwise a generated name.
        ' Rectangular names round b and h, scaled back and multiplied by 1000, so 0.3 by 0.5 gives
        ' "MC_RECT_COL_300-500". Round names use b unrounded, and complex ones use
        ' "MC_COMPLEX_COL".
        If colShape = 1 Then
            finalSymbol = COLUMNS(icol).label
            If finalSymbol = "" Then finalSymbol = "MC_RECT_COL_" & System.Math.Round(b * 1000.0F * factor_Foot2Meter).ToString & "-" & System.Math.Round(h * 1000.0F * factor_Foot2Meter).ToString

            For i = 1 To nAvailableColumnType
                If AvailableColumnType(i).Name = finalSymbol Then
                    columnType = AvailableColumnType(i)
                End If
            Next

            If columnType Is Nothing Then
                Try
                    ' Missing rectangular and complex types are duplicated from
                    ' iColumnSymbolType_RectangularShape, and round ones from
                    ' iColumnSymbolType_CircularShape, so getColumnType must have found those
                    ' templates.
                    columnType = TryCast(iColumnSymbolType_RectangularShape.Duplicate(finalSymbol), FamilySymbol)
                Catch ex As Exception
                    Dim error1 = ex
                End Try
                nAvailableColumnType += 1
                ReDim Preserve AvailableColumnType(nAvailableColumnType)
                AvailableColumnType(nAvailableColumnType) = columnType
            End If
        End If

        If colShape = 0 Then
            finalSymbol = COLUMNS(icol).label
            If finalSymbol = "" Then finalSymbol = "MC_ROUND_COL_" & (b * 1000.0F * factor_Foot2Meter).ToString

            For i = 1 To nAvailableColumnType
                If AvailableColumnType(i).Name = finalSymbol Then
                    columnType = AvailableColumnType(i)
                End If
            Next

            If columnType Is Nothing Then
                Try
                    columnType = iColumnSymbolType_CircularShape.Duplicate(finalSymbol)
                Catch ex As Exception
                    Dim error1 = ex
                End Try
                nAvailableColumnType += 1
                ReDim Preserve AvailableColumnType(nAvailableColumnType)
                AvailableColumnType(nAvailableColumnType) = columnType
            End If
        End If

        If colShape = 2 Then
            finalSymbol = COLUMNS(icol).label
            If finalSymbol = "" Then finalSymbol = "MC_COMPLEX_COL"

            For i = 1 To nAvailableColumnType
                If AvailableColumnType(i).Name = finalSymbol Then
                    columnType = AvailableColumnType(i)
                End If
            Next

            If columnType Is Nothing Then
                Try
                    columnType = iColumnSymbolType_RectangularShape.Duplicate(finalSymbol)
                Catch ex As Exception

                End Try
                nAvailableColumnType += 1
                ReDim Preserve AvailableColumnType(nAvailableColumnType)
                AvailableColumnType(nAvailableColumnType) = columnType
            End If
        End If

        ' Create new instance 
        Dim familyInstance1 As FamilyInstance = project.Document.Create.NewFamilyInstance(belowRef, columnType, baseLevel, StructuralType.Column)
        Dim revMember As AnalyticalMember = AnalyticalMember.Create(project.Document, Line.CreateBound(topBF, topEF))

        If Not familyInstance1 Is Nothing Then
            SetParameter(familyInstance1, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevel.Id)

            For Each p As Parameter In (familyInstance1.Parameters)

                ' The material count gates all three parameter writes. With no materials
                ' collected, the base and top offsets are not zeroed either.
                If nAvailableMaterialConcreteType > 0 Then

                    If p.Definition.Name = "Structural Material" Then

                        If COLUMNS(icol).type > 0 Then
                            p.Set(AvailableMaterialConcreteType(COLUMNS(icol).type).Id)
                        End If
                    End If

                    If p.Definition.Name = "Base Offset" Then
                        p.Set(0)
                    End If

                    If p.Definition.Name = "Top Offset" Then
                        p.Set(0)
                    End If
                End If
            Next

            For Each param As Parameter In (familyInstance1.Symbol.Parameters)

                If Not colShape = 2 Then

                    If param.Definition.Name = "b" Then
                        param.Set(b)
                    End If

                    If param.Definition.Name = "h" Then
                        param.Set(h)
                    End If
                Else
                    ' Complex columns get a fixed section of 0.05 input units for both b and h
                    ' instead of the given sizes. These are type parameters, so every column of
                    ' that type shares them.
                    Dim c As Double = 0.05 / factor_Foot2Meter

                    If param.Definition.Name = "b" Then
                        param.Set(c)
                    End If

                    If param.Definition.Name = "h" Then
                        param.Set(c)
                    End If
                End If
            Next

            revMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleColumn
            revMember.SectionTypeId = columnType.Id

            ' Type 0 leaves the member's material unchanged, as in the check made above.
            If COLUMNS(icol).type > 0 Then revMember.MaterialId = AvailableMaterialConcreteType(COLUMNS(icol).type).Id
            AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(project.Document).AddAssociation(revMember.Id, familyInstance1.Id)

            ' The angle is in degrees, so 90 becomes 90 × π / 180 ≈ 1.5708 rad. The instance is
            ' rotated about the vertical line through its placement point, and the analytical
            ' member takes the same value as its cross-section rotation.
            If angle <> 0 Then
                Dim vertLine As Line = Line.CreateUnbound(belowRef, XYZ.BasisZ)
                Dim angleVal As Double = angle * Math.PI / 180
                revMember.CrossSectionRotation = angleVal
                ElementTransformUtils.RotateElement(project.Document, familyInstance1.Id, vertLine, angleVal)
            End If
        End If

        Return familyInstance1
    End Function

    ''' <summary>
    ''' Writes an ElementId to a built-in parameter. It returns the parameter's Set result only when
    ''' the parameter exists, stores an ElementId and is writable; otherwise it returns False.
    ''' </summary>
    Private Function SetParameter(ByVal elem As Element, ByVal builtInPara As BuiltInParameter, ByVal value As ElementId) As Boolean
        Dim param As Parameter = elem.Parameter(builtInPara)

        If Not param Is Nothing Then

            If Not param.StorageType = StorageType.ElementId Then
                Return False
            Else

                If Not param.IsReadOnly Then
                    Return param.Set(value)
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' This is the Double counterpart of SetParameter, with the same checks on existence, storage
    ''' type and read-only state.
    ''' </summary>
    Private Function SetParameter_Double(ByVal elem As Element, ByVal builtInPara As BuiltInParameter, ByVal value As Double) As Boolean
        Dim param As Parameter = elem.Parameter(builtInPara)

        If Not param Is Nothing Then

            If Not param.StorageType = StorageType.Double Then
                Return False
            Else

                If Not param.IsReadOnly Then
                    Return param.Set(value)
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Replaces the element's location curve with a bound line between the two points. It returns
    ''' False when the element has no writable LocationCurve, or when the line cannot be built or
    ''' assigned, for example when the points are too close for CreateBound.
    ''' </summary>
    Private Function SetLocationLine(ByVal elem As Element, ByVal startPnt As XYZ, ByVal endPnt As XYZ) As Boolean
        Dim locaLin As LocationCurve = TryCast(elem.Location, LocationCurve)

        If Not locaLin Is Nothing Then

            If Not locaLin.IsReadOnly Then

                Try
                    Dim newLine As Line = Line.CreateBound(startPnt, endPnt)
                    locaLin.Curve = newLine

                    Return True
                Catch
                End Try
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the wall type list from the document, keeping each name once. Whichever qualifying
    ''' type the collector yields first lands in slot 1 and becomes the template CreateWall
    ''' duplicates.
    ''' </summary>
    Sub getWallType(ByVal project As UIDocument)

        If nAvailableWallType > 0 Then
            ' Clearing slots 0 through the count empties the list without shrinking the array;
            ' ReDim Preserve resizes it as items are added again.
            Array.Clear(AvailableWallType, 0, nAvailableWallType + 1)
            nAvailableWallType = 0
        End If

        Dim allWallType As FilteredElementCollector = New FilteredElementCollector(project.Document)
        Dim elemType As ICollection(Of Element) = allWallType.OfClass(GetType(WallType)).ToElements()

        For Each thisEl As Element In allWallType.OfClass(GetType(WallType)).ToElements

            Dim wallsType0 As WallType = CType(thisEl, WallType)

            If Not wallsType0 Is Nothing Then
                Dim unique = 0

                For i = 1 To nAvailableWallType
                    If AvailableWallType(i).Name = wallsType0.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                If unique = 0 Then

                    If wallsType0.Name.Contains("Generic") Or wallsType0.Name.Contains("Concrete") Or wallsType0.Name.Contains("MC_WALL_") Or wallsType0.Name.Contains("Wall") Then
                        ' Only WallKind.Basic types are kept, so curtain and stacked walls are
                        ' left out even when their names match.
                        If wallsType0.Kind = WallKind.Basic Then
                            nAvailableWallType += 1
                            ReDim Preserve AvailableWallType(nAvailableWallType)
                            AvailableWallType(nAvailableWallType) = wallsType0
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects family symbols in the "Structural Framing" category whose family name contains
    ''' "Concrete-Rectangular Beam", or whose own name contains "MC_BEAM_" or "Beam". The first one
    ''' kept becomes the template NewBeam duplicates.
    ''' </summary>
    Sub getBeamType(ByVal project As UIDocument)

        If nAvailableBeamType > 0 Then
            Array.Clear(AvailableBeamType, 0, nAvailableBeamType + 1)
            nAvailableBeamType = 0
        End If

        Dim cl As ElementClassFilter = New ElementClassFilter(GetType(FamilySymbol))
        Dim itr As FilteredElementIterator = New FilteredElementCollector(project.Document).WherePasses(cl).GetElementIterator()
        itr.Reset()

        While itr.MoveNext()
            Dim familySymbol As DB.FamilySymbol = TryCast(itr.Current, DB.FamilySymbol)

            If Not familySymbol Is Nothing AndAlso Not familySymbol.Category Is Nothing AndAlso "Structural Framing" = familySymbol.Category.Name Then
                Dim unique = 0

                For i = 1 To nAvailableBeamType
                    If AvailableBeamType(i).Category.Name = familySymbol.Family.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                If unique = 0 Then

                    If familySymbol.Family.Name.Contains("Concrete-Rectangular Beam") Or familySymbol.Name.Contains("MC_BEAM_") OrElse familySymbol.Name.Contains("Beam") Then
                        nAvailableBeamType += 1
                        ReDim Preserve AvailableBeamType(nAvailableBeamType)
                        AvailableBeamType(nAvailableBeamType) = familySymbol
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds the column type list from structural column symbols and picks the two templates
    ''' NewColumn duplicates. A symbol qualifies as rectangular by a "Concrete-Rectangular-Column"
    ''' family or an "MC_RECT_COL_" name, and as round by a "Concrete-Round-Column" family or an
    ''' "MC_ROUND_COL_" name. The first of each kind becomes the template.
    ''' </summary>
    Sub getColumnType(ByVal project As UIDocument)

        If nAvailableColumnType > 0 Then
            Array.Clear(AvailableColumnType, 0, nAvailableColumnType + 1)
            nAvailableColumnType = 0
        End If

        iColumnSymbolType_RectangularShape = Nothing
        iColumnSymbolType_CircularShape = Nothing
        Dim cl As ElementClassFilter
        cl = New ElementClassFilter(GetType(FamilySymbol))
        Dim allColumnSymbol As FilteredElementCollector = New FilteredElementCollector(project.Document)
        ' WherePasses applies the class filter to this collector itself, so OfCategory below
        ' narrows the same set and every element it yields is a FamilySymbol.
        allColumnSymbol.WherePasses(cl).GetElementIterator()
        Dim allCol As IList(Of Element) = allColumnSymbol.OfCategory(BuiltInCategory.OST_StructuralColumns).ToElements()

        For Each columnElement As Element In allCol
            Dim familySymbol As DB.FamilySymbol = CType(columnElement, DB.FamilySymbol)

            Try

                If columnElement.Category Is Nothing OrElse Not columnElement.Category.Name.Contains("Structural Columns") Then
                    Continue For
                End If

                Dim unique = 0

                For i = 1 To nAvailableColumnType
                    If AvailableColumnType(i).Name = columnElement.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                If unique = 0 Then

                    If familySymbol.FamilyName.Contains("Concrete-Rectangular-Column") OrElse columnElement.Name.Contains("MC_RECT_COL_") Then
                        nAvailableColumnType += 1
                        ReDim Preserve AvailableColumnType(nAvailableColumnType)
                        AvailableColumnType(nAvailableColumnType) = familySymbol
                        If iColumnSymbolType_RectangularShape Is Nothing Then iColumnSymbolType_RectangularShape = familySymbol
                    End If

                    If familySymbol.FamilyName.Contains("Concrete-Round-Column") OrElse columnElement.Name.Contains("MC_ROUND_COL_") Then
                        nAvailableColumnType += 1
                        ReDim Preserve AvailableColumnType(nAvailableColumnType)
                        AvailableColumnType(nAvailableColumnType) = familySymbol
                        If iColumnSymbolType_CircularShape Is Nothing Then iColumnSymbolType_CircularShape = familySymbol
                    End If
                End If
            Catch ex As Exception
                Dim error1 = ex
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the material list from the document's materials. The first material kept lands in
    ''' slot 1, which CreateMaterialsInRevit duplicates, and the input type values index this list.
    ''' </summary>
    Sub getMaterialType(ByVal project As UIDocument)

        If nAvailableMaterialConcreteType > 0 Then
            Array.Clear(AvailableMaterialConcreteType, 0, nAvailableMaterialConcreteType + 1)
            nAvailableMaterialConcreteType = 0
        End If

        Dim materialFilter As ElementFilter = New ElementCategoryFilter(BuiltInCategory.OST_Materials)
        Dim materials As IList(Of Element) = (New FilteredElementCollector(project.Document)).WherePasses(materialFilter).ToElements()

        For Each ele As Element In materials
            Dim materialEntity As Material = TryCast(ele, DB.Material)

            If Not materialEntity Is Nothing AndAlso Not materialEntity.Category Is Nothing Then
                Dim unique = 0

                For i = 1 To nAvailableMaterialConcreteType
                    If AvailableMaterialConcreteType(i).Name = materialEntity.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                If unique = 0 Then

                    ' AndAlso binds tighter than OrElse, so this reads as (Concrete and
                    ' Cast-in-Place) or Branorio_Material. Materials made by
                    ' CreateMaterialsInRevit are therefore collected again on the next call.
                    If materialEntity.Name.Contains("Concrete") AndAlso materialEntity.Name.Contains("Cast-in-Place") OrElse materialEntity.Name.Contains("Branorio_Material") Then
                        nAvailableMaterialConcreteType += 1
                        ReDim Preserve AvailableMaterialConcreteType(nAvailableMaterialConcreteType)
                        AvailableMaterialConcreteType(nAvailableMaterialConcreteType) = materialEntity
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The floors category filter returns both floor instances and floor types. TryCast keeps only
    ''' FloorType, the name filter narrows it further, and the first one kept becomes the template
    ''' for new MC_FLOOR_ types.
    ''' </summary>
    Sub getFloorType(ByVal project As UIDocument)

        If nAvailableFloorType > 0 Then
            Array.Clear(AvailableFloorType, 0, nAvailableFloorType + 1)
            nAvailableFloorType = 0
        End If

        Dim filter1 As ElementFilter = New ElementCategoryFilter(BuiltInCategory.OST_Floors)
        Dim floors As IList(Of Element) = (New FilteredElementCollector(project.Document)).WherePasses(filter1).ToElements()

        For Each e As Element In floors
            Dim floorTypeItem As FloorType = TryCast(e, FloorType)

            If Not floorTypeItem Is Nothing AndAlso Not floorTypeItem.Category Is Nothing Then
                Dim unique = 0

                For i = 1 To nAvailableFloorType
                    If AvailableFloorType(i).Name = floorTypeItem.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                If unique = 0 Then

                    If floorTypeItem.Name.Contains("Generic") OrElse floorTypeItem.Name.Contains("MC_FLOOR_") OrElse floorTypeItem.Name.Contains("Floor") Then
                        nAvailableFloorType += 1
                        ReDim Preserve AvailableFloorType(nAvailableFloorType)
                        AvailableFloorType(nAvailableFloorType) = floorTypeItem
                    End If
                End If
            End If
        Next
    End Sub

    Sub getArealoadType(ByVal project As UIDocument)

        If nAvailableArealoadType > 0 Then
            Array.Clear(AvailableArealoadType, 0, nAvailableArealoadType + 1)
            nAvailableArealoadType = 0
        End If

        Dim allLoadsType As FilteredElementCollector = New FilteredElementCollector(project.Document)

        For Each thisEl As Element In allLoadsType.OfClass(GetType(AreaLoadType)).ToElements

            Dim loadTypeItem As AreaLoadType = TryCast(thisEl, AreaLoadType)

            If Not loadTypeItem Is Nothing AndAlso Not loadTypeItem.Category Is Nothing Then

                ' Only exact names are kept: the defaults "Area Load 1" and "Pressure Load 1", and
                ' this module's own "Areaload_A" and "Pressureload_A". Slot 1, the first found, is
                ' the template for both kinds of duplicate.
                If loadTypeItem.Name = "Area Load 1" OrElse loadTypeItem.Name = "Areaload_A" OrElse loadTypeItem.Name = "Pressure Load 1" OrElse loadTypeItem.Name = "Pressureload_A" Then
                    Dim unique = 0

                    For i = 1 To nAvailableArealoadType
                        If AvailableArealoadType(i).Category.Name = loadTypeItem.Name Then
                            unique = 1
                            Exit For
                        End If
                    Next

                    If unique = 0 Then
                        nAvailableArealoadType += 1
                        ReDim Preserve AvailableArealoadType(nAvailableArealoadType)
                        AvailableArealoadType(nAvailableArealoadType) = loadTypeItem
                    End If
                End If
            End If
        Next
    End Sub

    Sub getLineloadType(ByVal project As UIDocument)

        If nAvailableLineloadType > 0 Then
            Array.Clear(AvailableLineloadType, 0, nAvailableLineloadType + 1)
            nAvailableLineloadType = 0
        End If

        Dim allLoadsType As FilteredElementCollector = New FilteredElementCollector(project.Document)

        For Each thisEl As Element In allLoadsType.OfClass(GetType(LineLoadType)).ToElements

            Dim loadTypeItem As LineLoadType = TryCast(thisEl, LineLoadType)

            If Not loadTypeItem Is Nothing AndAlso Not loadTypeItem.Category Is Nothing Then
                Dim unique = 0

                For i = 1 To nAvailableLineloadType
                    If AvailableLineloadType(i).Name = loadTypeItem.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                ' Only types named exactly "Line Load 1" or "Lineload_A" are kept, each once. Slot
                ' 1 is the template CreateLineload duplicates.
                If unique = 0 AndAlso (loadTypeItem.Name = "Line Load 1" Or loadTypeItem.Name = "Lineload_A") Then
                    nAvailableLineloadType += 1
                    ReDim Preserve AvailableLineloadType(nAvailableLineloadType)
                    AvailableLineloadType(nAvailableLineloadType) = loadTypeItem
                End If
            End If
        Next
    End Sub

    Sub getPointloadType(ByVal project As UIDocument)

        If nAvailablePointloadType > 0 Then
            Array.Clear(AvailablePointloadType, 0, nAvailablePointloadType + 1)
            nAvailablePointloadType = 0
        End If

        Dim allLoadsType As FilteredElementCollector = New FilteredElementCollector(project.Document)

        For Each thisEl As Element In allLoadsType.OfClass(GetType(PointLoadType)).ToElements

            Dim loadTypeItem As PointLoadType = TryCast(thisEl, PointLoadType)

            If Not loadTypeItem Is Nothing AndAlso Not loadTypeItem.Category Is Nothing Then
                Dim unique = 0

                For i = 1 To nAvailablePointloadType
                    If AvailablePointloadType(i).Name = loadTypeItem.Name Then
                        unique = 1
                        Exit For
                    End If
                Next

                ' Only types named exactly "Point Load 1" or "Pointload_A" are kept, each once.
                ' Slot 1 is the template CreatePointload duplicates.
                If unique = 0 AndAlso (loadTypeItem.Name = "Point Load 1" Or loadTypeItem.Name = "Pointload_A") Then
                    nAvailablePointloadType += 1
                    ReDim Preserve AvailablePointloadType(nAvailablePointloadType)
                    AvailablePointloadType(nAvailablePointloadType) = loadTypeItem
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each building material type that has a label, finds or creates a material named with a
    ''' fixed prefix plus the label. When the material is newly duplicated from material slot 1, its
    ''' stiffness, Poisson and strength values are written. getMaterialType must run first; with no
    ''' collected material, the duplicate fails and that type is skipped.
    ''' </summary>
    Sub CreateMaterialsInRevit()

        For ibuilding_material_types As Integer = 1 To NBuildingMaterialTypes

            If BuildingMaterialTypes(ibuilding_material_types).label <> "" Then
                ' Leading spaces in the label are dropped, so " C30" gives "Branorio_MaterialC30".
                ' An existing material with that name is reused without updating its values.
                Dim m_label As String = "Branorio_Material" & LTrim(BuildingMaterialTypes(ibuilding_material_types).label)
                Dim mat As Material = Nothing

                For i = 1 To nAvailableMaterialConcreteType
                    If AvailableMaterialConcreteType(i).Name = m_label Then mat = AvailableMaterialConcreteType(i)
                Next

                If mat Is Nothing Then

                    Try
                        mat = AvailableMaterialConcreteType(1).Duplicate(m_label)
                    Catch ex As Exception
                        Dim error1 = ex
                    End Try
                    ' A failed duplicate leaves mat Nothing, and this building material type is
                    ' skipped without a message.
                    If mat Is Nothing Then Continue For

                    nAvailableMaterialConcreteType += 1
                    ReDim Preserve AvailableMaterialConcreteType(nAvailableMaterialConcreteType)
                    AvailableMaterialConcreteType(nAvailableMaterialConcreteType) = mat

                    Dim param As Parameter

                    'Young modulus in X axis
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD1)

                    If Not param Is Nothing Then

                        ' Each write below follows the same guard: the parameter must exist, hold
                        ' a Double and be writable. Otherwise that step is skipped with no
                        ' message.
                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                ' The stored E value is multiplied by 10 ^ 3 × factor_Foot2Meter,
                                ' so 30 is written as 30 × 1000 × factor_Foot2Meter. The same
                                ' value goes into all three directions.
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).E * (10 ^ 3 * factor_Foot2Meter))
                            End If
                        End If
                    End If

                    'Young modulus in Y axis
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD2)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).E * (10 ^ 3 * factor_Foot2Meter))
                            End If
                        End If
                    End If

                    'Young modulus in Z axis
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD3)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).E * (10 ^ 3 * factor_Foot2Meter))
                            End If
                        End If
                    End If

                    'Poisson Ratio in X direction
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD1)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                ' The Poisson ratio is written exactly as stored, with no scaling,
                                ' in each of the three directions.
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).PoissonRatio)
                            End If
                        End If
                    End If

                    'Poisson Ratio in Y direction
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD2)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).PoissonRatio)
                            End If
                        End If
                    End If

                    'Poisson Ratio in Z direction
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD3)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).PoissonRatio)
                            End If
                        End If
                    End If

                    'Yield strength
                    param = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_MINIMUM_YIELD_STRESS)

                    If Not param Is Nothing Then

                        If Not param.StorageType = StorageType.Double Then
                        Else

                            If Not param.IsReadOnly Then
                                ' Strength uses the same 10 ^ 3 × factor_Foot2Meter scaling as the
                                ' stiffness values.
                                param.Set(BuildingMaterialTypes(ibuilding_material_types).Strength * (10 ^ 3 * factor_Foot2Meter))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Module
