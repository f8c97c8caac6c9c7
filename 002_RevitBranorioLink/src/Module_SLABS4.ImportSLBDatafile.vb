' Reads an SLB text file into the module's shared model arrays and counts, and does not return
' them as a value. It loads slabs with their mesh profiles and pressures. When the file has no
' slab mesh, it builds slabs from closed geometry line groups instead. It then loads beams, walls,
' columns, line loads, point loads and area loads, followed by load case labels, natures,
' combination factors and concrete properties. Each section is found by opening a fresh
' StreamReader on the same file and scanning from the top for an exact header line, so sections
' may appear in any order, and a missing header leaves that part untouched. Model elements are
' read only when the first line is exactly SLB, while the load case and material sections are read
' for any file, and any exception or a declined prompt ends in the Catch, which sets ierr to 1.
Partial Module Module_SLABS4
    ''' <summary>
    ''' fn is the file path. ierr comes back 0 unless the UNITS, CODE header is missing or an
    ''' exception is caught, and in both of those cases it is 1.
    ''' </summary>
    Public Sub ImportSLBDatafile(ByVal fn As String, ByRef ierr As Integer)

        ' Both calls run before the file is opened, so whatever they set is in place before the
        ' sections below overwrite the counts and arrays.
        ClearExtractedModelInfo()
        SetVariables(ExportImportType.SLAB4)

        ierr = 0

        Try

            '-------------------------------------
            'Open file for read
            '-------------------------------------

            Dim fpHeader As New System.IO.StreamReader(fn)
            Dim a As String
            Dim astr() As String
            Dim i As Integer
            Dim ifound As Integer = 0

            ' Only the raw first line decides the file kind. It must equal SLB exactly, with no
            ' trimming; otherwise every model element section is skipped and ierr stays 0.
            a = fpHeader.ReadLine
            ' This reader is closed after one line; every section below opens and disposes its own
            ' reader through Using.
            fpHeader.Close()

            If a = "SLB" Then
                fpHeader.Close()

                Using sr As New IO.StreamReader(fn)
                    ' Lines are left-trimmed before the comparison, so indentation before the
                    ' header is accepted. Reaching the end without finding it sets ierr to 1 and
                    ' leaves at once, without a message box and without the status text at the
                    ' end.
                    Do
                        If sr.EndOfStream Then
                            ierr = 1
                            Return
                        End If
                        a = LTrim(sr.ReadLine)
                    Loop Until a = "UNITS, CODE"

                    ' The line after the header holds units and design code as two comma-separated
                    ' values. CInt and CShort throw on non-numeric text, which the Catch turns
                    ' into ierr 1.
                    astr = LTrim(sr.ReadLine).Split({","}, StringSplitOptions.None)
                    UNITS = CInt(astr(0))
                    DCODE = CShort(astr(1))
                End Using

                ' Reopening the file restarts the scan at the top, which is why the slab section
                ' may come before or after the units line.
                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    ' EndOfStream is tested after each ReadLine, so a header on the very last line
                    ' counts as not found. A header needs at least one line after it.
                    Do
                        a = LTrim(fp.ReadLine)
                        If Not fp.EndOfStream Then
                            If a = "SLAB Mesh Group" Then
                                ifound = 1
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Loop

                    If ifound = 1 Then

                        a = LTrim(fp.ReadLine())

                        ' Val returns 0 for text that does not start with a number. That makes the
                        ' loop below run zero times and sends the import down the geometry line
                        ' group branch.
                        NSLAB = Val(a)

                        ' Slab rows fill SLABS from index 1, and field 0 of each row is not used.
                        ' A row with fewer than eleven fields, or a non-numeric field, throws and
                        ' aborts the whole import.
                        For i = 1 To NSLAB
                            a = LTrim(fp.ReadLine())
                            astr = a.Split({","}, StringSplitOptions.None)

                            SLABS(i).label = LTrim(astr(1))
                            SLABS(i).thickness = CSng(astr(2))
                            SLABS(i).offset = CSng(astr(3))
                            SLABS(i).type = CInt(astr(4))
                            SLABS(i).OneTwoWay = CShort(CInt(astr(5)))
                            SLABS(i).soilContact = CShort(CInt(astr(6)))
                            SLABS(i).stiffnessFactor = CSng(astr(7))
                            SLABS(i).xmark = CSng(astr(8))
                            SLABS(i).ymark = CSng(astr(9))
                            ' The file counts levels the other way round from this model: with
                            ' NLEVEL 5, a file value of 1 becomes levelID 4 and 0 becomes 5.
                            ' NLEVEL must already hold its value here, because this routine never
                            ' sets it.
                            SLABS(i).levelID = NLEVEL - Val(astr(10))
                        Next
                    End If
                End Using

                Dim ipress As Integer
                Dim noCorners As Integer

                '-------------------------------------------------------
                'read profile data from closed_line_Mesh_group
                '-------------------------------------------------------
                If NSLAB > 0 Then

                    ' Profiles and pressures are read only when mesh rows exist; otherwise slabs
                    ' are rebuilt from geometry line groups further down.
                    Using fp As New IO.StreamReader(fn)
                        ifound = 0
                        Do
                            a = LTrim(fp.ReadLine)
                            If a = "SLAB Mesh Group Profile" Then
                                ifound = 1
                                Exit Do
                            End If
                        Loop Until fp.EndOfStream

                        If ifound = 1 Then ' then there is mesh to import or not
                            For i = 1 To NSLAB    'sequence data
                                ' Each slab starts with a line whose field 1 is its number of
                                ' profiles, and that many profile lines follow before the next
                                ' slab's line. Passing the field through Val, CStr and CInt
                                ' tolerates trailing text after the number.
                                a = LTrim(fp.ReadLine)
                                astr = a.Split({","}, StringSplitOptions.None)
                                noCorners = CInt(LTrim(CStr(Val(astr(1)))))

                                SLABS(i).nProfile = noCorners
                                ' ReDim with upper bound n gives n+1 elements. Element 0 stays
                                ' unused because profiles and corners are addressed from 1.
                                ReDim SLABS(i).Profile(noCorners)

                                For ipress = 1 To noCorners
                                    a = LTrim(fp.ReadLine)
                                    astr = a.Split({","}, StringSplitOptions.None)
                                    ' Field 0 of a profile line is its corner count, and the
                                    ' coordinates follow in pairs. With 3 corners, x comes from
                                    ' fields 1, 3 and 5, and y from fields 2, 4 and 6.
                                    Dim NoCorner As Integer = LTrim(CStr(Val(astr(0))))


                                    SLABS(i).Profile(ipress).ncorner = NoCorner

                                    ReDim SLABS(i).Profile(ipress).x(NoCorner)
                                    ReDim SLABS(i).Profile(ipress).y(NoCorner)

                                    For jp = 1 To NoCorner
                                        SLABS(i).Profile(ipress).x(jp) = CSng((LTrim(CStr(Val(astr(2 * jp - 1))))))
                                        SLABS(i).Profile(ipress).y(jp) = CSng((LTrim(CStr(Val(astr(2 * jp))))))
                                    Next
                                Next


                            Next
                        End If
                    End Using

                    Using fp As New IO.StreamReader(fn)
                        ifound = 0

                        Do
                            a = LTrim(fp.ReadLine)
                            If a = "MESH GROUP PRESSURE" Then
                                ifound = 1
                                Exit Do
                            End If
                        Loop Until fp.EndOfStream

                        If ifound = 1 Then 'are slabs are meshed
                            ' The line right after the header is skipped. Then one line per slab
                            ' follows, matched to slabs by row order.
                            a = LTrim(fp.ReadLine)

                            For i = 1 To NSLAB
                                ' The array is recreated for every slab, giving LCASE_MAX_SLABS4 +
                                ' 1 zeroed elements before it is filled.
                                ReDim SLABS(i).pressure(LCASE_MAX_SLABS4)
                                a = LTrim(fp.ReadLine)
                                astr = a.Split({","}, StringSplitOptions.None)

                                ' Load case k is taken from field k, so field 0 is not read. The
                                ' count is LCASE_MAX_SLABS4 as it stands here; it is only set to
                                ' 10 later, when the load case label section is found.
                                For ipress = 1 To LCASE_MAX_SLABS4
                                    SLABS(i).pressure(ipress) = CSng(astr(ipress))
                                Next
                            Next
                        End If
                    End Using
                End If

                '-------------------------------------------------------------------------
                'GEOMETRY LINE GROUPS (model without slab mesh)
                '-------------------------------------------------------------------------
                If NSLAB = 0 Then
                    ' Answering No throws, so the Catch shows the abort message and sets ierr to
                    ' 1. Values already loaded into the globals stay as they are.
                    If MessageBox.Show("Model to be imported has not been meshed." & vbCrLf & vbCrLf & "Continue to import geometry without slab mesh information?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                        Throw New Exception("Importing was aborted.")
                    End If

                    Using fp As New IO.StreamReader(fn)
                        ifound = 0

                        Do
                            If fp.EndOfStream Then Exit Do
                            a = LTrim(fp.ReadLine)
                            If a = "Geometry Line Groups" Then
                                ifound = 1
                                Exit Do
                            End If
                        Loop

                        If ifound = 1 Then
                            a = LTrim(fp.ReadLine)

                            ' Val gives 0 for a blank or non-numeric count line, which leaves the
                            ' loop and all later group sections empty.
                            NGEOMETRYLINEGROUP = Val(a)

                            For j = 1 To NGEOMETRYLINEGROUP
                                astr = LTrim(fp.ReadLine).Split({","}, StringSplitOptions.None)

                                ' Field 1 is the label, field 2 the corner count and field 3 the
                                ' closed flag used below. Coordinates start at field 4, so corner
                                ' 1 reads fields 4 and 5 and corner 2 reads fields 6 and 7.
                                GEOMETRYLINEGROUPS(j).label = LTrim(astr(1))
                                GEOMETRYLINEGROUPS(j).ncorner = CShort(CInt(astr(2)))
                                GEOMETRYLINEGROUPS(j).closed_line_groupNo = CInt(astr(3))

                                Dim lineCorners As Integer = 0
                                ' A negative corner count is clamped to 0, so the arrays get one
                                ' element and the coordinate loop is skipped. ncorner itself keeps
                                ' the file value.
                                If GEOMETRYLINEGROUPS(j).ncorner > 0 Then lineCorners = GEOMETRYLINEGROUPS(j).ncorner

                                ReDim GEOMETRYLINEGROUPS(j).x(lineCorners)
                                ReDim GEOMETRYLINEGROUPS(j).y(lineCorners)

                                For k = 1 To lineCorners
                                    GEOMETRYLINEGROUPS(j).x(k) = CSng(astr(2 * k + 2))
                                    GEOMETRYLINEGROUPS(j).y(k) = CSng(astr(2 * k + 3))
                                Next
                            Next
                        End If
                    End Using

                    ' The thickness, offset and pressure sections are matched to groups by row
                    ' order, not by label. They must therefore list groups in the same order as
                    ' Geometry Line Groups.
                    If NGEOMETRYLINEGROUP > 0 Then

                        Using fp As New IO.StreamReader(fn)
                            ifound = 0

                            Do
                                If fp.EndOfStream Then Exit Do
                                a = LTrim(fp.ReadLine)
                                If a = "Revit-exported Additional Geometry Line Groups information" Then
                                    ifound = 1
                                    Exit Do
                                End If
                            Loop

                            If ifound = 1 Then
                                a = LTrim(fp.ReadLine)

                                For j = 1 To NGEOMETRYLINEGROUP
                                    ' fromRevit is set only when this section exists; otherwise
                                    ' the groups keep their previous value.
                                    GEOMETRYLINEGROUPS(j).fromRevit = 1
                                    astr = LTrim(fp.ReadLine).Split({","}, StringSplitOptions.None)
                                    GEOMETRYLINEGROUPS(j).thickness = CSng(Val(astr(1)))
                                    GEOMETRYLINEGROUPS(j).offset = CSng(Val(astr(2)))
                                Next
                            End If
                        End Using

                        Using fp As New IO.StreamReader(fn)
                            ifound = 0

                            Do
                                If fp.EndOfStream Then Exit Do
                                a = LTrim(fp.ReadLine)
                                If a = "Revit-exported Pressure" Then
                                    ifound = 1
                                    Exit Do
                                End If
                            Loop

                            If ifound = 1 Then
                                a = LTrim(fp.ReadLine)

                                For j = 1 To NGEOMETRYLINEGROUP
                                    ' ReDim Preserve keeps any values already present and sizes
                                    ' the array to LCASE_MAX_SLABS4 + 1 elements, with field k
                                    ' filling load case k.
                                    ReDim Preserve GEOMETRYLINEGROUPS(j).pressure(LCASE_MAX_SLABS4)
                                    astr = LTrim(fp.ReadLine).Split({","}, StringSplitOptions.None)

                                    For k = 1 To LCASE_MAX_SLABS4
                                        GEOMETRYLINEGROUPS(j).pressure(k) = CSng(astr(k))
                                    Next
                                Next
                            End If
                        End Using

                        'closed line groups become slabs
                        i = 0
                        ' Only groups whose closed flag is exactly 1 become slabs, and i numbers
                        ' them from 1 with no gaps. With flags 0, 1, 1, groups 2 and 3 become
                        ' slabs 1 and 2, and NSLAB ends at 2. NSLAB starts at 0 because this block
                        ' runs only in that case.
                        For j = 1 To NGEOMETRYLINEGROUP
                            If GEOMETRYLINEGROUPS(j).closed_line_groupNo = 1 Then
                                NSLAB = NSLAB + 1
                                i = i + 1

                                SLABS(i).label = GEOMETRYLINEGROUPS(j).label
                                SLABS(i).thickness = GEOMETRYLINEGROUPS(j).thickness
                                ' A thickness of 0 falls back to 0.2; this includes every group
                                ' when the Revit-exported section is absent.
                                If GEOMETRYLINEGROUPS(j).thickness = 0 Then SLABS(i).thickness = 0.2
                                SLABS(i).offset = GEOMETRYLINEGROUPS(j).offset
                                ' type and levelID are copied from the group, but this routine
                                ' never reads them from the file, so they carry whatever the
                                ' groups already held. A type of 0 is then replaced by 1.
                                SLABS(i).type = GEOMETRYLINEGROUPS(j).type
                                SLABS(i).levelID = GEOMETRYLINEGROUPS(j).levelID
                                If SLABS(i).type = 0 Then SLABS(i).type = 1

                                Dim slabCorners As Integer = GEOMETRYLINEGROUPS(j).ncorner
                                SLABS(i).ncorner = slabCorners
                                ReDim SLABS(i).x(slabCorners)
                                ReDim SLABS(i).y(slabCorners)

                                For k = 1 To slabCorners
                                    SLABS(i).x(k) = GEOMETRYLINEGROUPS(j).x(k)
                                    SLABS(i).y(k) = GEOMETRYLINEGROUPS(j).y(k)
                                Next

                                ' Groups without a pressure section have no array yet. Creating
                                ' one here gives zero pressures and keeps the copy below from
                                ' reading Nothing.
                                If GEOMETRYLINEGROUPS(j).pressure Is Nothing Then
                                    ReDim Preserve GEOMETRYLINEGROUPS(j).pressure(LCASE_MAX_SLABS4)
                                End If

                                ReDim Preserve SLABS(i).pressure(LCASE_MAX_SLABS4)
                                For k = 1 To LCASE_MAX_SLABS4
                                    SLABS(i).pressure(k) = GEOMETRYLINEGROUPS(j).pressure(k)
                                Next
                            End If
                        Next
                    End If
                End If

                '-------------------------------------
                'BEAMS
                '-------------------------------------

                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    Do
                        If fp.EndOfStream Then Exit Do
                        a = LTrim(fp.ReadLine)
                        If a = "BEAMS" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop

                    If ifound = 1 Then

                        a = LTrim(fp.ReadLine)

                        ' Val gives 0 for a missing or non-numeric count, leaving NBEAM at 0 and
                        ' reading no rows.
                        NBEAM = Val(a)

                        For i = 1 To NBEAM
                            a = LTrim(fp.ReadLine)
                            astr = a.Split({","}, StringSplitOptions.None)

                            ' The label is kept untrimmed, unlike slabs and walls. Field 9 is
                            ' converted into type, which is then overwritten with 1, so every beam
                            ' ends with type 1, while a non-integer field 9 still aborts the
                            ' import.
                            BEAMS(i).label = astr(1)
                            BEAMS(i).x1 = CSng(astr(2))
                            BEAMS(i).y1 = CSng(astr(3))
                            BEAMS(i).x2 = CSng(astr(4))
                            BEAMS(i).y2 = CSng(astr(5))
                            BEAMS(i).width = CSng(astr(6))
                            BEAMS(i).depth = CSng(astr(7))
                            BEAMS(i).EndFixity = CShort(CInt(astr(8)))
                            BEAMS(i).type = CInt(astr(9))
                            BEAMS(i).offset = CSng(astr(10))
                            BEAMS(i).type = 1
                        Next
                    End If
                End Using

                '-----------------------------------------------------------------------
                'WALLS
                '-----------------------------------------------------------------------
                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    Do
                        If fp.EndOfStream Then Exit Do
                        a = LTrim(fp.ReadLine)
                        If a = "WALLS" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop

                    If ifound = 1 Then

                        a = LTrim(fp.ReadLine)

                        NWALL = Val(a)

                        For i = 1 To NWALL
                            a = LTrim(fp.ReadLine)
                            astr = a.Split({","}, StringSplitOptions.None)

                            ' Wall rows hold the label in field 1 and the plan ends in fields 2 to
                            ' 5, with both z values fixed at 0. Thickness is in field 6, the
                            ' fixity code in field 7, and type, height, BelowAbove and
                            ' PartialFixity in fields 8 to 11.
                            WALLS(i).label = LTrim(astr(1))
                            WALLS(i).x1 = CSng(astr(2))
                            WALLS(i).y1 = CSng(astr(3))
                            WALLS(i).z1 = CSng(0.0)
                            WALLS(i).x2 = CSng(astr(4))
                            WALLS(i).y2 = CSng(astr(5))
                            WALLS(i).z2 = CSng(0.0)

                            WALLS(i).thickness = CSng(astr(6))
                            ' Codes 0 to 3 map to the four top and bottom fixity pairs. Any other
                            ' value, including a fraction, leaves EndFixity as it was.
                            Dim endfix As Double = Val(astr(7))

                            If endfix = 0 Then
                                WALLS(i).EndFixity = EndFixity.FixTop_FixBottom
                            ElseIf endfix = 1 Then
                                WALLS(i).EndFixity = EndFixity.FixTop_PinBottom
                            ElseIf endfix = 2 Then
                                WALLS(i).EndFixity = EndFixity.PinTop_FixBottom
                            ElseIf endfix = 3 Then
                                WALLS(i).EndFixity = EndFixity.PinTop_PinBottom
                            End If

                            ' As with beams, type is converted from field 8 and then replaced by
                            ' 1.
                            WALLS(i).type = CInt(astr(8))
                            WALLS(i).Height = CSng(astr(9))
                            WALLS(i).BelowAbove = CShort(CInt(astr(10)))
                            WALLS(i).PartialFixity = LTrim(astr(11))

                            WALLS(i).type = 1
                        Next
                    End If
                End Using

                '-------------------------------------------------------------------------
                'COLUMNS
                '-------------------------------------------------------------------------

                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    Do
                        If fp.EndOfStream Then Exit Do
                        a = LTrim(fp.ReadLine)
                        If a = "COLUMNS" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop

                    If ifound = 1 Then

                        Dim centroidx, centroidy As Single

                        a = LTrim(fp.ReadLine)

                        NCOL = Val(a)

                        For i = 1 To NCOL
                            'input geometric data
                            a = LTrim(fp.ReadLine)
                            astr = a.Split({","}, StringSplitOptions.None)

                            COLUMNS(i).label = LTrim(astr(1))
                            COLUMNS(i).x = CSng(astr(2))
                            COLUMNS(i).y = CSng(astr(3))

                            ' Shape decides whether two extra lines follow the row. For
                            ' Shape.Complex, a corner count line and a line of outline coordinates
                            ' come next.
                            COLUMNS(i).Shape = CShort(CInt(astr(4)))
                            COLUMNS(i).A = CSng(astr(5))
                            COLUMNS(i).B = CSng(astr(6))

                            COLUMNS(i).Angle = CSng(astr(7))

                            Dim endfix As Double = Val(astr(8))

                            If endfix = 0 Then
                                COLUMNS(i).EndFixity = EndFixity.FixTop_FixBottom
                            ElseIf endfix = 1 Then
                                COLUMNS(i).EndFixity = EndFixity.FixTop_PinBottom
                            ElseIf endfix = 2 Then
                                COLUMNS(i).EndFixity = EndFixity.PinTop_FixBottom
                            ElseIf endfix = 3 Then
                                COLUMNS(i).EndFixity = EndFixity.PinTop_PinBottom
                            End If

                            ' The file type in field 9 is converted here, but it is set to 1 at
                            ' the end of the loop for every column.
                            COLUMNS(i).type = CInt(astr(9))
                            COLUMNS(i).Height = CSng(astr(10))
                            COLUMNS(i).BelowAbove = CShort(CInt(astr(11)))
                            COLUMNS(i).PartialFixity = LTrim(astr(12))

                            If COLUMNS(i).Shape = Shape.Complex Then
                                a = LTrim(fp.ReadLine)
                                COLUMNS(i).NoCurves = 1
                                ReDim COLUMNS(i).CurveArray(1)
                                ' The corner count is assigned from the trimmed text by implicit
                                ' conversion, which throws on non-numeric text.
                                COLUMNS(i).CurveArray(1).ncorner = a

                                a = LTrim(fp.ReadLine)
                                astr = a.Split({","}, StringSplitOptions.None)
                                ReDim COLUMNS(i).CurveArray(1).x(COLUMNS(i).CurveArray(1).ncorner)
                                ReDim COLUMNS(i).CurveArray(1).y(COLUMNS(i).CurveArray(1).ncorner)


                                ' This coordinate line starts at field 0, unlike the other
                                ' sections: corner j reads x from field 2j-2 and y from field
                                ' 2j-1, so corner 1 uses fields 0 and 1 and corner 2 uses fields 2
                                ' and 3. A field reading NaN after trimming is stored as 0.
                                For j = 1 To COLUMNS(i).CurveArray(1).ncorner
                                    If LTrim(astr(2 * j - 2)) = "NaN" Then
                                        astr(2 * j - 2) = "0"
                                    End If
                                    If LTrim(astr(2 * j - 1)) = "NaN" Then
                                        astr(2 * j - 1) = "0"
                                    End If
                                    COLUMNS(i).CurveArray(1).x(j) = CSng(astr(2 * j - 2))
                                    COLUMNS(i).CurveArray(1).y(j) = CSng(astr(2 * j - 1))
                                Next

                                ' The row's x and y are replaced by the outline centroid, and each
                                ' corner is then stored relative to it. If the centroid is (1, 1),
                                ' corner (2, 0) gets the relative position (1, -1).
                                COLUMNS(i).CurveArray(1).GetCentroid(centroidx, centroidy)

                                COLUMNS(i).x = centroidx
                                COLUMNS(i).y = centroidy
                                'for the least square method
                                ReDim COLUMNS(i).CurveArray(1).xrelative(COLUMNS(i).CurveArray(1).ncorner)
                                ReDim COLUMNS(i).CurveArray(1).yrelative(COLUMNS(i).CurveArray(1).ncorner)

                                For j = 1 To COLUMNS(i).CurveArray(1).ncorner
                                    COLUMNS(i).CurveArray(1).xrelative(j) = COLUMNS(i).CurveArray(1).x(j) - centroidx
                                    COLUMNS(i).CurveArray(1).yrelative(j) = COLUMNS(i).CurveArray(1).y(j) - centroidy
                                Next
                            End If
                            COLUMNS(i).type = 1
                        Next
                    End If
                End Using

                '-------------------------------------------------------------------------
                'LINE LOADS
                '-------------------------------------------------------------------------
                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    Do
                        ' This search compares fully trimmed lines, but the count and rows below
                        ' are read untrimmed.
                        a = fp.ReadLine
                        If Trim(a) = "LINE LOAD" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop Until fp.EndOfStream

                    If ifound = 1 Then

                        a = fp.ReadLine

                        ' The count line is assigned straight to NLINELOAD by implicit conversion,
                        ' so blank or non-numeric text throws instead of giving 0.
                        NLINELOAD = a

                        For i = 1 To NLINELOAD
                            a = fp.ReadLine
                            astr = a.Split({","}, StringSplitOptions.None)

                            ' Double quotes are removed from every field before conversion, so
                            ' quoted numbers are accepted.
                            For j = 1 To astr.Length
                                astr(j - 1) = astr(j - 1).Replace("""", "")
                            Next

                            ' Field 0 is the level and field 1 is not used. Coordinates are in
                            ' fields 2 to 5, the magnitude in field 6 and the load case in field
                            ' 7.
                            LINELOADS(i).x1 = CSng(astr(2))
                            LINELOADS(i).y1 = CSng(astr(3))
                            LINELOADS(i).x2 = CSng(astr(4))
                            LINELOADS(i).y2 = CSng(astr(5))
                            LINELOADS(i).magnitute = CSng(astr(6))
                            ' The file numbers load cases from 1 and the model from 0, so a file
                            ' value of 3 is stored as 2.
                            LINELOADS(i).loadcase = CShort(CInt(astr(7)) - 1)
                            LINELOADS(i).z1 = CSng(0)
                            LINELOADS(i).z2 = LINELOADS(i).z1
                            ' Levels are inverted as for slabs: with NLEVEL 4, a file level of 1
                            ' becomes 3.
                            LINELOADS(i).levelID = NLEVEL - CInt(astr(0))
                        Next
                    End If
                End Using


                '-------------------------------------------------------------------------
                'POINT LOADS
                '-------------------------------------------------------------------------
                Using fp As New IO.StreamReader(fn)
                    ifound = 0

                    Do
                        a = fp.ReadLine
                        If Trim(a) = "POINT LOAD" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop Until fp.EndOfStream

                    If ifound = 1 Then

                        a = fp.ReadLine

                        NPOINTLOAD = a

                        For i = 1 To NPOINTLOAD
                            a = fp.ReadLine
                            astr = a.Split({","}, StringSplitOptions.None)

                            For j = 1 To astr.Length
                                astr(j - 1) = astr(j - 1).Replace("""", "")
                            Next

                            ' Point rows use field 0 for the level, fields 2 and 3 for the
                            ' position, field 4 for the magnitude and field 5 for a 1-based load
                            ' case, which is stored 0-based.
                            POINTLOADS(i).x = CSng(astr(2))
                            POINTLOADS(i).y = CSng(astr(3))
                            POINTLOADS(i).magnitute = CSng(astr(4))
                            POINTLOADS(i).loadcase = CShort(CInt(astr(5)) - 1)
                            POINTLOADS(i).z = CSng(0)
                            POINTLOADS(i).levelID = NLEVEL - CInt(astr(0))
                        Next
                    End If
                End Using
                '-------------------------------------------------------------------------
                'AREA LOADS
                '-------------------------------------------------------------------------

                Using fp As New IO.StreamReader(fn)
                    ifound = 0
                    Do
                        a = LTrim(fp.ReadLine)

                        If a = "Areaload" Then
                            ifound = 1
                            Exit Do
                        End If
                    Loop Until fp.EndOfStream

                    If ifound = 1 Then
                        a = LTrim(fp.ReadLine)

                        NAREALOAD = Val(a)

                        For ipress = 1 To NAREALOAD
                            ' The progress bar is advanced only when the form already shows it,
                            ' and it is given the current index and the total.
                            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(ipress, NAREALOAD, Form1.ProgressBar1)
                            a = LTrim(fp.ReadLine)
                            astr = a.Split({","}, StringSplitOptions.None)
                            AREALOADS(ipress).label = LTrim(astr(2))

                            noCorners = 0

                            ' Field 1 is the corner count and field 2 the label. Coordinates start
                            ' at field 3, so corner 1 reads fields 3 and 4 and corner 2 reads
                            ' fields 5 and 6. A negative count is clamped to 0, as for geometry
                            ' line groups.
                            AREALOADS(ipress).ncorner = CShort(astr(1))
                            If AREALOADS(ipress).ncorner > 0 Then noCorners = AREALOADS(ipress).ncorner

                            ReDim AREALOADS(ipress).x(noCorners)
                            ReDim AREALOADS(ipress).y(noCorners)

                            For j = 1 To noCorners
                                AREALOADS(ipress).x(j) = CSng(astr(2 * j + 1))
                                AREALOADS(ipress).y(j) = CSng(astr(2 * j + 2))
                            Next

                            ' Each area load takes a second line whose field 0 is its magnitude,
                            ' assigned from text by implicit conversion.
                            a = LTrim(fp.ReadLine)
                            astr = a.Split({","}, StringSplitOptions.None)
                            AREALOADS(ipress).magnitute = astr(0)

                        Next
                    End If
                End Using

                '-------------------------------------------------
            End If

            '-------------------------------------------------------------------------
            'LOADCASE LABELS
            '-------------------------------------------------------------------------
            Using fp As New IO.StreamReader(fn)
                ' This section and the ones after it sit outside the SLB check, so they are read
                ' from any file that contains their headers.
                ifound = 0

                Do
                    If fp.EndOfStream Then Exit Do
                    a = LTrim(fp.ReadLine)
                    If a = "LOAD CASE LABEL" Then
                        ifound = 1
                        Exit Do
                    End If
                Loop

                If ifound = 1 Then
                    ' The line after the header is skipped; the labels start on the next line.
                    a = LTrim(fp.ReadLine)


                    LCASE_MAX_SLABS4 = 10 'water table is now the 11th

                    ' Labels are stored exactly as read, without trimming. Setting
                    ' LCASE_MAX_SLABS4 above also fixes the count for the nature and combination
                    ' sections below; if this section is absent, those sections use whatever value
                    ' it held before.
                    For jpress = 1 To LCASE_MAX_SLABS4
                        a = fp.ReadLine
                        Material.LoadCaseLabels(jpress) = a

                    Next

                End If
            End Using

            '-------------------------------------------------------------------------
            'LOAD CASE Nature
            '-------------------------------------------------------------------------

            Using fp As New IO.StreamReader(fn)
                ifound = 0

                Do
                    If fp.EndOfStream Then Exit Do
                    a = LTrim(fp.ReadLine)
                    If a = "Load Case Nature" Then
                        ifound = 1
                        Exit Do
                    End If
                Loop

                If ifound = 1 Then
                    ' No line is skipped after this header. The next LCASE_MAX_SLABS4 lines are
                    ' the natures, each converted by getLoadNatureString.
                    For jpress = 1 To LCASE_MAX_SLABS4

                        a = fp.ReadLine
                        Material.LoadCaseNature(jpress) = getLoadNatureString(a)

                    Next

                End If
            End Using


            '-------------------------------------------------------------------------
            'LOAD factors
            '-------------------------------------------------------------------------

            Using fp As New IO.StreamReader(fn)
                ifound = 0

                Do
                    If fp.EndOfStream Then Exit Do
                    a = LTrim(fp.ReadLine)
                    If a = "LOAD COMBINATION LABEL AND FACTORS" Then
                        ifound = 1
                        Exit Do
                    End If
                Loop

                If ifound = 1 Then
                    ' One line is skipped first. Each of the LCASE_MAX_SLABS4 rows then has its
                    ' label in field 1 and the factor for load case i in field i+1, which is
                    ' fields 2 to 11 with 10 cases. Field 0 is not used.
                    a = LTrim(fp.ReadLine)

                    For k = 1 To LCASE_MAX_SLABS4
                        a = LTrim(fp.ReadLine)
                        astr = a.Split({","}, StringSplitOptions.None)

                        Material.LoadCombLabels(k) = astr(1)
                        For i = 1 To LCASE_MAX_SLABS4
                            Material.LoadCombFactors(k, i) = CDbl(astr(i + 1))
                        Next
                    Next
                End If
            End Using
            '-------------------------------------------------------------------------
            'MATERIALS PROPERTIES
            '-------------------------------------------------------------------------
            Using fp As New IO.StreamReader(fn)
                ifound = 0

                Do
                    If fp.EndOfStream Then Exit Do
                    a = LTrim(fp.ReadLine)
                    If a = "MATERIAL PROPERTIES" Then
                        ifound = 1
                        Exit Do
                    End If
                Loop

                If ifound = 1 Then
                    ' The block alternates a caption line and a value line, so each property reads
                    ' two lines and keeps the second. The order is ConcreteFc, ConcreteE,
                    ' ConcreteNi, ConcreteDensity and ConcreteGravity.
                    a = LTrim(fp.ReadLine)

                    a = LTrim(fp.ReadLine)
                    Material.ConcreteFc = a

                    a = LTrim(fp.ReadLine)
                    a = LTrim(fp.ReadLine)
                    Material.ConcreteE = a

                    a = LTrim(fp.ReadLine)
                    a = LTrim(fp.ReadLine)
                    Material.ConcreteNi = a

                    a = LTrim(fp.ReadLine)
                    a = LTrim(fp.ReadLine)
                    Material.ConcreteDensity = a

                    a = LTrim(fp.ReadLine)
                    a = LTrim(fp.ReadLine)
                    Material.ConcreteGravity = a

                    ' A single building material labelled C is built from these values, with its
                    ' strength set to ConcreteFc times 1000, so 30 becomes 30000. ConcreteDensity
                    ' is not copied into it.
                    NBuildingMaterialTypes = 1
                    BuildingMaterialTypes(1).label = "C"
                    BuildingMaterialTypes(1).E = Material.ConcreteE
                    BuildingMaterialTypes(1).PoissonRatio = Material.ConcreteNi
                    BuildingMaterialTypes(1).Strength = Material.ConcreteFc * 1000
                    BuildingMaterialTypes(1).Weight = Material.ConcreteGravity
                End If
            End Using

        Catch ex As Exception
            ' Every exception above ends here, including conversion errors, rows with too few
            ' fields and the declined prompt. Data loaded before the failure stays in the globals,
            ' and the status text below is not written.
            ierr = 1
            MessageBox.Show(ex.Message)
            Return
        End Try

        ' This point is reached after a normal run, including a file whose first line is not SLB.
        ' The second assignment replaces the first, so the box ends up showing only the Revit
        ' message.
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Reading SLB data successfully."
        Form1.RichTextBox1.Text = "Showing in REVIT..."

    End Sub

End Module
