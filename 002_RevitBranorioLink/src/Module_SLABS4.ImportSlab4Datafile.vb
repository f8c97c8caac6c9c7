' Reads a structural model text file in one of two layouts into shared module-level arrays and
' counts: slabs, beams, walls, columns, loads, load-case data and concrete material values. The
' layout is chosen from the first line: a SLABS95 layout is matched from its second character, and
' a SLABS4 layout requires that line to be exactly SLABS4; any other first line skips both layout
' branches, and only the sections common to both layouts are read. Every section opens a new
' reader at the start of the file and scans for its own header line, so sections may appear in any
' order, and finding one never moves the position used by the next. The load case count set by the
' LOAD CASE LABEL section sizes the later load-case loops. Closed geometry line groups, when
' present, rebuild the slab list read earlier. Missing required headers and any thrown error are
' reported through ierr rather than raised to the caller.
Partial Module Module_SLABS4
    ''' <summary>
    ''' Parses the file named by fn into the shared arrays, each filled from index 1. On return ierr
    ''' is 0 after a full read, and 1 when a required header is missing or any exception is caught.
    ''' Arrays already filled at that point keep their contents.
    ''' </summary>
    Public Sub ImportSlab4Datafile(ByVal fn As String, ByRef ierr As Integer)
        'Attention: THIS SUB is to import data file from Slab4
        'Input SLABS95 Format from SLABS program
        'Output date for SLABS
        Dim str As String

        ' Reused for every comma split below. Fields are indexed from 0, and most layouts skip
        ' field 0, or fields 0 and 1, before the values start.
        Dim STMP() As String = Nothing

        ' Both calls run before any section is read, so whatever they set up is in place before
        ' the arrays and counts are written.
        Call ClearExtractedModelInfo()
        Call SetVariables(ExportImportType.SLAB4)

        ' ierr is cleared first, so a caller sees 1 only when this run hit a missing header or an
        ' exception.
        ierr = 0
        Try
            ' Only the first line is needed to choose the layout, so this reader is closed right
            ' away and every section reopens the file from the top.
            Dim rreader As New IO.StreamReader(fn)
            str = rreader.ReadLine()
            rreader.Close()

            ' The first test drops the first and last characters: a 9-character line made of
            ' SLABS95 wrapped in double quotes gives a 7-character middle equal to SLABS95. The
            ' second test also accepts longer lines whose characters 2 to 8 spell SLABS95.
            ' Math.Max keeps the length at 0 rather than -1 for a one-character line.
            If Mid(str, 2, Math.Max(Len(str) - 2, 0)) = "SLABS95" Or Mid(str, 2, 7) = "SLABS95" Then
                rreader.Close()

                Using fin As New IO.StreamReader(fn)
                    '   SLABS 95 Input file
                    Dim ITEM_MISSING As Integer = 0
                    ' The header is compared before the end-of-stream test, so a header on the
                    ' last line is still found. Reaching the end without it marks the item as
                    ' missing instead of failing.
                    Do
                        str = fin.ReadLine()
                        If Mid(str, 2, 12) = "UNITS & CODE" Then Exit Do
                        If fin.EndOfStream Then
                            ITEM_MISSING = 1
                            Exit Do
                        End If
                    Loop

                    If ITEM_MISSING = 0 Then
                        str = fin.ReadLine()
                        ' UNITS comes from the first three characters and DCODE from the last
                        ' three, both through Val. For example, "  1 ...  2" gives 1 and 2. A line
                        ' shorter than three characters throws and ends in the Catch.
                        UNITS = Val(str.Substring(0, 3))
                        DCODE = Val(str.Substring(str.Length - 3, 3))
                    Else
                        ' Defaults when the UNITS & CODE header is absent: unit system 0 and the
                        ' AS3600 design code.
                        UNITS = 0
                        DCODE = DesignCode.AS3600
                    End If
                End Using
                'Read slabs basic information
                Using fin As New IO.StreamReader(fn)
                    ' This header is required. Hitting the end of the file first sets ierr to 1
                    ' and returns, so the status text at the end of the sub is not written.
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = fin.ReadLine()
                        If Mid(str, 2, 11) = "SLABS  1-x1" Then Exit Do
                    Loop

                    str = fin.ReadLine()
                    ' Val reads leading digits and stops at the first other character, so "3
                    ' slabs" gives 3 and an empty line gives 0, which skips the loop.
                    NSLAB = Val(str)

                    ' Each slab takes nine lines in this layout: x and y for four corners, then
                    ' thickness. The value is always the third comma field (index 2), read with
                    ' Val, so a field of " 5.0" gives 5. The corners go in indices 1 to 4 of
                    ' arrays sized 0 to 4.
                    For Ni As Integer = 1 To NSLAB
                        SLABS(Ni).ncorner = 4
                        ReDim SLABS(Ni).x(SLABS(Ni).ncorner)
                        ReDim SLABS(Ni).y(SLABS(Ni).ncorner)

                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).x(1) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).y(1) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).x(2) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).y(2) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).x(3) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).y(3) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).x(4) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).y(4) = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        SLABS(Ni).thickness = Val(STMP(2))
                    Next

                    ' This layout carries no slab type, offset or label, so each slab gets fixed
                    ' values here.
                    For Ni As Integer = 1 To NSLAB
                        SLABS(Ni).type = 1
                        SLABS(Ni).offset = 0
                        SLABS(Ni).Hwd = 0
                        SLABS(Ni).label = ""
                    Next

                End Using
                'Read beam information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = fin.ReadLine()
                        If Mid(str, 2, 5) = "BEAMS" Then Exit Do
                    Loop

                    str = fin.ReadLine()
                    NBEAM = Val(str)

                    ' Six lines per beam: x1, y1, x2, y2, width and depth, each from the third
                    ' comma field.
                    For Ni As Integer = 1 To NBEAM
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).x1 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).y1 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).x2 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).y2 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).width = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        BEAMS(Ni).depth = Val(STMP(2))
                    Next

                    ' Beam properties absent from this layout get fixed values: fully fixed ends,
                    ' type 1 and zero offset.
                    For Ni As Integer = 1 To NBEAM
                        BEAMS(Ni).Hwd = 0
                        BEAMS(Ni).label = ""
                        BEAMS(Ni).EndFixity = BeamEndFixity.Fix_Fix
                        BEAMS(Ni).type = 1
                        BEAMS(Ni).offset = 0
                    Next
                End Using

                'Read wall information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = fin.ReadLine()
                        If Mid(str, 2, 5) = "WALLS" Then Exit Do
                    Loop

                    str = fin.ReadLine()
                    NWALL = Val(str)

                    ' Walls store the end points from the third comma field of each of their
                    ' lines.
                    For Ni As Integer = 1 To NWALL
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        WALLS(Ni).x1 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        WALLS(Ni).y1 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        WALLS(Ni).x2 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        WALLS(Ni).y2 = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")

                    Next

                    For Ni As Integer = 1 To NWALL
                        WALLS(Ni).Hwd = 0
                        WALLS(Ni).label = ""
                        ' Wall thickness comes from the unit system alone: 0.2 for UNITS 0, 8 for
                        ' 1 and 20 for 2. Any other UNITS value leaves thickness unassigned here.
                        If UNITS = 0 Then WALLS(Ni).thickness = 0.2
                        If UNITS = 1 Then WALLS(Ni).thickness = 8
                        If UNITS = 2 Then WALLS(Ni).thickness = 20
                        WALLS(Ni).type = 1
                        WALLS(Ni).BelowAbove = sLocation.Below
                        WALLS(Ni).PartialFixity = "100%"
                    Next

                End Using

                'Read column geometry
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = fin.ReadLine()
                        If Mid(str, 2, 7) = "COLUMNS" Then Exit Do
                    Loop

                    str = fin.ReadLine()
                    NCOL = Val(str)

                    For Ni As Integer = 1 To NCOL
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        COLUMNS(Ni).x = Val(STMP(2))
                        str = fin.ReadLine()
                        STMP = str.Split(",")
                        COLUMNS(Ni).y = Val(STMP(2))
                    Next
                End Using
                'Read the section of columns
                Using fin As New IO.StreamReader(fn)

                    ' This search starts again from the top of the file. The rows after the header
                    ' are matched to columns by position, using NCOL from the COLUMNS section.
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = fin.ReadLine()
                        If Mid(str, 2, 19) = "SECTIONS OF COLUMNS" Then Exit Do
                    Loop

                    If 1 = 1 Then
                        For Ni As Integer = 1 To NCOL
                            str = fin.ReadLine()
                            STMP = str.Split(",")
                            ' A is field 1 and B is field 2. A B of 0 marks the column as
                            ' circular, so "C1, 0.5, 0" gives A = 0.5 and a circular column.
                            COLUMNS(Ni).A = Val(STMP(1))
                            COLUMNS(Ni).B = Val(STMP(2))
                            If COLUMNS(Ni).B = 0 Then
                                COLUMNS(Ni).Shape = Shape.Circular
                            Else
                                COLUMNS(Ni).Shape = Shape.Rectangular
                            End If
                        Next
                        ' One line after the section rows holds a single height that every column
                        ' takes.
                        str = fin.ReadLine()

                        For Ni As Integer = 1 To NCOL
                            COLUMNS(Ni).Height = Val(str)
                        Next

                    Else
                        If UNITS = 0 Then str = 3
                        If UNITS = 1 Then str = 10
                        If UNITS = 2 Then str = 300

                    End If

                    ' Walls take their height from that same line, since str still holds it.
                    For Ni As Integer = 1 To NWALL
                        WALLS(Ni).Height = Val(str)
                    Next

                    For Ni As Integer = 1 To NCOL
                        COLUMNS(Ni).Height = Val(str)
                        COLUMNS(Ni).Hwd = 0
                        COLUMNS(Ni).label = ""
                        ' All three statements after the inner Then belong to the inner If. A
                        ' column with A = 0 gets a square rectangular section sized by unit system
                        ' (0.4, 20 or 40), which also replaces a circular shape set above.
                        If UNITS = 0 Then If COLUMNS(Ni).A = 0 Then COLUMNS(Ni).A = 0.4 : COLUMNS(Ni).B = 0.4 : COLUMNS(Ni).Shape = Shape.Rectangular
                        If UNITS = 1 Then If COLUMNS(Ni).A = 0 Then COLUMNS(Ni).A = 20 : COLUMNS(Ni).B = 20 : COLUMNS(Ni).Shape = Shape.Rectangular
                        If UNITS = 2 Then If COLUMNS(Ni).A = 0 Then COLUMNS(Ni).A = 40 : COLUMNS(Ni).B = 40 : COLUMNS(Ni).Shape = Shape.Rectangular
                        COLUMNS(Ni).type = 1
                        COLUMNS(Ni).BelowAbove = sLocation.Below
                        COLUMNS(Ni).PartialFixity = "100%"
                    Next
                End Using

            ElseIf str = "SLABS4" Then
                ' This branch runs only when the first line is exactly SLABS4, with no quotes or
                ' spaces. From here on, lines are left-trimmed and compared whole, unlike the
                ' SLABS95 branch, which matches from the second character.
                rreader.Close()

                'Read Design code information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = LTrim(fin.ReadLine)
                        ' Only leading spaces are trimmed, so trailing spaces after the header
                        ' text stop a match, and the search runs to the end of the file and sets
                        ' ierr.
                        If str = "UNITS, CODE" Then Exit Do
                    Loop
                    ' The line after the header holds UNITS in field 0 and DCODE in field 1,
                    ' converted implicitly. "0,1" gives 0 and 1, while a line with no comma throws
                    ' on the missing field.
                    STMP = LTrim(fin.ReadLine).Split(",")
                    UNITS = STMP(0)
                    DCODE = STMP(1)
                End Using

                'Read slabs basic information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "SLAB PANELS" Then Exit Do
                    Loop

                    str = LTrim(fin.ReadLine)
                    NSLAB = Val(str)

                    For Ni As Integer = 1 To NSLAB

                        ' One line per slab: field 1 is the corner count, field 2 the label, then
                        ' x,y pairs, then thickness, offset, type, one/two-way flag and soil
                        ' contact.
                        STMP = LTrim(fin.ReadLine).Split(",")
                        SLABS(Ni).label = LTrim(STMP(2))

                        Dim K As Integer = 4

                        ' A corner count of zero or less keeps K at 4, so four corners are still
                        ' read, while ncorner keeps the value from the file.
                        SLABS(Ni).ncorner = Val(STMP(1))

                        If SLABS(Ni).ncorner > 0 Then
                            K = SLABS(Ni).ncorner
                        End If

                        ReDim SLABS(Ni).x(K)
                        ReDim SLABS(Ni).y(K)
                        ' With K = 3, x comes from fields 3, 5 and 7 and y from 4, 6 and 8.
                        ' Thickness is then field 9 (K*2+3), offset 10, type 11, one/two-way 12
                        ' and soil contact 13.
                        For i As Integer = 1 To K
                            SLABS(Ni).x(i) = CSng(STMP(2 * i + 1))
                            SLABS(Ni).y(i) = CSng(STMP(2 * i + 2))
                        Next
                        SLABS(Ni).thickness = CSng(STMP(K * 2 + 3))
                        SLABS(Ni).offset = CSng(STMP(K * 2 + 4))
                        SLABS(Ni).type = CInt(STMP(K * 2 + 5))
                        SLABS(Ni).OneTwoWay = CInt(STMP(K * 2 + 6))
                        SLABS(Ni).soilContact = CInt(STMP(K * 2 + 7))
                        ' Every slab leaves this loop with type 1, whatever field K*2+5 held.
                        SLABS(Ni).type = 1
                    Next

                End Using

                'Read slabs pressure information
                Using fin As New IO.StreamReader(fn)
                    str = "Reading slab pressure."
                    Do
                        If fin.EndOfStream Then
                            Dim xx As Integer
                            ' Reaching the end of the file here stops the import through the outer
                            ' Catch, not through ierr. VB's / gives a Double, so 0/0 is NaN, and
                            ' converting NaN to Integer throws OverflowException. So a missing
                            ' SLAB PRESSURE header shows a message and sets ierr to 1.
                            xx = xx / 0
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "SLAB PRESSURE" Then Exit Do
                    Loop

                    ' The line right after the header is read and not parsed, so the per-slab rows
                    ' start on the following line.
                    str = LTrim(fin.ReadLine)
                    ' LCASE_MAX_SLABS4 here holds whatever value it had on entry. This sub sets it
                    ' only later, in the LOAD CASE LABEL section, so that section does not size
                    ' this array.
                    For Ni As Integer = 1 To NSLAB
                        ReDim SLABS(Ni).pressure(LCASE_MAX_SLABS4)

                        ' One row per slab in slab order. Field 0 is skipped and the pressure for
                        ' load case Nc is field Nc. A row with too few fields throws and ends in
                        ' the Catch.
                        STMP = LTrim(fin.ReadLine).Split(",")
                        For Nc As Integer = 1 To LCASE_MAX_SLABS4
                            SLABS(Ni).pressure(Nc) = CSng(STMP(Nc))
                        Next

                    Next
                End Using


                'Read beam information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "BEAMS" Then Exit Do
                    Loop

                    str = LTrim(fin.ReadLine)
                    NBEAM = Val(str)

                    For Ni As Integer = 1 To NBEAM
                        ' One line per beam: label in field 1, end points in 2 to 5, width 6,
                        ' depth 7, end fixity 8, type 9 and offset 10.
                        STMP = LTrim(fin.ReadLine).Split(",")
                        BEAMS(Ni).label = STMP(1)
                        BEAMS(Ni).x1 = CSng(STMP(2))
                        BEAMS(Ni).y1 = CSng(STMP(3))
                        BEAMS(Ni).x2 = CSng(STMP(4))
                        BEAMS(Ni).y2 = CSng(STMP(5))
                        BEAMS(Ni).width = CSng(STMP(6))
                        BEAMS(Ni).depth = CSng(STMP(7))
                        BEAMS(Ni).EndFixity = CInt(STMP(8))
                        BEAMS(Ni).type = CInt(STMP(9))
                        BEAMS(Ni).offset = CSng(STMP(10))
                        ' The type read from field 9 is replaced, so every beam leaves with type
                        ' 1.
                        BEAMS(Ni).type = 1
                    Next
                End Using

                'Read wall information
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "WALLS" Then Exit Do
                    Loop

                    str = LTrim(fin.ReadLine)
                    NWALL = Val(str)

                    For Ni As Integer = 1 To NWALL
                        ' One line per wall: label in field 1, end points in 2 to 5, thickness 6,
                        ' end fixity code 7, type 8, height 9, below/above flag 10 and partial
                        ' fixity text 11. Both ends are placed at z = 0.
                        STMP = LTrim(fin.ReadLine).Split(",")
                        WALLS(Ni).label = LTrim(STMP(1))
                        WALLS(Ni).x1 = CSng(STMP(2))
                        WALLS(Ni).y1 = CSng(STMP(3))
                        WALLS(Ni).z1 = 0
                        WALLS(Ni).x2 = CSng(STMP(4))
                        WALLS(Ni).y2 = CSng(STMP(5))
                        WALLS(Ni).z2 = 0
                        WALLS(Ni).thickness = CSng(STMP(6))
                        ' Codes 0 to 3 map to the four fixity pairs. Any other code leaves
                        ' EndFixity as it was, and Val lets a code with leading spaces such as "
                        ' 2" still match.
                        Select Case Val(STMP(7))
                            Case 0 : WALLS(Ni).EndFixity = EndFixity.FixTop_FixBottom
                            Case 1 : WALLS(Ni).EndFixity = EndFixity.FixTop_PinBottom
                            Case 2 : WALLS(Ni).EndFixity = EndFixity.PinTop_FixBottom
                            Case 3 : WALLS(Ni).EndFixity = EndFixity.PinTop_PinBottom
                        End Select
                        WALLS(Ni).type = STMP(8)
                        WALLS(Ni).Height = STMP(9)
                        WALLS(Ni).BelowAbove = CInt(STMP(10))
                        WALLS(Ni).PartialFixity = LTrim(STMP(11))
                        ' The type from field 8 is replaced, so every wall leaves with type 1.
                        WALLS(Ni).type = 1
                    Next
                End Using

                'Read column geometry
                Using fin As New IO.StreamReader(fn)
                    Do
                        If fin.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "COLUMNS" Then Exit Do
                    Loop

                    str = LTrim(fin.ReadLine)
                    NCOL = Val(str)

                    For Ni As Integer = 1 To NCOL
                        ' One line per column: label 1, x 2, y 3, shape code 4, A 5, B 6, angle 7,
                        ' end fixity code 8, type 9, height 10, below/above flag 11 and partial
                        ' fixity text 12.
                        STMP = LTrim(fin.ReadLine).Split(",")
                        COLUMNS(Ni).label = LTrim(STMP(1))
                        COLUMNS(Ni).x = STMP(2)
                        COLUMNS(Ni).y = STMP(3)
                        COLUMNS(Ni).Shape = CInt(STMP(4))
                        COLUMNS(Ni).A = STMP(5)
                        COLUMNS(Ni).B = STMP(6)
                        COLUMNS(Ni).Angle = CSng(STMP(7))
                        ' Same fixity code mapping as walls: codes outside 0 to 3 leave EndFixity
                        ' as it was.
                        Select Case Val(STMP(8))
                            Case 0 : COLUMNS(Ni).EndFixity = EndFixity.FixTop_FixBottom
                            Case 1 : COLUMNS(Ni).EndFixity = EndFixity.FixTop_PinBottom
                            Case 2 : COLUMNS(Ni).EndFixity = EndFixity.PinTop_FixBottom
                            Case 3 : COLUMNS(Ni).EndFixity = EndFixity.PinTop_PinBottom
                        End Select
                        COLUMNS(Ni).type = CInt(STMP(9))
                        COLUMNS(Ni).Height = CSng(STMP(10))
                        COLUMNS(Ni).BelowAbove = CInt(STMP(11))
                        COLUMNS(Ni).PartialFixity = LTrim(STMP(12))

                        ' A complex column takes two extra lines right after its row: the corner
                        ' count, then all corner coordinates on one line. The next column's row
                        ' follows those lines.
                        If COLUMNS(Ni).Shape = Shape.Complex Then
                            str = LTrim(fin.ReadLine)
                            COLUMNS(Ni).NoCurves = 1
                            ReDim COLUMNS(Ni).CurveArray(1)
                            COLUMNS(Ni).CurveArray(1).ncorner = CInt(str)
                            STMP = LTrim(fin.ReadLine).Split(",")
                            ReDim COLUMNS(Ni).CurveArray(1).x(COLUMNS(Ni).CurveArray(1).ncorner)
                            ReDim COLUMNS(Ni).CurveArray(1).y(COLUMNS(Ni).CurveArray(1).ncorner)

                            ' Corners are read from field 0: x of corner j is field 2j-2 and y is
                            ' 2j-1, so 3 corners use fields 0 to 5. A field that reads NaN after
                            ' left-trimming is taken as 0.
                            For j As Integer = 1 To COLUMNS(Ni).CurveArray(1).ncorner
                                If LTrim(STMP(2 * j - 2)) = "NaN" Then STMP(2 * j - 2) = "0"
                                If LTrim(STMP(2 * j - 1)) = "NaN" Then STMP(2 * j - 1) = "0"
                                COLUMNS(Ni).CurveArray(1).x(j) = CSng(STMP(2 * j - 2))
                                COLUMNS(Ni).CurveArray(1).y(j) = CSng(STMP(2 * j - 1))
                            Next

                            Dim xx, yy As Single

                            ' GetCentroid fills xx and yy through its arguments. The column
                            ' position from fields 2 and 3 is then replaced by that point for
                            ' complex columns.
                            COLUMNS(Ni).CurveArray(1).GetCentroid(xx, yy)
                            COLUMNS(Ni).x = xx
                            COLUMNS(Ni).y = yy
                            ReDim COLUMNS(Ni).CurveArray(1).xrelative(COLUMNS(Ni).CurveArray(1).ncorner)
                            ReDim COLUMNS(Ni).CurveArray(1).yrelative(COLUMNS(Ni).CurveArray(1).ncorner)
                            ' Each corner is stored again relative to the new position. A corner
                            ' at (5,3) with a centroid at (4,2) becomes (1,1).
                            For j As Integer = 1 To COLUMNS(Ni).CurveArray(1).ncorner
                                COLUMNS(Ni).CurveArray(1).xrelative(j) = COLUMNS(Ni).CurveArray(1).x(j) - xx
                                COLUMNS(Ni).CurveArray(1).yrelative(j) = COLUMNS(Ni).CurveArray(1).y(j) - yy
                            Next

                        End If

                        COLUMNS(Ni).type = 1
                    Next

                End Using

                'Read slab line load information
                Using fin As New IO.StreamReader(fn)
                    ' This search reads before testing, and Trim removes spaces on both sides,
                    ' unlike the LTrim searches elsewhere. The loop stops at the header or at the
                    ' end of the file, and the count line is read in either case.
                    Do
                        str = fin.ReadLine()
                    Loop Until Trim(str) = "LINE LOAD" OrElse fin.EndOfStream

                    str = fin.ReadLine()
                    ' The count is converted implicitly from the raw line, so a non-numeric line
                    ' throws and ends in the Catch.
                    NLINELOAD = str

                    For Ni As Integer = 1 To NLINELOAD
                        STMP = fin.ReadLine().Split(",")
                        ' Double-quote characters are removed from every field before conversion,
                        ' so a field of "3" in quotes reads as 3.
                        For N As Integer = 1 To STMP.Length
                            STMP(N - 1) = STMP(N - 1).Replace(Chr(34), "")
                        Next
                        LINELOADS(Ni).x1 = STMP(2)
                        LINELOADS(Ni).y1 = STMP(3)
                        LINELOADS(Ni).x2 = STMP(4)
                        LINELOADS(Ni).y2 = STMP(5)
                        LINELOADS(Ni).magnitute = STMP(6)
                        ' Load case numbers in the file count from 1 and are stored from 0, so 2
                        ' becomes 1.
                        LINELOADS(Ni).loadcase = CInt(STMP(7)) - 1
                        LINELOADS(Ni).z1 = 0
                        LINELOADS(Ni).z2 = LINELOADS(Ni).z1
                        ' The level is counted down from NLEVEL, which this sub does not assign.
                        ' With NLEVEL 3 and field 0 set to 1, levelID is 2.
                        LINELOADS(Ni).levelID = NLEVEL - CInt(STMP(0))
                    Next
                End Using


                'Read slab point load information
                Using fin As New IO.StreamReader(fn)
                    Do
                        str = fin.ReadLine()
                    Loop Until Trim(str) = "POINT LOAD" OrElse fin.EndOfStream

                    str = fin.ReadLine()
                    NPOINTLOAD = str

                    For Ni As Integer = 1 To NPOINTLOAD
                        ' Point loads use the same quote stripping and numbering as line loads: x
                        ' in field 2, y 3, magnitude 4, load case 5 and level 0.
                        STMP = fin.ReadLine().Split(",")
                        For N As Integer = 1 To STMP.Length
                            STMP(N - 1) = STMP(N - 1).Replace(Chr(34), "")
                        Next
                        POINTLOADS(Ni).x = STMP(2)
                        POINTLOADS(Ni).y = STMP(3)
                        POINTLOADS(Ni).magnitute = STMP(4)
                        POINTLOADS(Ni).loadcase = CInt(STMP(5)) - 1
                        POINTLOADS(Ni).z = 0
                        POINTLOADS(Ni).levelID = NLEVEL - CInt(STMP(0))
                    Next
                End Using

                'Read slab AREALOAD LOAD information
                Using fin As New IO.StreamReader(fn)
                    ' This section is optional. Without the Areaload header, nothing is read and
                    ' NAREALOAD is left as it was.
                    Dim ITEM_READ As Integer
                    Do
                        If fin.EndOfStream Then
                            Exit Do
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "Areaload" Then ITEM_READ = 1 : Exit Do
                    Loop

                    If ITEM_READ = 1 Then
                        str = LTrim(fin.ReadLine)
                        NAREALOAD = Val(str)

                        For Ni As Integer = 1 To NAREALOAD
                            ' The progress bar moves only while it is already visible.
                            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(Ni, NAREALOAD, Form1.ProgressBar1)
                            STMP = LTrim(fin.ReadLine).Split(",")
                            AREALOADS(Ni).label = LTrim(STMP(2))
                            ' K starts at 0 here, unlike slabs, so an area load with zero or
                            ' negative corners reads no coordinates. Corners use the same field
                            ' layout as slab panels.
                            Dim K As Integer = 0
                            AREALOADS(Ni).ncorner = STMP(1)
                            If AREALOADS(Ni).ncorner > 0 Then
                                K = AREALOADS(Ni).ncorner
                            End If

                            ReDim AREALOADS(Ni).x(K)
                            ReDim AREALOADS(Ni).y(K)
                            For i As Integer = 1 To K
                                AREALOADS(Ni).x(i) = CSng(STMP(2 * i + 1))
                                AREALOADS(Ni).y(i) = CSng(STMP(2 * i + 2))
                            Next
                            ' Each area load takes a second line, whose field 0 is the magnitude.
                            STMP = LTrim(fin.ReadLine).Split(",")
                            AREALOADS(Ni).magnitute = CSng(STMP(0))
                        Next

                    End If

                End Using
            End If

            'Read SLAB GEOMETRY LINE information
            Using fin As New IO.StreamReader(fn)
                ' From here on, every section runs after either layout branch, and each one is
                ' optional: a missing header simply skips it.
                Dim ITEM_READ As Integer = 0
                Do
                    If fin.EndOfStream Then
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "SLAB GEOMETRY LINE" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then

                    str = LTrim(fin.ReadLine)
                    ' CInt is used here instead of Val, so a non-numeric count line throws rather
                    ' than giving 0.
                    NSLABGEOMETRYLINE = CInt(str)

                    For Ni As Integer = 1 To NSLABGEOMETRYLINE
                        STMP = LTrim(fin.ReadLine).Split(",")
                        For N As Integer = 1 To STMP.Length
                            STMP(N - 1) = STMP(N - 1).Replace(Chr(34), "")
                        Next
                        ' Field 1 is the label and field 2 the corner count. Each line is placed
                        ' on level 2.
                        SLABGEOMETRYLINES(Ni).label = LTrim(STMP(1))
                        SLABGEOMETRYLINES(Ni).ncorner = CShort(STMP(2))
                        SLABGEOMETRYLINES(Ni).level = 2

                        Dim K As Integer
                        If SLABGEOMETRYLINES(Ni).ncorner > 0 Then
                            K = SLABGEOMETRYLINES(Ni).ncorner
                        End If

                        ReDim SLABGEOMETRYLINES(Ni).x(K)
                        ReDim SLABGEOMETRYLINES(Ni).y(K)
                        ' Corners start one field later than slab panels: corner 1 is fields 4 and
                        ' 5, corner 2 is 6 and 7.
                        For i As Integer = 1 To K
                            SLABGEOMETRYLINES(Ni).x(i) = STMP(2 * i + 2)
                            SLABGEOMETRYLINES(Ni).y(i) = STMP(2 * i + 3)
                        Next

                    Next

                End If

            End Using

            'Read SLAB GEOMETRY LINE GROUP information
            Using fin As New IO.StreamReader(fn)
                Dim ITEM_READ As Integer = 0
                Do
                    If fin.EndOfStream Then
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "SLAB Geometry Line Group" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then
                    str = LTrim(fin.ReadLine)
                    NSLABGEOMETRYLINEGROUP = Val(str)

                    For Ni As Integer = 1 To NSLABGEOMETRYLINEGROUP
                        ' Each group takes two lines. The first is read and discarded, and the
                        ' second is stored whole as the element list text.
                        str = LTrim(fin.ReadLine)
                        SLABGEOMETRYLINEGROUP(Ni).level = 2

                        str = LTrim(fin.ReadLine)
                        SLABGEOMETRYLINEGROUP(Ni).elementList = str

                    Next
                End If

            End Using

            'Read load case label information information
            Using fin As New IO.StreamReader(fn)
                Dim ITEM_READ As Integer = 0
                Do
                    If fin.EndOfStream Then
                        'NO NEED TO ISSUE WARRNING MESSAGES SINCE THIS INFORMATION IS UNMEANING AT THIS STAGE
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "LOAD CASE LABEL" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then
                    str = LTrim(fin.ReadLine)
                    ' This count sets LCASE_MAX_SLABS4, which sizes the load case nature,
                    ' combination factor and Revit pressure loops below and the slab pressure copy
                    ' at the end.
                    LCASE_MAX_SLABS4 = Val(str)
                    For Nc As Integer = 1 To LCASE_MAX_SLABS4
                        ' Labels are stored untrimmed, one per line, at indices 1 to the count.
                        str = fin.ReadLine
                        Material.LoadCaseLabels(Nc) = str
                    Next
                End If

            End Using
            '
            'Read load nature information
            '
            Using fin As New IO.StreamReader(fn)
                Dim ITEM_READ As Integer = 0
                Do
                    If fin.EndOfStream Then
                        'AS IT IS NOT IMPORTANT OF WHAT LOAD TYPE THE LOAD IS IN THIS STAGE
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "Load Case Nature" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then

                    ' There is no count line here: exactly LCASE_MAX_SLABS4 lines follow the
                    ' header, each an integer code turned into a nature string. If LOAD CASE LABEL
                    ' was absent, the count is whatever LCASE_MAX_SLABS4 held on entry.
                    For Nc As Integer = 1 To LCASE_MAX_SLABS4
                        str = fin.ReadLine

                        Material.LoadCaseNature(Nc) = Module_Declaration.getLoadNatureString(CInt(str))

                    Next

                End If

            End Using
            '
            'Read load Combination Factors information
            '
            Using fin As New IO.StreamReader(fn)

                Dim ITEM_READ As Integer = 0
                Do

                    If fin.EndOfStream Then
                        'No need to issue the warning message as it seems to me this information is not important at this stage
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)

                    If str = "LOAD COMBINATION LABEL AND FACTORS" Then ITEM_READ = 1 : Exit Do

                Loop

                If ITEM_READ = 1 Then

                    str = LTrim(fin.ReadLine)
                    ' The combination count may differ from the load case count read above;
                    ' each factor row holds one factor per load case.
                    Dim nComb As Integer = Val(str)

                    For Ni As Integer = 1 To nComb
                        STMP = LTrim(fin.ReadLine).Split(",")

                        ' Field 1 is the combination label, and the factor for load case Nc is
                        ' field Nc+1. With 3 load cases, the factors are fields 2, 3 and 4. CDbl
                        ' throws on a non-numeric factor.
                        Material.LoadCombLabels(Ni) = STMP(1)

                        For Nc As Integer = 1 To LCASE_MAX_SLABS4
                            Material.LoadCombFactors(Ni, Nc) = CDbl(STMP(Nc + 1))
                        Next

                    Next
                End If

            End Using

            'Read Material properties information
            Using fin As New IO.StreamReader(fn)
                Dim ITEM_READ As Integer = 0
                Do
                    If fin.EndOfStream Then
                        'USER CAN ASSIGN MATERIAL PROPERTIES LATTER
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "MATERIAL PROPERTIES" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then
                    ' The five values each sit on the second line of a pair, after a line that is
                    ' read and discarded: strength, elastic modulus, Poisson's ratio, density and
                    ' gravity.
                    str = LTrim(fin.ReadLine)
                    str = LTrim(fin.ReadLine)
                    Material.ConcreteFc = str
                    str = LTrim(fin.ReadLine)
                    str = LTrim(fin.ReadLine)
                    Material.ConcreteE = str
                    str = LTrim(fin.ReadLine)
                    str = LTrim(fin.ReadLine)
                    Material.ConcreteNi = str
                    str = LTrim(fin.ReadLine)
                    str = LTrim(fin.ReadLine)
                    Material.ConcreteDensity = str
                    str = LTrim(fin.ReadLine)
                    str = LTrim(fin.ReadLine)
                    Material.ConcreteGravity = str

                    ' A single material type labelled C is built from those values. Strength is
                    ' scaled by 1000 (32 becomes 32000), and weight comes from the gravity value,
                    ' not the density.
                    NBuildingMaterialTypes = 1
                    BuildingMaterialTypes(1).label = "C"
                    BuildingMaterialTypes(1).E = Material.ConcreteE
                    BuildingMaterialTypes(1).PoissonRatio = Material.ConcreteNi
                    BuildingMaterialTypes(1).Strength = Material.ConcreteFc * 1000
                    BuildingMaterialTypes(1).Weight = Material.ConcreteGravity
                End If

            End Using
            'Read GEOMETRY LINE GROUPS information
            Using fin As New IO.StreamReader(fn)
                Dim ITEM_READ As Integer = 0

                Do
                    If fin.EndOfStream Then
                        Exit Do
                    End If
                    str = LTrim(fin.ReadLine)
                    If str = "Geometry Line Groups" Then ITEM_READ = 1 : Exit Do
                Loop

                If ITEM_READ = 1 Then

                    str = LTrim(fin.ReadLine)
                    NGEOMETRYLINEGROUP = Val(str)

                    ITEM_READ = 1

                    For Ni As Integer = 1 To NGEOMETRYLINEGROUP

                        Dim sTmp1() As String = Nothing

                        ' Same layout as SLAB GEOMETRY LINE, plus field 3, the closed flag that
                        ' decides which groups become slabs below. Corner 1 is fields 4 and 5.
                        sTmp1 = LTrim(fin.ReadLine).Split(",")
                        GEOMETRYLINEGROUPS(Ni).label = LTrim(sTmp1(1))
                        GEOMETRYLINEGROUPS(Ni).ncorner = CShort(sTmp1(2))
                        GEOMETRYLINEGROUPS(Ni).closed_line_groupNo = sTmp1(3)

                        Dim K As Integer
                        If GEOMETRYLINEGROUPS(Ni).ncorner > 0 Then
                            K = GEOMETRYLINEGROUPS(Ni).ncorner
                        End If

                        ReDim GEOMETRYLINEGROUPS(Ni).x(K)
                        ReDim GEOMETRYLINEGROUPS(Ni).y(K)

                        For i As Integer = 1 To K
                            GEOMETRYLINEGROUPS(Ni).x(i) = sTmp1(2 * i + 2)
                            GEOMETRYLINEGROUPS(Ni).y(i) = sTmp1(2 * i + 3)
                        Next

                    Next

                End If
            End Using

            ' Everything below runs only when the group count is positive. If the Geometry Line
            ' Groups header was absent, that count is whatever it held on entry.
            If NGEOMETRYLINEGROUP > 0 Then

                'Read the additional load information imported from REVIT GEOMETRY LINE GROUP
                '
                Using fin As New IO.StreamReader(fn)
                    Dim ITEM_READ As Integer = 0
                    Do
                        If fin.EndOfStream Then
                            Exit Do
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "Revit-exported Additional Geometry Line Groups information" Then ITEM_READ = 1 : Exit Do
                    Loop

                    If ITEM_READ = 1 Then

                        ' One line after the header is skipped. Rows then follow in group order,
                        ' with thickness in field 1 and offset in field 2, read through Val so
                        ' that a non-numeric field gives 0 instead of throwing.
                        str = LTrim(fin.ReadLine)

                        For Ni As Integer = 1 To NGEOMETRYLINEGROUP
                            ' A group is flagged as from Revit only when this section is present.
                            GEOMETRYLINEGROUPS(Ni).fromRevit = 1
                            Dim sTmpInfo() As String = Nothing
                            sTmpInfo = LTrim(fin.ReadLine).Split(",")
                            GEOMETRYLINEGROUPS(Ni).thickness = CSng(Val(sTmpInfo(1)))
                            GEOMETRYLINEGROUPS(Ni).offset = CSng(Val(sTmpInfo(2)))

                        Next

                    End If
                End Using

                'Read the pressure information imported from REVIT GEOMETRY LINE GROUP
                '
                Using fin As New IO.StreamReader(fn)
                    Dim ITEM_READ As Integer = 0
                    Do
                        If fin.EndOfStream Then
                            Exit Do
                        End If
                        str = LTrim(fin.ReadLine)
                        If str = "Revit-exported Pressure" Then ITEM_READ = 1 : Exit Do
                    Loop

                    If ITEM_READ = 1 Then

                        ' As with slab pressure, one line is skipped, then each group's row holds
                        ' the pressure for load case Nc in field Nc.
                        str = LTrim(fin.ReadLine)
                        For Ni As Integer = 1 To NGEOMETRYLINEGROUP
                            ReDim Preserve GEOMETRYLINEGROUPS(Ni).pressure(LCASE_MAX_SLABS4)

                            Dim sTmp2() As String = Nothing
                            sTmp2 = LTrim(fin.ReadLine).Split(",")
                            For Nc As Integer = 1 To LCASE_MAX_SLABS4
                                GEOMETRYLINEGROUPS(Ni).pressure(Nc) = CSng(sTmp2(Nc))
                            Next

                        Next
                    End If

                End Using

                Dim J As Integer = 0

                'Update slab location information from the SLAB GEOMETRY LINE 
                '
                For Ni As Integer = 1 To NGEOMETRYLINEGROUP
                    ' Only groups whose closed flag is 1 count. With flags 1, 0, 1, 1, NSLAB
                    ' becomes 3.
                    If GEOMETRYLINEGROUPS(Ni).closed_line_groupNo = 1 Then
                        J = J + 1
                    End If
                Next

                NSLAB = J

                J = 0

                ' The closed groups overwrite slabs 1 to NSLAB in group order, replacing the slabs
                ' read by either layout branch. In the example above, group 3 becomes slab 2.
                For Ni As Integer = 1 To NGEOMETRYLINEGROUP
                    If GEOMETRYLINEGROUPS(Ni).closed_line_groupNo = 1 Then
                        J = J + 1
                        SLABS(J).label = GEOMETRYLINEGROUPS(Ni).label
                        SLABS(J).thickness = GEOMETRYLINEGROUPS(Ni).thickness

                        ' A group with no thickness (0) gives its slab a thickness of 0.2.
                        If GEOMETRYLINEGROUPS(Ni).thickness = 0 Then
                            SLABS(J).thickness = 0.2
                        End If

                        SLABS(J).offset = GEOMETRYLINEGROUPS(Ni).offset
                        SLABS(J).type = GEOMETRYLINEGROUPS(Ni).type
                        SLABS(J).levelID = GEOMETRYLINEGROUPS(Ni).levelID

                        If SLABS(J).type = 0 Then SLABS(J).type = 1   '   proportional load request


                        ' The slab takes exactly the group's corner count, and its corner arrays
                        ' are resized to match before the copy.
                        Dim N As Integer = GEOMETRYLINEGROUPS(Ni).ncorner

                        SLABS(J).ncorner = N


                        ReDim SLABS(J).x(N)
                        ReDim SLABS(J).y(N)

                        For Nm As Integer = 1 To N
                            SLABS(J).x(Nm) = GEOMETRYLINEGROUPS(Ni).x(Nm)
                            SLABS(J).y(Nm) = GEOMETRYLINEGROUPS(Ni).y(Nm)
                        Next

                    End If
                Next

                J = 0

                'Update slab pressure information

                For Ni As Integer = 1 To NGEOMETRYLINEGROUP
                    If GEOMETRYLINEGROUPS(Ni).closed_line_groupNo = 1 Then
                        J = J + 1
                        ' A closed group with no Revit pressure row gets a zero-filled array, so
                        ' the copy below reads zeros instead of failing.
                        If GEOMETRYLINEGROUPS(Ni).pressure Is Nothing Then
                            ReDim Preserve GEOMETRYLINEGROUPS(Ni).pressure(LCASE_MAX_SLABS4)
                        End If

                        ' Each slab's pressure array is resized to the current load case count,
                        ' and every case from 1 is then copied from its group.
                        ReDim Preserve SLABS(J).pressure(LCASE_MAX_SLABS4)
                        For i As Integer = 1 To LCASE_MAX_SLABS4
                            SLABS(J).pressure(i) = GEOMETRYLINEGROUPS(Ni).pressure(i)
                        Next

                    End If
                Next


            End If

        Catch ex As Exception

            ' Any conversion, index or file error ends the import here with ierr = 1. The arrays
            ' keep what was read before the error.
            MessageBox.Show(ex.Message)
            ierr = 1
            Exit Sub

        End Try

        ' This runs after success, but not after a caught exception or an early Return with ierr
        ' set. Only the last text assigned stays visible.
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Reading SLABS4 data successfully."
        Form1.RichTextBox1.Text = "Showing in REVIT..."

    End Sub


End Module
