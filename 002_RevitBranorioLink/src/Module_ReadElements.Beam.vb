' Reads concrete beams from the open Revit document into the shared BEAMS table, taking them from
' analytical members or from physical family instances depending on the useAnalytical flag. On the
' analytical path, each beam-role member with concrete material goes to
' readElements_Beam_inner_AnalyticalModel, which checks the curve, level and section before
' writing one record. A rejected element or a thrown exception adds an entry to Errorlist and
' increments Nerror_Beam, and the loop then moves on to the next element. FindAnalyticalElement
' and FindAssociatedElement use the analytical-to-physical association manager to find an
' element's partner. Form1.ProgressBar1 is updated whenever it is visible.
Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB
Imports Autodesk.Revit

Partial Module Module_ReadElements

    ''' <summary>
    ''' Returns the element linked to Element only when that element is an AnalyticalElement. It
    ''' returns Nothing when the manager is Nothing, when no link exists, when the id does not
    ''' resolve, or when the linked element is of another type. The ByRef arguments are never
    ''' reassigned.
    ''' </summary>
    Public Function FindAnalyticalElement(ByRef assocManager As Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager,
                                      ByRef doc As Document, Element As Autodesk.Revit.DB.Element) As Element
        Dim associatedElId As ElementId
        Dim associatedEl As Element
        If Not assocManager Is Nothing Then
            associatedElId = assocManager.GetAssociatedElementId(Element.Id)
            If associatedElId <> ElementId.InvalidElementId Then
                associatedEl = doc.GetElement(associatedElId)
                If Not associatedEl Is Nothing AndAlso TypeOf associatedEl Is Autodesk.Revit.DB.Structure.AnalyticalElement Then
                    Return associatedEl
                End If
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks up the link in either direction: an analytical element yields its linked
    ''' FamilyInstance or HostObject, and a FamilyInstance or HostObject yields its linked
    ''' AnalyticalElement. Any other pairing, such as analytical to analytical, returns Nothing.
    ''' </summary>
    Public Function FindAssociatedElement(ByRef assocManager As Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager,
          ByRef doc As Document, Element As Autodesk.Revit.DB.Element) As Element
        Dim associatedElId As ElementId
        Dim associatedEl As Element
        If Not assocManager Is Nothing Then
            associatedElId = assocManager.GetAssociatedElementId(Element.Id)
            If associatedElId <> ElementId.InvalidElementId Then
                associatedEl = doc.GetElement(associatedElId)
                If Not associatedEl Is Nothing AndAlso ((TypeOf Element Is Autodesk.Revit.DB.Structure.AnalyticalElement AndAlso
                                                        (TypeOf associatedEl Is Autodesk.Revit.DB.FamilyInstance OrElse
                                                        TypeOf associatedEl Is Autodesk.Revit.DB.HostObject)) OrElse
                                                        ((TypeOf Element Is Autodesk.Revit.DB.FamilyInstance OrElse
                                                        TypeOf Element Is Autodesk.Revit.DB.HostObject) AndAlso
                                                        TypeOf associatedEl Is Autodesk.Revit.DB.Structure.AnalyticalElement)) Then
                    Return associatedEl
                End If
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' useAnalytical chooses the data source; the physical branch hands each beam to
    ''' readElements_Beam_inner.
    ''' </summary>
    Public Sub readElements_Beam()
        If useAnalytical Then
            readElements_Beam_AnalyticalModel()
        Else
            readElements_Beam_physical()

        End If
    End Sub
    Private Sub readElements_Beam_AnalyticalModel()

        ' The collector takes every member in the analytical member category; members whose role
        ' is not beam are skipped inside the loop.
        Dim catfilter As Autodesk.Revit.DB.ElementFilter = New ElementCategoryFilter(BuiltInCategory.OST_AnalyticalMember)
        Dim lst As IList(Of Element) = New FilteredElementCollector(Command.rvtDoc.Document).WherePasses(catfilter).ToElements()
        Dim n As Integer = 0
        ' The total is read once so every progress update uses the same denominator; n starts at
        ' 1, so the last update reports n equal to Count.
        Dim Count As Integer = lst.Count
        For Each Element As Element In lst
            n = n + 1
            If Form1.ProgressBar1.Visible = True Then call ProgressBarUpdate(n, Count, Form1.ProgressBar1)

            Try
                ' CType throws when the element is not an AnalyticalMember, and the Catch then
                ' records a General error for it.
                Dim elem As Autodesk.Revit.DB.Structure.AnalyticalMember = CType(Element, Autodesk.Revit.DB.Structure.AnalyticalMember)

                If Not elem Is Nothing AndAlso elem.StructuralRole = Autodesk.Revit.DB.Structure.AnalyticalStructuralRole.StructuralRoleBeam Then
                    Dim mat As Material = CType(Command.rvtDoc.Document.GetElement(elem.MaterialId), Material)
                    ' The material is checked before any geometry is read; Continue For skips the
                    ' inner reader, so a rejected member never gets a BEAMS record.
                    If Not IsMaterialConcrete(mat) Then
                        Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, elem.Id.Value.ToString, ErrorDescription.MaterialType, 0))
                        Nerror_Beam += 1
                        Continue For
                    End If

                    Call readElements_Beam_inner_AnalyticalModel(elem)
                End If

            Catch ex As Exception
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, Element.Id.ToString, ErrorDescription.General, 0))
                Nerror_Beam += 1
            End Try
        Next
    End Sub
    ''' <summary>
    ''' The three filters are combined with AND, so only FamilyInstance elements of beam structural
    ''' type with concrete structural material are collected. Each failure increments ierrCount and
    ''' appends the id plus ", " to ierrStr, so ids 101 and 205 give "101, 205, ".
    ''' </summary>
    Private Sub readElements_Beam_analytical(ByRef ierrCount As Integer, ByRef ierrStr As String)
        ' Create a filter for concrete structural beams that are family instances.
        Dim filterRules As IList(Of ElementFilter) = New List(Of ElementFilter)(3)
        filterRules.Add(New ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance)))
        filterRules.Add(New ElementStructuralTypeFilter(Autodesk.Revit.DB.Structure.StructuralType.Beam))
        filterRules.Add(
                    New Autodesk.Revit.DB.Structure.StructuralMaterialTypeFilter(Autodesk.Revit.DB.Structure.StructuralMaterialType.Concrete))

        Dim document = Command.rvtDoc.Document
        Dim filter As ElementFilter = New LogicalAndFilter(filterRules)
        Dim lstElements As IList(Of Element) = New FilteredElementCollector(document).WherePasses(filter).ToElements()

        Dim n As Integer = 0
        Dim assocManager As Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager = Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(Command.rvtDoc.Document)
        For Each elem As Element In lstElements
            n = n + 1
            If Form1.ProgressBar1.Visible = True Then call ProgressBarUpdate(n, lstElements.Count, Form1.ProgressBar1)

            ' The id is converted before the Try so that the Catch can report it.
            Dim beamId As Integer = CInt(elem.Id.Value)
            Try
                Dim familyInstance As Autodesk.Revit.DB.FamilyInstance = TryCast(elem, Autodesk.Revit.DB.FamilyInstance)

                ' DoEvents lets the form repaint the progress bar and handle input during a long
                ' loop.
                Application.DoEvents()
                'get the analytical member object
                Dim analytical As Autodesk.Revit.DB.Structure.AnalyticalElement = CType(FindAnalyticalElement(assocManager, document, familyInstance), Autodesk.Revit.DB.Structure.AnalyticalElement)

            Catch ex As Exception
                ierrCount = ierrCount + 1
                ierrStr = ierrStr + CStr(beamId) & ", "
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, beamId.ToString, ErrorDescription.General, 0))
                Nerror_Beam += 1
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Uses the same AND filter as readElements_Beam_analytical, so readElements_Beam_inner only
    ''' receives concrete beam family instances.
    ''' </summary>
    Private Sub readElements_Beam_physical()
        ' Create a filter for concrete structural beams that are family instances.
        Dim filterRules As IList(Of ElementFilter) = New List(Of ElementFilter)(3)
        filterRules.Add(New ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance)))
        filterRules.Add(New ElementStructuralTypeFilter(Autodesk.Revit.DB.Structure.StructuralType.Beam))
        filterRules.Add(
                    New Autodesk.Revit.DB.Structure.StructuralMaterialTypeFilter(Autodesk.Revit.DB.Structure.StructuralMaterialType.Concrete))

        Dim document = Command.rvtDoc.Document
        Dim filter As ElementFilter = New LogicalAndFilter(filterRules)
        Dim lstElements As IList(Of Element) = New FilteredElementCollector(document).WherePasses(filter).ToElements()

        Dim n As Integer = 0
        Dim assocManager As Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager = Autodesk.Revit.DB.Structure.AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(Command.rvtDoc.Document)
        For Each elem As Element In lstElements
            n = n + 1
            If Form1.ProgressBar1.Visible = True Then call ProgressBarUpdate(n, lstElements.Count, Form1.ProgressBar1)

            Dim Id As Integer = CInt(elem.Id.Value)
            Try
                Dim familyInstance As Autodesk.Revit.DB.FamilyInstance = TryCast(elem, Autodesk.Revit.DB.FamilyInstance)
                Application.DoEvents()

                Dim analytical As Autodesk.Revit.DB.Structure.AnalyticalElement = Nothing
                ' analytical is passed as Nothing, so the inner reader starts with no analytical
                ' element.
                Call readElements_Beam_inner(familyInstance, analytical)

            Catch ex As Exception
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, Id.ToString, ErrorDescription.General, 0))
                Nerror_Beam += 1
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: curve shape, level, section size, then the record is written.
    ''' Each failed check logs its own ErrorDescription and exits before NBEAM is incremented, so
    ''' BEAMS never holds a partial entry.
    ''' </summary>
    Private Sub readElements_Beam_inner_AnalyticalModel(ByRef elem As Autodesk.Revit.DB.Structure.AnalyticalMember)

        Dim curve As Curve = elem.GetCurve
        ' Only lines and arcs pass, and other curve types are logged as Dimensions errors. For an
        ' arc only the two endpoints are stored later, so its curvature is not kept.
        If TypeOf curve IsNot Line AndAlso TypeOf curve IsNot Arc Then
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, elem.Id.Value.ToString, ErrorDescription.Dimensions, 0))
            Nerror_Beam += 1
            Exit Sub
        End If

        Dim p1 As XYZ = curve.GetEndPoint(0)
        Dim p2 As XYZ = curve.GetEndPoint(1)

        ' The level elevation is converted from internal feet to meters and narrowed to Single
        ' before the level table lookup; for example, 9.84252 ft becomes 3.0 m. If LevelId does
        ' not resolve to a Level, CType yields Nothing and reading Elevation throws, which the
        ' caller logs as a General error.
        Dim levelID As Integer = GetLevelID_fromRLEVELS(CSng(UnitUtils.ConvertFromInternalUnits(CType(elem.Document.GetElement(elem.LevelId), Level).Elevation, UnitTypeId.Meters)))

        'For Revit 2024 and newer: instead of the structural section in beams, the 'lowest and highest associated level(s)' are used
        Dim Level_lowest As Autodesk.Revit.DB.Level = CType(elem.Document.GetElement(elem.LookupParameter("Lowest Associated Level").AsElementId), Autodesk.Revit.DB.Level)
        ' LookupParameter matches by parameter name; if either name is missing, AsElementId is
        ' called on Nothing and the caller's Catch logs a General error.
        Dim Level_highest As Autodesk.Revit.DB.Level = CType(elem.Document.GetElement(elem.LookupParameter("Highest Associated Level").AsElementId), Autodesk.Revit.DB.Level)

        ' levelID 0 means no entry in the level table matched this elevation. A member whose lowest and
        ' highest associated levels differ spans storeys and is rejected. If either level cannot
        ' be resolved, that part of the test passes.
        If levelID = 0 OrElse (Level_lowest IsNot Nothing AndAlso Level_highest IsNot Nothing AndAlso Level_lowest.Id <> Level_highest.Id) Then
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, elem.Id.Value.ToString, ErrorDescription.Level, 0))
            Nerror_Beam += 1
            Exit Sub
        End If

        Dim PrimaryMat As Material

        ' -1 is the not-found sentinel; the check after the parameter loop depends on both values
        ' keeping it when no name matches.
        Dim sectionWidth As Double = -1.0
        Dim sectionDepth As Double = -1.0

        Dim SecId As ElementId = elem.SectionTypeId
        ' Only a section family whose name contains "Beam", ignoring case, has its parameters
        ' searched; any other family keeps both sentinels and is rejected as Dimensions.
        Dim FS As FamilySymbol = CType(elem.Document.GetElement(SecId), FamilySymbol)

        'READ BEAM SECTION
        If FS.FamilyName.Contains("Beam", StringComparison.CurrentCultureIgnoreCase) Then
            Dim paraName As String
            Dim ParaNames_w As New List(Of String)(New String() {"b", "w", "width", "beam width"})
            Dim ParaNames_h As New List(Of String)(New String() {"h", "d", "depth", "height", "beam height", "beam depth"})

            For Each para As Parameter In FS.Parameters
                paraName = para.Definition.Name

                ' Matching compares the whole name, ignoring case, so "Width" matches "width" but
                ' "Model" does not match "d". A later matching parameter overwrites an earlier
                ' one. The w-list value ends up in width and the h-list value in depth.
                If ParaNames_w.Any(Function(s) paraName.Equals(s, StringComparison.CurrentCultureIgnoreCase)) Then
                    ' AsDouble returns the length in internal feet, which is converted to meters
                    ' when the record is written.
                    sectionWidth = para.AsDouble 'imp Revit 2025 (old: AsValueString())
                End If
                If ParaNames_h.Any(Function(s) paraName.Equals(s, StringComparison.CurrentCultureIgnoreCase)) Then
                    sectionDepth = para.AsDouble 'imp Revit 2025 (old: AsValueString())
                End If
            Next

        End If

        ' Rejects the member if either width or depth was not found.
        If sectionDepth = -1 OrElse sectionWidth = -1 Then
            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Beam, elem.Id.Value.ToString, ErrorDescription.Dimensions, 0))
            Nerror_Beam += 1
            Exit Sub
        End If

        'READ BEAM RELEASE TYPE (END FIXITY)
        Dim Releasestart As Autodesk.Revit.DB.Structure.ReleaseType = elem.GetReleaseType(True)
        Dim Releaseend As Autodesk.Revit.DB.Structure.ReleaseType = elem.GetReleaseType(False)

        '-------------------------------------
        'read material
        PrimaryMat = CType(Command.rvtDoc.Document.GetElement(elem.MaterialId), Material)


        Dim Poisson As Double
        Dim ModulusElasticity As Double
        Dim UnitWeight As Double
        Dim Strength As Double
        Dim Sigma_y As Double
        ' ReadMaterialPro fills the five values through ByRef arguments from PrimaryMat.
        Call ReadMaterialPro(Command.rvtDoc.Document, PrimaryMat, Poisson, ModulusElasticity, UnitWeight, Strength, Sigma_y)

        '----------------------------------------------
        'export beam information
        NBEAM += 1

        ' NBEAM is incremented before the write, so BEAMS is filled from index 1 and must be sized
        ' to hold every accepted beam.
        BEAMS(NBEAM).levelID = levelID
        ' levelID is nonzero here because of the earlier level check, so the LEVELS lookup uses a
        ' matched entry.
        BEAMS(NBEAM).elevation = LEVELS(levelID).Elevation

        ' Endpoints are converted from feet to meters and rounded to two decimals, for example
        ' 16.4042 ft becomes 5.0 m. Only X and Y are stored, and the height comes from the level
        ' elevation.
        BEAMS(NBEAM).x1 = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(p1.X, UnitTypeId.Meters), 2))
        BEAMS(NBEAM).y1 = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(p1.Y, UnitTypeId.Meters), 2))
        BEAMS(NBEAM).x2 = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(p2.X, UnitTypeId.Meters), 2))
        BEAMS(NBEAM).y2 = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(p2.Y, UnitTypeId.Meters), 2))

        ' Section sizes are rounded to centimetres in the same way, for example 0.984252 ft
        ' becomes 0.30 m and 0.254 m becomes 0.25 m.
        BEAMS(NBEAM).depth = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(sectionDepth, UnitTypeId.Meters), 2))
        BEAMS(NBEAM).width = CSng(Math.Round(UnitUtils.ConvertFromInternalUnits(sectionWidth, UnitTypeId.Meters), 2))


        'REVIT ASSUMPTION: NO RELEASE TYPE = Fixed
        If Not Releasestart = Autodesk.Revit.DB.Structure.ReleaseType.Pinned AndAlso Not Releasestart = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
            ' Resulting fixity: both ends Pinned gives Pin_Pin, only the start Pinned gives
            ' Pin_Fix, only the end Pinned gives Fix_Pin, and otherwise Fix_Fix stays. Any release
            ' type other than Pinned counts as fixed, and the later checks overwrite this default.
            BEAMS(NBEAM).EndFixity = BeamEndFixity.Fix_Fix
        End If
        If Releasestart = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
            If Releaseend = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Pin_Pin
            End If
        End If
        If Releasestart = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
            If Not Releaseend = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Pin_Fix
            End If
        End If
        If Not Releasestart = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
            If Releaseend = Autodesk.Revit.DB.Structure.ReleaseType.Pinned Then
                BEAMS(NBEAM).EndFixity = BeamEndFixity.Fix_Pin
            End If
        End If

        ' Concrete is written without a further check because the calling loop already rejected
        ' members whose material fails IsMaterialConcrete.
        BEAMS(NBEAM).Material.Type = MaterialType.Concrete
        BEAMS(NBEAM).Material.Name = PrimaryMat.Name
        ' Modulus and strength are both divided by 10^6 times factor_Foot2Meter, so the two are
        ' stored on the same scale.
        BEAMS(NBEAM).Material.ModulusElasticity = CSng((ModulusElasticity / (10 ^ 6 * factor_Foot2Meter)))
        BEAMS(NBEAM).Material.Poisson = CSng(Poisson)
        ' Unit weight is scaled separately by factor_UnitWeight.
        BEAMS(NBEAM).Material.UnitWeight = CSng(UnitWeight * factor_UnitWeight)
        BEAMS(NBEAM).Material.Strength = CSng((Strength / (10 ^ 6 * factor_Foot2Meter)))

    End Sub
    End Module
