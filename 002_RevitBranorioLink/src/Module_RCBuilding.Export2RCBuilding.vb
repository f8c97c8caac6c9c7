' Writes the module's shared building model to a comma-separated text file, one section at a time:
' storeys, units, grid, columns, walls, beams, slabs, load cases, member types, materials, line
' loads, strengths, point loads, geometry line groups and area loads. Each section opens with a
' "#" line and a heading, and most give a count line before their rows. All data comes from
' module-level 1-based arrays and their counts (NLEVEL, NCOL, NWALL and so on), so these must be
' filled before the call. Members store a level ID, and the code turns it into a storey number by
' searching LEVELS. Once the file is closed, the main form's text box reports success.
Imports System.IO

Partial Module Module_RCBuilding

    ''' <summary>
    ''' Sections are written in a fixed order, and a reader of the file depends on both the order
    ''' and each count line, so adding, removing or reordering a section shifts the layout of
    ''' everything after it.
    ''' </summary>
    Public Sub Export2RCBuilding(ByVal FileName As String, ByRef ierr As Integer)
        Dim i As Integer, ii As Integer, MyString As String, j As Integer, k As Integer

        ' The StreamWriter overwrites any existing file. The Using block closes and flushes it
        ' even if a write throws, but the exception still propagates and skips the success message
        ' at the end.
        Using sw As StreamWriter = New StreamWriter(FileName)
            sw.WriteLine("BUILDING 2000")
            ' The header holds the current date as day/month/year, then the current time of day in
            ' TimeSpan's default format, then the target path.
            sw.WriteLine(Format(Now, "dd/MM/yyyy"))
            sw.WriteLine(Now.TimeOfDay)
            sw.WriteLine(FileName)

            sw.WriteLine()
            sw.WriteLine()
            sw.WriteLine()

            sw.WriteLine("#")
            sw.WriteLine("STOREY DATA")
            sw.WriteLine("NUMBER OF STOREYS, GROUND LEVEL")
            ' ngl counts levels with negative elevation. For elevations -3, 0, 3.5 and 7, ngl is 1
            ' and the storey count written is NLEVEL - 1 = 3.
            Dim ngl As Integer = 0
            For i = 1 To NLEVEL
                If LEVELS(i).Elevation < 0 Then ngl = ngl + 1
            Next i
            sw.WriteLine((NLEVEL - 1).ToString & "," & ngl.ToString)
            sw.WriteLine("HEIGHT")
            'compute elevation interval
            For i = 2 To NLEVEL
                ' Each height is the difference between consecutive LEVELS entries, followed by
                ' the name of the lower level, so heights come out positive only when LEVELS rises
                ' in elevation. For -3, 0, 3.5 and 7 this writes "2,3", "3,3.5" and "4,3.5".
                sw.WriteLine(i.ToString & "," & (LEVELS(i).Elevation - LEVELS(i - 1).Elevation).ToString)
                sw.WriteLine(LEVELS(i - 1).Name)
            Next i

            sw.WriteLine("#")
            sw.WriteLine("UNITS")
            ' These assignments overwrite the module's UNITS_* globals on every export, so any
            ' code that reads them later sees this fixed metric set, whatever they held before.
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
            sw.WriteLine(UNITS)
            sw.WriteLine(UNITS_SECT_FACTOR)
            sw.WriteLine(UNITS_DEFLECTION_FACTOR)
            sw.WriteLine(UNITS_LENGTH)
            sw.WriteLine(UNITS_SECTION)
            sw.WriteLine(UNITS_DEFLECTION)
            sw.WriteLine(UNITS_FORCE)
            sw.WriteLine(UNITS_MASS)
            sw.WriteLine(UNITS_M_BEAM)
            sw.WriteLine(UNITS_M_SLAB)
            sw.WriteLine(UNITS_LINE_LOAD)
            sw.WriteLine(UNITS_FLOOR_PRESSURE)
            sw.WriteLine(UNITS_STRESS)
            sw.WriteLine(UNITS_DENSITY)
            sw.WriteLine(UNITS_1a)
            sw.WriteLine(UNITS_2a)
            sw.WriteLine(UNITS_3a)
            sw.WriteLine(UNITS_4a)
            sw.WriteLine(UNITS_5a)
            sw.WriteLine(UNITS_1b)
            sw.WriteLine(UNITS_2b)
            sw.WriteLine(UNITS_3b)
            sw.WriteLine(UNITS_4b)
            sw.WriteLine(UNITS_5b)
            sw.WriteLine(UNITS_SELF_WEIGHT)
            sw.WriteLine(UNITS_STRESS_FACTOR)
            sw.WriteLine("#")
            sw.WriteLine("GRID DATA")
            ' Grid must have entries 1 to 8, and they are joined into a single comma-separated
            ' line.
            sw.WriteLine(Grid(1).ToString & "," & Grid(2) & "," & Grid(3) & "," & Grid(4) & "," & Grid(5) & "," & Grid(6) & "," & Grid(7) & "," & Grid(8))


            'Column
            sw.WriteLine("#")
            sw.WriteLine("COLUMNS")
            sw.WriteLine(NCOL)
            For i = 1 To NCOL
                MyString = ""
                ' The storey number is NLEVEL - j for the level whose ID matches. The scan does
                ' not stop, so the last matching level wins. With NLEVEL = 4, a match at j = 1
                ' gives 3 and a match at j = 4 gives 0. With no match, MyString stays empty and
                ' the line starts directly at the " ," field.
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = COLUMNS(i).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j

                ' Adds an empty field between the storey number and the coordinates.
                MyString = MyString & " ,"
                MyString = MyString & COLUMNS(i).x.ToString & ","
                MyString = MyString & COLUMNS(i).y.ToString & ","
                If COLUMNS(i).Shape = Shape.Circular Then
                    MyString = MyString & "Circle,"
                Else
                    MyString = MyString & "Rectangle,"
                End If
                MyString = MyString & COLUMNS(i).A.ToString & ","
                MyString = MyString & COLUMNS(i).B.ToString & ","
                MyString = MyString & COLUMNS(i).Angle.ToString & ","
                ' A fixity label is appended only when EndFixity equals one of these four values.
                ' Any other value leaves out both the fixity field and its comma.
                If COLUMNS(i).EndFixity = EndFixity.FixTop_FixBottom Then
                    MyString = MyString & "Fix Top and Btm,"
                End If
                If COLUMNS(i).EndFixity = EndFixity.FixTop_PinBottom Then
                    MyString = MyString & "Fix Top-Free Btm,"
                End If
                If COLUMNS(i).EndFixity = EndFixity.PinTop_FixBottom Then
                    MyString = MyString & "Free Top-Fix Btm,"
                End If
                If COLUMNS(i).EndFixity = EndFixity.PinTop_PinBottom Then
                    MyString = MyString & "Free Top And Btm,"
                End If
                ' A type of zero or less is written as type 1.
                If COLUMNS(i).type > 0 Then
                    MyString = MyString & COLUMNS(i).type.ToString
                Else
                    MyString = MyString & "1"
                End If


                sw.WriteLine(MyString)
            Next i

            'WALL
            sw.WriteLine("#")
            sw.WriteLine("WALLS")
            sw.WriteLine(NWALL)
            ' Wall lines follow the column layout, but carry two end points and a thickness in
            ' place of position, shape, sizes and angle.
            For i = 1 To NWALL
                MyString = ""
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = WALLS(i).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j
                MyString = MyString & " ,"
                MyString = MyString & WALLS(i).x1.ToString & ","
                MyString = MyString & WALLS(i).y1.ToString & ","
                MyString = MyString & WALLS(i).x2.ToString & ","
                MyString = MyString & WALLS(i).y2.ToString & ","
                MyString = MyString & WALLS(i).thickness.ToString & ","
                If WALLS(i).EndFixity = EndFixity.FixTop_FixBottom Then
                    MyString = MyString & "Fix Top and Btm,"
                End If
                If WALLS(i).EndFixity = EndFixity.FixTop_PinBottom Then
                    MyString = MyString & "Fix Top-Free Btm,"
                End If
                If WALLS(i).EndFixity = EndFixity.PinTop_FixBottom Then
                    MyString = MyString & "Free Top-Fix Btm,"
                End If
                If WALLS(i).EndFixity = EndFixity.PinTop_PinBottom Then
                    MyString = MyString & "Free Top And Btm,"
                End If

                If WALLS(i).type > 0 Then
                    MyString = MyString & WALLS(i).type.ToString
                Else
                    MyString = MyString & "1"
                End If
                sw.WriteLine(MyString)
            Next i

            'BEAMS
            sw.WriteLine("#")
            sw.WriteLine("BEAMS")
            sw.WriteLine(NBEAM)
            ' Beam lines carry two end points, width and depth. Their fixity labels name the first
            ' and second end, using the BeamEndFixity values.
            For i = 1 To NBEAM
                MyString = ""
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = BEAMS(i).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j
                MyString = MyString & " ,"
                MyString = MyString & BEAMS(i).x1.ToString & ","
                MyString = MyString & BEAMS(i).y1.ToString & ","
                MyString = MyString & BEAMS(i).x2.ToString & ","
                MyString = MyString & BEAMS(i).y2.ToString & ","
                MyString = MyString & BEAMS(i).width.ToString & ","
                MyString = MyString & BEAMS(i).depth.ToString & ","
                If BEAMS(i).EndFixity = BeamEndFixity.Fix_Fix Then
                    MyString = MyString & "Fix 1st and 2nd,"
                End If
                If BEAMS(i).EndFixity = BeamEndFixity.Fix_Pin Then
                    MyString = MyString & "Fix 1st-Free 2nd,"
                End If
                If BEAMS(i).EndFixity = BeamEndFixity.Pin_Fix Then
                    MyString = MyString & "Free 1st-Fix 2nd,"
                End If
                If BEAMS(i).EndFixity = BeamEndFixity.Pin_Pin Then
                    MyString = MyString & "Free 1st and 2nd,"
                End If

                If BEAMS(i).type > 0 Then
                    MyString = MyString & BEAMS(i).type.ToString
                Else
                    MyString = MyString & "1"
                End If

                sw.WriteLine(MyString)
            Next i

            sw.WriteLine("#")
            sw.WriteLine("SLABS")
            sw.WriteLine(NSLAB)
            For i = 1 To NSLAB
                MyString = ""
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = SLABS(i).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j
                MyString = MyString & " ,"
                Dim maxpoint As Integer
                maxpoint = SLABS(i).ncorner
                ' Only the first four corners are written. A slab with 6 corners gives 4
                ' coordinate pairs, while one with 3 corners gives 3 pairs and a shorter line,
                ' since nothing pads the missing fields.
                If maxpoint > 4 Then maxpoint = 4
                For j = 1 To maxpoint
                    MyString = MyString & SLABS(i).x(j).ToString & ","
                    MyString = MyString & SLABS(i).y(j).ToString & ","
                Next j
                MyString = MyString & SLABS(i).thickness.ToString & ","

                If SLABS(i).type > 0 Then
                    MyString = MyString & SLABS(i).type.ToString
                Else
                    MyString = MyString & "1"
                End If

                sw.WriteLine(MyString)
            Next i

            sw.WriteLine("#")
            sw.WriteLine("LOAD CASES/COMBINATIONS")
            ' The count line for this section is fixed at 1.
            sw.WriteLine(1)

            For i = 1 To LCASE_MAX_RCBuilding
                ' Writes one line per load case: its label, then its combination label with
                ' leading spaces stripped by LTrim.
                sw.WriteLine(" " & Material.LoadCaseLabels(i).ToString & " ," & LTrim(Material.LoadCombLabels(i).ToString))
            Next i

            For i = 1 To LCASE_MAX_RCBuilding
                MyString = ""
                ' Row i of the factor matrix holds LoadCombFactors(i, 1 .. LCASE_MAX_RCBuilding).
                ' Only the first row starts with "Yes", and the others start with an empty field,
                ' so with three cases row 2 reads ",f21,f22,f23".
                If i = 1 Then
                    MyString = MyString & "Yes,"
                Else
                    MyString = MyString & ","
                End If
                For j = 1 To LCASE_MAX_RCBuilding
                    MyString = MyString & Material.LoadCombFactors(i, j) & ","
                Next j
                ' Every row ends with a comma after its last factor, and Substring removes it. The
                ' row is never empty here, because it always begins with "Yes," or ",".
                MyString = MyString.Substring(0, MyString.Length - 1)
                sw.WriteLine(MyString)
            Next i

            sw.WriteLine("#")
            sw.WriteLine("C.TYPES")
            ' Val(...) * 1.0 + 0.0 turns the count into a Double before writing, and a whole count
            ' still prints without decimals: 5 prints as "5". Each type row joins columns 1 and 2
            ' of its table.
            sw.WriteLine(Val(NCOL_TYPE) * 1.0 + 0.0)
            For i = 1 To NCOL_TYPE
                sw.WriteLine(COLUMNS_TYPE(i, 1) & "," & COLUMNS_TYPE(i, 2))
            Next i

            sw.WriteLine("#")
            sw.WriteLine("W.TYPES")
            sw.WriteLine(Val(NWALL_TYPE) * 1.0 + 0.0)
            For i = 1 To NWALL_TYPE
                sw.WriteLine(WALLS_TYPE(i, 1) & "," & WALLS_TYPE(i, 2))
            Next i

            sw.WriteLine("#")
            sw.WriteLine("B.TYPES")
            sw.WriteLine(Val(NBEAM_TYPE) * 1.0 + 0.0)
            For i = 1 To NBEAM_TYPE
                sw.WriteLine(BEAMS_TYPE(i, 1) & "," & BEAMS_TYPE(i, 2))
            Next i

            sw.WriteLine("#")
            sw.WriteLine("S.TYPES")
            sw.WriteLine(Val(NSLAB_TYPE) * 1.0 + 0.0)
            For i = 1 To NSLAB_TYPE
                sw.WriteLine(SLABS_TYPE(i, 1) & "," & SLABS_TYPE(i, 2))
            Next i

            Dim MATERIAL_TYPES As Integer
            sw.WriteLine("#")
            sw.WriteLine("MATERIALS")
            MATERIAL_TYPES = 20 'must = MAX_CONCRETE_TYPES in LimitStateColumn
            sw.WriteLine(Val(MATERIAL_TYPES) * 1.0 + 0.0)
            ' The section always has 20 rows, whether or not that many concrete types are in use,
            ' and the count line says 20 to match.
            For j = 1 To MATERIAL_TYPES
                Dim cmatType As String = ""
                Dim MATERIALS As String = ""
                Dim fc_short, eu, pu, gu As Single

                'slab
                If iConcreteMaterialTypes(j, 2) = 1 Then
                    ' iConcreteMaterialTypes(j, 2) chooses the member family (1 slab, 2 column, 3
                    ' beam, 4 wall), and iConcreteMaterialTypes(j, 3) is the index into that
                    ' family's array whose Material supplies the values. The name is "C" plus the
                    ' strength rounded to a whole number, so 32.4 becomes "C32".
                    cmatType = "C" & SLABS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    eu = SLABS(iConcreteMaterialTypes(j, 3)).Material.ModulusElasticity
                    pu = SLABS(iConcreteMaterialTypes(j, 3)).Material.Poisson
                    gu = SLABS(iConcreteMaterialTypes(j, 3)).Material.UnitWeight
                    fc_short = SLABS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                'column
                If iConcreteMaterialTypes(j, 2) = 2 Then
                    cmatType = "C" & COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    eu = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.ModulusElasticity
                    pu = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Poisson
                    gu = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.UnitWeight
                    fc_short = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                'beam
                If iConcreteMaterialTypes(j, 2) = 3 Then
                    cmatType = "C" & BEAMS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    eu = BEAMS(iConcreteMaterialTypes(j, 3)).Material.ModulusElasticity
                    pu = BEAMS(iConcreteMaterialTypes(j, 3)).Material.Poisson
                    gu = BEAMS(iConcreteMaterialTypes(j, 3)).Material.UnitWeight
                    fc_short = BEAMS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If

                'wall
                If iConcreteMaterialTypes(j, 2) = 4 Then
                    cmatType = "C" & WALLS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    eu = WALLS(iConcreteMaterialTypes(j, 3)).Material.ModulusElasticity
                    pu = WALLS(iConcreteMaterialTypes(j, 3)).Material.Poisson
                    gu = WALLS(iConcreteMaterialTypes(j, 3)).Material.UnitWeight
                    fc_short = WALLS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(j, 2) <> 0 Then
                    ' A used row is "0", the name, the modulus times 1000, Poisson's ratio, and
                    ' the unit weight with two decimals. For example, 30, 0.2 and 24 give
                    ' "0,C32,30000,0.2,24.00". An unused row (family 0) keeps the same five
                    ' fields, all empty.
                    MATERIALS = "0," & cmatType & "," & (eu * 1000).ToString & "," & pu.ToString & "," & gu.ToString("0.00")
                Else
                    MATERIALS = ",,,,"
                End If
                sw.WriteLine(MATERIALS)
            Next j

            sw.WriteLine("#")
            sw.WriteLine("LINE LOAD")
            sw.WriteLine(NLINELOAD)
            For k = 1 To NLINELOAD
                MyString = ""
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = LINELOADS(k).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j
                ' Unlike the member sections, a line load whose level is not found still gets an
                ' empty storey field here, so its fields stay in the same positions.
                If MyString = "" Then
                    MyString = ","
                End If
                MyString = MyString & LINELOADS(k).label & " ,"
                MyString = MyString & LINELOADS(k).x1.ToString & ","
                MyString = MyString & LINELOADS(k).y1.ToString & ","
                MyString = MyString & LINELOADS(k).x2.ToString & ","
                MyString = MyString & LINELOADS(k).y2.ToString & ","
                MyString = MyString & LINELOADS(k).magnitute.ToString & ","
                ' Load cases are stored one below the file's number, so one is added back. Point
                ' loads below do the same.
                MyString = MyString & (LINELOADS(k).loadcase + 1).ToString

                sw.WriteLine(MyString)
            Next k

            'record strength material
            Dim fc, fc_spo_material As Single
            sw.WriteLine("#")
            sw.WriteLine("STRENGTH MATERIALS")
            ' There is no count line before these 20 rows. Each row is either the strength of the
            ' selected member material times 1000 with two decimals (32 gives "32000.00") or an
            ' empty line when iConcreteMaterialTypes(j, 2) is 0.
            For j = 1 To 20 'must = MAX_CONCRETE_TYPES in LimitStateColumn

                Dim MATERIALS As String = ""
                Dim cmatType As String
                If iConcreteMaterialTypes(j, 2) = 1 Then
                    cmatType = "C" & SLABS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    fc = SLABS(iConcreteMaterialTypes(j, 3)).Material.Strength
                    fc_spo_material = SLABS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(j, 2) = 2 Then
                    cmatType = "C" & COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    fc = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Strength
                    fc_spo_material = COLUMNS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(j, 2) = 3 Then
                    cmatType = "C" & BEAMS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    fc = BEAMS(iConcreteMaterialTypes(j, 3)).Material.Strength
                    fc_spo_material = BEAMS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(j, 2) = 4 Then
                    cmatType = "C" & WALLS(iConcreteMaterialTypes(j, 3)).Material.Strength.ToString("0")
                    fc = WALLS(iConcreteMaterialTypes(j, 3)).Material.Strength
                    fc_spo_material = WALLS(iConcreteMaterialTypes(j, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(j, 2) <> 0 Then

                    MATERIALS = (fc_spo_material * 1000).ToString("0.00")
                End If
                sw.WriteLine(MATERIALS)
            Next j

            sw.WriteLine("#")
            sw.WriteLine("POINT LOAD")
            sw.WriteLine(NPOINTLOAD)
            For k = 1 To NPOINTLOAD
                MyString = ""
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = POINTLOADS(k).levelID Then
                        ii = NLEVEL - j
                        MyString = ii.ToString & ","
                    End If
                Next j
                If MyString = "" Then
                    MyString = ","
                End If
                MyString = MyString & POINTLOADS(k).label & " ,"
                MyString = MyString & POINTLOADS(k).x.ToString & ","
                MyString = MyString & POINTLOADS(k).y.ToString & ","
                MyString = MyString & POINTLOADS(k).magnitute.ToString & ","
                ' CInt rounds the stored load case to an integer before one is added back.
                MyString = MyString & (CInt(POINTLOADS(k).loadcase) + 1).ToString

                sw.WriteLine(MyString)
            Next k

            sw.WriteLine("#")
            sw.WriteLine("Geometry Line Groups")

            Dim NGEOMETRYLINEGROUP_ As Integer
            NGEOMETRYLINEGROUP_ = 0
            'count No. of closed line no
            For i = 1 To NGEOMETRYLINEGROUP
                NGEOMETRYLINEGROUP_ = NGEOMETRYLINEGROUP_ + 1
            Next i
            sw.WriteLine(NGEOMETRYLINEGROUP_.ToString)

            For i = 1 To NGEOMETRYLINEGROUP
                ' Str always uses a period as the decimal separator and puts a leading space
                ' before non-negative numbers, so Str(3) gives " 3". The fields are index, label
                ' (passed through removeCommas), corner count and group number, followed by every
                ' corner, with no four-corner cap as for slabs.
                MyString = Str(i) + "," + removeCommas(GEOMETRYLINEGROUPS(i).label) + "," + GEOMETRYLINEGROUPS(i).ncorner.ToString + "," + GEOMETRYLINEGROUPS(i).closed_line_groupNo.ToString + ","
                For j = 1 To GEOMETRYLINEGROUPS(i).ncorner
                    MyString = MyString & Str(GEOMETRYLINEGROUPS(i).x(j)) & "," & Str(GEOMETRYLINEGROUPS(i).y(j)) & ","
                Next j

                ' The line ends with the raw levelID, not a storey number as in the other
                ' sections.
                MyString = MyString & Str(GEOMETRYLINEGROUPS(i).levelID)
                sw.WriteLine(MyString)
            Next i

            sw.WriteLine("#")
            sw.WriteLine("Areaload")
            sw.WriteLine(NAREALOAD.ToString)
            For i = 1 To NAREALOAD
                Dim AreaString As String = ""
                ' Each area load takes three lines. The first holds the index, corner count, label
                ' and all corner coordinates, and keeps its trailing comma.
                AreaString = Str(i) + "," + Str(AREALOADS(i).ncorner) + "," + removeCommas(AREALOADS(i).label) + ","
                For j = 1 To AREALOADS(i).ncorner
                    AreaString = AreaString & Str(AREALOADS(i).x(j)) & "," & Str(AREALOADS(i).y(j)) & ","
                Next j
                sw.WriteLine(AreaString)

                AreaString = ""
                ' The second line is the storey number. Here Exit For makes the first matching
                ' level win, and if no level matches, the line is written empty.
                For j = 1 To NLEVEL
                    If LEVELS(j).ID = AREALOADS(i).levelID Then
                        AreaString = (NLEVEL - j).ToString
                        Exit For
                    End If
                Next j
                sw.WriteLine(AreaString)

                AreaString = ""
                ' A comma is appended and then cut off again, so the third line holds only the
                ' magnitude.
                AreaString = AreaString & AREALOADS(i).magnitute.ToString & ","
                AreaString = AreaString.Substring(0, AreaString.Length - 1)
                sw.WriteLine(AreaString)
            Next i
            sw.WriteLine("#")

        End Using
        ' This runs only after the Using block has closed the file without an exception, and it
        ' replaces any text already in the box.
        Module_Declaration.Form1.RichTextBox1.Clear()
        Module_Declaration.Form1.RichTextBox1.Text = "Export successfully."

    End Sub

End Module
