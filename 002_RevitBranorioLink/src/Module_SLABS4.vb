' Writes the currently selected level of the in-memory building model to a SLABS4 text file: a
' fixed header, then a series of sections, each opened by a title line and closed by a "#" line.
' Most element sections make two passes over a global array with the same level filter: the first
' counts matches and prints the count, and the second prints one comma-separated record per match.
' Slabs, beams, loads and geometry line groups match only the selected level's ID. Walls and
' columns also take the level whose ID is one less. After the geometry it writes load cases, load
' combinations, project notes and material, design and soil settings from Material and ModelInfo.
' It then rebuilds the slab geometry lines reached through each level group, with new numbers. Any
' exception stops writing, closes the file with whatever was already printed, and returns ierr =
' 1. The success message appears only when ierr stays 0.
Partial Module Module_SLABS4
    Public Sub Export2SLABS(ByVal FileName As String, ByRef ierr As Integer)
        Dim text As String = ""
        ierr = 0
        Dim i, j, k, n, nsl As Integer
        Dim line, line2 As String


        'Open the SLABS4.fil file for output
        Dim fileNo As Integer
        ' These arrays run from 0 to 20, but only element 1 is filled, by the material loop
        ' further down, and only element 1 of each is printed.
        Dim names(20) As String
        Dim Es(20) As Single
        Dim Poiss(20) As Single
        Dim density(20) As Single
        Dim strength(20) As Single
        Try
            ' FreeFile hands out the next free legacy file number. Every later PrintLine and the
            ' final FileClose depend on it.
            fileNo = FreeFile()
            FileOpen(fileNo, FileName, OpenMode.Output)

            PrintLine(fileNo, "SLABS4")
            PrintLine(fileNo, FileName)
            ' Now is printed with PrintLine's own date/time formatting, so this header line varies
            ' with the moment of export.
            PrintLine(fileNo, Now)
            PrintLine(fileNo, "")
            PrintLine(fileNo, "4.0")
            PrintLine(fileNo, "(blank)")
            PrintLine(fileNo, "(blank)")
            PrintLine(fileNo, "(blank)")
            PrintLine(fileNo, "(blank)")
            PrintLine(fileNo, "(blank)")
            PrintLine(fileNo, "#")
            PrintLine(fileNo, "UNITS, CODE")
            ' Str puts a leading space before non-negative numbers and always uses a period as the
            ' decimal separator. So this line reads like " 1, 2" rather than "1,2".
            PrintLine(fileNo, Str(UNITS) & "," & Str(DCODE))
            PrintLine(fileNo, "#")
            PrintLine(fileNo, "SLAB PANELS")
            nsl = 0
            ' The count pass must use exactly the same filter as the write pass below. Otherwise
            ' the count line would not match the number of slab records that follow.
            For i = 1 To NSLAB
                If SLABS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then nsl = nsl + 1
            Next i
            PrintLine(fileNo, Str(nsl))
            ' The progress bar moves in fixed steps of 20, 40, 60, 80 and 100, and only while it
            ' is visible. Export runs the same way when it is hidden.
            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(20, 100, Form1.ProgressBar1)
            For i = 1 To NSLAB
                If SLABS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    'slab number, no corners,group
                    line = Str(i) & "," & Str(SLABS(i).ncorner) & "," & removeCommas(SLABS(i).label) & ","
                    'x, y etc
                    For j = 1 To SLABS(i).ncorner
                        ' Vertices are written as x,y pairs from index 1 to ncorner, so the field
                        ' count of a slab record depends on its own corner count. A 4-corner slab
                        ' has 8 coordinate fields between the label and the thickness.
                        line = line & Str(SLABS(i).x(j)) & "," & Str(SLABS(i).y(j)) & ","
                    Next
                    'thickness, offset, type etc
                    line = line & Str(SLABS(i).thickness) & ","
                    line = line & Str(SLABS(i).offset) & ","
                    line = line & Str(SLABS(i).type) & ","
                    line = line & Str(SLABS(i).OneTwoWay) & ","
                    line = line & Str(SLABS(i).soilContact) & ","
                    line = line & Str(SLABS(i).stiffnessFactor)
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")
            'print data on beams (x1,y1)
            PrintLine(fileNo, "BEAMS")
            n = 0
            ' Beams use the same two-pass pattern as slabs: count the matches on the selected
            ' level, print the count, then print the records.
            For i = 1 To NBEAM
                If BEAMS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    n = n + 1
                End If
            Next i
            PrintLine(fileNo, Str(n))
            For i = 1 To NBEAM
                If BEAMS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    line = Str(i) & ","
                    line = line & removeCommas(BEAMS(i).label) & ","
                    ' Each beam is a straight segment from (x1,y1) to (x2,y2), followed by width,
                    ' depth, end fixity, type and offset.
                    line = line & Str(BEAMS(i).x1) & "," & Str(BEAMS(i).y1) & ","
                    line = line & Str(BEAMS(i).x2) & "," & Str(BEAMS(i).y2) & ","
                    line = line & Str(BEAMS(i).width) & ","
                    line = line & Str(BEAMS(i).depth) & ","
                    line = line & Str(BEAMS(i).EndFixity) & ","
                    line = line & Str(BEAMS(i).type) & ","
                    line = line & Str(BEAMS(i).offset)
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")
            'print data on walls (x1,y1)  '
            PrintLine(fileNo, "WALLS")
            n = 0
            For i = 1 To NWALL
                ' Walls on the selected level and on the level whose ID is one lower are both
                ' included. An element counts as below only when its levelID is exactly one less
                ' than the selected level's ID.
                If WALLS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Or WALLS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID - 1 Then
                    n = n + 1
                End If
            Next i
            PrintLine(fileNo, Str(n))
            For i = 1 To NWALL
                If WALLS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Or WALLS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID - 1 Then
                    ' walltype records which of the two levels matched: 1 for the selected level,
                    ' 0 for the level below. A reader can tell the two sets apart even though they
                    ' share one section.
                    Dim walltype As Integer = 0
                    If WALLS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                        walltype = 1
                    Else
                        walltype = 0
                    End If
                    line = Str(i) & ","
                    line = line & removeCommas(WALLS(i).label) & ","
                    line = line & Str(WALLS(i).x1) & "," & Str(WALLS(i).y1) & ","
                    line = line & Str(WALLS(i).x2) & "," & Str(WALLS(i).y2) & ","
                    line = line & Str(WALLS(i).thickness) & ","
                    line = line & Str(WALLS(i).EndFixity) & ","
                    line = line & Str(WALLS(i).type) & ","
                    line = line & Str(WALLS(i).Height) & ","
                    ' PartialFixity is appended as it stands, without Str, after a comma and a
                    ' space. It is the only field in the record not passed through Str.
                    line = line & Str(walltype) & ", "
                    line = line & WALLS(i).PartialFixity
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")


            '======================================================================================

            'columns
            PrintLine(fileNo, "COLUMNS")
            n = 0
            For i = 1 To NCOL
                ' Columns use the same two-level filter and flag as walls. For example, with the
                ' selected level ID 7, columns with levelID 7 get ColType 1, columns with levelID
                ' 6 get ColType 0, and all others are skipped.
                If COLUMNS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Or COLUMNS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID - 1 Then
                    n = n + 1
                End If
            Next i
            PrintLine(fileNo, Str(n))
            For i = 1 To NCOL
                If COLUMNS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Or COLUMNS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID - 1 Then
                    Dim ColType As Integer = 0
                    If COLUMNS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                        ColType = 1
                    Else
                        ColType = 0
                    End If
                    line = Str(i) & ","
                    line = line & removeCommas(COLUMNS(i).label) & ","
                    ' A column is a point (x,y) plus a shape code, two dimensions A and B and a
                    ' rotation angle. Its height and the two-level flag close the record.
                    line = line & Str(COLUMNS(i).x) & "," & Str(COLUMNS(i).y) & ","
                    line = line & Str(COLUMNS(i).Shape) & ","
                    line = line & Str(COLUMNS(i).A) & ","
                    line = line & Str(COLUMNS(i).B) & ","
                    ' The angle field is followed by a comma and a space rather than a bare comma.
                    ' Readers that split on commas and trim will see the same value either way.
                    line = line & Str(COLUMNS(i).Angle) & ", "
                    line = line & Str(COLUMNS(i).EndFixity) & ","
                    line = line & Str(COLUMNS(i).type) & ","
                    line = line & Str(COLUMNS(i).Height) & ","
                    line = line & Str(ColType) & ", "
                    line = line & COLUMNS(i).PartialFixity
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")

            '======================================================================================

            'Print some slab data (level)
            PrintLine(fileNo, "SLAB PRESSURE")
            n = 0
            For i = 1 To NSLAB
                If SLABS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    n = n + 1
                End If
            Next i
            ' This count uses ToString, so unlike the Str counts above it has no leading space.
            PrintLine(fileNo, n.ToString)
            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(40, 100, Form1.ProgressBar1)


            For i = 1 To NSLAB
                If SLABS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    line = Str(i) & ","
                    line2 = ""
                    ' One pressure is written per load case, from 1 to LCASE_MAX_SLABS4. Val reads
                    ' the leading number from the stored value, so a non-numeric entry is written
                    ' as 0.
                    For j = 1 To LCASE_MAX_SLABS4
                        line2 = line2 & (Val(SLABS(i).pressure(j)) * 1).ToString & ","

                    Next j
                    line = line & line2
                    ' Dropping the last character removes the comma left after the final pressure.
                    ' For slab 3 with pressures 2, 0 and 5 the line reads " 3,2,0,5".
                    line = line.Remove(line.Length - 1, 1)
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")
            '=======================================================================================
            PrintLine(fileNo, "LINE LOAD")

            j = 0
            ' The count for line loads is kept in j, but the write pass below tests the same
            ' levelID condition, so the two stay consistent.
            For i = 1 To NLINELOAD
                If LINELOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i

            PrintLine(fileNo, j.ToString)
            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(60, 100, Form1.ProgressBar1)
            For i = 1 To NLINELOAD
                If LINELOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    ' The first field is the level, counted from the top as the readers expect.
                    line = Str(NLEVEL - SELECTED_LEVELINDEX) & ","
                    line = line & removeCommas(LINELOADS(i).label) & ","
                    ' Coordinates and magnitude use ToString, which follows the current culture's
                    ' decimal separator, whereas the first and last fields use Str.
                    line = line & (LINELOADS(i).x1).ToString & "," & (LINELOADS(i).y1).ToString & ","
                    line = line & (LINELOADS(i).x2).ToString & "," & (LINELOADS(i).y2).ToString & ","
                    line = line & (LINELOADS(i).magnitute).ToString & ","
                    ' The stored load case is shifted by one when written. A stored 0 appears as "
                    ' 1" and a stored 2 as " 3".
                    line = line & Str(CShort(LINELOADS(i).loadcase) + 1)
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")

            '=======================================================================================
            PrintLine(fileNo, "POINT LOAD")

            j = 0
            For i = 1 To NPOINTLOAD
                If POINTLOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i

            PrintLine(fileNo, j.ToString)
            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(80, 100, Form1.ProgressBar1)
            For i = 1 To NPOINTLOAD
                If POINTLOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    ' Point loads start with the same level number as line loads: NLEVEL minus the
                    ' selected index. For example, with NLEVEL 5 and index 1 the field is " 4".
                    line = Str(NLEVEL - SELECTED_LEVELINDEX) & ","
                    line = line & removeCommas(POINTLOADS(i).label) & ","
                    line = line & (POINTLOADS(i).x).ToString & "," & (POINTLOADS(i).y).ToString & ","
                    line = line & (POINTLOADS(i).magnitute).ToString & ","
                    ' The load case gets the same +1 shift as line loads.
                    line = line & Str(CShort(POINTLOADS(i).loadcase) + 1)
                    PrintLine(fileNo, line)


                End If
            Next i
            PrintLine(fileNo, "#")

            '=======================================================================================
            'Moments
            PrintLine(fileNo, "MOMENT LOAD")
            j = 0
            For i = 1 To NMOMENTLOAD
                If MOMENTLOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i
            PrintLine(fileNo, j.ToString)
            For i = 1 To NMOMENTLOAD
                If MOMENTLOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    ' Moment loads differ from line and point loads: they start with the element's
                    ' own index i, not the level number. They also add a direction field after the
                    ' shifted load case.
                    line = Str(i) & ","
                    line = line & removeCommas(MOMENTLOADS(i).label) & ","
                    line = line & (MOMENTLOADS(i).x).ToString & "," & (MOMENTLOADS(i).y).ToString & ","
                    line = line & (MOMENTLOADS(i).magnitute).ToString & ","
                    line = line & Str(CShort(MOMENTLOADS(i).loadcase) + 1) & ","
                    line = line & Str(MOMENTLOADS(i).direction)
                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")
            PrintLine(fileNo, "LOAD CASE LABEL")
            ' Exactly LCASE_MAX_SLABS4 labels follow, one per line. Labels are written as is,
            ' since each takes a whole line.
            PrintLine(fileNo, LCASE_MAX_SLABS4.ToString)
            For i = 1 To LCASE_MAX_SLABS4
                PrintLine(fileNo, Material.LoadCaseLabels(i))
            Next i
            PrintLine(fileNo, "#")

            PrintLine(fileNo, "LOAD COMBINATION LABEL AND FACTORS")
            PrintLine(fileNo, LCASE_MAX_SLABS4.ToString)
            For i = 1 To LCASE_MAX_SLABS4
                ' Row i is combination i: its number, its comma-free label, and then one factor
                ' per load case. With three load cases, a row reads " 1,label,f1,f2,f3" after the
                ' trailing comma is removed.
                line = Str(i) & "," & removeCommas(Material.LoadCombLabels(i)) & ","
                line2 = ""
                For k = 1 To LCASE_MAX_SLABS4
                    ' LoadCombFactors is indexed by combination first and load case second, so
                    ' column k of the row is the factor on load case k.
                    line2 = line2 & Material.LoadCombFactors(i, k).ToString & ","
                Next k
                line = line & line2
                line = line.Remove(line.Length - 1, 1)
                PrintLine(fileNo, line)
            Next i
            PrintLine(fileNo, "#")
            PrintLine(fileNo, "LOAD COMBINATION Envelope")
            PrintLine(fileNo, LCASE_MAX_SLABS4.ToString)
            For i = 1 To LCASE_MAX_SLABS4
                ' One envelope value is printed per combination, in the same order as the
                ' combination rows above.
                line = Material.LoadCombEnvelope(i).ToString
                PrintLine(fileNo, line)
            Next i
            PrintLine(fileNo, "#")

            'notes about job
            If Form1.ProgressBar1.Visible = True Then ProgressBarUpdate(100, 100, Form1.ProgressBar1)
            PrintLine(fileNo, "JOB NUMBER AND NOTES")
            ' These eight project fields are printed raw, one per line, with no comma stripping.
            ' Two empty lines follow them.
            PrintLine(fileNo, ModelInfo.CompanyName)
            PrintLine(fileNo, ModelInfo.ClientName)
            PrintLine(fileNo, ModelInfo.ProjectName)
            PrintLine(fileNo, ModelInfo.Location)
            PrintLine(fileNo, ModelInfo.JobName)
            PrintLine(fileNo, ModelInfo.Notes1)
            PrintLine(fileNo, ModelInfo.Notes2)
            PrintLine(fileNo, ModelInfo.Notes3)
            PrintLine(fileNo, "")
            PrintLine(fileNo, "")

            ' The loop runs for entry 1 only, so only the first concrete material entry is read.
            ' Column 2 of iConcreteMaterialTypes picks the element array (1 slab, 2 column, 3
            ' beam, 4 wall), and column 3 gives the index into that array.
            For i = 1 To 1
                '    material properties (index1, E, Poiss, density, fc)
                If iConcreteMaterialTypes(i, 2) = 1 Then
                    ' The name is "C" plus the strength rounded to a whole number; a strength of
                    ' 32 gives "C32". If column 2 holds none of the four codes, every array keeps
                    ' its default of zero or Nothing.
                    names(i) = "C" & SLABS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Es(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poiss(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    density(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    strength(i) = SLABS(iConcreteMaterialTypes(i, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(i, 2) = 2 Then
                    names(i) = "C" & COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Es(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poiss(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    density(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    strength(i) = COLUMNS(iConcreteMaterialTypes(i, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(i, 2) = 3 Then
                    names(i) = "C" & BEAMS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Es(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poiss(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    density(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    strength(i) = BEAMS(iConcreteMaterialTypes(i, 3)).Material.Strength
                End If
                If iConcreteMaterialTypes(i, 2) = 4 Then
                    names(i) = "C" & WALLS(iConcreteMaterialTypes(i, 3)).Material.Strength.ToString("0")
                    Es(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.ModulusElasticity
                    Poiss(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.Poisson
                    density(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.UnitWeight
                    strength(i) = WALLS(iConcreteMaterialTypes(i, 3)).Material.Strength
                End If
            Next i

            PrintLine(fileNo, "#")
            PrintLine(fileNo, "MATERIAL PROPERTIES")

            PrintLine(fileNo, "Concrete Strength")
            ' From here on, each setting is written as a fixed title line followed by its value
            ' line. The order of these pairs is the layout that readers of the file must follow.
            PrintLine(fileNo, strength(1) * CInt(1000).ToString)
            PrintLine(fileNo, "Concrete E")
            ' E is scaled by 1000 before printing, and density below is divided by 10. A stored
            ' density of 24 is written as 2.4.
            PrintLine(fileNo, (Es(1) * 1000).ToString)
            PrintLine(fileNo, "Concrete possion ratio")
            PrintLine(fileNo, Poiss(1).ToString)
            PrintLine(fileNo, "Concrete Density")
            PrintLine(fileNo, (density(1) / 10).ToString)

            PrintLine(fileNo, "Concrete Gravity")
            PrintLine(fileNo, Material.ConcreteGravity.ToString)

            PrintLine(fileNo, "WeatherExposure")
            PrintLine(fileNo, Material.WeatherExposure.ToString)

            PrintLine(fileNo, "SlabSteelGrade")
            PrintLine(fileNo, Material.SlabSteelGrade.ToString)
            PrintLine(fileNo, "SlabBarD")
            PrintLine(fileNo, Material.SlabBarD.ToString)
            PrintLine(fileNo, "SlabCoverAVG")
            PrintLine(fileNo, Material.SlabCoverAVG.ToString)
            PrintLine(fileNo, "SlabAstCompress")
            PrintLine(fileNo, Material.SlabAstCompress.ToString)
            PrintLine(fileNo, "SlabShrinkageStrain")
            PrintLine(fileNo, Material.SlabShrinkageStrain.ToString)
            PrintLine(fileNo, "SlabAstMinIncluded")
            PrintLine(fileNo, Material.SlabAstMinIncluded.ToString)
            PrintLine(fileNo, "SlabAstMin")
            PrintLine(fileNo, Material.SlabAstMin.ToString)
            PrintLine(fileNo, "SlabOneWayFactor")
            PrintLine(fileNo, Material.SlabOneWayFactor.ToString)

            PrintLine(fileNo, "BeamSteelGrade")
            PrintLine(fileNo, Material.BeamSteelGrade.ToString)
            PrintLine(fileNo, "BeamBarD")
            PrintLine(fileNo, Material.BeamBarD.ToString)
            PrintLine(fileNo, "BeamAstCompress")
            PrintLine(fileNo, Material.BeamAstCompress.ToString)
            PrintLine(fileNo, "BeamCover")
            PrintLine(fileNo, Material.BeamCover.ToString)
            PrintLine(fileNo, "BeamStiffFactorIndex")
            PrintLine(fileNo, Material.BeamStiffFactorIndex.ToString)
            PrintLine(fileNo, "BeamStiffFactor")
            PrintLine(fileNo, Material.BeamStiffFactor.ToString)
            PrintLine(fileNo, "BeamTorsionInclude")
            PrintLine(fileNo, Material.BeamTorsionInclude.ToString)
            PrintLine(fileNo, "BeamShrinkageStrain")
            PrintLine(fileNo, Material.BeamShrinkageStrain.ToString)
            PrintLine(fileNo, "BeamAstMin")
            PrintLine(fileNo, Material.BeamAstMin.ToString)
            PrintLine(fileNo, "BeamIgross")
            PrintLine(fileNo, Material.BeamIgross.ToString)
            PrintLine(fileNo, "BeamShearSteel")
            PrintLine(fileNo, Material.BeamShearSteel.ToString)
            PrintLine(fileNo, "BeamShearCover")
            PrintLine(fileNo, Material.BeamShearCover.ToString)
            PrintLine(fileNo, "BeamShearBar")
            PrintLine(fileNo, Material.BeamShearBar.ToString)
            PrintLine(fileNo, "BeamShearEvenNoBars")
            PrintLine(fileNo, Material.BeamShearEvenNoBars.ToString)
            PrintLine(fileNo, "BeamShear08spacing")
            PrintLine(fileNo, Material.BeamShear08spacing.ToString)

            PrintLine(fileNo, "PunchingShearSteel")
            PrintLine(fileNo, Material.PunchingShearSteel.ToString)
            PrintLine(fileNo, "PunchingShearBar")
            PrintLine(fileNo, Material.PunchingShearBar.ToString)
            PrintLine(fileNo, "PunchingShearTopCover")
            PrintLine(fileNo, Material.PunchingShearTopCover.ToString)
            PrintLine(fileNo, "PunchingShearBtmCover")
            PrintLine(fileNo, Material.PunchingShearBtmCover.ToString)
            PrintLine(fileNo, "PunchingShearIncludeMinMoment")
            PrintLine(fileNo, Material.PunchingShearIncludeMinMoment.ToString)
            PrintLine(fileNo, "SoilContact")
            PrintLine(fileNo, Material.SoilContact.ToString)
            PrintLine(fileNo, "SoilStifness")
            PrintLine(fileNo, Material.SoilStiffness.ToString)
            PrintLine(fileNo, "SoilGradient")
            PrintLine(fileNo, Material.SoilGradient.ToString)

            PrintLine(fileNo, "LoadCaseSelfWeight")
            PrintLine(fileNo, Material.LoadCaseSelfWeight.ToString)


            PrintLine(fileNo, "LoadCombMs")
            PrintLine(fileNo, Material.LoadCombMs.ToString)
            PrintLine(fileNo, "LoadCombMs1")
            PrintLine(fileNo, Material.LoadCombMs1.ToString)

            PrintLine(fileNo, "IeffMethod")
            PrintLine(fileNo, Material.IeffMethod.ToString)
            PrintLine(fileNo, "Relaxation")
            PrintLine(fileNo, Material.Relaxation.ToString)
            PrintLine(fileNo, "IeffUpperLimit")
            PrintLine(fileNo, Material.IeffUpperLimit.ToString)
            PrintLine(fileNo, "BandBeamsCompensation")
            PrintLine(fileNo, Material.BandBeamsCompensation.ToString)
            PrintLine(fileNo, "MxyInclude")
            PrintLine(fileNo, Material.MxyInclude.ToString)
            PrintLine(fileNo, "Combo3_Form4")
            ' The title reads Combo3_Form4, but the value comes from the member
            ' Material.Cobo3_Form4, spelled as it stands.
            PrintLine(fileNo, Material.Cobo3_Form4.ToString)
            '================================================================================
            'Soil related 
            PrintLine(fileNo, "nSoilLayers")
            PrintLine(fileNo, Material.nSoilLayers.ToString)
            PrintLine(fileNo, "SoilSlope")
            PrintLine(fileNo, Material.SoilSlope.ToString)
            PrintLine(fileNo, "ColumnsAsPiles")
            PrintLine(fileNo, Material.ColumnsAsPiles.ToString)
            PrintLine(fileNo, "nPiles")
            PrintLine(fileNo, Material.nPiles.ToString)
            PrintLine(fileNo, "SmoothM")
            PrintLine(fileNo, Material.SmoothM.ToString)
            'for Form3
            PrintLine(fileNo, "SoilXY")
            line = ""
            ' Three soil slope points are written as x,y pairs on one line: X1,Y1,X2,Y2,X3,Y3,
            ' with no trailing comma.
            line = line & Material.SoilX1slp.ToString & ","
            line = line & Material.SoilY1slp.ToString & ","
            line = line & Material.SoilX2slp.ToString & ","
            line = line & Material.SoilY2slp.ToString & ","
            line = line & Material.SoilX3slp.ToString & ","
            line = line & Material.SoilY3slp.ToString
            PrintLine(fileNo, line)
            '
            'for Form4             
            PrintLine(fileNo, "SoilXY_Form4")
            line = ""
            ' This line has the same six-value layout as the line above, but takes its values from
            ' the _F4 fields.
            line = line & Material.SoilX1slp_F4.ToString & ","
            line = line & Material.SoilY1slp_F4.ToString & ","
            line = line & Material.SoilX2slp_F4.ToString & ","
            line = line & Material.SoilY2slp_F4.ToString & ","
            line = line & Material.SoilX3slp_F4.ToString & ","
            line = line & Material.SoilY3slp_F4.ToString
            PrintLine(fileNo, line)
            '
            PrintLine(fileNo, "Soil Equivalent Stiffness")
            line = ""
            ' Each of the three equivalent stiffness values is followed by a comma, so this line
            ' ends with a comma.
            line = line & Material.SoilEqstiff1.ToString & ","
            line = line & Material.SoilEqstiff2.ToString & ","
            line = line & Material.SoilEqstiff3.ToString & ","
            PrintLine(fileNo, line)
            '
            PrintLine(fileNo, "Piles Table")
            ' The pile table always has 10 rows of 5 values, whatever nPiles holds, as the literal
            ' "10x5" header states.
            PrintLine(fileNo, "10x5")
            For i = 1 To 10
                text = ""
                For n = 1 To 5
                    text = text & Material.Piles(i, n).ToString & ","
                Next n
                line = text
                line = line.Remove(line.Length - 1, 1)
                PrintLine(fileNo, line)
            Next i
            'Soil Layers det depths, hardness etc. (Point 1)
            PrintLine(fileNo, "Soil Layers-Point 1")

            ' nSoilLayers is printed again here as this section's row count. One row of 5 values
            ' follows for each layer, all read from point 1 (third index 1) of SoilLayers.
            PrintLine(fileNo, Material.nSoilLayers.ToString)

            For i = 1 To Material.nSoilLayers
                text = ""
                For n = 1 To 5
                    text = text & Material.SoilLayers(i, n, 1).ToString & ","
                Next n
                line = text
                line = line.Remove(line.Length - 1, 1)
                PrintLine(fileNo, line)
            Next i
            PrintLine(fileNo, "Soil Stiffness Modelling")
            PrintLine(fileNo, Material.SoilStiffModelling.ToString)

            PrintLine(fileNo, "Soil Stiffness by Slab Types")
            ' One row is written for each slab type from 1 to NSlabType_Max: the type number, then
            ' its soil stiffness setting.
            For i = 1 To NSlabType_Max
                line = i.ToString & "," & Material.SoilStiffType(i).ToString
                PrintLine(fileNo, line)
            Next i
            '
            PrintLine(fileNo, "Soil Auto-Exclude Tension")
            PrintLine(fileNo, Material.SoilAutoExcludeTension.ToString)
            '
            '==============================================================================
            PrintLine(fileNo, "#")
            ' The BMP_LOCATIONS, CAD_LOCATIONS, BEAMStrip, Area-Method, MassLoadCase and
            ' LAST_ANALYSIS sections have fixed contents and do not depend on the model.
            PrintLine(fileNo, "BMP_LOCATIONS")
            PrintLine(fileNo, "0")
            PrintLine(fileNo, " 0, 0, 0, 0")
            PrintLine(fileNo, "0")

            PrintLine(fileNo, "#")
            PrintLine(fileNo, "CAD_LOCATIONS")
            PrintLine(fileNo, "0")
            'x, y
            PrintLine(fileNo, "0,0")
            'print beam strip stuff
            PrintLine(fileNo, "#")

            PrintLine(fileNo, "BEAMStrip")
            PrintLine(fileNo, Str(0))

            PrintLine(fileNo, "#")
            PrintLine(fileNo, "Area-Method")
            ' Passing a number rather than a string makes PrintLine apply its own numeric
            ' formatting to the value 1.
            PrintLine(fileNo, 1)
            PrintLine(fileNo, "#")

            PrintLine(fileNo, "MassLoadCase")
            PrintLine(fileNo, 1)
            PrintLine(fileNo, "#")

            PrintLine(fileNo, "LAST_ANALYSIS")
            PrintLine(fileNo, " ")

            '==============================================================================
            PrintLine(fileNo, "#")
            'first calc no. for specified level
            j = 0
            ' Area loads are counted into j first. The count decides below whether any area load
            ' records, and the section after them, are written at all.
            For i = 1 To NAREALOAD
                If AREALOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i
            PrintLine(fileNo, "Areaload")
            PrintLine(fileNo, j.ToString)
            ' When no area load is on the level, only the title and a 0 count are written. The "#"
            ' and AreaLoad_or_PressureLoad section inside this block are skipped entirely.
            If j > 0 Then
                For i = 1 To NAREALOAD
                    If AREALOADS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                        ' Each area load takes two lines. The first holds its number, corner
                        ' count, label and vertex pairs. The second holds its magnitude and load
                        ' case.
                        line = Str(i) & "," & Str(AREALOADS(i).ncorner) & ","
                        line = line & removeCommas(AREALOADS(i).label) & ","
                        'x, y etc
                        For j = 1 To AREALOADS(i).ncorner
                            line = line & Str(AREALOADS(i).x(j)) & "," & Str(AREALOADS(i).y(j)) & ","
                        Next
                        PrintLine(fileNo, line)
                        line = ""
                        line = line & AREALOADS(i).magnitute.ToString & ","
                        ' The area load case is written as stored, without the +1 shift applied to
                        ' line, point and moment loads.
                        line = line & Str(AREALOADS(i).loadcase) & ","
                        line = line & " ,"
                        ' Left removes the final comma, so the second line ends in the space field
                        ' appended just above. For magnitude 5 and case 1 it reads "5, 1, ".
                        line = Left(line, Len(line) - 1)
                        PrintLine(fileNo, line)
                    End If
                Next i
                PrintLine(fileNo, "#")
                Dim LoadCaseSlab As Integer = 1

                PrintLine(fileNo, "AreaLoad_or_PressureLoad")
                ' Value 1 is written as a fixed choice whenever area loads exist.
                PrintLine(fileNo, LoadCaseSlab.ToString)
            End If
            PrintLine(fileNo, "#")

            'print additional slab stuff
            Dim SlabLines() As SlabGeometryLine_Structure = Nothing
            Dim SlabGeometryLineElement() As String = Nothing
            Dim NSGeometryLineGroupInLevel = 0
            Dim NSGeometryLineInLevel = 0


            ' This pass builds the data for the next two sections. It walks the level's geometry
            ' line groups in array order and copies each member line into SlabLines under a new
            ' number that runs on across groups.
            For i = 1 To NSLABGEOMETRYLINEGROUP
                If SLABGEOMETRYLINEGROUP(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    'Determine the numbers in the selected level
                    NSGeometryLineGroupInLevel += 1

                    ' Slot g of SlabGeometryLineElement holds the comma-separated new line numbers
                    ' of the g-th group found on this level. It starts as Nothing, which VB
                    ' concatenates as an empty string.
                    ReDim Preserve SlabGeometryLineElement(NSGeometryLineGroupInLevel)
                    Dim Nsingle = 0
                    Dim singleLine() As Integer = Nothing
                    ' GetGeometryGroupElement fills Nsingle with a count and singleLine with
                    ' indices into SLABGEOMETRYLINES. The loop below reads those indices from 1 to
                    ' Nsingle.
                    GetGeometryGroupElement(i, Nsingle, singleLine)
                    For j = 1 To Nsingle

                        NSGeometryLineInLevel += 1
                        ReDim Preserve SlabLines(NSGeometryLineInLevel)
                        SlabLines(NSGeometryLineInLevel).label = SLABGEOMETRYLINES(singleLine(j)).label
                        SlabLines(NSGeometryLineInLevel).ncorner = SLABGEOMETRYLINES(singleLine(j)).ncorner
                        SlabLines(NSGeometryLineInLevel).level = SLABGEOMETRYLINES(singleLine(j)).level
                        ' The x and y arrays are resized to ncorner and then filled from index 1,
                        ' matching the 1-based vertex loops used throughout this file.
                        ReDim Preserve SlabLines(NSGeometryLineInLevel).x(SlabLines(NSGeometryLineInLevel).ncorner)
                        ReDim Preserve SlabLines(NSGeometryLineInLevel).y(SlabLines(NSGeometryLineInLevel).ncorner)

                        '
                        For k = 1 To SlabLines(NSGeometryLineInLevel).ncorner
                            SlabLines(NSGeometryLineInLevel).x(k) = SLABGEOMETRYLINES(singleLine(j)).x(k)
                            SlabLines(NSGeometryLineInLevel).y(k) = SLABGEOMETRYLINES(singleLine(j)).y(k)
                        Next

                        ' The new number is appended with Str and a trailing comma. A first group
                        ' with two lines yields " 1, 2,", and a second group with one line yields
                        ' " 3,".
                        SlabGeometryLineElement(NSGeometryLineGroupInLevel) = (SlabGeometryLineElement(NSGeometryLineGroupInLevel) & Str(NSGeometryLineInLevel) & ",")


                    Next
                End If
            Next

            PrintLine(fileNo, "SLAB GEOMETRY LINE")

            'line with no of cons, lelValue, label, no corners
            line = ""
            j = 0
            For i = 1 To NSLABGEOMETRYLINE
                If SLABGEOMETRYLINES(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i
            ' The record count is NSGeometryLineInLevel, the number of lines copied through the
            ' level's groups. That is the number of rows printed by the loop below.
            PrintLine(fileNo, NSGeometryLineInLevel.ToString)

            For i = 1 To NSGeometryLineInLevel
                ' Rows are numbered 1 onward in the order they were built, so they line up with
                ' the numbers stored in SlabGeometryLineElement.
                line = Str(i) & "," &
                    removeCommas(SlabLines(i).label) & "," &
                    SlabLines(i).ncorner.ToString & "," &
                    SlabLines(i).level.ToString & ","
                For j = 1 To SlabLines(i).ncorner
                    line = line & Str(SlabLines(i).x(j)) & "," & Str(SlabLines(i).y(j)) & ","
                Next j


                PrintLine(fileNo, line)
            Next i
            ''=====================================================
            ''for exporting the geometrylinegroup
            PrintLine(fileNo, "#")
            PrintLine(fileNo, "SLAB Geometry Line Group")
            'determine the no of the Slab for specified level
            j = 0
            For i = 1 To NSLABGEOMETRYLINEGROUP
                If SLABGEOMETRYLINEGROUP(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i
            ' The group count comes from the same level filter as the build loop, so it equals the
            ' number of strings printed next.
            PrintLine(fileNo, Str(j))
            line = ""
            nsl = 0
            ' nsl is restarted and advanced by the same filter as in the build pass. The g-th
            ' group on the level therefore prints the g-th string built for it.
            For i = 1 To NSLABGEOMETRYLINEGROUP
                If SLABGEOMETRYLINEGROUP(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    nsl = nsl + 1
                    PrintLine(fileNo, SlabGeometryLineElement(nsl))
                End If
            Next
            PrintLine(fileNo, "#")
            ''for exporting the geometrylinegroup
            PrintLine(fileNo, "Geometry Line Groups")
            j = 0
            For i = 1 To NGEOMETRYLINEGROUP
                If GEOMETRYLINEGROUPS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    j = j + 1
                End If
            Next i
            PrintLine(fileNo, j.ToString)
            For i = 1 To NGEOMETRYLINEGROUP
                ' Unlike the slab geometry lines, these groups keep their global index i as the
                ' record number. Each record adds its corner count and closed_line_groupNo before
                ' the vertex pairs.
                If GEOMETRYLINEGROUPS(i).levelID = LEVELS(SELECTED_LEVELINDEX).ID Then
                    line = Str(i) & "," &
                    removeCommas(GEOMETRYLINEGROUPS(i).label) & "," &
                    GEOMETRYLINEGROUPS(i).ncorner.ToString & "," &
                        GEOMETRYLINEGROUPS(i).closed_line_groupNo.ToString & ","
                    For k = 1 To GEOMETRYLINEGROUPS(i).ncorner
                        line = line & Str(GEOMETRYLINEGROUPS(i).x(k)) & "," & Str(GEOMETRYLINEGROUPS(i).y(k)) & ","
                    Next k

                    PrintLine(fileNo, line)
                End If
            Next i
            PrintLine(fileNo, "#")
            'second, geometry table in plane menu
            PrintLine(fileNo, "Revit-exported Additional Geometry Line Groups information")
            ' This section and the pressure section below cover every geometry line group, not
            ' only those on the selected level. Their rows are keyed by the same global index used
            ' above.
            PrintLine(fileNo, NGEOMETRYLINEGROUP.ToString)
            For i = 1 To NGEOMETRYLINEGROUP
                line = Str(i) & ","
                'No , thickness, Offset.                    

                line = line & Str(GEOMETRYLINEGROUPS(i).thickness) & ","
                ' The trailing comma after the offset is kept in this record.
                line = line & Str(GEOMETRYLINEGROUPS(i).offset) & ","
                PrintLine(fileNo, line)

            Next i
            PrintLine(fileNo, "#")

            '-----------------------------------------------------
            PrintLine(fileNo, "Revit-exported Pressure")
            PrintLine(fileNo, NGEOMETRYLINEGROUP.ToString)

            For i = 1 To NGEOMETRYLINEGROUP
                line = ""
                line = Str(i) & ","
                Dim linetmp As String = ""
                ' Pressures here run over LCASE_MAX_RCBuilding load cases, not LCASE_MAX_SLABS4.
                ' Each value goes through Val and Str, and the final comma is then removed.
                For L = 1 To LCASE_MAX_RCBuilding
                    linetmp = linetmp & Str(Val(GEOMETRYLINEGROUPS(i).pressure(L)) * 1) & ","
                Next L
                line = line & linetmp
                line = line.Remove(line.Length - 1, 1)
                PrintLine(fileNo, line)
            Next

            PrintLine(fileNo, "#")

        Catch ex As Exception
            ' Any exception inside the Try block ends up here. Writing stops at that point, and
            ' the caller sees ierr = 1.
            ierr = 1

        End Try

        ' FileClose runs on both paths, so a failed export still closes the file, holding the
        ' lines printed up to the error.
        FileClose(fileNo)
        If ierr <> 0 Then Exit Sub
        ' The status box is cleared and shows the success message only when ierr is still 0. On
        ' failure it is left unchanged.
        Form1.RichTextBox1.Clear()
        Form1.RichTextBox1.Text = "Export successfully."
    End Sub

End Module
