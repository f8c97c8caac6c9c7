' Turns a Revit floor, or a structural analytical panel when a model is passed, into entries of
' the shared SLABS table. The boundary curves from ReadGeometry are flattened into point pairs in
' meters and split into closed loops. Each loop becomes one slab with corners, thickness, level,
' type name, zeroed load-case pressures and material. Problems are appended to Errorlist and
' counted in Nerror_Slab instead of stopping the read. For an analytical panel, its openings are
' then appended as further slabs that copy material and level from the slab written just before
' them, so they must follow the panel's own loops.
Imports Autodesk.Revit.DB

Partial Module Module_ReadElements

    ''' <summary>
    ''' When model is present, elem is read as an AnalyticalPanel and thickness, type name and
    ''' material come from the panel. Otherwise elem is read as a Floor and those come from its
    ''' floor type.
    ''' </summary>
    Private Sub readElements_Floor_inner_2023(ByRef elem As Element,
                                              Optional ByRef model As [Structure].AnalyticalElement = Nothing)
        Dim nv As Integer
        Dim profileArray As CurveArray
        Dim np As Integer
        Dim XYZ_array() As XYZ
        Dim arc1 As Arc
        Dim lev As Level
        Dim mat As Material
        Dim matid As Parameter
        Dim lz, GA As Integer
        Dim compoundLayer As CompoundStructureLayer
        Dim thickness As Single
        Dim i As Integer

        Dim elemId As Integer
        Dim reader As New ReadGeometry
        ' Held as Object so the same late-bound members (thickness, FloorType, MaterialId) can be
        ' called on either a Floor or an AnalyticalPanel; a member the actual type lacks fails
        ' only at run time.
        Dim floorObj As Object
        Dim faceRef As Reference
        Dim vecArr As CurveArray

        elemId = elem.Id.Value

        nv = 0

        ' retrieve floor object
        If Not model Is Nothing Then
            floorObj = CType(elem, [Structure].AnalyticalPanel)
        Else
            floorObj = CType(elem, Floor)
        End If


        ' retrieve 2D curves TYPE 1
        faceRef = Nothing
        vecArr = Nothing
        ' When the geometry cannot be read, the element is skipped without any error entry.
        If Not reader.GetFloorGeom(floorObj, faceRef, vecArr) Then
            Return
        End If

        profileArray = vecArr
        If Not profileArray Is Nothing Then
            nv = profileArray.Size

            ' An empty curve array is logged as NoSolid. One or two curves are passed over without
            ' an error, since they cannot enclose an area.
            If nv = 0 Then
                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Element, CStr(elem.Id.Value), ErrorDescription.NoSolid, 0))
                Nerror_Slab = Nerror_Slab + 1
            End If

            ' count X Y lines (each line 2 pts)
            If nv >= 3 Then

                ' XYZ_array is 1-based, with index 0 unused. It holds two points per segment,
                ' start then end, already scaled by factor_Foot2Meter; curves other than lines and
                ' arcs add nothing.
                XYZ_array = Nothing
                np = 0
                For i = 1 To nv
                    If TypeOf profileArray.Item(i - 1) Is Line Then
                        np = np + 1
                        ReDim Preserve XYZ_array(np)
                        XYZ_array(np) = New XYZ(profileArray.Item(i - 1).GetEndPoint(0).X * factor_Foot2Meter,
                                                profileArray.Item(i - 1).GetEndPoint(0).Y * factor_Foot2Meter,
                                                profileArray.Item(i - 1).GetEndPoint(0).Z * factor_Foot2Meter)
                        np = np + 1
                        ReDim Preserve XYZ_array(np)
                        XYZ_array(np) = New XYZ(profileArray.Item(i - 1).GetEndPoint(1).X * factor_Foot2Meter,
                                                profileArray.Item(i - 1).GetEndPoint(1).Y * factor_Foot2Meter,
                                                profileArray.Item(i - 1).GetEndPoint(1).Z * factor_Foot2Meter)
                    End If
                    If TypeOf profileArray.Item(i - 1) Is Arc Then
                        arc1 = profileArray.Item(i - 1)
                        ' An arc is replaced by the chords of its tessellation, each chord stored
                        ' as a start/end pair like a line, so a tessellation of 5 points adds 8
                        ' entries.
                        For k As Integer = 1 To arc1.Tessellate.Count - 1
                            np = np + 1
                            ReDim Preserve XYZ_array(np)
                            XYZ_array(np) = New XYZ(arc1.Tessellate(k - 1).X * factor_Foot2Meter,
                                                    arc1.Tessellate(k - 1).Y * factor_Foot2Meter,
                                                    arc1.Tessellate(k - 1).Z * factor_Foot2Meter)
                            np = np + 1
                            ReDim Preserve XYZ_array(np)
                            XYZ_array(np) = New XYZ(arc1.Tessellate(k).X * factor_Foot2Meter,
                                                    arc1.Tessellate(k).Y * factor_Foot2Meter,
                                                    arc1.Tessellate(k).Z * factor_Foot2Meter)
                        Next
                    End If
                Next


                Dim i0, np1, i1, i2 As Integer

                ' i0 marks the first point of the loop being collected. A loop closes when a later
                ' point lies within ZERO of that start point, and because points come in pairs the
                ' closing point is a segment end.
                i0 = 1
                For np1 = 1 To np
                    If np1 <> i0 AndAlso
                       XYZ_array(np1).DistanceTo(XYZ_array(i0)) <= ZERO Then

                        ' i2 is the loop's segment count, which is also its corner count. A
                        ' rectangle of 4 lines fills indices 1 to 8, closes at np1 = 8, and gives
                        ' i2 = (8 - 1 + 1) / 2 = 4.
                        i2 = (np1 - i0 + 1) / 2

                        NSLAB = NSLAB + 1
                        If Not model Is Nothing Then
                            SLABS(NSLAB).RevitElementID = model.Id.Value
                        Else
                            SLABS(NSLAB).RevitElementID = elem.Id.Value
                        End If
                        ' Corner arrays are 1-based up to ncorner, and a triangle gets one extra
                        ' slot.
                        SLABS(NSLAB).ncorner = i2
                        ReDim Preserve SLABS(NSLAB).x(i2)
                        ReDim Preserve SLABS(NSLAB).y(i2)
                        ReDim Preserve SLABS(NSLAB).z(i2)
                        If i2 = 3 Then
                            SLABS(NSLAB).ncorner = i2 + 1
                            ReDim Preserve SLABS(NSLAB).x(i2 + 1)
                            ReDim Preserve SLABS(NSLAB).y(i2 + 1)
                            ReDim Preserve SLABS(NSLAB).z(i2 + 1)
                        End If

                        i1 = 0
                        ' Only segment start points are taken: i runs over i0, i0 + 2, and so on,
                        ' and i - i1 - i0 + 1 counts 1, 2, 3. For the rectangle, points 1, 3, 5
                        ' and 7 become corners 1 to 4.
                        For i = i0 To np1 Step 2

                            SLABS(NSLAB).x(i - i1 - i0 + 1) = XYZ_array(i).X
                            SLABS(NSLAB).y(i - i1 - i0 + 1) = XYZ_array(i).Y
                            SLABS(NSLAB).z(i - i1 - i0 + 1) = XYZ_array(i).Z

                            i1 = i1 + 1
                        Next


                        ' NV = 5 and original NV = 4 (replicate first node)
                        If i2 = 3 Then
                            SLABS(NSLAB).x(4) = SLABS(NSLAB).x(1)
                            SLABS(NSLAB).y(4) = SLABS(NSLAB).y(1)
                            SLABS(NSLAB).z(4) = SLABS(NSLAB).z(1)
                        End If


                        If Not model Is Nothing Then
                            ' For a panel, its late-bound thickness property is used. For a floor,
                            ' the widths of all compound layers are summed, so non-structural
                            ' layers count too.
                            SLABS(NSLAB).thickness = floorObj.thickness * factor_Foot2Meter
                        Else
                            compoundLayer = Nothing
                            thickness = 0
                            For Each compoundLayer In floorObj.FloorType.GetCompoundStructure.GetLayers
                                thickness = thickness + compoundLayer.Width
                            Next
                            SLABS(NSLAB).thickness = thickness * factor_Foot2Meter
                        End If

                        ' The level is matched by its elevation in meters through
                        ' GetLevelID_fromRLEVELS, not by its Revit id.
                        lev = elem.Document.GetElement(elem.LevelId)
                        SLABS(NSLAB).levelID = GetLevelID_fromRLEVELS(lev.Elevation * factor_Foot2Meter)

                        If Not model Is Nothing Then
                            SLABS(NSLAB).objectType = elem.Category.Name
                        Else
                            SLABS(NSLAB).objectType = Command.rvtDoc.Document.GetElement(elem.GetTypeId).Name
                        End If


                        ' There is one pressure per load case, indexed 1 to LCASE_MAX_RCBuilding,
                        ' and all start at zero.
                        ReDim SLABS(NSLAB).pressure(LCASE_MAX_RCBuilding)
                        For lz = 1 To LCASE_MAX_RCBuilding
                            SLABS(NSLAB).pressure(lz) = 0
                        Next

                        ' read material
                        mat = Nothing
                        If Not model Is Nothing Then
                            mat = Command.rvtDoc.Document.GetElement(
                                    floorObj.MaterialId)
                        Else
                            ' The first layer whose function is Structure supplies the material.
                            ' If no layer has that function, the index stays 0 and the first layer
                            ' returned by GetLayers is used.
                            Dim iStructuralLayer As Integer = 0
                            For GA = 1 To floorObj.FloorType.GetCompoundStructure.LayerCount
                                If floorObj.FloorType.GetCompoundStructure.GetLayers(GA - 1).Function =
                           MaterialFunctionAssignment.Structure Then
                                    iStructuralLayer = GA - 1
                                    Exit For
                                End If
                            Next
                            mat = Command.rvtDoc.Document.GetElement(
                                    floorObj.
                                           FloorType.
                                           GetCompoundStructure.
                                           GetLayers(iStructuralLayer).MaterialId)
                        End If

                        ' A missing material still leaves the slab in the table, with type
                        ' NotKnown and an error entry that carries NSLAB.
                        If mat Is Nothing Then
                            Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Element, CStr(elem.Id.Value), ErrorDescription.MaterialNotDefined, NSLAB))
                            Nerror_Slab = Nerror_Slab + 1
                            SLABS(NSLAB).Material.type = MaterialType.NotKnown
                        Else
                            matid = mat.get_Parameter( _
                               BuiltInParameter.PHY_MATERIAL_PARAM_STRUCTURAL_ASSET)
                            If matid.StorageType = StorageType.None Then ' error
                                Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Element, CStr(elem.Id.Value), ErrorDescription.MaterialNotDefined, NSLAB))
                                Nerror_Slab = Nerror_Slab + 1
                                SLABS(NSLAB).Material.type = MaterialType.NotKnown
                            End If
                            ' This relies on the order of the StorageType values: None is 0, so
                            ' any other storage type counts as concrete here. An Integer or
                            ' ElementId storage sets a strength, and a Double storage is logged
                            ' and marked unknown.
                            If matid.StorageType >= StorageType.Integer Then

                                SLABS(NSLAB).Material.type = MaterialType.Concrete
                                Dim Poisson, Ec, UnitWeightKN, FCM, FCK As Double

                                ' Poisson, Ec, UnitWeightKN, FCM and FCK start at zero and are
                                ' read back after ReadMaterialPro; FCK is not stored on the slab.
                                ReadMaterialPro(Command.rvtDoc.Document, mat, Poisson, Ec, UnitWeightKN, FCM, FCK)

                                SLABS(NSLAB).Material.name = mat.Name
                                ' Ec and FCM are both divided by 10^6 * factor_Foot2Meter, while
                                ' the unit weight is multiplied by factor_UnitWeight.
                                SLABS(NSLAB).Material.ModulusElasticity = Ec / (10 ^ 6 * factor_Foot2Meter) 'Ec = Elastic Modulus
                                SLABS(NSLAB).Material.Poisson = Poisson 'Poisson = Poisson coef
                                SLABS(NSLAB).Material.UnitWeight = UnitWeightKN * factor_UnitWeight 'UnitWeight = Specific Weight

                                If matid.StorageType = StorageType.Integer OrElse matid.StorageType = StorageType.ElementId Then
                                    SLABS(NSLAB).Material.Strength = FCM / (10 ^ 6 * factor_Foot2Meter) 'FCM = mean compressive strength of concrete
                                ElseIf matid.StorageType = StorageType.Double Then
                                    ' With Double storage, the name, modulus, Poisson and unit
                                    ' weight set above are kept. The type is overwritten to
                                    ' NotKnown and no strength is stored.
                                    Errorlist.Add(New ErrorList_Structure(Enum_StructureType.Element, CStr(elem.Id.Value), ErrorDescription.MaterialNotDefined, NSLAB))
                                    Nerror_Slab = Nerror_Slab + 1
                                    SLABS(NSLAB).Material.type = MaterialType.NotKnown
                                End If
                            End If

                        End If
                        ' The next loop starts right after the closing point. Every further closed
                        ' loop in the profile becomes a separate slab with its own copy of all
                        ' properties.
                        i0 = np1 + 1
                    End If
                Next
                If Not model Is Nothing Then
                    ' Openings are added after all loops, so they take material and level from the
                    ' last loop's slab.
                    readElements_FloorOpening_inner_AnalyticalModel(floorObj)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Appends one slab per analytical opening of the panel, with zero thickness and with material
    ''' and level copied from the current SLABS(NSLAB) entry, which the caller must have just
    ''' written.
    ''' </summary>
    Private Sub readElements_FloorOpening_inner_AnalyticalModel(floor As [Structure].AnalyticalPanel)
        Dim M As Material_Properties = SLABS(NSLAB).Material
        Dim levelID = SLABS(NSLAB).levelID
        For Each eId In floor.GetAnalyticalOpeningsIds()
            Dim op As [Structure].AnalyticalOpening = Command.rvtDoc.Document.GetElement(eId)
            Dim cl As CurveLoop = op.GetOuterContour()
            Dim ar = GetProfilePts(cl)
            If ar IsNot Nothing Then
                ' The last point returned by GetProfilePts is not stored as a corner, so 5 points
                ' give 4 corners. Open contours and those with fewer than 3 corners are skipped.
                Dim ncorner As Integer = ar.Count - 1
                If Not cl.IsOpen AndAlso ncorner > 2 Then
                    NSLAB = NSLAB + 1
                    SLABS(NSLAB).Material = M
                    SLABS(NSLAB).levelID = levelID
                    ' This is a fresh Double array, so every load-case pressure is zero.
                    ReDim SLABS(NSLAB).pressure(LCASE_MAX_RCBuilding)
                    SLABS(NSLAB).ncorner = ncorner
                    ReDim Preserve SLABS(NSLAB).x(ncorner)
                    ReDim Preserve SLABS(NSLAB).y(ncorner)
                    ReDim Preserve SLABS(NSLAB).z(ncorner)
                    Dim i As Integer = 1
                    For i1 As Integer = 0 To ncorner - 1
                        Dim xyz = ar(i1)
                        ' Coordinates are converted with UnitUtils instead of factor_Foot2Meter,
                        ' and i runs from 1 to ncorner so the corner arrays stay 1-based.
                        SLABS(NSLAB).x(i) = UnitUtils.ConvertFromInternalUnits(xyz.X, UnitTypeId.Meters)
                        SLABS(NSLAB).y(i) = UnitUtils.ConvertFromInternalUnits(xyz.Y, UnitTypeId.Meters)
                        SLABS(NSLAB).z(i) = UnitUtils.ConvertFromInternalUnits(xyz.Z, UnitTypeId.Meters)
                        SLABS(NSLAB).thickness = 0
                        i = i + 1
                    Next
                End If
            End If
        Next
    End Sub
End Module
