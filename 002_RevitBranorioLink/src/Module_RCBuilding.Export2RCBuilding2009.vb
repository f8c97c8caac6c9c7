' Writes the building model held in the module's shared arrays to a plain-text file, one titled
' section after another, separated by "#" lines: levels, geometry line groups, beams, walls,
' openings, columns, loads, load cases and combinations, element types and concrete materials.
' Counts come from the shared N* totals, and every element loop runs from index 1, so the arrays
' are read as one-based. Level references are written as NLEVEL minus the stored level ID. Along
' the way it resets the UNITS globals and writes default sizes and a zero group number back into
' the shared beam, wall and column records, so exporting changes the model. Failure is reported
' through ierr and a message box, and success through Form1's text box.
Imports System.Windows.Forms

Partial Module Module_RCBuilding

    Public Sub Export2RCBuilding2009(ByVal FileName As String, ByRef ierr As Integer)
        Dim SRS As String
        Dim i, j As Integer
        Dim SRSbuffer As String
        Dim nFile As Integer
        Dim iLoadcase, iFactor As Integer
        Dim ires As Integer


        ' FreeFile returns a file number not already open, so this export does not clash with
        ' other VB file handles; the same number is closed on both the normal path and in the
        ' Catch.
        nFile = FreeFile()

        Try

            ' OpenMode.Output creates the file or truncates an existing one, so a failed export
            ' leaves a partial file rather than the old contents.
            FileOpen(nFile, FileName, OpenMode.Output)
            SRS = ""
            'Write header
            PrintLine(nFile, "BUILDING 2009")
            PrintLine(nFile, FileName)
            ' Day and month are not zero-padded, e.g. day 5 of month 3 gives "5/3/...". The comma
            ' between the two expressions makes PrintLine move the time to the next print zone
            ' instead of joining it to the date.
            PrintLine(nFile, CStr(DateAndTime.Day(Now)) & "/" & Month(Now) & "/" & Year(Now), Hour(Now) & ":" & Minute(Now))
            PrintLine(nFile, "")
            PrintLine(nFile, "")
            PrintLine(nFile, "(blank)")
            PrintLine(nFile, "(blank)")
            PrintLine(nFile, "(blank)")
            PrintLine(nFile, "(blank)")
            PrintLine(nFile, "(blank)")
            PrintLine(nFile, "#")
            PrintLine(nFile, "UNITS, CODE")
            ' Str puts a leading space before non-negative numbers, e.g. Str(1) gives " 1". This
            ' line writes UNITS as it stood on entry, before the assignments below force it to 1
            ' for the UNITS section.
            PrintLine(nFile, Str(UNITS) + "," + Str(DCODE))
            PrintLine(nFile, "#")

            ' These assignments overwrite shared module settings, so after an export every later
            ' reader of the UNITS_* values sees these metric kN and m settings, whatever was set
            ' before.
            UNITS = 1
            UNITS_SECT_FACTOR = 1
            UNITS_DEFLECTION_FACTOR = 1000
            UNITS_LENGTH = "m"
            UNITS_SECTION = "m"
            UNITS_DEFLECTION = "mm"
            UNITS_FORCE = "kN"
            UNITS_MASS = "t"
            UNITS_M_BEAM = "kNm"
            UNITS_M_SLAB = "kNm/m"
            UNITS_LINE_LOAD = "kN/m"
            UNITS_FLOOR_PRESSURE = "kPa"
            UNITS_STRESS = "kPa"
            UNITS_DENSITY = "t/m^3"
            UNITS_1a = 0
            UNITS_2a = 0
            UNITS_3a = 1
            UNITS_4a = 1
            UNITS_5a = 1
            UNITS_1b = 0
            UNITS_2b = 1
            UNITS_3b = 0
            UNITS_4b = 0
            UNITS_5b = 1
            UNITS_STRESS_FACTOR = 1
            UNITS_SELF_WEIGHT = "kN/m^3"

            ' The order of these lines is the record layout a reader must follow; inserting or
            ' moving one shifts every later value.
            PrintLine(nFile, "UNITS")
            PrintLine(nFile, UNITS)
            PrintLine(nFile, UNITS_SECT_FACTOR)
            PrintLine(nFile, UNITS_DEFLECTION_FACTOR)
            PrintLine(nFile, UNITS_LENGTH)
            PrintLine(nFile, UNITS_SECTION)
            PrintLine(nFile, UNITS_DEFLECTION)
            PrintLine(nFile, UNITS_FORCE)
            PrintLine(nFile, UNITS_MASS)
            PrintLine(nFile, UNITS_M_BEAM)
            PrintLine(nFile, UNITS_M_SLAB)
            PrintLine(nFile, UNITS_LINE_LOAD)
            PrintLine(nFile, UNITS_FLOOR_PRESSURE)
            PrintLine(nFile, UNITS_STRESS)
            PrintLine(nFile, UNITS_DENSITY)
            PrintLine(nFile, UNITS_1a)
            PrintLine(nFile, UNITS_2a)
            PrintLine(nFile, UNITS_3a)
            PrintLine(nFile, UNITS_4a)
            PrintLine(nFile, UNITS_5a)
            PrintLine(nFile, UNITS_1b)
            PrintLine(nFile, UNITS_2b)
            PrintLine(nFile, UNITS_3b)
            PrintLine(nFile, UNITS_4b)
            PrintLine(nFile, UNITS_5b)
            PrintLine(nFile, UNITS_SELF_WEIGHT)
            PrintLine(nFile, UNITS_STRESS_FACTOR)
            PrintLine(nFile, "#")

            'LEVEL INFORMATION
            PrintLine(nFile, "Level Info")
            ' NLEVEL gives how many level blocks follow, and each block is a fixed twelve lines:
            ' name, elevation, height, a blank line and eight zeros.
            PrintLine(nFile, Str(NLEVEL) + "," + Str(NSTOREYG))
            Dim iLevel As Integer
            For iLevel = 1 To NLEVEL
                PrintLine(nFile, LEVELS(iLevel).Name)
                ' Elevations are rounded to two decimals and written with the invariant culture,
                ' so the decimal point is "." whatever the machine locale.
                PrintLine(nFile, Math.Round(LEVELS(iLevel).Elevation, 2).ToString(Globalization.CultureInfo.InvariantCulture))
                ' Storey height is the gap to the next level in the array, e.g. elevations 3.0 and
                ' 6.456 give 3.46. The last level has no next one and gets "0", so the heights are
                ' positive only when LEVELS runs in ascending elevation.
                If iLevel < NLEVEL Then
                    PrintLine(nFile, Math.Round((LEVELS(iLevel + 1).Elevation - LEVELS(iLevel).Elevation), 2).ToString(Globalization.CultureInfo.InvariantCulture))
                Else
                    PrintLine(nFile, "0")
                End If
                PrintLine(nFile, "")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
                PrintLine(nFile, "0")
            Next iLevel
            PrintLine(nFile, "#")


            'GEOMETRY LINE GROUPS  
            PrintLine(nFile, "Geometry Line Groups")
            PrintLine(nFile, NGEOMETRYLINEGROUP.ToString)
            Dim iGeometryLineGroups As Integer
            Dim iclosed As Integer

            For iGeometryLineGroups = 1 To NGEOMETRYLINEGROUP
                iclosed = 0
                ' Any nonzero closed_line_groupNo is reduced to the flag 1; only 0 writes 0.
                If GEOMETRYLINEGROUPS(iGeometryLineGroups).closed_line_groupNo = 0 Then
                    iclosed = 0
                Else
                    iclosed = 1
                End If
                ' Row layout is index, label with commas stripped so it cannot split the row,
                ' corner count, closed flag, then ncorner x,y pairs and the level. Each field is
                ' followed by a comma, so the row ends in a trailing comma.
                SRS = Str(iGeometryLineGroups) + "," + removeCommas(GEOMETRYLINEGROUPS(iGeometryLineGroups).label) + "," + GEOMETRYLINEGROUPS(iGeometryLineGroups).ncorner.ToString + "," + iclosed.ToString + ","
                For j = 1 To GEOMETRYLINEGROUPS(iGeometryLineGroups).ncorner
                    SRS = SRS + Str(GEOMETRYLINEGROUPS(iGeometryLineGroups).x(j)) + "," + Str(GEOMETRYLINEGROUPS(iGeometryLineGroups).y(j)) + ","
                Next j
                ' Levels are counted from the other end of the level list: with NLEVEL = 5, a
                ' levelID of 2 becomes 3, and a levelID equal to NLEVEL becomes 0. Every NLEVEL -
                ' levelID below uses the same conversion.
                SRS = SRS + Str(NLEVEL - GEOMETRYLINEGROUPS(iGeometryLineGroups).levelID) + "," 'Using Struct level numbering
                PrintLine(nFile, SRS)
            Next iGeometryLineGroups
            PrintLine(nFile, "#")

            'Additional information
            PrintLine(nFile, "Revit-exported Additional Geometry Line Groups information")
            PrintLine(nFile, NGEOMETRYLINEGROUP.ToString)
            Dim iGeometryLine As Integer
            ' One row per geometry line group, in the same index order as the section above,
            ' holding its thickness and offset.
            For iGeometryLine = 1 To NGEOMETRYLINEGROUP
                SRS = Str(iGeometryLine) + ","
                SRS = SRS + Str(GEOMETRYLINEGROUPS(iGeometryLine).thickness) + ","
                SRS = SRS + Str(GEOMETRYLINEGROUPS(iGeometryLine).offset) + ","

                PrintLine(nFile, SRS)
            Next iGeometryLine
            PrintLine(nFile, "#")

            'GEOMETRY LINE GROUPS PRESSURE
            PrintLine(nFile, "Revit-exported Pressure")
            PrintLine(nFile, NGEOMETRYLINEGROUP.ToString)
            Dim iGeometryLinePres As Integer
            For iGeometryLinePres = 1 To NGEOMETRYLINEGROUP
                Dim SRS2 As String
                SRS = ""
                SRS = Str(iGeometryLinePres) + ","
                SRS2 = ""
                ' One value per load case. Val turns each stored pressure into a number, and the
                ' last comma is removed below, e.g. group 1 with cases 1.5 and 0 gives " 1, 1.5,
                ' 0".
                For i = 1 To LCASE_MAX_RCBuilding
                    SRS2 += Str(Val(GEOMETRYLINEGROUPS(iGeometryLinePres).pressure(i)) * 1) + ","
                Next i
                SRS += SRS2
                ' Removes exactly one character; when LCASE_MAX_RCBuilding is 0, that is the comma
                ' after the index.
                SRS = SRS.Remove(SRS.Length - 1, 1)
                PrintLine(nFile, SRS)
            Next iGeometryLinePres
            PrintLine(nFile, "#")

            'BEAMS
            PrintLine(nFile, "BEAMS 2009")
            PrintLine(nFile, Str(NBEAM))
            Dim nn As Integer
            For nn = 1 To NBEAM
                SRS = Str(nn) + "," + removeCommas(BEAMS(nn).label) + ","
                SRS = SRS + Str(BEAMS(nn).x1) + "," + Str(BEAMS(nn).y1) + ","
                SRS = SRS + Str(BEAMS(nn).x2) + "," + Str(BEAMS(nn).y2) + ","


                ' Zero dimensions are replaced by defaults of 0.2 wide by 0.25 deep and written
                ' back into BEAMS, so the shared model keeps these sizes after the export.
                If BEAMS(nn).width = 0 Then BEAMS(nn).width = 0.2
                If BEAMS(nn).depth = 0 Then BEAMS(nn).depth = 0.25

                SRS = SRS + Str(BEAMS(nn).width) + ","
                SRS = SRS + Str(BEAMS(nn).depth) + ","
                SRS = SRS + Str(BEAMS(nn).EndFixity) + ","
                SRS = SRS + Str(BEAMS(nn).type) + ","
                SRS = SRS + Str(BEAMS(nn).offset) + ","
                SRS = SRS + Str(NLEVEL - BEAMS(nn).levelID)  'Using Struct level numbering
                PrintLine(nFile, SRS)
            Next nn
            PrintLine(nFile, "#")

            'WALLS
            PrintLine(nFile, "WALLS 2009")
            PrintLine(nFile, Str(NWALL))
            Dim nw As Integer
            For nw = 1 To NWALL
                SRS = Str(nw) + "," + removeCommas(WALLS(nw).label) + ","
                SRS = SRS + Str(WALLS(nw).x1) + "," + Str(WALLS(nw).y1) + ","
                SRS = SRS + Str(WALLS(nw).x2) + "," + Str(WALLS(nw).y2) + ","
                ' A zero thickness becomes 0.2 in WALLS itself, not just in the file.
                If WALLS(nw).thickness = 0 Then WALLS(nw).thickness = 0.2
                SRS = SRS + Str(WALLS(nw).thickness) + ","
                SRS = SRS + Str(WALLS(nw).EndFixity) + ","
                SRS = SRS + Str(WALLS(nw).type) + ","
                SRS = SRS + Str(WALLS(nw).Height) + ","
                ' BelowAbove is followed by ", " with a space, and PartialFixity is concatenated
                ' as it stands, without Str.
                SRS = SRS + Str(WALLS(nw).BelowAbove) + ", "
                SRS = SRS + WALLS(nw).PartialFixity + ","
                SRS = SRS + Str(NLEVEL - WALLS(nw).levelID) + ","
                SRS = SRS + Str(WALLS(nw).Support) + ","
                ' GroupNumber is reset to 0 in the shared record before it is written, so every
                ' wall is exported with group 0.
                WALLS(nw).GroupNumber = 0
                SRS = SRS + Str(WALLS(nw).GroupNumber) + ","
                ' Both levelID and levelID_END are converted with NLEVEL minus the ID.
                SRS = SRS + Str(NLEVEL - WALLS(nw).levelID_END) 'Using Struct level numbering
                PrintLine(nFile, SRS)
            Next nw
            PrintLine(nFile, "#")


            'Doors/Windows
            PrintLine(nFile, "Door/Windows")
            ' This section has no leading count. Only walls with hasDoorWindow = 1 appear, each as
            ' a "wallIndex,count" line followed by count lines of x0,y0,width,height, e.g. wall 4
            ' with two openings gives "4,2" and two rows. The "#" that opens the column section
            ' marks the end.
            For i = 1 To NWALL
                If WALLS(i).hasDoorWindow = 1 Then
                    ' i.ToString has no leading space, unlike the Str-built indexes in the other
                    ' sections.
                    SRSbuffer = i.ToString + "," & WALLS(i).nDoorWindows
                    PrintLine(nFile, SRSbuffer)
                    For j = 1 To WALLS(i).nDoorWindows
                        SRSbuffer = ""
                        SRSbuffer = SRSbuffer + WALLS(i).DoorWindows(j).x0.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                        SRSbuffer = SRSbuffer + WALLS(i).DoorWindows(j).y0.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                        SRSbuffer = SRSbuffer + WALLS(i).DoorWindows(j).width.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                        SRSbuffer = SRSbuffer + WALLS(i).DoorWindows(j).height.ToString(Globalization.CultureInfo.InvariantCulture)
                        PrintLine(nFile, SRSbuffer)
                    Next j
                End If
            Next i

            ' Column
            PrintLine(nFile, "#")
            PrintLine(nFile, "COLUMNS 2009")
            PrintLine(nFile, Str(NCOL))
            Dim np As Integer
            For np = 1 To NCOL
                SRS = Str(np) + "," + removeCommas(COLUMNS(np).label) + ",": SRS = SRS + Str(COLUMNS(np).x) + "," + Str(COLUMNS(np).y) + ","
                SRS = SRS + Str(COLUMNS(np).Shape) + ","
                With COLUMNS(np)
                    ' Rectangular columns with either side zero (so the product is zero) get 0.3
                    ' by 0.3, and circular columns with A = 0 get A = 0.3. These defaults are
                    ' written back into COLUMNS.
                    If .Shape = Shape.Rectangular Then
                        If .A * .B = 0 Then
                            .A = 0.3
                            .B = 0.3
                        End If
                    End If
                    If .Shape = Shape.Circular Then
                        If .A = 0 Then
                            .A = 0.3
                        End If
                    End If
                End With
                ' B is written for every shape, including circular, where it is left as stored.
                SRS = SRS + Str(COLUMNS(np).A) + ","
                SRS = SRS + Str(COLUMNS(np).B) + ","
                SRS = SRS + Str(COLUMNS(np).Angle) + ", "
                SRS = SRS + Str(COLUMNS(np).EndFixity) + ","
                SRS = SRS + Str(COLUMNS(np).type) + ","
                SRS = SRS + Str(COLUMNS(np).Height) + ","
                SRS = SRS + Str(COLUMNS(np).BelowAbove) + ", "
                SRS = SRS + COLUMNS(np).PartialFixity + ","
                SRS = SRS + Str(NLEVEL - COLUMNS(np).levelID) + "," 'Using Struct level numbering
                SRS = SRS + Str(COLUMNS(np).Support)
                PrintLine(nFile, SRS)
                ' Complex columns add two lines after their row: the corner count of
                ' CurveArray(1), then one line of x,y pairs with a trailing comma. Only the first
                ' curve is exported.
                If COLUMNS(np).Shape = Shape.Complex Then
                    SRS = Str(COLUMNS(np).CurveArray(1).ncorner)
                    PrintLine(nFile, SRS)
                    SRS = ""
                    For j = 1 To COLUMNS(np).CurveArray(1).ncorner
                        SRS = SRS + Str(COLUMNS(np).CurveArray(1).x(j)) + "," + Str(COLUMNS(np).CurveArray(1).y(j)) + ","
                    Next j
                    PrintLine(nFile, SRS)
                End If
            Next np

            'Lineload
            PrintLine(nFile, "#")
            PrintLine(nFile, "LINE LOAD 2009")
            PrintLine(nFile, NLINELOAD.ToString)
            Dim nq As Integer
            For nq = 1 To NLINELOAD
                SRS = Str(nq) + "," + removeCommas(LINELOADS(nq).label) + ","
                ' Coordinates and magnitude use invariant-culture ToString, which adds no leading
                ' space, while the index field uses Str.
                SRS = SRS + LINELOADS(nq).x1.ToString(Globalization.CultureInfo.InvariantCulture) + "," + LINELOADS(nq).y1.ToString(Globalization.CultureInfo.InvariantCulture) + "," + LINELOADS(nq).x2.ToString(Globalization.CultureInfo.InvariantCulture) + "," + LINELOADS(nq).y2.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                SRS = SRS + LINELOADS(nq).magnitute.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                ' The stored load case is shifted up by one, e.g. loadcase 0 is written as 1; the
                ' following field is always 0.
                SRS = SRS + Str(LINELOADS(nq).loadcase + 1) + ","
                SRS = SRS + Str(0) + ","
                SRS = SRS + Str(NLEVEL - LINELOADS(nq).levelID) 'Using Struct level numbering
                PrintLine(nFile, SRS)
            Next nq

            'Pointload
            PrintLine(nFile, "#")
            PrintLine(nFile, "POINT LOAD 2009")
            PrintLine(nFile, NPOINTLOAD.ToString)
            Dim nr As Integer

            For nr = 1 To NPOINTLOAD
                SRS = Str(nr) + "," + removeCommas(POINTLOADS(nr).label) + ","
                SRS = SRS + POINTLOADS(nr).x.ToString(Globalization.CultureInfo.InvariantCulture) + "," + POINTLOADS(nr).y.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                SRS = SRS + POINTLOADS(nr).magnitute.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                ' Same +1 load-case shift and constant 0 field as the line loads.
                SRS = SRS + Str(POINTLOADS(nr).loadcase + 1) + ","
                SRS = SRS + Str(0) + ","
                SRS = SRS + Str(NLEVEL - POINTLOADS(nr).levelID) 'Using Struct level numbering
                PrintLine(nFile, SRS)
            Next nr

            'Load case Labels
            PrintLine(nFile, "#")
            PrintLine(nFile, "LOAD CASE LABEL 2009")
            ' The self-weight case number goes first, then exactly LCASE_MAX_RCBuilding labels,
            ' one per line.
            PrintLine(nFile, Material.LoadCaseSelfWeight.ToString)
            For j = 1 To LCASE_MAX_RCBuilding
                PrintLine(nFile, Material.LoadCaseLabels(j))
            Next j

            'Load combinations
            PrintLine(nFile, "#")
            PrintLine(nFile, "LOAD COMBINATION LABEL AND FACTORS 2009")
            PrintLine(nFile, LCASE_MAX_RCBuilding.ToString)
            ' A square table: one row per combination holding its label and one factor per load
            ' case, taken from LoadCombFactors(combination, case). The trailing comma is trimmed
            ' as in the pressure section.
            For iLoadcase = 1 To LCASE_MAX_RCBuilding
                SRS = Str(iLoadcase) + "," + removeCommas(Material.LoadCombLabels(iLoadcase)) + ","
                SRSbuffer = ""
                For iFactor = 1 To LCASE_MAX_RCBuilding
                    SRSbuffer = SRSbuffer + Material.LoadCombFactors(iLoadcase, iFactor).ToString(Globalization.CultureInfo.InvariantCulture) + ","
                Next iFactor
                SRS = SRS + SRSbuffer
                SRS = SRS.Remove(SRS.Length - 1, 1)
                PrintLine(nFile, SRS)
            Next iLoadcase

            'Envelope
            PrintLine(nFile, "#")
            PrintLine(nFile, "LOAD COMBINATION Envelope 2009")
            PrintLine(nFile, LCASE_MAX_RCBuilding.ToString)
            For iLoadcase = 1 To LCASE_MAX_RCBuilding
                ' Val turns the stored envelope entry into a number, and the assignment to the
                ' String SRS formats it, so text that does not start with a number is written as
                ' 0.
                SRS = Val(Material.LoadCombEnvelope(iLoadcase))
                PrintLine(nFile, SRS)
            Next iLoadcase

            'C.types
            PrintLine(nFile, "#")
            PrintLine(nFile, "C.TYPES")
            ' Val(...) * 1 + 0 gives the count as a number. Each type table then writes columns 1
            ' and 2 of its row, separated by ", ".
            PrintLine(nFile, Val(NCOL_TYPE) * 1 + 0)
            Dim iCount As Integer
            For iCount = 1 To NCOL_TYPE
                PrintLine(nFile, COLUMNS_TYPE(iCount, 1).ToString + ", " + COLUMNS_TYPE(iCount, 2).ToString)
            Next iCount

            'Wall type
            PrintLine(nFile, "#")
            PrintLine(nFile, "W.TYPES")
            PrintLine(nFile, Val(NWALL_TYPE) * 1 + 0)
            For iCount = 1 To NWALL_TYPE
                PrintLine(nFile, WALLS_TYPE(iCount, 1).ToString + ", " + WALLS_TYPE(iCount, 2).ToString)
            Next iCount

            'B.Types
            PrintLine(nFile, "#")
            PrintLine(nFile, "B.TYPES")
            PrintLine(nFile, Val(NBEAM_TYPE) * 1 + 0)
            For iCount = 1 To NBEAM_TYPE
                PrintLine(nFile, BEAMS_TYPE(iCount, 1).ToString + ", " + BEAMS_TYPE(iCount, 2).ToString)
            Next iCount

            'S.Types
            PrintLine(nFile, "#")
            PrintLine(nFile, "S.TYPES")
            PrintLine(nFile, Val(NSLAB_TYPE) * 1 + 0)
            For iCount = 1 To NSLAB_TYPE
                PrintLine(nFile, SLABS_TYPE(iCount, 1).ToString + ", " + SLABS_TYPE(iCount, 2).ToString)
            Next iCount

            'Areaload
            PrintLine(nFile, "#")
            PrintLine(nFile, "Areaload")
            PrintLine(nFile, NAREALOAD)
            ' With no area loads, only the count 0 is written and the AreaLoad_or_PressureLoad
            ' block is left out.
            If NAREALOAD > 0 Then
                Dim nAreaLoad, iCornerArea As Integer
                For nAreaLoad = 1 To NAREALOAD
                    ' Each area load takes three lines: index, corner count, label and x,y pairs
                    ' with a trailing comma; then the converted level on its own; then magnitude
                    ' and load case.
                    SRS = Str(nAreaLoad) + "," + Str(AREALOADS(nAreaLoad).ncorner) + ","
                    SRS = SRS + removeCommas(AREALOADS(nAreaLoad).label) + ","
                    For iCornerArea = 1 To AREALOADS(nAreaLoad).ncorner
                        SRS = SRS + Str(AREALOADS(nAreaLoad).x(iCornerArea)) + "," + Str(AREALOADS(nAreaLoad).y(iCornerArea)) + ","
                    Next iCornerArea
                    PrintLine(nFile, SRS)
                    PrintLine(nFile, NLEVEL - AREALOADS(nAreaLoad).levelID) 'Using Struct level numbering
                    SRS = ""
                    SRS = SRS + AREALOADS(nAreaLoad).magnitute.ToString(Globalization.CultureInfo.InvariantCulture) + ","
                    ' The load case is written as stored, without the +1 shift applied to line and
                    ' point loads.
                    SRS = SRS + Str(AREALOADS(nAreaLoad).loadcase) + ","
                    SRS = SRS + " ,"
                    ' Appending " ," and then dropping the last character leaves a trailing ", ",
                    ' e.g. magnitude 2.5 and case 1 give "2.5, 1, ".
                    SRS = Left(SRS, Len(SRS) - 1)
                    PrintLine(nFile, SRS)
                Next nAreaLoad

                'Export the area/pressure load onto the slab and area load (will not be able to distinguish a hole inside an area load case)
                ires = 1
                PrintLine(nFile, "AreaLoad_or_PressureLoad")
                PrintLine(nFile, ires.ToString)
                PrintLine(nFile, "#")
            End If

            PrintLine(nFile, "#")

            ' Exactly 20 material slots are always written; the arrays run 0 to 20, and slot 0 is
            ' never used.
            Dim nMaterialTypes As Integer = 20
            Dim ConcreteMaterial(nMaterialTypes) As String
            Dim Poisson_concrete(nMaterialTypes), Ec(nMaterialTypes), Unit_Weight_concrete(nMaterialTypes), Strength_concrete(nMaterialTypes) As Single

            For i = 1 To nMaterialTypes
                ' Column 2 of iConcreteMaterialTypes picks the element list the material is read
                ' from (1 slabs, 2 columns, 3 beams, 4 walls), and column 3 is the index into that
                ' list. Any other code leaves the slot with no name and zero numbers.
                If iConcreteMaterialTypes(i, 2) = 1 Then
                    ' The name is "C" plus the strength rounded to a whole number, e.g. 32.4 gives
                    ' "C32".
                    ConcreteMaterial(i) = "C" + SLABS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Ec(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poisson_concrete(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    Unit_Weight_concrete(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    Strength_concrete(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.Strength
                ElseIf iConcreteMaterialTypes(i, 2) = 2 Then
                    ConcreteMaterial(i) = "C" + COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Ec(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poisson_concrete(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    Unit_Weight_concrete(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    Strength_concrete(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Strength
                ElseIf iConcreteMaterialTypes(i, 2) = 3 Then
                    ConcreteMaterial(i) = "C" + BEAMS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Ec(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poisson_concrete(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    Unit_Weight_concrete(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    Strength_concrete(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.Strength
                ElseIf iConcreteMaterialTypes(i, 2) = 4 Then
                    ConcreteMaterial(i) = "C" + WALLS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Ec(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poisson_concrete(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    Unit_Weight_concrete(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    Strength_concrete(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.Strength
                End If
            Next i

            'MATERIALS
            PrintLine(nFile, "MATERIALS")
            PrintLine(nFile, Val(nMaterialTypes) * 1 + 0)
            For i = 1 To nMaterialTypes
                ' Every material row starts with a constant 0. An unfilled slot writes "0,,0,0,0"
                ' because its Nothing name concatenates as empty.
                SRS = "0,"
                SRS = SRS + ConcreteMaterial(i) + ","
                ' Ec is scaled by 1000 on output, e.g. 30 becomes 30000.
                SRS = SRS + (Ec(i) * 1000).ToString(Globalization.CultureInfo.InvariantCulture) + ","
                SRS = SRS + Poisson_concrete(i).ToString(Globalization.CultureInfo.InvariantCulture) + ","
                SRS = SRS + Unit_Weight_concrete(i).ToString(Globalization.CultureInfo.InvariantCulture)
                PrintLine(nFile, SRS)
            Next i
            PrintLine(nFile, "#")
            PrintLine(nFile, "STRENGTH MATERIALS")
            ' One line per slot, also 20 in all: strength times 1000 with two decimals, e.g. 32
            ' gives "32000.00". A slot gets a blank line when column 3 of iConcreteMaterialTypes
            ' is 0; this test uses the index column, not the type code checked above.
            For i = 1 To nMaterialTypes
                Dim SRS2 = ""
                If iConcreteMaterialTypes(i, 3) <> 0 Then
                    SRS2 = (Strength_concrete(i) * 1000).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
                End If
                PrintLine(nFile, SRS2)
            Next i
            PrintLine(nFile, "#")
            ' Closing here flushes the file before the success message is shown; an exception
            ' anywhere above skips this line and goes to the Catch.
            FileClose(nFile)

        Catch ex As Exception
            ' Any exception closes the file, is shown and sets ierr; the lines already written
            ' stay in the file.
            FileClose(nFile)
            ' ierr is set only on failure; on success it keeps whatever value the caller passed
            ' in.
            ierr = 1
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try
        ' This message runs only when the Try block finished.
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Export successfully."
    End Sub

End Module
