' Loads a building model from a comma-separated text file into the module's shared arrays and
' counters, then posts a status message on the main form. The file is first opened only to check
' its first line. It is then read in one fixed line-by-line sequence from levels through line
' loads. After that it is reopened once per later section (point loads, slab pressures, slab
' geometry lines and groups, materials, strengths), each found by scanning from the top for its
' marker line. Level numbers in the file become level indices by subtraction from NLEVEL, so the
' storey count must be known before any element is read. ierr returns 1 when the header check
' fails and 0 otherwise.
Partial Module Module_RCBuilding

    Public Sub ImportRCBuildingDataFile(ByVal fn As String, ByRef ierr As Integer)

        Dim ca, cb, ci As Integer
        Dim str As String
        Dim arr() As String
        Dim fields() As String
        Dim NN As Integer

        Dim i, j, jj, k, ll As Integer
        Dim N, m As Integer

        Dim store As Single

        ' These calls run before the header check, so they take effect even when the import stops
        ' with ierr = 1.
        ClearExtractedModelInfo()
        SetVariables(ExportImportType.RCBuilding)
        ierr = 0

        ' This first pass only checks the header; leaving the Using block closes the reader,
        ' including on the early Return below.
        Using sr As New System.IO.StreamReader(fn)

            '-----------------------------------------------------------------------------------------------------------------------
            'Const BUILDING V100 
            'Const BASIC_LOAD_CASE_MAX 7 
            'Const LOAD_COMBINATION_MAX 10
            '-----------------------------------------------------------------------------------------------------------------------
            str = sr.ReadLine
            ' An empty file makes ReadLine return Nothing, which is caught here before Contains is
            ' called; any first line not containing the expected text is rejected.
            If str Is Nothing OrElse Not (str.Contains("BUILDING 2000")) Then
                MessageBox.Show("File is not R/C Building data file.", "Error", MessageBoxButtons.OK)
                ierr = 1
                Return
            End If
            'Read the first line; if it does not hold the program code, exit with ierr=1 (error)

        End Using

        'reopen the file to read the values
        Using sr As New System.IO.StreamReader(fn)

            '-----------------------------------------------------------------------------------------------------------------------
            'Const BUILDING V100 
            'Const BASIC_LOAD_CASE_MAX 7 
            'Const LOAD_COMBINATION_MAX 10

            'LEVELS {Gridline, Elevation[m], Name}
            '-----------------------------------------------------------------------------------------------------------------------

            str = sr.ReadLine
            'Empty line

            '-----------------------------------------------------------------------------------------------------------------------
            str = sr.ReadLine
            'LEVELS {Gridline, Elevation[m], Name}
            '-----------------------------------------------------------------------------------------------------------------------
            str = sr.ReadLine
            ' These lines are skipped by position, not by content, so the layout before the storey
            ' counts must match exactly; one extra or missing line shifts every later read.
            str = sr.ReadLine
            str = sr.ReadLine
            str = sr.ReadLine
            str = sr.ReadLine
            str = sr.ReadLine
            str = sr.ReadLine
            str = sr.ReadLine
            'NSTORY
            '-----------------------------------------------------------------------------------------------------------------------
            NSTOREYG = 0

            ' arr(0) is the number of storeys read below, and NLEVEL adds one for the roof level
            ' set after the loop, so a line starting "4," gives NLEVEL = 5.
            arr = sr.ReadLine().Split(",")

            NLEVEL = CInt(arr(0)) + 1
            N = NLEVEL
            cb = CInt(arr(1)) + 1


            str = sr.ReadLine
            '"NStoreyG, NBasementG"

            store = 0
            ' Each storey takes two lines, a data line whose second field is the storey height and
            ' then a name line. Elevations accumulate, so a level sits at the sum of the heights
            ' below it: heights 3.0 and 3.5 give elevations 0 and 3.0 and a roof at 6.5.
            For i = 1 To (NLEVEL - 1)
                'Read a line: level number, level height
                arr = sr.ReadLine().Split(",")

                LEVELS(i).Elevation = store
                LEVELS(i).Name = sr.ReadLine()
                'Read the level name
                store = store + CSng(arr(1))
            Next
            LEVELS(NLEVEL).Name = "Roof"
            LEVELS(NLEVEL).Elevation = store

            ' SetUpBuildingLevels is called only after every level, including the roof, has its
            ' name and elevation.
            str = sr.ReadLine
            'VERSION:17.5
            SetUpBuildingLevels()
            str = sr.ReadLine()
            ' Units are not read from the file; they are fixed to metres, kilonewtons and tonnes,
            ' with the deflection factor of 1000 paired with millimetres.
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
            'PROGRAM VERSION:18.5
            'UNITS [m, KN, T]
            'UNITS_OK:True
            UNITS_STRESS_FACTOR = 1
            UNITS_SELF_WEIGHT = "kN/m^3"

            str = sr.ReadLine()
            str = sr.ReadLine()
            'GRID
            str = sr.ReadLine()
            'gridline number,GridX,GridY

            str = sr.ReadLine()
            ' This block is also skipped purely by count, so the lines before the grid data must
            ' match the expected layout exactly.
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()

            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()
            str = sr.ReadLine()

            '-----------------------------------------------------------------------------------------------------------------------
            str = sr.ReadLine()
            'GRID {Gridline, GridX, GridY}
            '-----------------------------------------------------------------------------------------------------------------------
            arr = sr.ReadLine().Split(",")

            ' All eight values come from one comma-separated line; CInt rounds decimals and throws
            ' on text or an empty field.
            Grid(1) = CInt(arr(0))
            Grid(2) = CInt(arr(1))
            Grid(3) = CInt(arr(2))
            Grid(4) = CInt(arr(3))

            Grid(5) = CInt(arr(4))
            Grid(6) = CInt(arr(5))
            Grid(7) = CInt(arr(6))
            Grid(8) = CInt(arr(7))

            str = sr.ReadLine()
            str = sr.ReadLine()

            str = sr.ReadLine()
            ' The column count sits on a line of its own, and exactly that many column lines
            ' follow.
            NCOL = CInt(str)
            For i = 1 To NCOL
                arr = sr.ReadLine().Split(",") 'will have the data
                'Level no, col no, x coord, 

                For j = 1 To arr.Length
                    ' Quotes are stripped from every field before conversion; a quoted value
                    ' containing a comma has already been split apart by Split(",").
                    arr(j - 1) = arr(j - 1).Replace("""", "")  'works here with model name without error, so leave it
                Next

                ' The file's level number is reversed into a level index: with NLEVEL = 5, level 1
                ' in the file becomes 4 and level 4 becomes 1. The trimmed text is turned into a
                ' number by the subtraction.
                COLUMNS(i).levelID = NLEVEL - LTrim(arr(0))
                COLUMNS(i).label = LTrim(arr(1))
                COLUMNS(i).X = CSng(Trim(arr(2)))
                COLUMNS(i).Y = CSng(arr(3))
                ' Only the exact text Circle after removing leading spaces gives a circular
                ' column; anything else, including other letter case or trailing spaces, becomes
                ' rectangular.
                If LTrim(arr(4)) = "Circle" Then
                    COLUMNS(i).shape = Shape.Circular
                Else
                    COLUMNS(i).shape = Shape.Rectangular
                End If


                COLUMNS(i).A = arr(5)
                ' B goes through Val, which reads the leading number and gives 0 for blank or
                ' non-numeric text.
                COLUMNS(i).B = Val(arr(6))
                COLUMNS(i).angle = arr(7)
                COLUMNS(i).type = 1
            Next

            str = sr.ReadLine
            'End of Panel data
            str = sr.ReadLine
            'VWall Data
            NWALL = CInt(sr.ReadLine)


            ' Each wall line gives level, label, the two end points and the thickness, with the
            ' same level reversal as for columns.
            For i = 1 To NWALL
                arr = sr.ReadLine().Split(",") 'will have data
                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next

                WALLS(i).levelID = NLEVEL - LTrim(arr(0))
                WALLS(i).label = LTrim(arr(1))
                WALLS(i).X1 = CSng(arr(2))
                WALLS(i).Y1 = CSng(arr(3))
                WALLS(i).X2 = CSng(arr(4))
                WALLS(i).Y2 = CSng(arr(5))
                WALLS(i).thickness = CSng(arr(6))
                WALLS(i).type = 1


            Next

            str = sr.ReadLine
            'End of VWall data

            str = sr.ReadLine
            'Beams data

            NBEAM = CInt(sr.ReadLine())
            ' Beam lines follow the same pattern, with width and depth in fields 6 and 7.
            For i = 1 To NBEAM
                'BEAM {Level No, beam no, label, x1, y1, x2, y2, width, depth}
                arr = sr.ReadLine().Split(",")

                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next

                BEAMS(i).levelID = NLEVEL - LTrim(arr(0))
                BEAMS(i).label = LTrim(arr(1))
                BEAMS(i).X1 = CSng(arr(2))
                BEAMS(i).Y1 = CSng(arr(3))
                BEAMS(i).X2 = CSng(arr(4))
                BEAMS(i).Y2 = CSng(arr(5))
                BEAMS(i).width = CSng(arr(6))
                BEAMS(i).depth = CSng(arr(7))
                BEAMS(i).type = 1

            Next

            str = sr.ReadLine
            'End of data

            str = sr.ReadLine
            'NUMBER
            NSLAB = CInt(sr.ReadLine)
            ' Every slab is read with four corners: corner j comes from fields 2j and 2j+1, so
            ' corners occupy fields 2 to 9, and the thickness is taken from field 2*4+2 = 10.
            ' Fields 0 and 1 are the level and the label.
            For i = 1 To NSLAB
                '1,"o"         ,2,"o"         ,5,"1",0.4, 1.4,-0.4, 1.4,-0.4,-1.4, 0.4,-1.4,0
                'slab no,label,"1",blank, x1,y1,x2,y2,x3,y3,x4,y4
                arr = sr.ReadLine().Split(",")

                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next


                SLABS(i).levelID = NLEVEL - LTrim(arr(0))
                SLABS(i).label = LTrim(arr(1))

                Dim nc As Integer = 4
                SLABS(i).ncorner = nc
                ' The corner arrays are sized by nc, so corners use indices 1 to 4 and index 0 is
                ' left unused.
                ReDim SLABS(i).x(nc)
                ReDim SLABS(i).y(nc)
                For j = 1 To nc
                    SLABS(i).x(j) = CSng(arr(2 * j))
                    SLABS(i).y(j) = CSng(arr(2 * j + 1))
                Next

                If SLABS(i).ncorner > 4 Then
                    Dim xy1(SLABS(i).ncorner, 2) As Single
                    Dim xy2(SLABS(i).ncorner, 2) As Single

                    For j = 1 To SLABS(i).ncorner
                        xy1(j, 1) = SLABS(i).x(j)
                        xy1(j, 2) = SLABS(i).y(j)
                    Next j

                    Call delete_duplicate_elements_in_array_Type2(SLABS(i).ncorner, xy1, ca, xy2)
                    If ca <> SLABS(i).ncorner Then
                        SLABS(i).ncorner = ca

                        ReDim Preserve SLABS(i).x(ca)
                        ReDim Preserve SLABS(i).y(ca)
                        For k = 1 To SLABS(i).ncorner
                            SLABS(i).x(k) = CSng(xy2(k, 1).ToString("0.0000"))
                            SLABS(i).y(k) = CSng(xy2(k, 2).ToString("0.0000"))
                        Next k

                    End If
                ElseIf SLABS(i).ncorner = 4 Then
                    ' The corners are copied into a 1-based point table for
                    ' delete_duplicate_elements_in_array_Type2, which returns a count in ci and
                    ' points in xy2.
                    Dim xy1(SLABS(i).ncorner, 2) As Single
                    Dim xy2(SLABS(i).ncorner, 2) As Single

                    For j = 1 To SLABS(i).ncorner
                        xy1(j, 1) = SLABS(i).x(j)
                        xy1(j, 2) = SLABS(i).y(j)
                    Next j

                    Call delete_duplicate_elements_in_array_Type2(SLABS(i).ncorner, xy1, ci, xy2)
                    ' When the returned count is three, the slab keeps four corners: the first
                    ' three take the returned points rounded to four decimals through
                    ' ToString("0.0000"), and the fourth repeats the first, so the outline has
                    ' three distinct points. Any other count leaves the corners as read.
                    If ci = SLABS(i).ncorner - 1 Then
                        SLABS(i).ncorner = 4
                        ReDim Preserve SLABS(i).x(4)
                        ReDim Preserve SLABS(i).y(4)
                        For k = 1 To SLABS(i).ncorner - 1
                            SLABS(i).x(k) = CSng(xy2(k, 1).ToString("0.0000"))
                            SLABS(i).y(k) = CSng(xy2(k, 2).ToString("0.0000"))
                        Next k
                        SLABS(i).x(4) = SLABS(i).x(1)
                        SLABS(i).y(4) = SLABS(i).y(1)

                    End If

                End If

                ' Thickness is read from field 10 whatever happened to the corners, since nc still
                ' holds 4.
                SLABS(i).thickness = CSng(arr(2 * nc + 2))
                SLABS(i).type = 1

            Next

            str = sr.ReadLine
            'Slab no, AS, BS,....
            str = sr.ReadLine
            'End of slab data
            NN = CInt(sr.ReadLine)
            'obsolete
            For i = 1 To LCASE_MAX_RCBuilding
                ' General properties no+ name

                arr = sr.ReadLine().Split(",")

                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next

                ' Each line supplies one load case label in field 0 and one combination label in
                ' field 1, stored at the same index; the loop length is LCASE_MAX_RCBuilding, not
                ' the count read into NN.
                Material.LoadCaseLabels(i) = arr(0)
                Material.LoadCombLabels(i) = arr(1)
            Next
            ' One line per row of factors: field 0 is skipped and row i, column j comes from
            ' arr(j), with a blank field giving 0. Each line needs at least LCASE_MAX_RCBuilding +
            ' 1 fields or arr(j) is out of range.
            For i = 1 To LCASE_MAX_RCBuilding
                str = sr.ReadLine()
                arr = str.Split(",")

                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next
                'obsolete
                For j = 1 To LCASE_MAX_RCBuilding
                    If Trim(arr(j)) <> "" Then
                        Material.LoadCombFactors(i, j) = CSng(arr(j))
                    Else
                        Material.LoadCombFactors(i, j) = 0
                    End If
                Next
            Next

            'obsolete
            str = sr.ReadLine
            ' The two lines here and the LCASE_MAX_RCBuilding lines that follow are read and
            ' discarded.
            str = sr.ReadLine
            'CALC
            'obsolete
            For j = 1 To LCASE_MAX_RCBuilding
                str = sr.ReadLine
                'DEAD1, DEAD2, DEBASEMENTWALL, SOILPRESSURE, LIVE_LIGHT, SEISMIC
            Next

            ' The per-level block is skipped by count too: N equals NLEVEL including the roof, so
            ' with NLEVEL = 5 and LCASE_MAX_RCBuilding = 7, 35 lines are consumed.
            For j = 1 To N
                For i = 1 To LCASE_MAX_RCBuilding
                    str = sr.ReadLine()
                    '1, "Live_Light", "LL1", "Uniformly Distributed Load", 2.4

                Next
            Next

            str = sr.ReadLine
            ' End of Pressure Loads Data
            Do
                ' From here the reader searches for the LINE LOAD marker instead of counting
                ' lines, stopping at the marker or at the end of the stream.
                str = sr.ReadLine
            Loop Until Trim(str) = "LINE LOAD" OrElse sr.EndOfStream = True

            str = sr.ReadLine
            ' If the stream ended before the marker, ReadLine gives Nothing and Trim turns it into
            ' an empty string, so NLINELOAD keeps its prior value.
            If Trim(str) <> "" Then
                NLINELOAD = CInt(str)
            End If

            '-----------------------------------------------------------------------------------------------------------------------
            'NLINELOAD 
            'LineLoad_no Label x1 y1 x2 y2 LG1 LC1 LG2 LC2
            '-----------------------------------------------------------------------------------------------------------------------

            For i = 1 To NLINELOAD
                ' Line-load fields are level in 0, end points in 2 to 5, magnitude in 6 and load
                ' case in 7.
                arr = sr.ReadLine().Split(",") 'Data is here

                For j = 1 To arr.Length
                    arr(j - 1) = arr(j - 1).Replace("""", "")
                Next

                LINELOADS(i).x1 = CSng(arr(2))
                LINELOADS(i).y1 = CSng(arr(3))
                LINELOADS(i).x2 = CSng(arr(4))
                LINELOADS(i).y2 = CSng(arr(5))
                LINELOADS(i).magnitute = CSng(arr(6))
                ' Load cases are stored zero-based, so case 1 in the file becomes 0. Both ends get
                ' z = 0, placing the load at the level given by levelID.
                LINELOADS(i).loadcase = CInt(arr(7)) - 1
                LINELOADS(i).z1 = 0
                LINELOADS(i).z2 = LINELOADS(i).z1
                LINELOADS(i).levelID = NLEVEL - CInt(arr(0))

            Next

        End Using


        ' Point loads are found by a fresh scan from the top; i records whether the marker was
        ' seen, and without it the section is skipped and NPOINTLOAD is left untouched.
        Using sr As New System.IO.StreamReader(fn)
            i = 0
            Do
                str = sr.ReadLine
                If Trim(str) = "POINT LOAD" Then
                    i = 1
                    Exit Do
                End If
            Loop Until sr.EndOfStream = True

            If (i = 1) Then
                str = sr.ReadLine
                If Trim(str) <> "" Then
                    NPOINTLOAD = CInt(str)
                End If
                '-----------------------------------------------------------------------------------------------------------------------
                ' NPOINTLOAD 
                'No pointloadno  label level x y LG1 LC1 LG2 LC2
                '-----------------------------------------------------------------------------------------------------------------------

                For j = 1 To NPOINTLOAD
                    arr = sr.ReadLine.Split(",")

                    For jj = 1 To arr.Length
                        arr(jj - 1) = arr(jj - 1).Replace("""", "")
                    Next

                    ' Point-load fields are level in 0, position in 2 and 3, magnitude in 4 and
                    ' load case in 5.
                    POINTLOADS(j).X = CSng(arr(2))
                    POINTLOADS(j).Y = CSng(arr(3))
                    POINTLOADS(j).magnitute = CSng(arr(4))
                    ' Point-load cases are stored as the file value minus one, as line-load cases are.
                    POINTLOADS(j).loadcase = CInt(arr(5)) - 1
                    POINTLOADS(j).Z = 0
                    POINTLOADS(j).levelID = NLEVEL - CInt(arr(0))

                Next
            End If
        End Using


        ' This section must hold one line per slab already counted in NSLAB, in the same order, so
        ' the k-th line belongs to SLABS(k).
        Using sr As New System.IO.StreamReader(fn)

            i = 0
            Do
                str = sr.ReadLine
                If Trim(str) = "PRESSURE LOADING ON SLABS" Then
                    i = 1
                    Exit Do
                End If
            Loop Until sr.EndOfStream = True

            If (i = 1) Then

                '-----------------------------------------------------------------------------------------------------------------------
                'One line per slab: a pressure value for each load case
                '-----------------------------------------------------------------------------------------------------------------------

                For k = 1 To NSLAB

                    arr = sr.ReadLine().Split(",")

                    For j = 1 To arr.Length
                        arr(j - 1) = arr(j - 1).Replace("""", "")
                    Next

                    ' ReDim Preserve sizes the pressure array to indices 0 to LCASE_MAX_RCBuilding
                    ' while keeping existing values; load case j takes field j-1, so field 0 is
                    ' case 1, and a blank field gives 0.
                    ReDim Preserve SLABS(k).pressure(LCASE_MAX_RCBuilding)
                    For j = 1 To LCASE_MAX_RCBuilding

                        If arr(j - 1) = "" Then
                            SLABS(k).pressure(j) = 0
                        Else
                            SLABS(k).pressure(j) = CSng(arr(j - 1))
                        End If
                    Next
                Next
            End If
        End Using
        'SLAB GEOMETRY LINES
        Using sr As New System.IO.StreamReader(fn)
            ' When the stream ends before the marker, GoTo 17 jumps past i = 1, so the block below
            ' sees i = 0 and is skipped. Only leading spaces are removed before the comparison, so
            ' trailing spaces make the marker miss.
            i = 0
            Do
                If sr.EndOfStream = True Then GoTo 17
                str = LTrim(sr.ReadLine)
            Loop Until str = "SLAB GEOMETRY LINE"
            i = 1
17:         If (i = 1) Then
                str = LTrim(sr.ReadLine)
                NSLABGEOMETRYLINE = CInt(str) 'number of slab geometry lines
                For j = 1 To NSLABGEOMETRYLINE
                    arr = LTrim(sr.ReadLine).Split(",")

                    For k = 1 To arr.Length
                        arr(k - 1) = arr(k - 1).Replace("""", "")
                    Next

                    SLABGEOMETRYLINES(j).label = LTrim(arr(1))
                    ' Field 2 is the corner count and field 3 the level; corner k is read from
                    ' fields 2k+2 and 2k+3, so the first corner uses fields 4 and 5.
                    SLABGEOMETRYLINES(j).ncorner = CShort(arr(2)) 'i.e. 4-noded for GSA geom lines (can construct 4-noded thickness values from these lines)
                    SLABGEOMETRYLINES(j).level = NLEVEL - CInt(arr(3))
                    Dim ncor As Integer

                    If SLABGEOMETRYLINES(j).ncorner > 0 Then ncor = SLABGEOMETRYLINES(j).ncorner ' - is not Zero then ncor = number of corners
                    ReDim SLABGEOMETRYLINES(j).x(ncor)
                    ReDim SLABGEOMETRYLINES(j).y(ncor)
                    For k = 1 To ncor
                        SLABGEOMETRYLINES(j).x(k) = CSng(arr(2 * k + 2))
                        SLABGEOMETRYLINES(j).y(k) = CSng(arr(2 * k + 3))
                    Next

                Next
            End If
        End Using
        'SLAB GEOMETRY LINE GROUP
        Using sr As New System.IO.StreamReader(fn)
            ' Same search pattern as the slab geometry lines, with its own marker and jump label
            ' 18.
            i = 0
            Do
                If sr.EndOfStream = True Then GoTo 18
                str = LTrim(sr.ReadLine)
            Loop Until str = "SLAB Geometry Line Group"
            i = 1
18:         If (i = 1) Then
                str = LTrim(sr.ReadLine)
                ' Val gives 0 for a blank or non-numeric count, so then no groups are read. Each
                ' group takes two lines: its level number, reversed against NLEVEL, and the
                ' element list kept as raw text. The loop reuses i, which held the found flag.
                NSLABGEOMETRYLINEGROUP = Val(str)
                For i = 1 To NSLABGEOMETRYLINEGROUP
                    str = LTrim(sr.ReadLine)
                    SLABGEOMETRYLINEGROUP(i).level = NLEVEL - CInt(str)
                    str = LTrim(sr.ReadLine)
                    SLABGEOMETRYLINEGROUP(i).elementList = str

                Next
            End If

        End Using


        Using sr As New System.IO.StreamReader(fn)
            'MATERIALS
            i = 0
            Do
                str = sr.ReadLine
                If Trim(str) = "MATERIALS" Then
                    i = 1
                    Exit Do
                End If
            Loop Until sr.EndOfStream = True

            If (i = 1) Then

                'READ IN THE MATERIAL LAYERS (20)
                str = sr.ReadLine
                ' The count is stored, but the loop below reads NBuildingMaterialTypes_Max lines,
                ' one per material slot.
                NBuildingMaterialTypes = Val(str)

                For i = 1 To NBuildingMaterialTypes_Max
                    ' Splitting on the double quote keeps a quoted value whole even if it contains
                    ' commas; pieces that are empty or a lone comma are dropped and the rest fill
                    ' arr from index 1, leaving arr(0) empty. For "Concrete","30000","0.2","24"
                    ' this gives arr(1) = Concrete, arr(2) = 30000, arr(3) = 0.2 and arr(4) = 24.
                    fields = LTrim(sr.ReadLine).Split(""""c)

                    m = 0
                    arr = {"", "", "", "", ""}
                    For jj = 1 To fields.Length
                        If fields(jj - 1) <> "" And fields(jj - 1) <> "," Then
                            m = m + 1
                            ' arr starts with indices 0 to 4; a fifth kept piece or more grows it
                            ' so arr(m) stays in range.
                            If m > 4 Then ReDim Preserve arr(m)
                            arr(m) = fields(jj - 1)
                        End If
                    Next jj
                    If m = 0 Then
                        For j = 0 To 4
                            arr(j) = ""
                        Next
                    End If

                    For ll = 1 To arr.Length
                        arr(ll - 1) = arr(ll - 1).Replace("""", "")
                    Next

                    If arr.Length > 1 Then
                        For j = 1 To arr(1).Length
                            ' Commas inside the material name are turned into spaces.
                            arr(1) = arr(1).Replace(",", " ")
                        Next j
                        If Trim(arr(1)) <> "" Then

                            ' A slot whose name is blank is left as it was, and each of E,
                            ' PoissonRatio and Weight is set only when its field is non-blank,
                            ' with Val reading the leading number.
                            BuildingMaterialTypes(i).label = Trim(arr(1)) 'This is the name of the material (originally layer_letter)

                            If Trim(arr(2)) <> "" Then BuildingMaterialTypes(i).E = Val(arr(2))
                            If Trim(arr(3)) <> "" Then BuildingMaterialTypes(i).PoissonRatio = Val(arr(3))
                            If Trim(arr(4)) <> "" Then BuildingMaterialTypes(i).Weight = Val(arr(4))
                        End If
                    End If

                Next

            End If
        End Using

        ' Strengths are zeroed in every slot before the strength pass, so if that section is not
        ' found every strength stays 0.
        For i = 1 To NBuildingMaterialTypes_Max

            BuildingMaterialTypes(i).Strength = 0
        Next

        '-----------------------------------------------------------------------------------------------------------------------
        'STRENGTH MATERIALS NMAT
        'Strength_designvalues for concrete, steel, masonry....
        '-----------------------------------------------------------------------------------------------------------------------

        'READ IN THE MATERIAL PROPERTIES - 20 MATERIALS
        Using sr2 As New System.IO.StreamReader(fn)
            i = 0
            Do
                str = sr2.ReadLine
                If Trim(str) = "STRENGTH MATERIALS" Then
                    i = 1
                    Exit Do
                End If
            Loop Until sr2.EndOfStream = True

            If (i = 1) Then

                ' One line per material slot in slot order; quotes are removed and Val takes the
                ' leading number, so a blank line gives 0.
                For i = 1 To NBuildingMaterialTypes_Max

                    ' 20 MATERIALS

                    str = sr2.ReadLine
                    str = str.Replace("""", "")
                    BuildingMaterialTypes(i).Strength = Val(str)

                Next

            End If
        End Using
        ' Each assignment to Text replaces the previous one, so the box is left showing the second
        ' message.
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Reading R/C Building data successfully."
        Form1.RichTextBox1.Text = "Showing in REVIT..."


    End Sub

End Module
