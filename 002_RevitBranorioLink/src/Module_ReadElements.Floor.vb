' Reads the model's floors into the slab arrays and then copies each slab into a geometry line
' group. Which reader fills SLABS depends on useAnalytical: analytical panels with a floor role,
' or physical Floor elements. Each reader walks a FilteredElementCollector result and advances the
' progress bar once per element. Slabs it rejects or fails to read are added to Errorlist and
' counted in Nerror_Slab, so one bad element does not stop the loop. The concrete test matches the
' text "concr" in material names, classes and categories, and GetMaterial resolves an instance's
' material from its parameters.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Partial Module Module_ReadElements

    ''' <summary>
    ''' A null id gives False. An id that GetElement resolves to Nothing also gives False, because
    ''' Nothing fails the TypeOf test. A resolved Material goes to the overload below.
    ''' </summary>
    Public Function IsMaterialConcrete(materialID As ElementId) As Boolean
        If materialID Is Nothing Then
            Return False
        End If
        Dim mat As Material = DirectCast(Command.rvtDoc.Document.GetElement(materialID), Material)
        If Not TypeOf mat Is Material Then
            Return False
        End If
        Return IsMaterialConcrete(mat)
    End Function

    ''' <summary>
    ''' Each test is a case-insensitive substring search for "concr", tried on the name, then the
    ''' class, then the category; the first hit returns True. For example, a material named
    ''' "Cast-in-place Concrete" passes on its name alone.
    ''' </summary>
    Public Function IsMaterialConcrete(material As Material) As Boolean
        ' Some checks if the material is a concrete material
        ' Of course these checks can change over time!
        ' So here we have done the best effort. It might require to be updated if necessary
        ' --- Check material Class ...
        If material Is Nothing Then
            Return False
        End If
        If material.Name.Contains("concr", StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        End If
        If material.MaterialClass.Contains("concr", StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        End If
        If material.MaterialCategory.Contains("concr", StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' The first instance parameter that stores an ElementId, sits in the Materials group and has
    ''' the material reference type decides the result; later matching parameters are not looked at.
    ''' </summary>
    Public Function GetMaterial(document As Document, familyInstance As FamilyInstance) As Material

        Dim material As Material = Nothing

        ' First try to find material from element instance:
        For Each param As Parameter In familyInstance.Parameters
            Dim def = param.Definition
            If param.StorageType = StorageType.ElementId AndAlso def.GetGroupTypeId = GroupTypeId.Materials AndAlso def.GetDataType = SpecTypeId.Reference.Material Then
                material = Nothing
                Dim matId As ElementId = param.AsElementId()
                If matId = ElementId.InvalidElementId Then
                    ' Returning here ends the whole function, so the type-parameter lookup below
                    ' is not tried for an instance without a category.
                    If familyInstance.Category Is Nothing Then return Nothing
                    material = familyInstance.Category.Material
                    Exit For
                End If
                ' TryCast gives Nothing when the id points to an element that is not a Material,
                ' which lets the type fallback run.
                material = TryCast(document.GetElement(matId), Material)
                Exit For
            End If
        Next

        ' This is also reached when no instance parameter matched, or when the category had no
        ' material.
        If material Is Nothing Then
            ' Then try to find material from Type-parameter:
            Dim param = document.GetElement(familyInstance.GetTypeId()).Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
            If param IsNot Nothing Then
                Dim matId = param.AsElementId()
                material = TryCast(document.GetElement(matId), Material)
            End If
        End If

        Return material

    End Function


    ''' <summary>
    ''' The outer loop indexes GEOMETRYLINEGROUPS(1..NSLAB) without resizing it, so that array must
    ''' already hold at least NSLAB + 1 entries. Slot 0 is unused, as it is in SLABS.
    ''' </summary>
    Public Sub readElements_Floor()

        If useAnalytical Then
            'custom code to read out elements at the analytical model
            readElements_Floor_AnalyticalModel()
        Else
            readElements_Floor_physical()
        End If
        '-----------------------------------------------------------------
        ' Construction Lines levels
        NGEOMETRYLINEGROUP = NSLAB
        For i As Integer = 1 To NSLAB
            Dim ncorner As Integer = SLABS(i).ncorner
            GEOMETRYLINEGROUPS(i).ncorner = ncorner
            ' ReDim Preserve with ncorner gives indices 0 to ncorner, and the corners use 1 to
            ' ncorner. For example, a rectangular slab with ncorner = 4 gets x and y arrays of
            ' length 5.
            ReDim Preserve GEOMETRYLINEGROUPS(i).x(ncorner)
            ReDim Preserve GEOMETRYLINEGROUPS(i).y(ncorner)
            For icorner As Integer = 1 To ncorner
                GEOMETRYLINEGROUPS(i).x(icorner) = SLABS(i).x(icorner)
                GEOMETRYLINEGROUPS(i).y(icorner) = SLABS(i).y(icorner)
            Next icorner
            GEOMETRYLINEGROUPS(i).label = SLABS(i).label
            GEOMETRYLINEGROUPS(i).levelID = SLABS(i).levelID
            'force presence of openings
            GEOMETRYLINEGROUPS(i).closed_line_groupNo = 1
            GEOMETRYLINEGROUPS(i).thickness = SLABS(i).thickness
            GEOMETRYLINEGROUPS(i).offset = SLABS(i).offset
            ' The pressure array is sized 0 to LCASE_MAX_RCBuilding, and load cases 1 to
            ' LCASE_MAX_RCBuilding are copied from the slab.
            For nlcase As Integer = 1 To LCASE_MAX_RCBuilding
                ReDim Preserve GEOMETRYLINEGROUPS(i).pressure(LCASE_MAX_RCBuilding)
                GEOMETRYLINEGROUPS(i).pressure(nlcase) = SLABS(i).pressure(nlcase)
            Next nlcase
        Next i

    End Sub

    ''' <summary>
    ''' Panels whose structural role is not floor are passed over without an error entry.
    ''' </summary>
    Private Sub readElements_Floor_AnalyticalModel()
        Dim ElementFilter As New ElementCategoryFilter((BuiltInCategory.OST_AnalyticalPanel))
        Dim selection As IList(Of Element) = New FilteredElementCollector(Command.rvtDoc.Document).WherePasses(ElementFilter).ToElements()
        Dim iProgress As Integer = 0
        Dim nProgress As Integer = selection.Count
        For Each fSlabs As Element In selection

            ' Update progress
            iProgress += 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(iProgress, nProgress, Form1.ProgressBar1)

            Try
                ' The Element is narrowed to AnalyticalPanel by implicit conversion. If that
                ' conversion fails, the exception goes to the Catch below and is recorded as a
                ' failed slab.
                Dim AP As AnalyticalPanel = fSlabs
                If Not AP Is Nothing Then
                    If AP.StructuralRole = AnalyticalStructuralRole.StructuralRoleFloor Then
                        'check if the material is concrete.... 
                        If Not IsMaterialConcrete(Command.rvtDoc.Document.GetElement(AP.MaterialId)) Then
                            Errorlist.Add(New ErrorList_Structure(Enum_StructureType._SLAB, AP.Id.Value.ToString, ErrorDescription.Material_not_concrete, 0))
                            Nerror_Slab += 1
                            Continue For
                        End If
                        '---------------------- end check Material --------------------
                        readElements_Floor_inner_2023(fSlabs, AP)
                    End If
                End If
            Catch ex As Exception
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType._SLAB, fSlabs.Id.ToString, ErrorDescription.Failed_to_read_slab, 0))
                Nerror_Slab += 1
            End Try
        Next fSlabs
    End Sub


    ''' <summary>
    ''' Read the elements in the revit model written as floors
    ''' </summary>
    Private Sub readElements_Floor_analytical(ByRef ierrCount As Integer, ByRef ierrStr As String)
        ' Each floor is matched to its analytical element through the association manager, and
        ' floors without one are skipped. Errors are reported through the ByRef count and string
        ' rather than Errorlist. There is no Try block here, so an exception reaches the caller.
        Dim doc As Document = Command.rvtDoc.Document
        Dim ElementFilter As New ElementCategoryFilter((BuiltInCategory.OST_Floors))
        Dim selection As IList(Of Element) = New FilteredElementCollector(doc).WherePasses(ElementFilter).ToElements()
        Dim myAnalyticalToPhysicalAssociationManager As AnalyticalToPhysicalAssociationManager = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(doc)
        Dim iProgress As Integer = 0
        Dim nProgress As Integer = selection.Count
        For Each fElement As Element In selection
            ' Update progress
            iProgress += 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(iProgress, nProgress, Form1.ProgressBar1)
            Dim AP As AnalyticalElement = FindAnalyticalElement(myAnalyticalToPhysicalAssociationManager, doc, fElement)
            If Not AP Is Nothing Then
                readElements_Floor_inner(fElement, ierrCount, ierrStr, AP)
            End If
        Next fElement
    End Sub

    ''' <summary>
    ''' read elements as physical floors and call the 2023 version of the read code
    ''' </summary>
    Private Sub readElements_Floor_physical()
        ' The floors category filter can return elements that are not Floor instances. Only Floor
        ' instances are read, and Nothing is passed in place of an analytical panel.
        Dim doc As Document = Command.rvtDoc.Document
        Dim ElementFilter As New ElementCategoryFilter((BuiltInCategory.OST_Floors))
        Dim selection As IList(Of Element) = New FilteredElementCollector(doc).WherePasses(ElementFilter).ToElements()
        Dim iProgress As Integer = 0
        Dim nProgress As Integer = selection.Count
        For Each fElement As Element In selection

            ' Update progress
            iProgress += 1
            If Form1.ProgressBar1.Visible Then ProgressBarUpdate(iProgress, nProgress, Form1.ProgressBar1)

            Try
                If TypeOf fElement Is Floor Then
                    readElements_Floor_inner_2023(fElement, Nothing)
                End If
            Catch ex As Exception
                ' Logging and counting here keeps one failing floor from ending the loop over the
                ' rest.
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType._SLAB, fElement.Id.ToString, ErrorDescription.Failed_to_read_slab, 0))
                Nerror_Slab += 1
            End Try
        Next fElement
    End Sub

End Module
