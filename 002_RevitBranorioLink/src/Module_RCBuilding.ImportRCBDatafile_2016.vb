' Reads an RCB text data file and fills the shared module-level model arrays and counters (levels,
' grid, slabs, geometry line groups, columns, walls with openings, beams, load cases and
' combinations, line and point loads, materials) in one pass over many sections. Each section is
' found by opening a new reader on the same file and scanning from the top for an exact header
' line, so sections can appear in any order in the file. Each section's rows are then parsed by
' fixed comma positions. The level block is read first because every element converts its stored
' level index into levelID as NLEVEL minus that index. The slab mesh sections replace the slab
' panel data, and when no slabs result, closed geometry line groups are turned into slabs. Any
' parse failure, or the user declining a slab-less import, is caught at the end and reported
' through ierr.
Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Clipper2Lib
Imports RevitBranorioLink.Module_Declaration

Partial Module Module_RCBuilding
    ''' <summary>
    ''' fn is the path of the data file. ierr is set to 0 at the start of parsing and to 1 when the
    ''' header check fails or any exception is raised. The shared arrays (LEVELS, SLABS, COLUMNS and
    ''' so on) must already be large enough for the counts in the file, because they are indexed
    ''' here without resizing.
    ''' </summary>
    Public Sub ImportRCBDatafile_2016(ByVal fn As String, ByRef ierr As Integer)

        Dim ti As Integer, tj As Integer
        Dim valueData() As String

        'update info for inverse process
        Call Update_LcaseMax_Building(fn, 0, LCASE_MAX_RCBuilding)

        ' Runs before any section is parsed, so whatever it resets cannot overwrite values read
        ' below.
        Call ClearExtractedModelInfo()
        Call SetVariables(ExportImportType.RCBuilding)

        ' kount works as a found flag in every section: 1 once the header line has been matched,
        ' otherwise 0, and then the section is skipped.
        Dim kount As Integer
        ' x0 and y0 receive the centroid of each complex column outline in the column section.
        Dim x0 As Single, y0 As Single

        Try
            ierr = 0

            Dim infoArray() As String
            Dim lineData As String

            ' Only the first line is inspected, and it passes if it contains "RCB" anywhere,
            ' case-sensitively. Exit Sub returns with ierr = 1 and skips the status text written
            ' at the end.
            Using sr As New StreamReader(fn)
                lineData = sr.ReadLine()
                'Check if file is RCB data file
                If Not lineData.Contains("RCB") Then
                    MessageBox.Show("File is not RCB data file.", "Error")
                    ierr = 1
                    Exit Sub
                End If
            End Using


            'Level information
            Using sr As StreamReader = New StreamReader(fn)
                ' In this scan loop EndOfStream is checked after the line is compared, so a header
                ' on the last line still sets kount. A file without the header falls through with
                ' kount = 0.
                kount = 0
                Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "Level Info" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    NSTOREYG = 0
                    ' The line after "Level Info" holds the level count in field 0 and the storey
                    ' count in field 1.
                    infoArray = sr.ReadLine.Split(",")
                    NLEVEL = CInt(infoArray(0))
                    ti = CInt(infoArray(0)) - 1
                    tj = NLEVEL
                    NSTOREYG = CInt(infoArray(1))
                    ti = CInt(infoArray(1)) + 1

                    ' Each level occupies a fixed block of twelve lines. Only name, elevation and
                    ' ID are kept; the other lines are read only to stay aligned with the next
                    ' level's block.
                    For i = 1 To NLEVEL
                        LEVELS(i).Name = sr.ReadLine()
                        ' Provisional ID counting down from the top, e.g. NLEVEL = 5 gives 4 for i
                        ' = 1 and 0 for i = 5. The ID line read four lines later replaces it.
                        LEVELS(i).ID = NLEVEL - i
                        ' The elevation text is converted implicitly to the field's type, so a
                        ' non-numeric value raises an exception that the Catch below handles.
                        LEVELS(i).Elevation = sr.ReadLine
                        sr.ReadLine() 'FlexibleDiaphragm
                        sr.ReadLine() 'ModalMass
                        LEVELS(i).ID = sr.ReadLine()
                        sr.ReadLine() 'InfillOption
                        sr.ReadLine() 'MasterLevel
                        sr.ReadLine() 'MassObjectIsInput
                        sr.ReadLine() 'RotateDiaphragm
                        sr.ReadLine() 'FRRM_LevelGroup
                        sr.ReadLine()  'IsGroundLevel
                        sr.ReadLine() 'Masteridealized
                    Next
                End If

            End Using

            ' Called after the level block so it works on the levels just read, even when the
            ' header was absent and NLEVEL kept its prior value.
            Call SetUpBuildingLevels()
            ' Units are fixed to metric (m, kN, t, kPa) whatever the file contains. The deflection
            ' factor 1000 turns metres into millimetres, e.g. 0.012 m shows as 12 mm.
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
            UNITS_1a = 0 : UNITS_2a = 0 : UNITS_3a = 1
            UNITS_4a = 1 : UNITS_5a = 1
            UNITS_1b = 0 : UNITS_2b = 1 : UNITS_3b = 0
            UNITS_4b = 0 : UNITS_5b = 1
            UNITS_STRESS_FACTOR = 1
            UNITS_SELF_WEIGHT = "kN/m^3"

            'Grid Data
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "GRID DATA" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' One line of eight integers fills Grid(1) to Grid(8). A line with fewer
                    ' fields raises an index error that the Catch handles.
                    infoArray = sr.ReadLine.Split(",")
                    Grid(1) = CInt(infoArray(0))
                    Grid(2) = CInt(infoArray(1))
                    Grid(3) = CInt(infoArray(2))
                    Grid(4) = CInt(infoArray(3))
                    Grid(5) = CInt(infoArray(4))
                    Grid(6) = CInt(infoArray(5))
                    Grid(7) = CInt(infoArray(6))
                    Grid(8) = CInt(infoArray(7))
                End If
            End Using

            'Load Case Nature: DEAD/LIVE/WIND
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "Load Case Nature" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' Exactly LCASE_MAX_RCBuilding lines follow the header, one trimmed nature
                    ' string per load case.
                    For ti = 1 To LCASE_MAX_RCBuilding
                        Material.LoadCaseNature(ti) = Trim(sr.ReadLine)
                    Next
                End If
            End Using

            'Slab panels -2009
            Using sr As New StreamReader(fn)
                kount = 0
                Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "SLAB PANELS 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    lineData = LTrim(sr.ReadLine)
                    ' Val reads only the leading number, so a non-numeric count line gives 0 and
                    ' no slab rows are read.
                    NSLAB = Val(lineData)
                    For i = 1 To NSLAB
                        ' Row layout: field 1 is the corner count, field 2 the label, then x,y
                        ' pairs from field 3, then seven properties. For 4 corners the coordinates
                        ' fill fields 3–10, thickness is field 11 (4*2+3), offset 12, type 13,
                        ' one/two-way 14, soil contact 15, stiffness 16 and level index 17.
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        SLABS(i).label = LTrim(infoArray(2))
                        Dim maxCorner = 4
                        SLABS(i).ncorner = CInt(infoArray(1))
                        ' A corner count of zero or less falls back to reading four corners.
                        If SLABS(i).ncorner > 0 Then maxCorner = SLABS(i).ncorner

                        ' A triangle gets room for four points, so the first corner can be
                        ' repeated as the fourth below. Other shapes are sized to their corner
                        ' count, and index 0 stays unused.
                        If maxCorner = 3 Then
                            ReDim SLABS(i).x(4)
                            ReDim SLABS(i).y(4)
                        Else
                            ReDim SLABS(i).x(maxCorner)
                            ReDim SLABS(i).y(maxCorner)
                        End If

                        For j = 1 To maxCorner
                            ' A literal "NaN" coordinate is replaced by "0" before conversion, so
                            ' the corner lands at zero instead of holding a non-numeric value.
                            If LTrim(infoArray(2 * j + 1)) = "NaN" Then
                                infoArray(2 * j + 1) = "0"
                            End If
                            If LTrim(infoArray(2 * j + 2)) = "NaN" Then
                                infoArray(2 * j + 2) = "0"
                            End If

                            SLABS(i).x(j) = CSng(infoArray(2 * j + 1))
                            SLABS(i).y(j) = CSng(infoArray(2 * j + 2))
                        Next

                        ' Triangles are closed into four-point outlines with ncorner = 4.
                        ' maxCorner stays 3, so the trailing properties below are still read at
                        ' the triangle offsets, e.g. thickness at field 9.
                        If maxCorner = 3 Then
                            SLABS(i).x(4) = SLABS(i).x(1)
                            SLABS(i).y(4) = SLABS(i).y(1)
                            SLABS(i).ncorner = 4
                        End If

                        SLABS(i).thickness = CSng(infoArray(maxCorner * 2 + 3))
                        SLABS(i).offset = CSng(infoArray(maxCorner * 2 + 4))
                        SLABS(i).type = CInt(infoArray(maxCorner * 2 + 5))
                        SLABS(i).OneTwoWay = CShort(CInt(infoArray(maxCorner * 2 + 6)))
                        SLABS(i).soilContact = CShort(CInt(infoArray(maxCorner * 2 + 7)))
                        SLABS(i).stiffnessFactor = CSng(infoArray(maxCorner * 2 + 8))
                        ' The file stores the level as an index that is converted with NLEVEL
                        ' minus the index. With NLEVEL = 5, a stored 1 becomes levelID 4. Every
                        ' element section below uses the same conversion.
                        SLABS(i).levelID = NLEVEL - CInt(infoArray(maxCorner * 2 + 9))
                    Next

                    ' Every panel gets a zero pressure array for each load case. The mesh group
                    ' pressure section may fill it later.
                    For i = 1 To NSLAB
                        ReDim SLABS(i).pressure(LCASE_MAX_RCBuilding)
                    Next

                End If
            End Using


            'SLAB Mesh Group
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    ' Here EndOfStream is checked before reading, so an empty file or a missing
                    ' header leaves kount at 0 and the section is skipped.
                    If sr.EndOfStream Then Exit Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "SLAB Mesh Group" Then
                        kount = 1
                        Exit Do
                    End If
                Loop
                If kount = 1 Then
                    lineData = LTrim(sr.ReadLine)
                    ' When present, this section replaces NSLAB and each slab's label and
                    ' properties. Slab coordinates are not touched here, so x/y keep whatever the
                    ' panel section stored for the same index.
                    NSLAB = Val(lineData)
                    For i = 1 To NSLAB
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        SLABS(i).label = LTrim(infoArray(1))

                        ' Mesh group rows have no corner data: properties sit at fixed fields 2–7,
                        ' the label marker point at fields 8–9 and the level index at field 10.
                        SLABS(i).thickness = CSng(infoArray(2))
                        SLABS(i).offset = CSng(infoArray(3))
                        SLABS(i).type = CInt(infoArray(4))
                        SLABS(i).OneTwoWay = CShort(CInt(infoArray(5)))
                        SLABS(i).soilContact = CShort(CInt(infoArray(6)))
                        SLABS(i).stiffnessFactor = CSng(infoArray(7))
                        SLABS(i).xmark = CSng(infoArray(8))
                        SLABS(i).ymark = CSng(infoArray(9))
                        SLABS(i).levelID = NLEVEL - Val(infoArray(10))
                    Next
                End If
            End Using

            ' Profiles are read only when some slabs exist, one block per slab in slab order.
            If NSLAB > 0 Then
                'SLAB Mesh Group Profile
                Using sr As StreamReader = New StreamReader(fn)
                    kount = 0
                    Do
                        If sr.EndOfStream Then Exit Do
                        lineData = LTrim(sr.ReadLine)
                        If lineData = "SLAB Mesh Group Profile" Then
                            kount = 1
                            Exit Do
                        End If
                    Loop
                    If kount = 1 Then

                        For i = 1 To NSLAB
                            ' Each slab starts with a line whose field 1 holds its profile line
                            ' count. Each profile line then has the corner count in field 0 and
                            ' x,y pairs from field 1. For 3 corners, x values are fields 1, 3, 5
                            ' and y values are fields 2, 4, 6.
                            infoArray = LTrim(sr.ReadLine).Split(",")
                            Dim nLine As Integer = CInt(LTrim(Val(infoArray(1))))
                            SLABS(i).nProfile = nLine
                            ReDim SLABS(i).Profile(nLine)
                            For j = 1 To nLine
                                infoArray = LTrim(sr.ReadLine).Split(",")
                                Dim nCorner As Integer = CInt(LTrim(Val(infoArray(0))))
                                SLABS(i).Profile(j).ncorner = nCorner
                                ReDim SLABS(i).Profile(j).x(nCorner)
                                ReDim SLABS(i).Profile(j).y(nCorner)
                                For k = 1 To nCorner
                                    ' Val turns the field into a number, LTrim turns it back into
                                    ' text, and the assignment converts it to a number again.
                                    ' Non-numeric text therefore becomes 0 instead of raising an
                                    ' error.
                                    SLABS(i).Profile(j).x(k) = LTrim(Val(infoArray(2 * k - 1)))
                                    SLABS(i).Profile(j).y(k) = LTrim(Val(infoArray(2 * k)))
                                Next
                            Next


                        Next
                    End If
                End Using
            End If


            'Mesh group pressure
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    If sr.EndOfStream Then Exit Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "MESH GROUP PRESSURE" Then
                        kount = 1
                        Exit Do
                    End If
                Loop
                If kount = 1 Then
                    ' The first line after the header is read and discarded. In each slab row
                    ' field 0 is skipped, and the pressure for load case j is taken from field j.
                    lineData = LTrim(sr.ReadLine)
                    For i = 1 To NSLAB
                        ReDim SLABS(i).pressure(LCASE_MAX_RCBuilding)
                        valueData = LTrim(sr.ReadLine).Split(",")
                        For j = 1 To LCASE_MAX_RCBuilding
                            SLABS(i).pressure(j) = CSng(valueData(j))
                        Next
                    Next
                End If
            End Using

            ' Only reached when no slab data was found. Answering No throws an exception that the
            ' Catch reports, which sets ierr = 1 and shows "Importing was aborted."
            If NSLAB = 0 Then
                Dim mesagelinee As String = ("Model to be imported has not been meshed." & vbCrLf & vbCrLf & "Continue to import geometry without slab mesh information?")
                If MessageBox.Show(mesagelinee, "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    Throw New System.Exception("Importing was aborted.")
                End If

                'Geometry Line Groups
                Using sr As StreamReader = New StreamReader(fn)
                    kount = 0
                    Do
                        If sr.EndOfStream Then Exit Do
                        lineData = LTrim(sr.ReadLine)
                        If lineData = "Geometry Line Groups" Then
                            kount = 1
                            Exit Do
                        End If
                    Loop
                    If kount = 1 Then
                        lineData = LTrim(sr.ReadLine)
                        NGEOMETRYLINEGROUP = CInt(Val(lineData))
                        For i = 1 To NGEOMETRYLINEGROUP
                            ' Row layout: label in field 1, corner count in field 2, closed flag
                            ' in field 3, x,y pairs from field 4, and the level index right after
                            ' the pairs at 2*n+4. For 4 corners the coordinates fill fields 4–11
                            ' and the level index is field 12.
                            infoArray = LTrim(sr.ReadLine).Split(",")
                            GEOMETRYLINEGROUPS(i).label = LTrim(infoArray(1))
                            GEOMETRYLINEGROUPS(i).ncorner = CShort(CInt(infoArray(2)))
                            GEOMETRYLINEGROUPS(i).closed_line_groupNo = CInt(infoArray(3))
                            Dim maxCorner As Integer
                            If GEOMETRYLINEGROUPS(i).ncorner > 0 Then maxCorner = GEOMETRYLINEGROUPS(i).ncorner
                            ReDim GEOMETRYLINEGROUPS(i).x(maxCorner)
                            ReDim GEOMETRYLINEGROUPS(i).y(maxCorner)

                            For j = 1 To maxCorner
                                GEOMETRYLINEGROUPS(i).x(j) = CSng(infoArray(2 * j + 2))
                                GEOMETRYLINEGROUPS(i).y(j) = CSng(infoArray(2 * j + 3))
                            Next

                            GEOMETRYLINEGROUPS(i).levelID = NLEVEL - CInt(infoArray(2 * maxCorner + 4))
                        Next
                    End If
                End Using

                'Additional information from Revit link
                If NGEOMETRYLINEGROUP > 0 Then
                    'Geometry Line Groups thickness and offset
                    Using sr As StreamReader = New StreamReader(fn)
                        kount = 0
                        Do
                            If sr.EndOfStream Then Exit Do
                            lineData = LTrim(sr.ReadLine)
                            ' Optional extra data written on the Revit side. The line after the
                            ' header is skipped; each group then takes thickness from field 1 and
                            ' offset from field 2 and is marked fromRevit = 1.
                            If lineData = "Revit-exported Additional Geometry Line Groups information" Then
                                kount = 1
                                Exit Do
                            End If
                        Loop
                        If kount = 1 Then
                            lineData = LTrim(sr.ReadLine)
                            For i = 1 To NGEOMETRYLINEGROUP
                                GEOMETRYLINEGROUPS(i).fromRevit = 1
                                infoArray = LTrim(sr.ReadLine).Split(",")
                                GEOMETRYLINEGROUPS(i).thickness = Val(infoArray(1))
                                GEOMETRYLINEGROUPS(i).offset = Val(infoArray(2))
                            Next
                        End If
                    End Using

                    'Geometry line group pressure
                    Using sr As StreamReader = New StreamReader(fn)
                        ' Uses the same layout as the mesh group pressure section: one skipped
                        ' line, then one row per group with load case j in field j.
                        kount = 0
                        Do
                            If sr.EndOfStream Then Exit Do
                            lineData = LTrim(sr.ReadLine)
                            If lineData = "Revit-exported Pressure" Then
                                kount = 1
                                Exit Do
                            End If
                        Loop
                        If kount = 1 Then
                            lineData = LTrim(sr.ReadLine)
                            For i = 1 To NGEOMETRYLINEGROUP
                                ' ReDim Preserve sizes the array to every load case and keeps any
                                ' values already stored.
                                ReDim Preserve GEOMETRYLINEGROUPS(i).pressure(LCASE_MAX_RCBuilding)
                                valueData = LTrim(sr.ReadLine).Split(",")
                                For j = 1 To LCASE_MAX_RCBuilding
                                    GEOMETRYLINEGROUPS(i).pressure(j) = CSng(valueData(j))
                                Next
                            Next
                        End If
                    End Using

                    'convert line group to slab
                    Dim count_line_2_slab = 0
                    '1: update number of slab
                    For i = 1 To NGEOMETRYLINEGROUP
                        ' First pass: counts the groups flagged closed (closed_line_groupNo = 1).
                        ' Only these become slabs. Open groups are dropped.
                        If GEOMETRYLINEGROUPS(i).closed_line_groupNo = 1 Then count_line_2_slab += 1
                    Next
                    NSLAB = count_line_2_slab

                    '2: update slab info from linegroup
                    count_line_2_slab = 0
                    ' Second pass: copies closed groups into consecutive slab slots. For example,
                    ' flags 1,0,1,1 on groups 1–4 produce slabs 1, 2 and 3 from groups 1, 3 and 4.
                    For i = 1 To NGEOMETRYLINEGROUP
                        If GEOMETRYLINEGROUPS(i).closed_line_groupNo = 1 Then
                            count_line_2_slab += 1
                            SLABS(count_line_2_slab).label = GEOMETRYLINEGROUPS(i).label
                            SLABS(count_line_2_slab).thickness = GEOMETRYLINEGROUPS(i).thickness
                            ' A group without a thickness (none supplied by the Revit section)
                            ' gets 0.2, which is metres under the units set above.
                            If GEOMETRYLINEGROUPS(i).thickness = 0 Then
                                SLABS(count_line_2_slab).thickness = 0.2
                            End If

                            SLABS(count_line_2_slab).offset = GEOMETRYLINEGROUPS(i).offset
                            ' The group's type is not read anywhere in this routine, so it carries
                            ' whatever value the array already held. A 0 is mapped to type 1 just
                            ' below.
                            SLABS(count_line_2_slab).type = GEOMETRYLINEGROUPS(i).type
                            SLABS(count_line_2_slab).levelID = GEOMETRYLINEGROUPS(i).levelID
                            If SLABS(count_line_2_slab).type = 0 Then
                                SLABS(count_line_2_slab).type = 1
                            End If
                            Dim nCorner_ As Integer = GEOMETRYLINEGROUPS(i).ncorner
                            SLABS(count_line_2_slab).ncorner = nCorner_
                            ReDim SLABS(count_line_2_slab).x(nCorner_)
                            ReDim SLABS(count_line_2_slab).y(nCorner_)
                            For j = 1 To nCorner_
                                SLABS(count_line_2_slab).x(j) = GEOMETRYLINEGROUPS(i).x(j)
                                SLABS(count_line_2_slab).y(j) = GEOMETRYLINEGROUPS(i).y(j)
                            Next
                        End If
                    Next

                    '3: update slab pressure from linegroup pressure = the first line pressure
                    count_line_2_slab = 0

                    ' Third pass with the counter restarted, so slab k again pairs with the k-th
                    ' closed group.
                    For i = 1 To NGEOMETRYLINEGROUP
                        If GEOMETRYLINEGROUPS(i).closed_line_groupNo = 1 Then
                            count_line_2_slab += 1
                            ReDim Preserve SLABS(count_line_2_slab).pressure(LCASE_MAX_RCBuilding)
                            ' A group never filled by the Revit pressure section gets a zeroed
                            ' array, so its slab receives zero pressure for every load case.
                            If GEOMETRYLINEGROUPS(i).pressure Is Nothing Then
                                ReDim Preserve GEOMETRYLINEGROUPS(i).pressure(LCASE_MAX_RCBuilding)
                            End If
                            For j = 1 To LCASE_MAX_RCBuilding
                                SLABS(count_line_2_slab).pressure(j) = GEOMETRYLINEGROUPS(i).pressure(j)
                            Next

                        End If
                    Next
                End If
            End If

            'Column 2009

            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "COLUMNS 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    lineData = sr.ReadLine
                    ' The count line goes through CInt with no Val fallback, so a non-numeric
                    ' count raises an error that the Catch handles.
                    NCOL = CInt(lineData)
                    For i = 1 To NCOL
                        ' Row layout: label 1, x 2, y 3, shape 4, A 5, B 6, angle 7, end fixity
                        ' code 8, type 9, height 10, below/above 11, partial fixity text 12, level
                        ' index 13.
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        COLUMNS(i).label = LTrim(infoArray(1))
                        COLUMNS(i).x = CSng(infoArray(2))
                        COLUMNS(i).y = CSng(infoArray(3))
                        COLUMNS(i).Shape = CShort(CInt(infoArray(4)))
                        COLUMNS(i).A = CSng(infoArray(5))
                        COLUMNS(i).B = CSng(infoArray(6))
                        COLUMNS(i).Angle = CSng(infoArray(7))
                        ' Codes 0–3 map to the four top/bottom fix/pin combinations. Any other
                        ' code leaves EndFixity unchanged.
                        Dim a = Val(infoArray(8))
                        If a = 0 Then COLUMNS(i).EndFixity = EndFixity.FixTop_FixBottom
                        If a = 1 Then COLUMNS(i).EndFixity = EndFixity.FixTop_PinBottom
                        If a = 2 Then COLUMNS(i).EndFixity = EndFixity.PinTop_FixBottom
                        If a = 3 Then COLUMNS(i).EndFixity = EndFixity.PinTop_PinBottom
                        COLUMNS(i).type = CInt(infoArray(9))
                        COLUMNS(i).Height = CSng(infoArray(10))

                        COLUMNS(i).BelowAbove = CShort(CInt(infoArray(11)))
                        COLUMNS(i).PartialFixity = LTrim(infoArray(12))
                        COLUMNS(i).levelID = NLEVEL - CInt(infoArray(13))

                        ' A complex column is followed by two extra lines: a corner count, then a
                        ' flat coordinate list starting at field 0. For 3 corners, x values are
                        ' fields 0, 2, 4 and y values are fields 1, 3, 5.
                        If COLUMNS(i).Shape = Shape.Complex Then
                            lineData = LTrim(sr.ReadLine)
                            COLUMNS(i).NoCurves = 1
                            ReDim COLUMNS(i).CurveArray(1)

                            COLUMNS(i).CurveArray(1).ncorner = CInt(lineData)
                            infoArray = LTrim(sr.ReadLine).Split(",")

                            ReDim COLUMNS(i).CurveArray(1).x(COLUMNS(i).CurveArray(1).ncorner)
                            ReDim COLUMNS(i).CurveArray(1).y(COLUMNS(i).CurveArray(1).ncorner)

                            For j = 1 To COLUMNS(i).CurveArray(1).ncorner
                                If LTrim(infoArray(2 * j - 2)) = "NaN" Then
                                    infoArray(2 * j - 2) = "0"
                                End If
                                If LTrim(infoArray(2 * j - 1)) = "NaN" Then
                                    infoArray(2 * j - 1) = "0"
                                End If
                                COLUMNS(i).CurveArray(1).x(j) = CSng(infoArray(2 * j - 2))
                                COLUMNS(i).CurveArray(1).y(j) = CSng(infoArray(2 * j - 1))
                            Next

                            ' The column's x and y are replaced by the outline centroid from
                            ' GetCentroid, and the corners are stored relative to it. If the
                            ' centroid were (1,1), a corner at (2,0) would become (1,−1).
                            Call COLUMNS(i).CurveArray(1).GetCentroid(x0, y0)
                            COLUMNS(i).x = x0
                            COLUMNS(i).y = y0
                            ReDim COLUMNS(i).CurveArray(1).xrelative(COLUMNS(i).CurveArray(1).ncorner)
                            ReDim COLUMNS(i).CurveArray(1).yrelative(COLUMNS(i).CurveArray(1).ncorner)
                            For j = 1 To COLUMNS(i).CurveArray(1).ncorner
                                COLUMNS(i).CurveArray(1).xrelative(j) = COLUMNS(i).CurveArray(1).x(j) - x0
                                COLUMNS(i).CurveArray(1).yrelative(j) = COLUMNS(i).CurveArray(1).y(j) - y0
                            Next
                        End If
                    Next
                End If
            End Using

            'wall 2009
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "WALLS 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    lineData = sr.ReadLine
                    ' Row layout: label 1, start point 2–3, end point 4–5, thickness 6, fixity
                    ' code 7, type 8, height 9, below/above 10, partial fixity 11, level index 12.
                    NWALL = CInt(lineData)
                    For i = 1 To NWALL
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        WALLS(i).label = LTrim(infoArray(1))
                        WALLS(i).x1 = CSng(infoArray(2))
                        WALLS(i).y1 = CSng(infoArray(3))
                        WALLS(i).x2 = CSng(infoArray(4))
                        WALLS(i).y2 = CSng(infoArray(5))
                        WALLS(i).thickness = CSng(infoArray(6))
                        ' Uses the same 0–3 fixity mapping as columns. Other codes leave the field
                        ' as it was.
                        Dim a = Val(infoArray(7))
                        If a = 0 Then WALLS(i).EndFixity = EndFixity.FixTop_FixBottom
                        If a = 1 Then WALLS(i).EndFixity = EndFixity.FixTop_PinBottom
                        If a = 2 Then WALLS(i).EndFixity = EndFixity.PinTop_FixBottom
                        If a = 3 Then WALLS(i).EndFixity = EndFixity.PinTop_PinBottom
                        WALLS(i).type = CInt(infoArray(8))
                        WALLS(i).Height = CSng(infoArray(9))
                        WALLS(i).BelowAbove = CInt(infoArray(10))
                        WALLS(i).PartialFixity = LTrim(infoArray(11)) 'New field #/#/#/
                        WALLS(i).levelID = NLEVEL - CInt(infoArray(12))
                    Next
                End If

            End Using

            'Door/Window
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    If sr.EndOfStream Then Exit Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "Door/Windows" Then
                        kount = 1
                        Exit Do
                    End If
                Loop
                If kount = 1 Then
                    ' Every wall's opening flag is reset before reading, so walls not listed in
                    ' this section end up without openings.
                    For i = 1 To NWALL
                        WALLS(i).hasDoorWindow = 0
                    Next
                    ' Each block starts with "wall index, opening count", where the wall index is
                    ' used directly as the WALLS subscript. Count rows of x0, y0, width and height
                    ' follow. A count of 0 has no following rows, and the section ends at a line
                    ' exactly equal to "#". For example, "3,2" followed by two rows gives wall 3
                    ' two openings.
                    Do
                        lineData = sr.ReadLine()
                        If lineData = "#" Then Exit Do
                        infoArray = LTrim(lineData).Split(",")
                        If Val(infoArray(1)) > 0 Then
                            WALLS(CInt(Val(infoArray(0)))).hasDoorWindow = 1
                            WALLS(CInt(Val(infoArray(0)))).nDoorWindows = CInt(Val(infoArray(1)))
                            ReDim WALLS(CInt(Val(infoArray(0)))).DoorWindows(CInt(Val(infoArray(1))))
                            For i = 1 To WALLS(CInt(infoArray(0))).nDoorWindows
                                lineData = sr.ReadLine()
                                valueData = LTrim(lineData).Split(",")
                                WALLS(CInt(Val(infoArray(0)))).DoorWindows(i).x0 = Val(valueData(0))
                                WALLS(CInt(Val(infoArray(0)))).DoorWindows(i).y0 = Val(valueData(1))
                                WALLS(CInt(Val(infoArray(0)))).DoorWindows(i).width = Val(valueData(2))
                                WALLS(CInt(Val(infoArray(0)))).DoorWindows(i).height = Val(valueData(3))
                            Next
                        End If
                    Loop While Not lineData = "#"
                End If
            End Using

            'Beam 2009
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "BEAMS 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    lineData = sr.ReadLine
                    ' Row layout: label 1, endpoints 2–5, width 6, depth 7, fixity 8, type 9,
                    ' offset 10, level index 11. Unlike columns and walls, the fixity code is
                    ' stored as the raw number.
                    NBEAM = CInt(lineData)
                    For i = 1 To NBEAM
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        BEAMS(i).label = infoArray(1)
                        BEAMS(i).x1 = CSng(infoArray(2))
                        BEAMS(i).y1 = CSng(infoArray(3))
                        BEAMS(i).x2 = CSng(infoArray(4))
                        BEAMS(i).y2 = CSng(infoArray(5))
                        BEAMS(i).width = CSng(infoArray(6))
                        BEAMS(i).depth = CSng(infoArray(7))
                        BEAMS(i).EndFixity = CShort(CInt(infoArray(8)))
                        BEAMS(i).type = CInt(infoArray(9))
                        BEAMS(i).offset = CSng(infoArray(10))
                        BEAMS(i).levelID = NLEVEL - CInt(infoArray(11))
                    Next
                End If

            End Using

            'lOAD CASE 2009
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "LOAD CASES/COMBINATIONS" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' The first line holds the self-weight load case number. Then come
                    ' LCASE_MAX_RCBuilding lines, each with the case label in field 0 and the
                    ' combination label in field 1.
                    Material.LoadCaseSelfWeight = CInt(sr.ReadLine)
                    For i = 1 To LCASE_MAX_RCBuilding
                        Dim strArray() As String
                        strArray = sr.ReadLine.Split(",")
                        For j = 1 To strArray.Length
                            ' Double quotes are stripped from every field before use.
                            strArray(j - 1) = strArray(j - 1).Replace(Chr(34), "")
                        Next
                        Material.LoadCaseLabels(i) = strArray(0)
                        Material.LoadCombLabels(i) = strArray(1)
                    Next

                    ' A second block of LCASE_MAX_RCBuilding lines, one per combination: field 0
                    ' is the envelope flag and fields 1..LCASE_MAX_RCBuilding are the factors for
                    ' each case.
                    For i = 1 To LCASE_MAX_RCBuilding
                        lineData = sr.ReadLine
                        Dim strArray() As String
                        strArray = lineData.Split(",")
                        For j = 1 To strArray.Length
                            strArray(j - 1) = strArray(j - 1).Replace(Chr(34), "")
                        Next
                        ' Only the exact text "Yes" sets the envelope flag. Any other value leaves
                        ' the flag as it was.
                        If strArray(0) = "Yes" Then Material.LoadCombEnvelope(i) = 1
                        For j = 1 To LCASE_MAX_RCBuilding
                            ' A blank factor field becomes 0, so a row like "Yes,1.2,,1.5" gives
                            ' factors 1.2, 0, 1.5.
                            If Not Trim(strArray(j)) = "" Then
                                Material.LoadCombFactors(i, j) = CSng(strArray(j))
                            Else
                                Material.LoadCombFactors(i, j) = 0
                            End If
                        Next
                    Next

                End If
            End Using

            'lOAD CASE LABEL 2009 don't know what this is in building mode??????
            Using sr As StreamReader = New StreamReader(fn)
                ' This section is read after the previous one, so when both are present its
                ' self-weight case and labels replace those read above.
                kount = 0
                Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "LOAD CASE LABEL 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    Material.LoadCaseSelfWeight = CInt(Val(sr.ReadLine))
                    For i = 1 To LCASE_MAX_RCBuilding
                        lineData = LTrim(sr.ReadLine)
                        Material.LoadCaseLabels(i) = LTrim(lineData)
                    Next
                End If
            End Using


            'LOAD COMBINATION LABEL AND FACTORS 2009
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "LOAD COMBINATION LABEL AND FACTORS 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' Starts with a combination count; each row has the label in field 1 and the
                    ' factor for case j in field 1+j. Like the previous section, it replaces
                    ' values read earlier.
                    lineData = LTrim(sr.ReadLine)
                    For i = 1 To CInt(Val(lineData))
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        Material.LoadCombLabels(i) = LTrim(infoArray(1))
                        For j = 1 To LCASE_MAX_RCBuilding
                            Material.LoadCombFactors(i, j) = CSng(infoArray(1 + j))
                        Next
                    Next
                End If
            End Using

            'LOAD COMBINATION Envelope 2009
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "LOAD COMBINATION Envelope 2009" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' Starts with a count and then one integer per line. Negative values are
                    ' stored as 1.
                    lineData = LTrim(sr.ReadLine)
                    For i = 1 To CInt(Val(lineData))
                        lineData = LTrim(sr.ReadLine)
                        Material.LoadCombEnvelope(i) = CInt(lineData)
                        If Material.LoadCombEnvelope(i) < 0 Then Material.LoadCombEnvelope(i) = 1
                    Next
                End If
            End Using

            'Line Load information
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    If sr.EndOfStream Then Exit Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "LINE LOAD 2009" Then
                        kount = 1
                        Exit Do
                    End If
                Loop
                If kount = 1 Then
                    lineData = LTrim(sr.ReadLine)
                    ' Row layout: label 1, endpoints 2–5, magnitude 6, load case 7, level index 9.
                    ' Field 8 is not read.
                    NLINELOAD = CInt(Val(lineData))
                    For i = 1 To NLINELOAD
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        LINELOADS(i).label = infoArray(1)
                        LINELOADS(i).x1 = CSng(infoArray(2))
                        LINELOADS(i).y1 = CSng(infoArray(3))
                        LINELOADS(i).x2 = CSng(infoArray(4))
                        LINELOADS(i).y2 = CSng(infoArray(5))
                        LINELOADS(i).magnitute = CSng(infoArray(6))
                        ' Load cases are stored zero-based: a 1 in the file becomes 0.
                        LINELOADS(i).loadcase = CShort(CInt(infoArray(7)) - 1)
                        LINELOADS(i).levelID = NLEVEL - CInt(infoArray(9))
                        ' Both ends are placed at z = 0, so line loads are taken as lying on their
                        ' level.
                        LINELOADS(i).z1 = 0
                        LINELOADS(i).z2 = LINELOADS(i).z1
                    Next
                End If
            End Using

            'Point Load information doesn't exist in building yet
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    If sr.EndOfStream Then Exit Do
                    lineData = LTrim(sr.ReadLine)
                    If lineData = "POINT LOAD 2009" Then
                        kount = 1
                        Exit Do
                    End If
                Loop
                If kount = 1 Then
                    lineData = LTrim(sr.ReadLine)
                    NPOINTLOAD = CInt(Val(lineData))
                    ' Counts above NPOINTLOAD_MAX are clipped with a message, and only the first
                    ' NPOINTLOAD_MAX rows are read.
                    If NPOINTLOAD > NPOINTLOAD_MAX Then
                        NPOINTLOAD = NPOINTLOAD_MAX
                        MsgBox("To many point loads:" & Str(NPOINTLOAD_MAX), vbCritical, "Error")
                    End If

                    For i = 1 To NPOINTLOAD
                        ' Row layout: label 1, x 2, y 3, magnitude 4, load case 5 (stored
                        ' zero-based), level index 7.
                        infoArray = LTrim(sr.ReadLine).Split(",")
                        POINTLOADS(i).label = infoArray(1)
                        POINTLOADS(i).x = CSng(infoArray(2))
                        POINTLOADS(i).y = CSng(infoArray(3))
                        POINTLOADS(i).magnitute = CSng(infoArray(4))
                        POINTLOADS(i).loadcase = CShort(CInt(infoArray(5)) - 1)
                        POINTLOADS(i).levelID = NLEVEL - CInt(infoArray(7))
                        POINTLOADS(i).z = 0
                    Next
                End If
            End Using

            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "MATERIALS" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    lineData = sr.ReadLine
                    ' The count is stored, but the loop below reads NBuildingMaterialTypes_Max
                    ' lines whatever the count.
                    NBuildingMaterialTypes = CInt(Val(lineData)) 'number of materials
                    For tj = 1 To NBuildingMaterialTypes_Max
                        Dim strArray() As String = LTrim(sr.ReadLine).Split(",")
                        For i = 1 To strArray.Length
                            strArray(i - 1) = strArray(i - 1).Replace(Chr(34), "")
                        Next
                        If strArray.Length > 1 Then

                            For i = 1 To strArray(1).Length
                                strArray(1) = strArray(1).Replace(",", " ")
                            Next
                            ' A row whose label is blank leaves that material entry unchanged. E,
                            ' Poisson ratio and weight (fields 2–4) are each updated only when
                            ' their field is not blank.
                            If Not (Trim(strArray(1)) = "") Then
                                BuildingMaterialTypes(tj).label = Trim(strArray(1))
                                If Not (Trim(strArray(2)) = "") Then BuildingMaterialTypes(tj).E = Val(strArray(2))
                                If Not (Trim(strArray(3)) = "") Then BuildingMaterialTypes(tj).PoissonRatio = Val(strArray(3))
                                If Not (Trim(strArray(4)) = "") Then BuildingMaterialTypes(tj).Weight = Val(strArray(4))
                            End If
                        End If
                    Next
                End If
            End Using



            ' Strengths are zeroed first, so a file without the strength section leaves every
            ' material at 0.
            For tj = 1 To NBuildingMaterialTypes_Max
                BuildingMaterialTypes(tj).Strength = 0
            Next tj
            Using sr As StreamReader = New StreamReader(fn)
                kount = 0
                Do
                    lineData = sr.ReadLine
                    If Trim(lineData) = "STRENGTH MATERIALS" Then
                        kount = 1
                        Exit Do
                    End If
                    If sr.EndOfStream Then Exit Do
                Loop
                If kount = 1 Then
                    ' Exactly NBuildingMaterialTypes_Max lines follow, one per material in order.
                    ' Quotes are removed and Val reads the leading number, with non-numeric text
                    ' giving 0.
                    For tj = 1 To NBuildingMaterialTypes_Max
                        lineData = sr.ReadLine
                        lineData = lineData.Replace(Chr(34), "")
                        BuildingMaterialTypes(tj).Strength = Val(lineData)
                    Next
                End If
            End Using

        Catch ex As Exception
            ' Any conversion, index or read failure above lands here, as does the user abort. The
            ' routine returns with ierr = 1 and the model arrays partly filled.
            ierr = 1
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' Only reached on success. The second assignment replaces the first, so the box ends
        ' showing "Showing in REVIT...".
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Reading RCB data successfully."
        Form1.RichTextBox1.Text = "Showing in REVIT..."

    End Sub


End Module
