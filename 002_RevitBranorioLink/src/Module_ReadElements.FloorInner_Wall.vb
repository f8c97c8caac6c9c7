' Reads Revit floors and walls into the module's shared SLABS and WALLS arrays, converting feet to
' meters and logging problems to Errorlist along with the per-type error counters. Each closed
' boundary loop found in a floor's edge curves becomes its own slab, carrying thickness, level,
' type name and the material of its structural layer. Walls come either from analytical panels,
' split into one wall record per level span with their openings, or from physical walls, after
' which adjacent base-level openings can be merged and empty ones dropped. NSLAB and NWALL are
' incremented in place, so the arrays must already be sized to hold every new entry.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports System.Math
Imports Autodesk.Revit.UI
Imports System.Runtime.InteropServices
Imports Clipper2Lib
Imports RevitBranorioLink.Command
Imports RevitBranorioLink.Module_Declaration
Imports RevitBranorioLink.Module_ModelSettings
Imports RevitBranorioLink.Module_Utility
Imports Autodesk.Revit.DB.DirectContext3D


Partial Module Module_ReadElements

    ''' <summary>
    ''' Builds slab records for one floor. Failures inside are counted through ierrCount and ierrStr
    ''' rather than Errorlist, and any slabs added before the failure stay in SLABS. model is read
    ''' only when useAnalytical is set, where it supplies the stored element id.
    ''' </summary>
    Private Sub readElements_Floor_inner(ByRef elem As Element, ByRef ierrCount As Integer, ByRef ierrStr As String, Optional ByRef model As AnalyticalElement = Nothing)
        Dim errIdVariable As Integer = 0
        Try
            ' Captured first so the catch block can report which element failed.
            errIdVariable = elem.Id.Value
            Dim nsm As Integer = 0
            Dim floorElem As Floor = DirectCast(elem, Floor)
            Dim reader As New ReadGeometry

            Dim face As Reference = Nothing
            Dim edges As CurveArray = Nothing
            ' A false result from GetFloorGeom or a missing edge array skips the floor silently,
            ' with no error entry.
            If Not reader.GetFloorGeom(floorElem, face, edges) Then Return

            If edges Is Nothing Then Return

            nsm = edges.Size
            If nsm = 0 Then
                ' An empty edge list is logged as missing geometry; nothing further is built
                ' because the next branch needs at least three edges.
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Slab, elem.Id.Value.ToString, ErrorDescription.GeometryNotFound, 0))
                Nerror_Slab = Nerror_Slab + 1
            End If
            ' One or two edges are skipped without an error entry, since they cannot close a
            ' polygon.
            If nsm >= 3 Then
                ' axyz is 1-based and holds segment endpoints in pairs: odd indices are starts and
                ' even indices are ends, all in meters. Curves that are neither Line nor Arc add
                ' nothing.
                Dim axyz() As XYZ = Nothing
                Dim nline As Integer = 0
                For i = 1 To nsm
                    If TypeOf edges.Item(i - 1) Is Line Then
                        nline = nline + 1
                        ReDim Preserve axyz(0 To nline)
                        axyz(nline) = New XYZ(edges.Item(i - 1).GetEndPoint(0).X * factor_Foot2Meter, edges.Item(i - 1).GetEndPoint(0).Y * factor_Foot2Meter, edges.Item(i - 1).GetEndPoint(0).Z * factor_Foot2Meter)
                        nline = nline + 1
                        ReDim Preserve axyz(0 To nline)
                        axyz(nline) = New XYZ(edges.Item(i - 1).GetEndPoint(1).X * factor_Foot2Meter, edges.Item(i - 1).GetEndPoint(1).Y * factor_Foot2Meter, edges.Item(i - 1).GetEndPoint(1).Z * factor_Foot2Meter)
                    End If
                    If TypeOf edges.Item(i - 1) Is Arc Then
                        Dim arcCurve As Arc = edges.Item(i - 1)
                        ' An arc tessellated into m points yields m-1 chord segments, each stored
                        ' as its own start/end pair so arcs follow the same pairing as lines.
                        For n = 1 To arcCurve.Tessellate.Count - 1
                            nline = nline + 1
                            ReDim Preserve axyz(0 To nline)
                            axyz(nline) = New XYZ(arcCurve.Tessellate()(n - 1).X * factor_Foot2Meter, arcCurve.Tessellate()(n - 1).Y * factor_Foot2Meter, arcCurve.Tessellate()(n - 1).Z * factor_Foot2Meter)
                            nline = nline + 1
                            ReDim Preserve axyz(0 To nline)
                            axyz(nline) = New XYZ(arcCurve.Tessellate()(n).X * factor_Foot2Meter, arcCurve.Tessellate()(n).Y * factor_Foot2Meter, arcCurve.Tessellate()(n).Z * factor_Foot2Meter)
                        Next
                    End If
                Next
                ' j0 marks the first point of the loop being traced; the loop closes when a later
                ' point comes back to within ZERO of that start.
                Dim j0 As Integer = 1
                For j As Integer = 1 To nline
                    ' For a rectangle of four lines, axyz holds 8 points and the end of the fourth
                    ' line (j=8) meets axyz(1), so ncrn=(8-1+1)/2=4. Each closed loop, such as an
                    ' outer boundary and any inner loop, becomes its own slab with the same
                    ' element id.
                    If j <> j0 AndAlso (axyz(j).DistanceTo(axyz(j0)) <= ZERO) Then
                        ' The span j0..j has even length because points come in pairs; VB's /
                        ' gives a Double that is rounded back into the Integer.
                        Dim ncrn As Integer = (j - j0 + 1) / 2
                        NSLAB = NSLAB + 1
                        If useAnalytical Then
                            SLABS(NSLAB).RevitElementID = model.Id.Value
                        Else
                            SLABS(NSLAB).RevitElementID = elem.Id.Value
                        End If
                        SLABS(NSLAB).ncorner = ncrn
                        ' SLABS itself is not resized here, so the SLABS array must already reach
                        ' index NSLAB.
                        ReDim Preserve SLABS(NSLAB).x(0 To ncrn)
                        ReDim Preserve SLABS(NSLAB).y(0 To ncrn)
                        ReDim Preserve SLABS(NSLAB).z(0 To ncrn)
                        ' A triangle is stored as four corners, the fourth repeating the first, so
                        ' every slab carries at least four corners.
                        If ncrn = 3 Then
                            SLABS(NSLAB).ncorner = ncrn + 1
                            ReDim Preserve SLABS(NSLAB).x(0 To ncrn + 1)
                            ReDim Preserve SLABS(NSLAB).y(0 To ncrn + 1)
                            ReDim Preserve SLABS(NSLAB).z(0 To ncrn + 1)
                        End If
                        Dim jj As Integer = 0
                        ' Stepping by two takes only segment start points, and jj counts the
                        ' points taken, so k=1,3,5,7 map to corners 1,2,3,4. Because j-j0 is odd,
                        ' k never lands on the closing point at j.
                        For k As Integer = j0 To j Step 2
                            SLABS(NSLAB).x(k - jj - j0 + 1) = axyz(k).X
                            SLABS(NSLAB).y(k - jj - j0 + 1) = axyz(k).Y
                            SLABS(NSLAB).z(k - jj - j0 + 1) = axyz(k).Z
                            jj = jj + 1
                        Next
                        If ncrn = 3 Then
                            SLABS(NSLAB).x(4) = SLABS(NSLAB).x(1)
                            SLABS(NSLAB).y(4) = SLABS(NSLAB).y(1)
                            SLABS(NSLAB).z(4) = SLABS(NSLAB).z(1)
                        End If
                        Dim pf As Floor = DirectCast(elem, Floor)
                        Dim layer As CompoundStructureLayer = Nothing
                        Dim thickness As Single = 0
                        ' Thickness sums every compound-structure layer, not just the structural
                        ' one, and is then converted to meters.
                        For Each layer In pf.FloorType.GetCompoundStructure.GetLayers
                            thickness = thickness + layer.Width
                        Next
                        SLABS(NSLAB).thickness = thickness * factor_Foot2Meter

                        Dim ps As Level = elem.Document.GetElement(elem.LevelId)
                        ' The level's elevation is converted to meters before it is looked up in
                        ' the level table.
                        SLABS(NSLAB).levelID = GetLevelID_fromRLEVELS((ps.Elevation * factor_Foot2Meter))

                        Dim typeElem As Element = rvtDoc.Document.GetElement(elem.GetTypeId())
                        SLABS(NSLAB).objectType = typeElem.Name
                        ' Pressures are reset for load cases 1 to LCASE_MAX_RCBuilding; index 0 is
                        ' allocated but not assigned.
                        ReDim SLABS(NSLAB).pressure(0 To LCASE_MAX_RCBuilding)
                        For n = 1 To LCASE_MAX_RCBuilding
                            SLABS(NSLAB).pressure(n) = 0.0
                        Next
                        Dim mat As Material = Nothing
                        ' The material comes from the first layer whose function is Structure. If
                        ' no layer has that function, ilayer0 stays 0 and the first layer is used.
                        Dim ilayer0 As Integer = 0
                        For i = 1 To pf.FloorType.GetCompoundStructure.LayerCount
                            If pf.FloorType.GetCompoundStructure.GetLayers.Item(i - 1).Function = MaterialFunctionAssignment.Structure Then
                                ilayer0 = (i - 1)
                                Exit For
                            End If
                        Next
                        mat = rvtDoc.Document.GetElement(pf.FloorType.GetCompoundStructure.GetLayers.Item(ilayer0).MaterialId)
                        If mat Is Nothing Then
                            ' A layer without a material element is logged with description code 4
                            ' and marked NotKnown.
                            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Slab, elem.Id.Value.ToString, 4, NSLAB))
                            Nerror_Slab = Nerror_Slab + 1
                            SLABS(NSLAB).Material.Type = MaterialType.NotKnown
                        End If

                        If Not mat Is Nothing Then
                            Dim matype0 As Parameter = mat.get_Parameter(BuiltInParameter.MATERIAL_ID_PARAM)
                            ' The storage type of the material's MATERIAL_ID_PARAM decides the
                            ' classification: None means unknown, Integer means concrete with a
                            ' strength value, and Double is logged as unknown.
                            If matype0.StorageType = StorageType.None Then
                                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Slab, elem.Id.Value.ToString, ErrorDescription.MaterialNotKnown, NSLAB))
                                Nerror_Slab = Nerror_Slab + 1
                                SLABS(NSLAB).Material.Type = MaterialType.NotKnown
                            End If

                            ' StorageType values at or above Integer cover Integer, Double, String
                            ' and ElementId, so all of them first set Concrete and read the
                            ' properties. Only Double later resets the type to NotKnown; String
                            ' and ElementId keep Concrete with no strength assigned.
                            If matype0.StorageType >= StorageType.Integer Then
                                SLABS(NSLAB).Material.Type = MaterialType.Concrete
                                Dim poisson0 As Double
                                Dim elasticityModulus0 As Double
                                Dim shearModulus0 As Double
                                Dim unitweight0 As Double
                                Dim strength0 As Double
                                ReadMaterialPro(rvtDoc.Document, mat, poisson0, elasticityModulus0, unitweight0, strength0, shearModulus0)
                                SLABS(NSLAB).Material.Name = mat.Name

                                ' The modulus is divided by 10^6 * factor_Foot2Meter; strength
                                ' here and the wall material use the same divisor.
                                SLABS(NSLAB).Material.ModulusElasticity = (elasticityModulus0 / (10 ^ 6 * factor_Foot2Meter))
                                SLABS(NSLAB).Material.Poisson = poisson0
                                SLABS(NSLAB).Material.UnitWeight = (unitweight0 * factor_UnitWeight)

                                If matype0.StorageType = StorageType.Integer Then
                                    SLABS(NSLAB).Material.Strength = strength0 / (10 ^ 6 * factor_Foot2Meter)
                                ElseIf matype0.StorageType = StorageType.Double Then
                                    Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Slab, elem.Id.Value.ToString, ErrorDescription.MaterialNotKnown, NSLAB))
                                    Nerror_Slab = Nerror_Slab + 1
                                    SLABS(NSLAB).Material.Type = MaterialType.NotKnown
                                End If
                            End If
                        End If
                        ' The next loop starts right after the closing point, so consecutive loops
                        ' in axyz are traced one after another.
                        j0 = j + 1
                    End If
                Next

            End If

        Catch ex As Exception
            ' The failing element id is appended with a trailing comma-space separator.
            ierrCount += 1
            ierrStr &= errIdVariable.ToString() & ", "
        End Try

    End Sub

    ''' <summary>
    ''' Entry point for walls. With useAnalytical set, it reads analytical panels only and returns
    ''' before any opening cleanup. Otherwise it reads physical walls and, when the geometry-line
    ''' door option is checked, tidies their openings.
    ''' </summary>
    Public Sub readElements_Wall()
        If useAnalytical Then
            readElements_Wall_AnalyticalModel()
            Exit Sub
        End If
        readElements_Wall_physical()
        If Form1.ImportDoorUsingGeometryLineOption.Checked Then
            ' Merge tolerance, in the openings' own x units.
            Dim diff As Single = 0.2
            For i = 1 To NWALL
                If WALLS(i).nDoorWindows > 0 Then
                    Dim icount As Integer = 0
                    ' Scans neighbouring openings in array order and restarts after each merge,
                    ' because deleting entry j+1 shifts the later indices and shortens the count.
                    Do
                        icount = 0
                        For j = 1 To WALLS(i).nDoorWindows - 1
                            ' Only pairs in which both openings have y0=0, that is, start at the
                            ' wall base, are candidates.
                            If WALLS(i).DoorWindows(j).y0 = 0.0 AndAlso WALLS(i).DoorWindows(j + 1).y0 = 0.0 Then
                                ' diffl is the end of opening j minus the start of j+1. With j at
                                ' x0=1, width=1 and j+1 at x0=2.1, width=0.9, diffl=-0.1 is within
                                ' 0.2, so the merged width is 1+(0.9+0.1)=2.0, spanning 1 to 3,
                                ' the far end of j+1; the taller height is kept.
                                Dim diffl As Single = (WALLS(i).DoorWindows(j).x0 + WALLS(i).DoorWindows(j).width - WALLS(i).DoorWindows(j + 1).x0)
                                If Abs(diffl) <= diff Then
                                    If WALLS(i).DoorWindows(j + 1).height > WALLS(i).DoorWindows(j).height Then
                                        WALLS(i).DoorWindows(j).height = WALLS(i).DoorWindows(j + 1).height
                                    End If
                                    WALLS(i).DoorWindows(j).width = WALLS(i).DoorWindows(j).width + (WALLS(i).DoorWindows(j + 1).width - diffl)
                                    ArrayDeleteElement(WALLS(i).DoorWindows, j + 1)
                                    WALLS(i).nDoorWindows = WALLS(i).nDoorWindows - 1
                                    If WALLS(i).nDoorWindows = 0 Then
                                        WALLS(i).hasDoorWindow = 0
                                    End If
                                    icount = 1
                                    Exit For
                                End If
                            End If
                        Next
                    Loop While icount <> 0
                End If
            Next
            ' A second pass drops openings with zero height or zero width, again restarting the
            ' scan after each deletion.
            For i = 1 To NWALL
                If WALLS(i).nDoorWindows > 0 Then
                    Dim icount As Integer = 0
                    Do
                        icount = 0
                        For j = 1 To WALLS(i).nDoorWindows
                            If WALLS(i).DoorWindows(j).height = 0 Or WALLS(i).DoorWindows(j).width = 0 Then
                                ArrayDeleteElement(WALLS(i).DoorWindows, j)
                                WALLS(i).nDoorWindows = WALLS(i).nDoorWindows - 1
                                If WALLS(i).nDoorWindows = 0 Then
                                    WALLS(i).hasDoorWindow = 0
                                End If
                                icount = 1
                                Exit For
                            End If
                        Next
                    Loop While icount <> 0
                End If
            Next
            ' A final pass clears hasDoorWindow on every wall left with no openings, including
            ' walls that never had any.
            For i = 1 To NWALL
                If WALLS(i).nDoorWindows = 0 Then
                    WALLS(i).hasDoorWindow = 0
                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Walks wall-category elements with progress updates and looks up each one's analytical
    ''' element through the association manager.
    ''' </summary>
    Private Sub readElements_Wall_analytical(ByRef ierrCount As Integer, ByRef ierrStr As String)
        Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_Walls)

        Dim elements As IList(Of Element) = New FilteredElementCollector(rvtDoc.Document).WherePasses(filter).ToElements()

        Dim nline As Integer = 0
        For Each elem As Element In elements
            nline = nline + 1
            If Form1.ProgressBar1.Visible Then
                ProgressBarUpdate(nline, elements.Count, Form1.ProgressBar1)
            End If
            Dim doc As Document = rvtDoc.Document
            Dim asm As AnalyticalToPhysicalAssociationManager = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(rvtDoc.Document)
            Dim model As AnalyticalElement = FindAnalyticalElement(asm, doc, elem)
        Next
    End Sub
    ''' <summary>
    ''' Reads analytical panels whose structural role is wall; panels with other roles are passed
    ''' over without any log entry.
    ''' </summary>
    Private Sub readElements_Wall_AnalyticalModel()
        Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_AnalyticalPanel)

        Dim elements As IList(Of Element) = New FilteredElementCollector(rvtDoc.Document).WherePasses(filter).ToElements()

        Dim nline As Integer = 0
        Dim maxline As Integer = elements.Count
        For Each elem As Element In elements
            nline = nline + 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(nline, maxline, Form1.ProgressBar1)

            Try
                ' DirectCast throws for an element that is not an AnalyticalPanel. That exception
                ' lands in the catch and is logged with description 0.
                Dim pan As AnalyticalPanel = DirectCast(elem, AnalyticalPanel)
                If pan IsNot Nothing AndAlso pan.StructuralRole = AnalyticalStructuralRole.StructuralRoleWall Then

                    ' Non-concrete panels are logged and skipped before any WALLS entry is made.
                    If Not IsMaterialConcrete(rvtDoc.Document.GetElement(pan.MaterialId)) Then
                        Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Wall, pan.Id.Value.ToString, ErrorDescription.NotImported_MaterialIsNotConcrete, 0))
                        Nerror_Wall = Nerror_Wall + 1
                        Continue For
                    End If
                    readElements_Wall_inner_AnalyticalModel(pan)
                End If
            Catch ex As Exception
                Nerror_Wall = Nerror_Wall + 1
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Wall, elem.Id.ToString, 0, 0))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads every wall-category element, updating the progress bar and delegating each element to
    ''' readElements_Wall_inner.
    ''' </summary>
    Private Sub readElements_Wall_physical()
        Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_Walls)

        Dim elements As IList(Of Element) = New FilteredElementCollector(rvtDoc.Document).WherePasses(filter).ToElements()

        Dim nline As Integer = 0
        For Each elem As Element In elements
            nline = nline + 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(nline, elements.Count, Form1.ProgressBar1)
            readElements_Wall_inner(elem)
        Next

    End Sub

    ''' <summary>
    ''' Turns one analytical wall panel into one WALLS record per level span returned by
    ''' SplitWallProfileByLevels; all records share the panel's thickness, end fixity and material.
    ''' </summary>
    Private Sub readElements_Wall_inner_AnalyticalModel(ByRef analytical_elem As AnalyticalPanel)


        Dim WallPanelLevels As List(Of WallPanel_Level) = SplitWallProfileByLevels(analytical_elem.GetOuterContour)
        ' A panel that cannot be split onto levels is logged as not defined on a level and
        ' produces no walls.
        If WallPanelLevels Is Nothing OrElse WallPanelLevels.Count = 0 Then
            Nerror_Wall = Nerror_Wall + 1
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Wall, analytical_elem.Id.ToString, ErrorDescription.NotImported_NotDefinedOnLevel, 0))
            Exit Sub
        End If

        Dim panelOpenings As List(Of List(Of AnalyticalPanel_Openings)) = Nothing
        ' panelOpenings stays Nothing when openings are not imported; otherwise its entries are
        ' indexed in step with WallPanelLevels.
        If Not Form1.NotImportDoorOption.Checked Then
            panelOpenings = GetWallOpeningsInPanel(WallPanelLevels, analytical_elem.GetAnalyticalOpeningsIds)
        End If
        ' Shell_3DB panels are treated as fixed at both ends; all other analysis types are treated
        ' as pinned.
        Dim ef As EndFixity = EndFixity.PinTop_PinBottom
        If analytical_elem.AnalyzeAs = AnalyzeAs.Shell_3DB Then
            ef = EndFixity.FixTop_FixBottom
        End If

        Dim mat As Material = rvtDoc.Document.GetElement(analytical_elem.MaterialId)
        Dim possion As Double
        Dim elasticityModulus As Double
        Dim shearModulus As Double
        Dim unitweight As Double
        Dim strength As Double
        ' Material properties are read once and reused for every level span.
        ReadMaterialPro(rvtDoc.Document, mat, possion, elasticityModulus, unitweight, strength, shearModulus)

        For j = 0 To WallPanelLevels.Count - 1

            NWALL = NWALL + 1
            WALLS(NWALL).x1 = WallPanelLevels(j).x1
            WALLS(NWALL).y1 = WallPanelLevels(j).y1
            WALLS(NWALL).x2 = WallPanelLevels(j).x2
            WALLS(NWALL).y2 = WallPanelLevels(j).y2
            ' Height is the absolute span between the two elevations, and the level is taken from
            ' the bottom elevation.
            WALLS(NWALL).Height = Abs(WallPanelLevels(j).TopElevation - WallPanelLevels(j).BottomElevation)
            WALLS(NWALL).levelID = GetLevelID_fromRLEVELS(WallPanelLevels(j).BottomElevation)
            ' Thickness is converted from Revit internal units to meters.
            WALLS(NWALL).thickness = UnitUtils.ConvertFromInternalUnits(analytical_elem.Thickness, UnitTypeId.Meters)

            WALLS(NWALL).EndFixity = ef
            WALLS(NWALL).BelowAbove = sLocation.Above
            WALLS(NWALL).nDoorWindows = 0
            WALLS(NWALL).hasDoorWindow = 0
            If panelOpenings IsNot Nothing Then
                If panelOpenings.Count > 0 AndAlso panelOpenings(j) IsNot Nothing AndAlso panelOpenings(j).Count > 0 Then
                    WALLS(NWALL).hasDoorWindow = 1
                    WALLS(NWALL).nDoorWindows = panelOpenings(j).Count
                    ' DoorWindows is 1-based like the other arrays, so index 0 is left empty.
                    ReDim WALLS(NWALL).DoorWindows(0 To WALLS(NWALL).nDoorWindows)
                    Dim ipan As Integer = 0
                    For Each open As AnalyticalPanel_Openings In panelOpenings(j)
                        ipan += 1
                        ' isDoor uses VB's CInt of a Boolean, so an opening with y0 at or below
                        ' ZERO gets -1 and all others get 0.
                        WALLS(NWALL).DoorWindows(ipan) = New Wall_DoorWindow_structure With {.x0 = open.x0, .y0 = open.y0, .height = open.height, .width = open.width, .isDoor = CInt(open.y0 <= ZERO)}

                    Next
                End If
            End If
            WALLS(NWALL).Material.Type = MaterialType.Concrete
            WALLS(NWALL).Material.Name = mat.Name
            WALLS(NWALL).Material.ModulusElasticity = (elasticityModulus / (10 ^ 6 * factor_Foot2Meter))
            WALLS(NWALL).Material.Poisson = possion
            WALLS(NWALL).Material.UnitWeight = (unitweight * factor_UnitWeight)
            ' Strength uses the same 10^6 * factor_Foot2Meter divisor as the modulus.
            WALLS(NWALL).Material.Strength = (strength / (10 ^ 6 * factor_Foot2Meter))
        Next

    End Sub


End Module
