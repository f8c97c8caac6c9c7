' Rebuilds the Revit model from the imported SLABS4 data held in module-level arrays (COLUMNS,
' WALLS, SLABS, BEAMS and the load arrays, with their N* counts). CreateElements_fromSLABS4 first
' replaces load cases, combinations, materials, levels and structural elements. It then derives up
' to three levels from element heights and creates each element group that the form's checkboxes
' enable, reporting progress on Form1. The Get* routines collapse the element arrays into 1-based
' lists of distinct sizes, thicknesses or load magnitudes. The Check*Availability routines match
' those lists against type or family names in the document and mark each entry 1 when found. All
' arrays here are 1-based, and index 0 is left unused.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Module Module_SLABS4

    '------------------------------------------------------------------------------------------
    Sub CreateElements_fromSLABS4()

        ' Counts the import steps done so far. Each enabled element group adds one before calling
        ' ProgressBarUpdate, so the bar moves only for groups whose checkbox is set.
        Dim px As Integer = 0

        Form1.ProgressBar1.Visible = True
        Form1.ProgressBar1.Value = 0


        Form1.Label4.Text = " Importing structural elements into REVIT..."
        Form1.Label4.Refresh()

        ' delete load cases
        deleteAllloadcase_category()

        CreatedFromBuilding = False

        ' activate loadcase names and utilization ratio parameters
        For iLC = 1 To LCASE_MAX_SLABS4
            ' Every case from 1 to LCASE_MAX_SLABS4 is created in this first pass, so the
            ' combination pass below starts only after all cases exist.
            create_Newloadcase(iLC, Command.rvtApp)
        Next

        ' create load combinations
        For iLC = 1 To LCASE_MAX_SLABS4
            create_Newloadcombination_SLABS4(iLC, Command.rvtApp)
        Next


        ' create Materials in Revit

        getMaterialType(Command.rvtDoc)


        CreateMaterialsInRevit()


        'clear all levels
        deleteAllLevels()

        ' delete structure elements
        deleteExistingRevitElements()

        ' create levels: assume 4 meters typical level height
        Dim collector1 As FilteredElementCollector = New FilteredElementCollector(Command.rvtDoc.Document)
        ' Filtering collector1 to Level here is what lets the loop below enumerate it directly as
        ' Level objects.
        Dim levelElements As IList(Of Element) = collector1.OfClass(GetType(Level)).ToElements()

        Dim F1 As Level = Nothing
        Dim F2 As Level = Nothing
        Dim F3 As Level = Nothing

        Dim lvl As Level

        ' Picks up existing levels named exactly "Level 1" and "Level 2" (case-sensitive). Such
        ' levels are moved and reused below instead of being duplicated, and the loop stops as
        ' soon as both are found.
        For Each lvl In collector1
            If lvl.Name = "Level 1" Then
                F1 = lvl
            End If

            If lvl.Name = "Level 2" Then
                F2 = lvl
            End If
            If F1 IsNot Nothing AndAlso F2 IsNot Nothing Then Exit For
        Next

        ' h1 ends as the greatest height among elements with BelowAbove = 0, which sit below Level
        ' 2. h2 ends as the greatest height among all other elements, which sit above it. The very
        ' negative start keeps a value negative when its group is empty. Example: below-columns of
        ' 3.0 and 3.5 and a below-wall of 3.2 give h1 = 3.5, and one above-column of 2.8 gives h2
        ' = 2.8.
        Dim h1 As Single = -2.0E+20
        Dim h2 As Single = -2.0E+20
        For ic = 1 To NCOL
            If COLUMNS(ic).BelowAbove = 0 Then
                If COLUMNS(ic).Height > h1 Then
                    h1 = COLUMNS(ic).Height
                End If
            Else
                If COLUMNS(ic).Height > h2 Then
                    h2 = COLUMNS(ic).Height
                End If
            End If

        Next

        For iw = 1 To NWALL
            If WALLS(iw).BelowAbove = 0 Then
                If WALLS(iw).Height > h1 Then
                    h1 = WALLS(iw).Height
                End If
            Else
                If WALLS(iw).Height > h2 Then
                    h2 = WALLS(iw).Height
                End If
            End If

        Next


        ' With no positive below-height, a default depth of 4 is used. Dividing by
        ' factor_Foot2Meter converts the model height into Revit's internal length, and the minus
        ' sign puts Level 1 that far below Level 2, which sits at elevation 0. For example, h1 =
        ' 3.5 places Level 1 at -3.5 / factor_Foot2Meter.
        If h1 <= 0 Then h1 = 4.0
        Dim ze As Single = -h1 / factor_Foot2Meter
        If F1 Is Nothing Then
            F1 = Level.Create(Command.rvtDoc.Document, ze)
        Else
            F1.Elevation = ze
        End If
        ' A newly created level gets a name chosen by Revit, so the expected name is forced here.
        ' That name is also what the search loop matches on a later import.
        If F1.Name <> "Level 1" Then F1.Name = "Level 1"

        ze = 0.0
        If F2 Is Nothing Then
            F2 = Level.Create(Command.rvtDoc.Document, ze)
        Else
            F2.Elevation = ze
        End If
        If F2.Name <> "Level 2" Then F2.Name = "Level 2"

        ' Level 3 is built only when some above-element has a positive height. It is a copy of
        ' Level 2 shifted up by h2, so h2 = 2.8 places it 2.8 / factor_Foot2Meter above elevation
        ' 0. CopyElement returns the new ids, and the first one is taken as the level.
        If h2 > 0 Then
            ze = h2 / factor_Foot2Meter
            If F3 Is Nothing Then
                F3 = DirectCast(Command.rvtDoc.Document.GetElement(ElementTransformUtils.CopyElement(Command.rvtDoc.Document, F2.Id, New XYZ(0, 0, ze)).FirstOrDefault), Level)
            Else
                F3.Elevation = ze
            End If

            If F3.Name <> "Level 3" Then F3.Name = "Level 3"

        End If


        ' LEVELS keeps each level's name, its Revit Level object and its elevation converted back
        ' to model units by multiplying by factor_Foot2Meter. Entry 3 is filled only when Level 3
        ' was created.
        NLEVEL = 2
        LEVELS(1).Name = F1.Name
        LEVELS(2).Name = F2.Name
        LEVELS(1).Elevation = F1.Elevation * factor_Foot2Meter
        LEVELS(2).Elevation = F2.Elevation * factor_Foot2Meter
        LEVELS(1).ID = 1
        LEVELS(2).ID = 2
        LEVELS(1).Level = F1
        LEVELS(2).Level = F2

        If h2 > 0 Then
            LEVELS(3).Name = F3.Name
            LEVELS(3).Elevation = F3.Elevation * factor_Foot2Meter
            LEVELS(3).ID = 3
            LEVELS(3).Level = F3
        End If

        ' create elements
        Dim number_steps = 9


        '=======================
        ' WALLS
        '=======================

        If Form1.WallCheckbox.Checked = True Then
            px = px + 1
            ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

            ' getWallType sets nAvailableWallType; when it is zero, no walls are created at all.
            getWallType(Command.rvtDoc)


            If nAvailableWallType > 0 Then

                ' create walls
                For ie = 1 To NWALL
                    ' Every wall spans Level 1 to Level 2, whatever its BelowAbove value.
                    CreateWall(F1, F2, ie, Command.rvtDoc)
                Next ie

            End If

        End If

        '=================
        ' COLUMNS
        '=================


        If Form1.ColumnCheckbox.Checked = True Then
            px = px + 1
            ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

            ' getColumnType sets nAvailableColumnType, which gates the column loop below in the
            ' same way.
            getColumnType(Command.rvtDoc)

            If nAvailableColumnType > 0 Then

                'colors can not be changed for column element type
                ' create columns

                For ie = 1 To NCOL
                    ' Columns below (BelowAbove = 0) run from Level 1 to Level 2, and all others
                    ' run from Level 2 to Level 3.
                    If COLUMNS(ie).BelowAbove = 0 Then
                        CreateColumn(F1, F2, ie, Command.rvtDoc)
                    Else
                        CreateColumn(F2, F3, ie, Command.rvtDoc)
                    End If
                Next ie

            End If

        End If

        ' floors
        '======================

        If Form1.FloorCheckbox.Checked = True Then
            px = px + 1
            ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)
            Form1.Label4.Text = " Importing elements: Slabs..."
            Form1.Label4.Refresh()

            getFloorType(Command.rvtDoc)

            If nAvailableFloorType > 0 Then

                ' create floors
                For ife = 1 To NSLAB

                    ' Slabs with profile data go through the mesh-group routine, and all others go
                    ' through CreateSlab; every slab is placed on Level 2.
                    If SLABS(ife).nProfile > 0 Then
                        CreateSlab_SLABMeshGroups(Command.rvtDoc, F2, ife)
                    Else
                        CreateSlab(Command.rvtDoc, F2, ife)
                    End If
                Next ife

            End If

        End If

        ' beams
        '=================================

        If Form1.BeamCheckbox.Checked = True Then
            px = px + 1
            ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

            getBeamType(Command.rvtDoc)

            If nAvailableBeamType > 0 Then
                For ib = 1 To NBEAM
                    ' Every beam is placed on Level 2, the zero-elevation level.
                    CreateBeam(F2, ib, Command.rvtDoc)
                Next ib
            End If

        End If

        ' loadtypes
        ' lineloads
        ' pointloads
        ' areaLoads

        If NSLAB > 0 Then

            ' Line, point and area loads are all skipped when the model has no slabs, even if
            ' their checkboxes are set. Each load is placed on Level 2.
            If Form1.LineloadCheckbox.Checked = True Then
                px = px + 1
                ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

                Form1.Label4.Text = " Importing elements: Line loads..."
                Form1.Label4.Refresh()

                getLineloadType(Command.rvtDoc)


                If nAvailableLineloadType > 0 Then

                    ' beam loads
                    For ill = 1 To NLINELOAD
                        CreateLineload(F2, ill, Command.rvtDoc)
                    Next ill

                End If

            End If

            '------------------------------------------

            If Form1.PointloadCheckbox.Checked = True Then
                px = px + 1
                ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

                Form1.Label4.Text = " Importing elements: Point loads..."
                Form1.Label4.Refresh()

                getPointloadType(Command.rvtDoc)


                If nAvailablePointloadType > 0 Then

                    For ipl = 1 To NPOINTLOAD
                        CreatePointload(F2, ipl, Command.rvtDoc)
                    Next ipl

                End If
            End If
            '------------------------------------------

            If Form1.AreaLoadCheckbox.Checked = True Then
                px = px + 1
                ProgressBarUpdate(px, number_steps, Form1.ProgressBar1)

                Form1.Label4.Text = " Importing elements: Area/Pressure loads..."
                Form1.Label4.Refresh()

                getArealoadType(Command.rvtDoc)


                If nAvailableArealoadType > 0 Then

                    For ipa = 1 To NAREALOAD
                        CreateAreaload(F2, ipa, Command.rvtDoc)
                    Next ipa

                    ' pressures are reported at slab level in Slabs4
                    For isl = 1 To NSLAB
                        ' Besides the explicit area loads, each slab with a profile gets one
                        ' pressure load for every load case with a non-zero pressure. For example,
                        ' a slab with pressure(1) = 0 and pressure(2) = 5 gets only the case-2
                        ' load.
                        If SLABS(isl).nProfile <> 0 Then
                            For ilc = 1 To LCASE_MAX_SLABS4
                                If SLABS(isl).pressure(ilc) <> 0.0 Then
                                    CreatePressureload(ilc, F2, isl, Command.rvtDoc)
                                End If
                            Next ilc
                        End If
                    Next isl


                End If

            End If

        End If


        'render

        For Each vv In LEVELS

            ' LEVELS is walked over its whole length, including index 0 and entries never filled,
            ' so entries without a Revit level are skipped here.
            If vv.Level IsNot Nothing Then
                vv.Level.Maximize3DExtents()
            End If
        Next

        ' Sets the bar to full, whatever px reached, just before it is reset and hidden.
        ProgressBarUpdate(number_steps, number_steps, Form1.ProgressBar1)

        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = False

        Form1.Label4.Text = ""
        Form1.RichTextBox1.Text = "Import successful."
    End Sub
    ''' <summary>
    ''' For each element group present, this builds the list of distinct sizes or thicknesses and
    ''' runs an availability check on it. Each index array is declared with upper bound n, so slots
    ''' 1 to n exist for the 1-based checks.
    ''' </summary>
    Sub CheckFamilyTypeAvailablility()
        '-------------------------------

        ' check if column types are available
        If NCOL > 0 Then
            Dim ncolumnsize As Integer = 0
            Dim columnsize As String() = Nothing
            GetModelColumnSize(ncolumnsize, columnsize)
            Dim colIndex(ncolumnsize) As Integer

            CheckColumnTypesAvailability(Command.rvtDoc, ncolumnsize, columnsize, colIndex)
        End If

        ' check if beam types are available
        If NBEAM > 0 Then
            Dim nBeamsizes As Integer = 0
            Dim Beamsize As String() = Nothing
            GetModelBeamSize(nBeamsizes, Beamsize)
            Dim BeamIndex(nBeamsizes) As Integer
            CheckColumnTypesAvailability(Command.rvtDoc, nBeamsizes, Beamsize, BeamIndex)
        End If

        ' check if wall types are available
        If NWALL > 0 Then
            Dim nWallThicknesses As Integer = 0
            Dim WallThicknesses As Single() = Nothing
            GetModelWallThicknesses(nWallThicknesses, WallThicknesses)
            Dim wallIndex(nWallThicknesses) As Integer
            CheckWallTypesAvailability(Command.rvtDoc, nWallThicknesses, WallThicknesses, wallIndex)


        End If

        ' check if slab thicknesses are available
        If NSLAB > 0 Then
            Dim nslabthicknesses As Integer = 0
            Dim slabthickness As Single() = Nothing
            GetModelSlabThicknesses(nslabthicknesses, slabthickness)
            Dim slabIndex(nslabthicknesses) As Integer
            CheckSlabTypesAvailability(Command.rvtDoc, nslabthicknesses, slabthickness, slabIndex)

        End If

    End Sub
    ''' <summary>
    ''' Matches each thickness against floor types whose name starts with "Generic" (any case). The
    ''' second space-separated word, with a trailing "mm" removed, is read with Val and compared for
    ''' exact equality. Example: a type named "Generic 200mm" yields 200, which sets slabIndex to 1
    ''' for a thickness equal to 200.
    ''' </summary>
    Sub CheckSlabTypesAvailability(ByVal project As Autodesk.Revit.UI.UIDocument, ByVal nslabthicknesses As Integer, ByVal slabthickness As Single(), ByRef slabIndex As Integer())
        '--------------------------
        ' return index array with availability in library (1=avail; 0=not avail)

        For is1 = 1 To nslabthicknesses
            ' Every entry starts at 0, so any thickness that finds no matching type ends as not
            ' available.
            slabIndex(is1) = 0
        Next

        Dim collector0 As FilteredElementCollector = New FilteredElementCollector(project.Document)
        Dim sections0 As IList(Of Element) = collector0.OfClass(GetType(FloorType)).ToElements()


        Dim fname = "Generic"


        For is1 = 1 To nslabthicknesses
            Dim thisthick = slabthickness(is1)

            ' A new iterator is reset for each thickness, so every search scans the full set of
            ' floor types.
            Dim iter As FilteredElementIterator = collector0.GetElementIterator()
            iter.Reset()

            While iter.MoveNext()


                Dim thisfloortype As FloorType = TryCast(iter.Current, FloorType)
                If Not thisfloortype Is Nothing Then

                    If Not thisfloortype.Category Is Nothing Then
                        If (thisfloortype.Name.StartsWith(fname, StringComparison.CurrentCultureIgnoreCase)) Then
                            Dim sss As String = thisfloortype.Name

                            Dim nameparts = sss.Split(" ")

                            If nameparts.Length > 1 Then
                                sss = LTrim(nameparts(1))

                                If sss.EndsWith("mm") Then
                                    sss = sss.Substring(0, sss.Length - 2)
                                End If

                                ' Val reads only the leading number and returns 0 when the text
                                ' doesn't start with one. So a name like "Generic - 150mm", whose
                                ' second word is "-", gives 0.
                                Dim thisthick1 As Single = Val(sss)

                                If thisthick1 = thisthick Then
                                    slabIndex(is1) = 1

                                    '--- found this slab
                                    Exit While
                                End If
                            End If

                            Continue While

                        End If
                    End If

                End If
            End While
        Next
    End Sub
    ''' <summary>
    ''' Matches each thickness against wall types whose name starts with "Generic -" or "Generic-"
    ''' (any case). The text after the first hyphen is read with Val, which skips leading spaces and
    ''' stops at the first non-numeric character. Example: "Generic - 200mm" splits into "Generic "
    ''' and " 200mm", giving 200.
    ''' </summary>
    Sub CheckWallTypesAvailability(ByVal project As Autodesk.Revit.UI.UIDocument, ByVal nWallThicknesses As Integer, ByVal WallThicknesses As Single(), ByRef wallIndex As Integer())
        '--------------------------
        ' return index array with availability in library (1=avail; 0=not avail)

        Dim iset As Integer

        For iset = 1 To nWallThicknesses
            ' Entries start at 0, so any thickness not matched below stays marked as not
            ' available.
            wallIndex(iset) = 0
        Next

        Dim fname As String = "Generic -"
        Dim fname2 As String = "Generic-"


        Dim collector0 As FilteredElementCollector = New FilteredElementCollector(project.Document)
        Dim sections0 As IList(Of Element) = collector0.OfClass(GetType(WallType)).ToElements()

        For iset = 1 To nWallThicknesses
            Dim wthick = WallThicknesses(iset)

            For Each sec0 As Element In collector0


                ' The collector was filtered to WallType, so each element is cast directly.
                Dim wallclass As WallType = DirectCast(sec0, WallType)


                If Not wallclass Is Nothing Then

                    If (wallclass.Name.StartsWith(fname, StringComparison.CurrentCultureIgnoreCase) Or wallclass.Name.StartsWith(fname2, StringComparison.CurrentCultureIgnoreCase)) Then

                        Dim nameparts = wallclass.Name.Split("-")

                        If nameparts.Length > 1 Then
                            Dim typeThick As Single = Val(nameparts(1))

                            If typeThick = wthick Then
                                wallIndex(iset) = 1

                                ' The first matching type ends the scan for this thickness.
                                Exit For
                            End If
                        End If

                        Continue For

                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Searches Family elements whose family name starts with "MC_RectCol_" or "MC_RoundCol_"
    ''' (case-sensitive). A rectangular family's suffix "AxB" must equal both numbers of the size
    ''' string, while a round family's suffix must equal the first number only. Example: size
    ''' "0.300x0.500" matches "MC_RectCol_0.3x0.5", and "0.400x0.400" matches "MC_RoundCol_0.4". A
    ''' suffix that isn't a number makes CSng throw.
    ''' </summary>
    Sub CheckColumnTypesAvailability(ByVal project As Autodesk.Revit.UI.UIDocument, ByVal ncolumnsizes As Integer, ByVal columnsize As String(), ByRef colIndex As Integer())
        '--------------------------
        ' return index array with availability in library (1=avail; 0=not avail)
        ' .   get the section class (rectangle or round in this case)

        Dim icset As Integer

        For icset = 1 To ncolumnsizes
            colIndex(icset) = 0
        Next

        ' start with rectangle
        Dim fname As String = "MC_RectCol_"
        Dim fname2 As String = "MC_RoundCol_"

        Dim collector4 As FilteredElementCollector = New FilteredElementCollector(project.Document)
        collector4.OfClass(GetType(Family))

        For idd As Integer = 1 To ncolumnsizes
            ' The first number of the size string goes into colA. GetModelColumnSize fills that
            ' number from COLUMNS().A.
            Dim colA As Single = columnsize(idd).Split("x")(0)
            ' Size strings built by GetModelColumnSize always contain one "x", so both parts
            ' exist.
            Dim colB As Single = columnsize(idd).Split("x")(1)

            Dim iter As FilteredElementIterator = collector4.GetElementIterator()
            iter.Reset()

            While iter.MoveNext()


                Dim family0 As Family = TryCast(iter.Current, Family)
                If Not family0 Is Nothing Then

                    ' The test below looks only at the family name, so every symbol of one family
                    ' gives the same result.
                    For Each symbId0 As ElementId In family0.GetFamilySymbolIds()
                        Dim columnType0 As FamilySymbol = project.Document.GetElement(symbId0)
                        If Not columnType0.Category Is Nothing Then

                            If (columnType0.Family.Name.StartsWith(fname) Or columnType0.Family.Name.StartsWith(fname2)) Then

                                Dim fullname As String = columnType0.Family.Name

                                If columnType0.Family.Name.StartsWith(fname) Then

                                    fullname = fullname.Substring(fname.Length)

                                    Dim nameparts = fullname.Split("x")

                                    If nameparts.Length > 0 Then
                                        If CSng(nameparts(0)) = colA And CSng(nameparts(1)) = colB Then
                                            colIndex(idd) = 1

                                            ' GoTo leaves the symbol loop and the family loop at
                                            ' once and moves on to the next size.
                                            GoTo NextColumn
                                        End If
                                    End If
                                End If

                                If columnType0.Family.Name.StartsWith(fname2) Then

                                    fullname = fullname.Substring(fname2.Length)

                                    If CSng(fullname) = colA Then
                                        colIndex(idd) = 1

                                        ' A round family is matched on its single dimension alone.
                                        GoTo NextColumn
                                    End If

                                End If

                            End If
                        End If

                    Next

                End If
            End While

