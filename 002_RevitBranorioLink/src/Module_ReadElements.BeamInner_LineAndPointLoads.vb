' Reads structural beams, line loads and point loads from the active Revit document into the
' module's shared arrays BEAMS, LINELOADS and POINTLOADS, converting lengths to meters and forces
' to kilonewtons. readElements_Beam_inner handles one beam instance: it finds the beam's reference
' level in LEVELS, then fills a new BEAMS slot with section size, plan endpoints, end fixity,
' vertical offset and material, sending problems to Errorlist and Nerror_Beam. The two load
' readers walk every placed element of their category, resolve a level ID and append records. Each
' array is 1-based, with NBEAM, NLINELOAD and NPOINTLOAD holding the last filled index, and beams
' expect LEVELS and NLEVEL to be filled beforehand.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Structure
Imports System.Reflection
Imports System.Windows
Imports Autodesk.Revit.UI

Partial Module Module_ReadElements

    ''' <summary>
    ''' model is optional; when it is given, its analytical curve supplies the beam endpoints
    ''' instead of the instance's location curve.
    ''' </summary>
    Private Sub readElements_Beam_inner(ByRef fam As FamilyInstance, Optional ByRef model As AnalyticalElement = Nothing)

        ' Offsets are kept in meters and later averaged into a single BEAMS offset.
        Dim Beam_OffsetStrart As Single, Beam_OffsetEnd As Single
        Dim verticalProjection As Integer, startRelease As Integer, endRelease As Integer, lateralJustification As Integer
        Dim Beam_BeamSystemZPoint As Single

        ' Stays 0 unless the reference level is found in LEVELS; 0 sends the beam to the
        ' reference-level error branch at the end.
        Dim iLevel As Short = 0

        ' One pass over instance parameters picks up offsets, vertical projection, reference
        ' level, releases and lateral justification; parameters not present leave their variables
        ' at zero.
        For Each param As Parameter In fam.Parameters
            Select Case param.Definition.Name
                Case "Start Level Offset"
                    Beam_OffsetStrart = (CSng(param.AsDouble) * factor_Foot2Meter)
                Case "End Level Offset"
                    Beam_OffsetEnd = (CSng(param.AsDouble) * factor_Foot2Meter)
                Case "Vertical Projection"
                    verticalProjection = param.AsElementId.Value
                Case "Reference Level"
                    'This shiud be always the uper level

                    Dim xID As Integer
                    ' The level's element ID is matched against LEVELS(1..NLEVEL); the first match
                    ' gives iLevel.
                    xID = param.AsElementId.Value
                    For j As Integer = 1 To NLEVEL
                        If LEVELS(j).Level.Id.Value = xID Then
                            iLevel = j
                            Exit For
                        End If
                    Next
                Case "Start Release"
                    startRelease = param.AsInteger
                Case "End Release"
                    endRelease = param.AsInteger
                Case "Lateral Justification"
                    lateralJustification = param.AsInteger
            End Select
        Next

        ' A separate pass reads "h" so the vertical projection adjustment below can use it
        ' whatever order the parameters come in.
        For Each param As Parameter In fam.Parameters
            If param.Definition.Name = "h" Then
                Beam_BeamSystemZPoint = (CSng(param.AsDouble) * factor_Foot2Meter)
            End If
        Next

        ' For projection -2 both offsets drop by half of h, for -4 they rise by half of h, and -3
        ' leaves them as read; e.g. offset 0.0 with h = 0.6 m becomes -0.3 for -2 and +0.3 for -4.
        If verticalProjection = -2 Then
            Beam_OffsetStrart = Beam_OffsetStrart - (Beam_BeamSystemZPoint) / 2.0F
            Beam_OffsetEnd = Beam_OffsetEnd - (Beam_BeamSystemZPoint) / 2.0F
        End If

        If verticalProjection = -3 Then
            'bottom of beam  
            Beam_OffsetStrart = Beam_OffsetStrart
            Beam_OffsetEnd = Beam_OffsetEnd
        End If


        If verticalProjection = -4 Then
            Beam_OffsetStrart = Beam_OffsetStrart + (Beam_BeamSystemZPoint) / 2.0F
            Beam_OffsetEnd = Beam_OffsetEnd + (Beam_BeamSystemZPoint) / 2.0F
        End If


        ' A beam whose reference level was not found gets no BEAMS slot at all.
        If iLevel > 0 Then
            NBEAM = NBEAM + 1
            ' Default section of 0.4 by 0.2 meters, used when no size parameter is found on either
            ' the instance or its type.
            BEAMS(NBEAM).depth = 0.4
            BEAMS(NBEAM).width = 0.2

            Dim beamDimensionExist As Boolean = False
            ' Loop over each parameter in this beam instance
            With fam
                Dim myParams As ParameterSet = fam.Parameters
                ' No flag stops this loop, so if several instance parameters match, the last one
                ' read sets the width or depth.
                For Each myPara As Parameter In myParams

                    ' this is for checking if the parameter has already been processed or not
                    Dim myParaName As String = myPara.Definition.Name

                    If myParaName.Contains("Width") Or myParaName = "Beam_b" Then
                        BEAMS(NBEAM).width = CSng(myPara.AsDouble) * factor_Foot2Meter
                        beamDimensionExist = True
                    End If

                    If myParaName.Contains("Depth") Or myParaName = "Beam_h" Then
                        BEAMS(NBEAM).depth = CSng(myPara.AsDouble) * factor_Foot2Meter
                        beamDimensionExist = True
                    End If
                Next myPara
            End With 'End for getting parameter for individual instance


            ''''' Loop over parameter of each family symbol
            If beamDimensionExist = False Then
                ''   If Param Name and type of this beam is not found, then try to search for Param in its family symbol 
                If fam.Symbol.Name.Contains("Beam") Or fam.Symbol.Family.Name.Contains("Beam") Then
                    With fam.Symbol
                        Dim myParams2 As ParameterSet = fam.Symbol.Parameters
                        Dim bWidthExist As Boolean = False
                        Dim bDepthExist As Boolean = False
                        For Each myPara2 As Parameter In myParams2
                            Dim myParaName2 As String = myPara2.Definition.Name


                            ' Here the flags keep the first matching type parameter; names are
                            ' trimmed and "width"/"height" are compared without case.
                            If bWidthExist = False Then
                                If Trim(myParaName2) = "b" OrElse Trim(myParaName2) = "Beam Width" OrElse Trim(myParaName2).ToLower = "width" Then
                                    BEAMS(NBEAM).width = CSng(myPara2.AsDouble) * factor_Foot2Meter
                                    bWidthExist = True

                                End If
                            End If
                            If bDepthExist = False Then
                                If Trim(myParaName2) = "h" OrElse Trim(myParaName2) = "Beam Height" OrElse Trim(myParaName2).ToLower = "height" Then
                                    BEAMS(NBEAM).depth = CSng(myPara2.AsDouble) * factor_Foot2Meter
                                    bDepthExist = True
                                End If
                            End If

                        Next myPara2
                    End With 'Endfor getting parameter from family symbol

                End If
            End If

            'With handle the coordinate
            Dim xx1 As Single, xy1 As Single, xx2 As Single, xy2 As Single
            ' Endpoints are taken in plan only (X and Y); Z comes from the level elevation and
            ' offset instead.
            If model IsNot Nothing Then
                xx1 = (CType(model.GetCurve(), Curve).GetEndPoint(0).X) * factor_Foot2Meter
                xy1 = (CType(model.GetCurve(), Curve).GetEndPoint(0).Y) * factor_Foot2Meter
                xx2 = (CType(model.GetCurve(), Curve).GetEndPoint(1).X) * factor_Foot2Meter
                xy2 = (CType(model.GetCurve(), Curve).GetEndPoint(1).Y) * factor_Foot2Meter
            Else
                Dim locCurve As LocationCurve = CType(fam.Location, LocationCurve)
                ' If neither an analytical model nor a location curve is available, all four
                ' coordinates stay 0.
                If locCurve IsNot Nothing Then
                    Dim sPt As Autodesk.Revit.DB.XYZ = locCurve.Curve.GetEndPoint(0)
                    Dim ePt As Autodesk.Revit.DB.XYZ = locCurve.Curve.GetEndPoint(1)
                    xx1 = sPt.X * factor_Foot2Meter
                    xy1 = sPt.Y * factor_Foot2Meter
                    xx2 = ePt.X * factor_Foot2Meter
                    xy2 = ePt.Y * factor_Foot2Meter
                End If
            End If

            ' Lateral justification 2 shifts both endpoints by minus half the width using
            ' node_bw_2pointsY at station 0 and station bLength; justification 1 does the same
            ' with plus half the width. Other values leave the endpoints unchanged. E.g. width 0.3
            ' m gives a shift of 0.15 m.
            If lateralJustification = 2 Then
                Dim bLength As Single
                Dim xTX1 As Single, xTY1 As Single, xTX2 As Single, xTY2 As Single
                bLength = get_distance_two_points(xx1, xy1, xx2, xy2)
                Call node_bw_2pointsY(xx1, xy1, xx2, xy2, 0, -(BEAMS(NBEAM).width) / 2, xTX1, xTY1)
                Call node_bw_2pointsY(xx1, xy1, xx2, xy2, bLength, -(BEAMS(NBEAM).width) / 2, xTX2, xTY2)
                ' Both new points are computed from the original endpoints before either is
                ' overwritten, so the second call is not fed a moved start point.
                xx1 = xTX1
                xy1 = xTY1
                xx2 = xTX2
                xy2 = xTY2

            End If

            If lateralJustification = 1 Then
                Dim bLength As Single
                Dim xTX1 As Single, xTY1 As Single, xTX2 As Single, xTY2 As Single
                bLength = get_distance_two_points(xx1, xy1, xx2, xy2)
                Call node_bw_2pointsY(xx1, xy1, xx2, xy2, 0, (BEAMS(NBEAM).width) / 2, xTX1, xTY1)
                Call node_bw_2pointsY(xx1, xy1, xx2, xy2, bLength, (BEAMS(NBEAM).width) / 2, xTX2, xTY2)
                xx1 = xTX1
                xy1 = xTY1
                xx2 = xTX2
                xy2 = xTY2
            End If
            BEAMS(NBEAM).x1 = xx1
            BEAMS(NBEAM).y1 = xy1
            BEAMS(NBEAM).x2 = xx2
            BEAMS(NBEAM).y2 = xy2

            ' Elevation and level ID come from the level matched above, not from the beam's own Z.
            BEAMS(NBEAM).elevation = LEVELS(iLevel).Elevation
            BEAMS(NBEAM).levelID = LEVELS(iLevel).ID

            ' Releases map as start/end: 0/0 Fix_Fix, 1/1 Pin_Pin, 1/0 Pin_Fix, 0/1 Fix_Pin; any
            ' other pair leaves EndFixity as it already was in the slot.
            If startRelease = 0 And endRelease = 0 Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Fix_Fix
            End If

            If startRelease = 1 And endRelease = 1 Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Pin_Pin
            End If

            If startRelease = 1 And endRelease = 0 Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Pin_Fix
            End If

            If startRelease = 0 And endRelease = 1 Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Fix_Pin
            End If

            ' A single offset is the mean of start and end offsets, e.g. 0.2 and 0.4 give 0.3.
            BEAMS(NBEAM).offset = (Beam_OffsetStrart + Beam_OffsetEnd) / 2


            ' --------------------------
            ' Get beam material parameters
            Dim beamMat As Material = Nothing

            ' The first instance parameter named "Beam Material" or "Structural Material" decides
            ' the material, even if it resolves to no Material element.
            Dim beamInstanceParams As ParameterSet = fam.Parameters
            For Each pm As Parameter In beamInstanceParams
                Dim nm As String = pm.Definition.Name
                If nm = "Beam Material" OrElse nm = "Structural Material" Then
                    Dim materialId As ElementId = pm.AsElementId
                    beamMat = TryCast(rvtDoc.Document.GetElement(materialId), Material)
                    Exit For
                End If
            Next

            ' Falls back to the type's structural material parameter when the instance gives no
            ' material.
            If beamMat Is Nothing Then
                Dim paramType As Parameter = CType(rvtDoc.Document.GetElement(fam.GetTypeId()), ElementType) _
                                             .get_Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
                If paramType IsNot Nothing Then
                    Dim materialId As ElementId = paramType.AsElementId
                    beamMat = TryCast(rvtDoc.Document.GetElement(materialId), Material)
                End If
            End If

            If beamMat IsNot Nothing Then
                Dim beamMatStrength As Parameter = beamMat.get_Parameter(BuiltInParameter.STRUCTURAL_CONCRETE_COMPRESSION)
                Dim StructuralMaterialClass As String = beamMat.MaterialClass

                ' If concrete material
                If (beamMatStrength IsNot Nothing AndAlso beamMatStrength.StorageType = StorageType.Integer) OrElse StructuralMaterialClass.Contains("Concrete") Then
                    ' Get from concrete material
                    BEAMS(NBEAM).Material.Type = MaterialType.Concrete
                    Dim poisson As Double, mElast As Double, uWeight As Double, mStrength As Double, mTGrad As Double
                    ReadMaterialPro(rvtDoc.Document, beamMat, poisson, mElast, uWeight, mStrength, mTGrad)
                    BEAMS(NBEAM).Material.Name = beamMat.Name
                    ' Modulus and strength are both divided by 10^6 times the length factor, so
                    ' they share the same scaling.
                    BEAMS(NBEAM).Material.ModulusElasticity = (mElast / (10 ^ 6 * factor_Foot2Meter)) '' convert from foot square to meter square
                    BEAMS(NBEAM).Material.Poisson = poisson
                    BEAMS(NBEAM).Material.UnitWeight = uWeight * factor_UnitWeight  '' convert from foot to meter
                    BEAMS(NBEAM).Material.Strength = (mStrength / (10 ^ 6 * factor_Foot2Meter))
                ElseIf beamMatStrength Is Nothing OrElse beamMatStrength.StorageType = StorageType.Double Then
                    Errorlist.Add(New ErrorList_Structure(Enum_StructureType.BEAM, fam.Id.Value.ToString, ErrorDescription.Not_Concrete_Material_Error, NBEAM))
                    Nerror_Beam = Nerror_Beam + 1
                    BEAMS(NBEAM).Material.Type = MaterialType.NotKnown

                End If

            End If ' End of beam_mat Is Nothing


        Else
            ' Reported with index 0 because no BEAMS slot was created for this beam.
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.BEAM, fam.Id.Value.ToString, ErrorDescription.Refence_Level_Error, 0))
            Nerror_Beam = Nerror_Beam + 1
        End If




    End Sub

    ''' <summary>
    ''' Each line load is split into straight segments from its curve points, and each segment
    ''' becomes one LINELOADS record on the resolved level.
    ''' </summary>
    Public Sub readElements_Lineload()
        Dim lineloadCtgFilter As New ElementCategoryFilter(BuiltInCategory.OST_LineLoads)
        Dim collector As IList(Of Element) = (New FilteredElementCollector(rvtDoc.Document)).WherePasses(lineloadCtgFilter).WhereElementIsNotElementType.ToElements

        Dim error_count As Integer = 0
        Dim error_list As String = ""
        Dim currElementCount As Integer = 0
        For Each elem As Element In collector
            currElementCount += 1
            ' The progress bar is only advanced while it is shown.
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(currElementCount, collector.Count, Form1.ProgressBar1)

            ' loop over each line-load
            Dim lnLoad As LineLoad = elem
            ' Null or empty point lists skip the element silently, without an error entry.
            Dim curvePts As List(Of XYZ) = GetCurvePts(lnLoad.GetCurve, True)


            If Not (curvePts Is Nothing) AndAlso Not curvePts.Count = 0 Then
                ' Level is taken from the load's own LevelId; a hosted load without one uses the
                ' level of its host element.
                Dim hostElem As Level = elem.Document.GetElement(elem.LevelId)
                If hostElem Is Nothing AndAlso lnLoad.IsHosted AndAlso Not lnLoad.HostElementId Is Nothing Then
                    hostElem = elem.Document.GetElement(elem.Document.GetElement(lnLoad.HostElementId).LevelId)
                End If
                Dim levelID As Integer = 0

                If Not hostElem Is Nothing Then
                    ' The level elevation is converted to meters and matched through
                    ' GetLevelID_fromRLEVELS; a result of zero or less means no match.
                    levelID = GetLevelID_fromRLEVELS(UnitUtils.ConvertFromInternalUnits(hostElem.Elevation, UnitTypeId.Meters))
                End If

                If levelID <= 0 Then
                    ' Fallback matches by the load's start-point Z in meters when the level route
                    ' gives no ID.
                    levelID = GetLevelID_fromRLEVELS_Loading(UnitUtils.ConvertFromInternalUnits(lnLoad.StartPoint.Z, UnitTypeId.Meters), 1.0F)
                End If

                If levelID > 0 Then

                    ' Consecutive points form segments, so n points give n-1 records; e.g. 3
                    ' points produce segments 1-2 and 2-3.
                    For i As Integer = 1 To curvePts.Count - 1
                        NLINELOAD = NLINELOAD + 1
                        Try
                            LINELOADS(NLINELOAD).x1 = (UnitUtils.ConvertFromInternalUnits(curvePts(i - 1).X, UnitTypeId.Meters))
                            LINELOADS(NLINELOAD).y1 = (UnitUtils.ConvertFromInternalUnits(curvePts(i - 1).Y, UnitTypeId.Meters))
                            LINELOADS(NLINELOAD).z1 = (UnitUtils.ConvertFromInternalUnits(curvePts(i - 1).Z, UnitTypeId.Meters))

                            LINELOADS(NLINELOAD).x2 = (UnitUtils.ConvertFromInternalUnits(curvePts(i).X, UnitTypeId.Meters))
                            LINELOADS(NLINELOAD).y2 = (UnitUtils.ConvertFromInternalUnits(curvePts(i).Y, UnitTypeId.Meters))
                            LINELOADS(NLINELOAD).z2 = (UnitUtils.ConvertFromInternalUnits(curvePts(i).Z, UnitTypeId.Meters))

                            LINELOADS(NLINELOAD).levelID = levelID

                            ' The Z component of the start force vector is negated, so a downward
                            ' force gives a positive magnitude in kN/m.
                            LINELOADS(NLINELOAD).magnitute = UnitUtils.ConvertFromInternalUnits(-lnLoad.ForceVector1.Z, UnitTypeId.KilonewtonsPerMeter)
                            ' LoadCaseLabels is searched from 1, and the stored case index is
                            ' zero-based (j - 1); if no label matches, loadcase is not set here.
                            For j As Integer = 1 To LCASE_MAX_RCBuilding
                                If Trim(lnLoad.LoadCaseName) = Material.LoadCaseLabels(j) Then
                                    LINELOADS(NLINELOAD).loadcase = j - 1
                                    Exit For
                                End If
                            Next
                            LINELOADS(NLINELOAD).nature = getLoadnatureIndex(((CType(lnLoad, LoadBase)).LoadNatureName))
                            LINELOADS(NLINELOAD).label = ""
                        Catch ex As Exception
                            error_count = error_count + 1
                            error_list = error_list + elem.Id.ToString & ", "
                            NLINELOAD = NLINELOAD - 1
                        End Try
                    Next
                End If

            End If
        Next

        ' Failures are reported together as one line of element IDs in the form's text box.
        If error_count > 0 Then
            Form1.RichTextBox1.Text += "  Error reading lineload element: " + error_list + vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Each point load resolving to a level becomes one POINTLOADS record, using the same level
    ''' lookup and fallback as line loads.
    ''' </summary>
    Public Sub readElements_Pointload()
        Dim pointloadCtgFilter As New ElementCategoryFilter(BuiltInCategory.OST_PointLoads)
        Dim collector As IList(Of Element) = (New FilteredElementCollector(rvtDoc.Document)).WherePasses(pointloadCtgFilter).WhereElementIsNotElementType.ToElements

        Dim error_count As Integer = 0
        Dim error_list As String = ""
        Dim currElementCount As Integer = 0
        For Each elem As Element In collector
            currElementCount += 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(currElementCount, collector.Count, Form1.ProgressBar1)

            ' loop over each point-load
            Dim ptLoad As PointLoad = elem
            Dim hostElem As Level = elem.Document.GetElement(elem.LevelId)
            If hostElem Is Nothing AndAlso ptLoad.IsHosted AndAlso Not ptLoad.HostElementId Is Nothing Then
                hostElem = elem.Document.GetElement(elem.Document.GetElement(ptLoad.HostElementId).LevelId)
            End If

            Dim levelID As Integer = 0
            If Not hostElem Is Nothing Then
                levelID = GetLevelID_fromRLEVELS(UnitUtils.ConvertFromInternalUnits(hostElem.Elevation, UnitTypeId.Meters))
            End If
            If levelID <= 0 Then
                ' Fallback matches by the load point's own Z in meters.
                levelID = GetLevelID_fromRLEVELS_Loading(UnitUtils.ConvertFromInternalUnits(ptLoad.Point.Z, UnitTypeId.Meters), 1.0F)
            End If

            ' Point loads with no resolvable level are skipped without an error entry.
            If levelID > 0 Then
                NPOINTLOAD += 1
                Try
                    POINTLOADS(NPOINTLOAD).x = UnitUtils.ConvertFromInternalUnits(ptLoad.Point.X, UnitTypeId.Meters)
                    POINTLOADS(NPOINTLOAD).y = UnitUtils.ConvertFromInternalUnits(ptLoad.Point.Y, UnitTypeId.Meters)
                    POINTLOADS(NPOINTLOAD).z = UnitUtils.ConvertFromInternalUnits(ptLoad.Point.Z, UnitTypeId.Meters)
                    POINTLOADS(NPOINTLOAD).levelID = levelID
                    ' Negated Z force converted to kilonewtons, so downward loads come out
                    ' positive.
                    POINTLOADS(NPOINTLOAD).magnitute = UnitUtils.ConvertFromInternalUnits(-ptLoad.ForceVector.Z, UnitTypeId.Kilonewtons)
                    For j As Integer = 1 To LCASE_MAX_RCBuilding
                        If Trim(ptLoad.LoadCaseName) = Material.LoadCaseLabels(j) Then
                            POINTLOADS(NPOINTLOAD).loadcase = j - 1
                            Exit For
                        End If
                    Next
                    POINTLOADS(NPOINTLOAD).nature = getLoadnatureIndex(((CType(ptLoad, LoadBase)).LoadNatureName))
                    POINTLOADS(NPOINTLOAD).label = ""
                Catch ex As Exception
                    error_count = error_count + 1
                    error_list = error_list + elem.Id.ToString & ", "
                    ' Stepping the counter back lets the next point load overwrite the partly
                    ' written slot.
                    NPOINTLOAD = NPOINTLOAD - 1
                End Try
            End If
        Next

        If error_count > 0 Then
            Form1.RichTextBox1.Text += "Error reading pointload element: " + error_list + vbCrLf
        End If
    End Sub


End Module
