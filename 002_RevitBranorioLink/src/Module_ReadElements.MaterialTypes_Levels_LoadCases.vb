' Builds the module's shared tables after a Revit model is read. The driver runs each element and
' load reader in turn, then groups concrete slabs, columns, walls and beams by strength into a
' table of up to 20 distinct strengths and into per-kind type tables. Levels are collected,
' converted to meters, sorted and renumbered so that each level's ID equals its array position,
' and the level lookup functions return that ID for an elevation. Load case names, and load
' combination names and factors, are copied from the document into the Material arrays, numbered
' from 1. All results live in module-level arrays and counters, so the material grouping depends
' on the element arrays already being filled.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports System.Windows.Forms
Imports System.Math

Partial Module Module_ReadElements

    ' read elements type
    Public Sub readElements_MaterialType()
        ' Works in two passes. The first builds the distinct-strength table in
        ' iConcreteMaterialTypes, and the second maps every element onto it. Column 2 records the
        ' kind of the first element that introduced a strength, and column 3 holds that element's
        ' index in its own array.
        Dim i, j, n As Integer

        ' the default count is 20
        For i = 1 To 20
            iConcreteMaterialTypes(i, 1) = 0.0F         ' Strength 
            iConcreteMaterialTypes(i, 2) = 0.0F         ' material type (1,2,3,4: slab, col, beam, wall)
            iConcreteMaterialTypes(i, 3) = 0.0F         ' element ID
        Next i

        ' n counts distinct strengths in the order slabs, columns, walls, beams, and two strengths
        ' within ZERO of each other count as one. Only the first 20 are stored. Example: slab 30,
        ' column 40, wall 30 gives rows (30, 1, slab index) and (40, 2, column index), and the
        ' wall adds nothing.
        n = 0
        For i = 1 To NSLAB
            If SLABS(i).Material.Type = MaterialType.Concrete Then
                Dim flag As Integer = 0
                For j = 1 To n
                    ' Only rows already filled (1 to n) are compared, so the zeroed empty rows are
                    ' never matched in this pass.
                    If Abs(SLABS(i).Material.Strength - iConcreteMaterialTypes(j, 1)) <= ZERO Then
                        flag = 1
                        Exit For
                    End If
                Next j

                If flag = 0 Then
                    n = n + 1
                    If n <= 20 Then
                        iConcreteMaterialTypes(n, 1) = SLABS(i).Material.Strength
                        iConcreteMaterialTypes(n, 2) = 1.0F
                        iConcreteMaterialTypes(n, 3) = i
                    End If
                End If
            End If
        Next i

        For i = 1 To NCOL
            If COLUMNS(i).Material.Type = MaterialType.Concrete Then
                Dim flag As Integer = 0
                For j = 1 To n
                    If Abs(COLUMNS(i).Material.Strength - iConcreteMaterialTypes(j, 1)) <= ZERO Then
                        flag = 1
                        Exit For
                    End If
                Next j

                If flag = 0 Then : n = n + 1
                    If n <= 20 Then
                        iConcreteMaterialTypes(n, 1) = COLUMNS(i).Material.Strength
                        iConcreteMaterialTypes(n, 2) = 2.0F
                        iConcreteMaterialTypes(n, 3) = i
                    End If
                End If
            End If
        Next i

        For i = 1 To NWALL
            If WALLS(i).Material.Type = MaterialType.Concrete Then
                Dim flag As Integer = 0
                For j = 1 To n
                    If Abs(WALLS(i).Material.Strength - iConcreteMaterialTypes(j, 1)) <= ZERO Then
                        flag = 1
                        Exit For
                    End If
                Next j

                If flag = 0 Then
                    n = n + 1
                    If n <= 20 Then
                        iConcreteMaterialTypes(n, 1) = WALLS(i).Material.Strength
                        iConcreteMaterialTypes(n, 2) = 4.0F
                        iConcreteMaterialTypes(n, 3) = i
                    End If
                End If
            End If
        Next i
        For i = 1 To NBEAM
            If BEAMS(i).Material.Type = MaterialType.Concrete Then
                Dim flag As Integer = 0
                For j = 1 To n
                    If Abs(BEAMS(i).Material.Strength - iConcreteMaterialTypes(j, 1)) <= ZERO Then
                        flag = 1
                        Exit For
                    End If
                Next j

                If flag = 0 Then
                    n = n + 1
                    If n <= 20 Then
                        iConcreteMaterialTypes(n, 1) = BEAMS(i).Material.Strength
                        iConcreteMaterialTypes(n, 2) = 3.0F
                        iConcreteMaterialTypes(n, 3) = i
                    End If
                End If
            End If
        Next i

        ' In the second pass, each element's type is found by scanning all 20 rows for the first
        ' strength within ZERO. Non-concrete elements get type 0, and a concrete element that
        ' matches no row keeps the starting value 1.
        For k = 1 To NSLAB
            SLABS(k).type = 1
            If SLABS(k).Material.Type = MaterialType.Concrete Then
                For t = 1 To 20
                    If Abs(SLABS(k).Material.Strength) >= 0 Then
                        If Abs(SLABS(k).Material.Strength - iConcreteMaterialTypes(t, 1)) <= ZERO Then
                            ' Slabs keep t, the row in the strength table. Columns, walls and
                            ' beams instead end up holding their row in their own type table.
                            SLABS(k).type = t

                            ' check the material is existed
                            Dim flag As Integer = 0
                            For d = 1 To NSLAB_TYPE
                                If t = SLABS_TYPE(d, 2) Then    ' existed
                                    flag = 1
                                    Exit For
                                End If
                            Next d

                            ' add to rslabtype()
                            If flag = 0 Then
                                ' SLABS_TYPE gets one row per strength row used by slabs.
                                ' NSLAB_TYPE is not reset in this routine, so new rows follow any
                                ' already counted.
                                NSLAB_TYPE = NSLAB_TYPE + 1
                                SLABS_TYPE(NSLAB_TYPE, 1) = NSLAB_TYPE  ' type id
                                SLABS_TYPE(NSLAB_TYPE, 2) = t           ' type material
                            End If

                            ' Stops at the first matching row, so each element is assigned at most
                            ' once.
                            Exit For
                        End If
                    End If
                Next t
            Else
                SLABS(k).type = 0
            End If
        Next k


        For k = 1 To NCOL
            If COLUMNS(k).Material.Type = MaterialType.Concrete Then
                COLUMNS(k).type = 1
                For t = 1 To 20
                    If Abs(COLUMNS(k).Material.Strength) >= 0 Then
                        If Abs(COLUMNS(k).Material.Strength - iConcreteMaterialTypes(t, 1)) <= ZERO Then
                            COLUMNS(k).type = t

                            ' check the material is existed
                            Dim flag As Integer = 0
                            For d = 1 To NCOL_TYPE
                                If t = COLUMNS_TYPE(d, 2) Then    ' existed
                                    flag = 1
                                    ' When the strength row is already listed, the column takes
                                    ' the existing type row d instead of adding a new one.
                                    COLUMNS(k).type = d   ' type id
                                    Exit For
                                End If
                            Next d

                            ' add to rcoltype()
                            If flag = 0 Then
                                ' Example: columns of 40, 30, 40, with strength rows 2 (40) and 1
                                ' (30), get types 1, 2, 1, and COLUMNS_TYPE holds (1,2) and (2,1).
                                NCOL_TYPE = NCOL_TYPE + 1
                                COLUMNS_TYPE(NCOL_TYPE, 1) = NCOL_TYPE  ' type id
                                COLUMNS_TYPE(NCOL_TYPE, 2) = t          ' type material
                                COLUMNS(k).type = NCOL_TYPE  ' type id
                            End If

                            Exit For
                        End If
                    End If
                Next t
            Else
                COLUMNS(k).type = 0
            End If
        Next k

        ' Walls follow the same scheme as columns and end with their WALLS_TYPE row number.
        ' NWALL_TYPE is not reset here.
        For k = 1 To NWALL
            WALLS(k).type = 1
            If WALLS(k).Material.Type = MaterialType.Concrete Then
                For t = 1 To 20
                    If Abs(WALLS(k).Material.Strength) >= 0 Then
                        If Abs(WALLS(k).Material.Strength - iConcreteMaterialTypes(t, 1)) <= ZERO Then
                            WALLS(k).type = t

                            ' check the material is existed
                            Dim flag As Integer = 0
                            For d = 1 To NWALL_TYPE
                                If t = WALLS_TYPE(d, 2) Then    ' existed
                                    flag = 1
                                    WALLS(k).type = d   ' type id
                                    Exit For
                                End If
                            Next d

                            ' add to rwalltype()
                            If flag = 0 Then
                                NWALL_TYPE = NWALL_TYPE + 1
                                WALLS_TYPE(NWALL_TYPE, 1) = NWALL_TYPE  ' type id
                                WALLS_TYPE(NWALL_TYPE, 2) = t           ' type material
                                WALLS(k).type = NWALL_TYPE   ' type id
                            End If

                            Exit For
                        End If
                    End If
                Next t
            Else
                WALLS(k).type = 0
            End If
        Next k

        ' Beams follow the same scheme and end with their BEAMS_TYPE row number.
        For k = 1 To NBEAM
            BEAMS(k).type = 1
            If BEAMS(k).Material.Type = MaterialType.Concrete Then
                For t = 1 To 20
                    If Abs(BEAMS(k).Material.Strength) >= 0 Then
                        If Abs(BEAMS(k).Material.Strength - iConcreteMaterialTypes(t, 1)) <= ZERO Then
                            BEAMS(k).type = t

                            ' check the material is existed
                            Dim flag As Integer = 0
                            For d = 1 To NBEAM_TYPE
                                If t = BEAMS_TYPE(d, 2) Then    ' existed
                                    flag = 1
                                    BEAMS(k).type = d   ' type id
                                    Exit For
                                End If
                            Next d

                            ' add to rbeamtype()
                            If flag = 0 Then
                                NBEAM_TYPE = NBEAM_TYPE + 1
                                BEAMS_TYPE(NBEAM_TYPE, 1) = NBEAM_TYPE  ' type id
                                BEAMS_TYPE(NBEAM_TYPE, 2) = t           ' type material
                                BEAMS(k).type = NBEAM_TYPE   ' type id
                            End If

                            Exit For
                        End If
                    End If
                Next t
            Else
                BEAMS(k).type = 0
            End If
        Next k

    End Sub

    ' ReadElements: read elements
    Public Sub ReadElements()

        ' The error list and the per-kind counters are cleared only when the list already holds
        ' entries. When it is empty, the counters are left as they are.
        If Errorlist.Count > 0 Then
            Errorlist.Clear()
            Nerror_Slab = 0
            Nerror_Beam = 0
            Nerror_Column = 0
            Nerror_Wall = 0
            Nerror_Pointload = 0
            Nerror_Lineload = 0
            Nerror_Areaload = 0

        End If

        Form1.Label4.Text = " Importing structural elements: floor..."
        ' Refresh repaints the label at once, so the step name shows before the blocking read
        ' starts. The same pattern comes before each reader below.
        Form1.Label4.Refresh()
        readElements_Floor()

        Form1.Label4.Text = " Importing structural elements: beam..."
        Form1.Label4.Refresh()
        readElements_Beam()

        Form1.Label4.Text = " Importing structural elements: column..."
        Form1.Label4.Refresh()
        readElements_Column()

        Form1.Label4.Text = " Importing structural elements: wall..."
        Form1.Label4.Refresh()
        readElements_Wall()

        ' get the door, window Geometry, openings
        If Not useAnalytical Then

            ' Door and window openings are read only for a non-analytical import, and only when
            ' the option is checked.
            If Form1.ImportDoorUsingFamilyInstanceOption.Checked Then
                Form1.Label4.Text = " Importing structural elements: door/window..."
                Form1.Label4.Refresh()
                readElements_DoorWindow_newversion()
            End If
        End If

        Form1.Label4.Text = " Importing structural elements: area load..."
        Form1.Label4.Refresh()
        readElements_Areaload()

        Form1.Label4.Text = " Importing structural elements: line load..."
        Form1.Label4.Refresh()
        readElements_Lineload()

        Form1.Label4.Text = " Importing structural elements: point load..."
        Form1.Label4.Refresh()
        readElements_Pointload()

        Form1.Label4.Text = " Importing structural elements: material type..."
        Form1.Label4.Refresh()
        ' Material grouping runs last because it scans SLABS, COLUMNS, WALLS and BEAMS, which the
        ' readers above fill.
        readElements_MaterialType()

        ' Enable design & export buttons
        If Form1.PanelsPlusCheckbox.Checked = False Then
            ' Export controls are enabled only when the PanelsPlus option is unchecked. Otherwise
            ' they are left as they were.
            Form1.ExportToRCBButton.Enabled = True
            Form1.LevelToExportComboBox.Enabled = True
        End If

        Form1.Label2.Visible = False
        Form1.Label3.Visible = False
    End Sub


    ' getloadcase() - get all the load cases
    Public Sub getloadcase(ByVal project As UIDocument)
        ' Labels and natures are blanked for every slot up to LCASE_MAX_RCBuilding, so names from
        ' an earlier model do not remain beyond the new count. Only the labels are refilled here.
        For i = 1 To LCASE_MAX_RCBuilding
            Material.LoadCaseLabels(i) = ""
            Material.LoadCaseNature(i) = ""
        Next

        Dim CatFilter As New ElementCategoryFilter(BuiltInCategory.OST_LoadCases)
        ' Collects non-type elements in the load case category. The For Each casts each one to
        ' LoadCase, and names are stored from slot 1 in collector order.
        Dim loadCaseElements = New FilteredElementCollector(Command.rvtDoc.Document).WherePasses(CatFilter).WhereElementIsNotElementType.ToElements
        Dim Nloadcase As Int32
        For Each loadcase As Autodesk.Revit.DB.Structure.LoadCase In loadCaseElements
            Nloadcase = Nloadcase + 1
            Material.LoadCaseLabels(Nloadcase) = loadcase.Name
        Next
    End Sub

    ' GetLevelID_fromRLEVELS
    Public Function GetLevelID_fromRLEVELS(ByVal hh As Single) As Integer
        For i = 1 To NLEVEL
            ' Elevations are in meters as stored by PopulateRLEVEL, the tolerance is ten times
            ' ZERO, and the first level within it wins. The result 0 means no match, since IDs
            ' start at 1.
            If Abs(LEVELS(i).Elevation - hh) <= 10 * ZERO Then
                GetLevelID_fromRLEVELS = LEVELS(i).ID
                Exit Function
            End If
        Next
        GetLevelID_fromRLEVELS = 0
    End Function

    ''' <summary>
    ''' Runs the same search with a tolerance given by the caller. With no match the result is never
    ''' assigned, so the function returns Integer's default of 0.
    ''' </summary>
    Public Function GetLevelID_fromRLEVELS_Loading(ByVal hh As Single, ByVal tol As Single) As Integer

        Dim i As Integer
        For i = 1 To NLEVEL
            If Abs(LEVELS(i).Elevation - hh) <= tol Then
                GetLevelID_fromRLEVELS_Loading = LEVELS(i).ID

                Exit For
            End If
        Next i

    End Function

    ' PopulateRLEVEL- populate LEVEL
    Public Sub PopulateRLEVEL()

        ' nlevel2 only drives the progress bar. NLEVEL is the real count and is not reset here, so
        ' levels are appended after any already present.
        Dim nlevel2 As Integer = 0
        Dim collector As IList(Of Autodesk.Revit.DB.Element) = New FilteredElementCollector(Command.rvtDoc.Document) _
                                                                   .OfClass(GetType(Level)) _
                                                                   .ToElements()
        Dim total As Integer = collector.Count()


        Dim lvl As Level
        For Each curent As Autodesk.Revit.DB.Element In collector

            lvl = CType(curent, Level)

            nlevel2 = nlevel2 + 1
            If Form1.ProgressBar1.Visible Then
                ' Progress covers the second half of the bar. With 4 levels, the calls report 5,
                ' 6, 7 and 8 out of 8.
                ProgressBarUpdate(total + nlevel2, 2 * total, Form1.ProgressBar1)
            End If

            If Not lvl Is Nothing Then

                NLEVEL = NLEVEL + 1
                LEVELS(NLEVEL).ID = NLEVEL
                LEVELS(NLEVEL).Name = lvl.Name
                ' Revit elevations are in feet. Converting them keeps elevations and the tolerance
                ' searches in meters.
                LEVELS(NLEVEL).Elevation = CSng(lvl.Elevation * factor_Foot2Meter)
                LEVELS(NLEVEL).Level = lvl

            End If
        Next

        ' Sorts only entries 1 to NLEVEL, using the comparison defined for the LEVELS element
        ' type, and leaves slot 0 alone. IDs are then renumbered so each ID equals its position
        ' after sorting.
        Array.Sort(LEVELS, 1, NLEVEL)

        For i = 1 To NLEVEL
            LEVELS(i).ID = i

        Next
    End Sub

    ' GetLoadCaseCombination_fromREVIT: get load cases and their combinations
    Public Sub GetLoadCaseCombination_fromREVIT(ByVal LCASE_MAX_VALUE As Single)
        ' Load case names are taken here by class and written from slot 1, overwriting labels that
        ' getloadcase may have set. Slots beyond the new count are not cleared.
        Dim collector As IList(Of Autodesk.Revit.DB.Element) = New FilteredElementCollector(Command.rvtDoc.Document) _
            .OfClass(GetType(Autodesk.Revit.DB.Structure.LoadCase)) _
            .ToElements()

        Dim curent As Autodesk.Revit.DB.Element
        Dim nloadcase As Integer = 0
        For Each curent In collector
            If curent IsNot Nothing Then
                nloadcase = nloadcase + 1
                Material.LoadCaseLabels(nloadcase) = curent.Name
            End If
        Next

        ' Get all load combinations in the model
        Dim nloadcomb As Integer = 0
        ' Each combination takes the next row of LoadCombLabels and LoadCombFactors, starting at
        ' 1.
        collector = New FilteredElementCollector(Command.rvtDoc.Document) _
            .OfClass(GetType(Autodesk.Revit.DB.Structure.LoadCombination)) _
            .ToElements()

        For Each curent2 As Autodesk.Revit.DB.Element In collector

            Dim loadComb As LoadCombination = TryCast(curent2, LoadCombination)
            If loadComb IsNot Nothing Then
                nloadcomb = nloadcomb + 1
                Material.LoadCombLabels(nloadcomb) = loadComb.Name
                Dim ncomponents = loadComb.GetComponents.Count
                Dim icount As Integer = 0

                For i = 1 To ncomponents
                    ' Each component's factor goes into its own slot of the combination's row,
                    ' from slot 1. For example, factors 1.2 and 1.6 go to slots 1 and 2.
                    icount += 1
                    ' Factors are added with +=, so the row must start at zero. Calling this again
                    ' without clearing LoadCombFactors adds to the old values. Only the factor is
                    ' kept, so the slot order is the only link to the components, which are read
                    ' zero-based at i - 1.
                    Material.LoadCombFactors(nloadcomb, icount) += loadComb.GetComponents()(i - 1).Factor
                Next
            End If
        Next

    End Sub

End Module