NextColumn:
        Next idd


    End Sub

    Sub CheckBeamTypesAvailability(ByVal project As Autodesk.Revit.UI.UIDocument, ByVal nBeamsizes As Integer, ByVal Beamsize As String(), ByRef BeamIndex As Integer())

    End Sub
    ''' <summary>
    ''' Collects distinct width-by-depth pairs into a 1-based string array, which ReDim Preserve
    ''' grows by one slot per new pair. Each entry is formatted to three decimals in the current
    ''' culture and parsed back with CSng for comparison. Example: beams of 0.3x0.6, 0.3x0.6 and
    ''' 0.25x0.5 give nbeamsize = 2, with entries "0.300x0.600" and "0.250x0.500". With NBEAM = 0
    ''' the array stays Nothing.
    ''' </summary>
    Sub GetModelBeamSize(ByRef nbeamsize As Integer, ByRef beamsize As String())

        Dim xx, yy As Single

        nbeamsize = 0

        Dim nFound As Integer = 0
        Dim aa As String()
        aa = Nothing

        For ib = 1 To NBEAM


            xx = BEAMS(ib).width
            yy = BEAMS(ib).depth
            nFound = 0

            For j = 1 To nbeamsize
                aa = beamsize(j).Split("x")
                If (xx = CSng(aa(0)) And yy = CSng(aa(1))) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then
                nbeamsize = nbeamsize + 1
                ReDim Preserve beamsize(nbeamsize)
                beamsize(nbeamsize) = xx.ToString("0.000") & "x" & yy.ToString("0.000")

            End If

        Next

    End Sub
    ''' <summary>
    ''' Same scheme as GetModelBeamSize, keyed on each column's A and B values. Two columns of
    ''' 0.4x0.4 and one of 0.3x0.5 give ncolumnsize = 2.
    ''' </summary>
    Sub GetModelColumnSize(ByRef ncolumnsize As Integer, ByRef columnsize As String())

        Dim xx, yy As Single

        ncolumnsize = 0

        Dim nFound As Integer = 0
        Dim aa As String()
        aa = Nothing

        For ic = 1 To NCOL

            xx = COLUMNS(ic).A
            yy = COLUMNS(ic).B
            nFound = 0

            For j = 1 To ncolumnsize
                aa = columnsize(j).Split("x")
                If (xx = CSng(aa(0)) And yy = CSng(aa(1))) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then
                ncolumnsize = ncolumnsize + 1
                ReDim Preserve columnsize(ncolumnsize)
                columnsize(ncolumnsize) = xx.ToString("0.000") & "x" & yy.ToString("0.000")

            End If

        Next


    End Sub
    ''' <summary>
    ''' Collects distinct LINELOADS magnitudes in order of first appearance, using exact Single
    ''' comparison. Example: magnitudes 5, 5 and 7.5 give nLL = 2, with LLoad(1) = 5 and LLoad(2) =
    ''' 7.5.
    ''' </summary>
    Sub GetModelLineloads(ByRef nLL As Integer, ByRef LLoad As Single())

        nLL = 0

        Dim nFound As Integer = 0
        Dim xx As Single = 0.0


        For ill = 1 To NLINELOAD

            nFound = 0
            xx = LINELOADS(ill).magnitute

            For j = 1 To nLL
                If (LLoad(j) = xx) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then

                ' store new lineload
                nLL = nLL + 1
                ' Each new value grows the array by one slot and keeps earlier entries, leaving
                ' index 0 unused.
                ReDim Preserve LLoad(nLL)
                LLoad(nLL) = xx

            End If

        Next
    End Sub
    ''' <summary>
    ''' Same deduplication as GetModelLineloads, applied to POINTLOADS magnitudes. With NPOINTLOAD =
    ''' 0, nPL is 0 and PLoad is left untouched.
    ''' </summary>
    Sub GetModelPloads(ByRef nPL As Integer, ByRef PLoad As Single())

        nPL = 0

        Dim nFound As Integer = 0
        Dim xx As Single = 0.0


        For ipl = 1 To NPOINTLOAD

            nFound = 0
            xx = POINTLOADS(ipl).magnitute

            For j = 1 To nPL
                If (PLoad(j) = xx) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then

                ' store new point load
                nPL = nPL + 1
                ReDim Preserve PLoad(nPL)
                PLoad(nPL) = xx

            End If

        Next
    End Sub

    ''' <summary>
    ''' Distinct slab thicknesses in order of first appearance; CheckFamilyTypeAvailablility passes
    ''' them to CheckSlabTypesAvailability. Thicknesses 200, 250 and 200 give two entries.
    ''' </summary>
    Sub GetModelSlabThicknesses(ByRef nSlabThickness As Integer, ByRef tSlab As Single())

        nSlabThickness = 0

        Dim nFound As Integer = 0
        Dim xx As Single = 0.0


        For ip = 1 To NSLAB
            nFound = 0
            xx = SLABS(ip).thickness

            For j = 1 To nSlabThickness
                If (tSlab(j) = xx) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then
                ' store new slab
                nSlabThickness = nSlabThickness + 1
                ReDim Preserve tSlab(nSlabThickness)
                tSlab(nSlabThickness) = xx

            End If

        Next
    End Sub
    ''' <summary>
    ''' Distinct wall thicknesses in order of first appearance, compared exactly;
    ''' CheckFamilyTypeAvailablility passes them to CheckWallTypesAvailability.
    ''' </summary>
    Sub GetModelWallThicknesses(ByRef nWallThickness As Integer, ByRef tWall As Single())

        nWallThickness = 0

        Dim nFound As Integer = 0
        Dim xx As Single = 0.0


        For iw = 1 To NWALL
            nFound = 0
            xx = WALLS(iw).thickness

            For j = 1 To nWallThickness
                If (tWall(j) = xx) Then
                    nFound = 1
                    Exit For
                End If
            Next

            If nFound = 0 Then
                ' store new wall
                nWallThickness = nWallThickness + 1
                ReDim Preserve tWall(nWallThickness)
                tWall(nWallThickness) = xx

            End If

        Next
    End Sub

End Module
