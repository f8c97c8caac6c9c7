' Builds a Revit structural model from imported RC Building data held in module arrays such as
' LEVELS, WALLS, BEAMS, COLUMNS, SLABS and the load arrays. CreateElements_fromRCBuilding drives
' the run: it clears old load cases and elements, creates load cases, combinations and materials,
' then calls one _All function for each element kind ticked on Form1. Each _All function walks its
' array from index 1, finds the LEVELS entry whose ID equals the element's levelID, reports
' progress and passes the element index to a per-element Create routine. These lookups depend on
' each LEVELS entry holding a Revit Level, which SetUpBuildingLevels assigns by reusing, copying
' or creating levels.
Imports System.IO
Imports Autodesk.Revit.DB.Structure
Imports System.Collections
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.DB
Imports System.Net.Mime.MediaTypeNames
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.UI
Imports System.Net.WebRequestMethods


Partial Module Module_RCBuilding
#Region "Import RC Building (2009) rcb file"

    Sub ImportRCBuildingDataFile_2009(ByVal fn As String, ByRef ierr As Integer)

    End Sub

    ''' <summary>
    ''' Places every wall between its own level and the next entry in LEVELS. ilevel and ilevel2 are
    ''' passed ByVal and are only used as scratch variables, so the caller's values are not changed.
    ''' </summary>
    Private Function CreateWall_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByVal ilevel2 As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        For i = 1 To NWALL
            ' Reports when the fractional part of i*10/NWALL is at most 100/NWALL. With NWALL of
            ' 100 or fewer the limit is 1 or more, so every wall reports. With NWALL = 200 the
            ' limit is 0.5, so i = 10 (0.5) reports but i = 15 (0.75) does not.
            If Math.Abs(Int(i * 10 / NWALL) - (i * 10 / NWALL)) <= (100.0 / NWALL) Then
                Debug.Print("Creating wall #" & i)
                ' Int floors the percentage, e.g. wall 3 of 8 gives Int(37.5) = 37.
                If Not progress Is Nothing Then percent = Int(100 * i / NWALL) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                ' On a match, Exit For leaves j equal to idx, so the later uses of j and j + 1
                ' refer to the matched level.
                If WALLS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    ' The next LEVELS entry becomes the upper level, so LEVELS must be in
                    ' ascending elevation order for the height computed below to be positive.
                    ilevel2 = LEVELS(j + 1).Level
                    idx = j
                    Exit For
                End If
            Next j
            ' A wall on no level, or on the top level, has no level above it and is not made.
            If idx = 0 OrElse idx = NLEVEL Then
                MessageBox.Show("Creating wall failed: wall no. " & i.ToString)
                Continue For
            End If
            ' Height is the gap between the two levels, e.g. 3.5 - 0.0 = 3.5 in LEVELS units.
            WALLS(i).Height = LEVELS(j + 1).Elevation - LEVELS(j).Elevation
            ' Only the index is passed, so the Height stored in WALLS(i) just above must be set
            ' before this call.
            CreateWall(ilevel, ilevel2, i, Command.rvtDoc)
        Next i

        ' Returns True even when walls were skipped; each skipped wall is reported only through
        ' its message box.
        Return True

    End Function
    Private Function CreateBeam_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        For i = 1 To NBEAM
            If Math.Abs(Int(i * 10 / NBEAM) - (i * 10 / NBEAM)) <= (100.0 / NBEAM) Then
                Debug.Print("Creating beam #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NBEAM) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                ' If no level matches, ilevel keeps the level found for the previous beam, or the
                ' value passed in for the first beam, and that level is used.
                If BEAMS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j
            CreateBeam(ilevel, i, Command.rvtDoc)
        Next i

        Return True

    End Function
    Private Function CreateSlab_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        For i = 1 To NSLAB
            ' Uses the same reporting test as for walls. For example, NSLAB = 400 gives a limit of
            ' 0.25, so slab 40 (1.0) reports and slab 50 (1.25) also reports.
            If Math.Abs(Int(i * 10 / NSLAB) - (i * 10 / NSLAB)) <= (100.0 / NSLAB) Then
                Debug.Print("Creating slab #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NSLAB) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                If SLABS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j

            ' A slab with profile data goes through the mesh-group route. A slab without profile
            ' data is made by the plain slab routine.
            If SLABS(i).nProfile > 0 Then
                CreateSlab_SLABMeshGroups(Command.rvtDoc, ilevel, i)
            Else
                CreateSlab(Command.rvtDoc, ilevel, i)
            End If
        Next i

        Return True

    End Function
    Private Function CreateLineload_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        ' Line loads are placed on their own level only. As with beams, a load whose levelID
        ' matches no level reuses the previous ilevel.
        For i = 1 To NLINELOAD
            If Math.Abs(Int(i * 10 / NLINELOAD) - (i * 10 / NLINELOAD)) <= (100.0 / NLINELOAD) Then
                Debug.Print("Creating line load #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NLINELOAD) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                If LINELOADS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j
            CreateLineload(ilevel, i, Command.rvtDoc)
        Next i

        Return True

    End Function
    Private Function CreatePointload_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        ' Works the same way as the line load pass, but over POINTLOADS and NPOINTLOAD.
        For i = 1 To NPOINTLOAD
            If Math.Abs(Int(i * 10 / NPOINTLOAD) - (i * 10 / NPOINTLOAD)) <= (100.0 / NPOINTLOAD) Then
                Debug.Print("Creating point load #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NPOINTLOAD) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                If POINTLOADS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j
            CreatePointload(ilevel, i, Command.rvtDoc)
        Next i

        Return True

    End Function
    Private Function CreateAreaload_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        ' Works the same way as the line load pass, but over AREALOADS and NAREALOAD.
        For i = 1 To NAREALOAD
            If Math.Abs(Int(i * 10 / NAREALOAD) - (i * 10 / NAREALOAD)) <= (100.0 / NAREALOAD) Then
                Debug.Print("Creating area load #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NAREALOAD) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                If AREALOADS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j
            CreateAreaload(ilevel, i, Command.rvtDoc)
        Next i

        Return True

    End Function
    ''' <summary>
    ''' Creates one pressure load for each slab and each load case with a positive pressure. The
    ''' loads come from SLABS(i).pressure, not from a separate load array.
    ''' </summary>
    Private Function CreatePressureload_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        For i = 1 To NSLAB
            ' A slab with no profile gets no pressure loads; the pass goes on to the next slab.
            If SLABS(i).nProfile = 0 Then Continue For
            ' The progress test sits after the skip, so slabs without a profile never trigger a
            ' report.
            If Math.Abs(Int(i * 10 / NSLAB) - (i * 10 / NSLAB)) <= (100.0 / NSLAB) Then
                Debug.Print("Creating pressure load #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NSLAB) : progress.Report(percent)
            End If
            idx = 0
            For j = 1 To NLEVEL
                If SLABS(i).levelID = LEVELS(j).ID Then
                    ilevel = LEVELS(j).Level
                    idx = j
                    Exit For
                End If
            Next j
            For j = 1 To LCASE_MAX_RCBuilding
                ' Only positive values make a load. For example, pressures of 2.5, 0 and -1 for
                ' cases 1 to 3 give a load for case 1 only.
                If SLABS(i).pressure(j) <= 0 Then
                    GoTo 22
                End If

                ' j here is the load case number, not a level index; the level was already fixed
                ' into ilevel above.
                CreatePressureload(j, ilevel, i, Command.rvtDoc)
22:
            Next j
        Next i

        Return True

    End Function
    ''' <summary>
    ''' Places columns between their level and the next one. Each column runs inside its own Try
    ''' block.
    ''' </summary>
    Private Function CreateColumn_All(ByVal ilevel As Autodesk.Revit.DB.Level, ByVal ilevel2 As Autodesk.Revit.DB.Level, ByRef progress As IProgress(Of Integer)) As Boolean

        Dim percent As Integer
        Dim cnt_pbar As Integer
        Dim i As Integer, j As Integer, idx As Integer

        If Not progress Is Nothing Then
            percent = 0 : progress.Report(percent)
        End If
        cnt_pbar = 0

        For i = 1 To NCOL
            If Math.Abs(Int(i * 10 / NCOL) - (i * 10 / NCOL)) <= (100.0 / NCOL) Then
                Debug.Print("Creating column #" & i)
                If Not progress Is Nothing Then percent = Int(100 * i / NCOL) : progress.Report(percent)
            End If

            ' An exception while placing a column, e.g. one on the top level, is reported, and
            ' one failing column does not stop the rest.
            Try
                ' When no family symbol is loaded for the column's shape, the column is skipped
                ' without a message. Shapes other than circular and rectangular go straight on to
                ' placement.
                If COLUMNS(i).Shape = Shape.Circular Then
                    If iColumnSymbolType_CircularShape Is Nothing Then Continue For
                ElseIf COLUMNS(i).Shape = Shape.Rectangular Then
                    If iColumnSymbolType_RectangularShape Is Nothing Then Continue For
                End If

                idx = 0
                For j = 1 To NLEVEL
                    If COLUMNS(i).levelID = LEVELS(j).ID Then
                        ilevel = LEVELS(j).Level
                        ilevel2 = LEVELS(j + 1).Level
                        idx = j
                        Exit For
                    End If
                Next j
                ' ilevel2 is LEVELS(j + 1).Level, so a column's top level is taken from the next
                ' LEVELS entry, as for walls.
                Call CreateColumn(ilevel, ilevel2, i, Command.rvtDoc)
            Catch ex As Exception
                MessageBox.Show("Creating column failed: column no. " + i.ToString)
            End Try


        Next i
        Return True

    End Function
    ''' <summary>
    ''' Ties each LEVELS entry to a Revit Level. It first matches existing project levels by
    ''' elevation, then reuses, copies or creates levels for the rest, deletes what is left over and
    ''' finally gives the levels their plain names.
    ''' </summary>
    Sub SetUpBuildingLevels()

        deleteAllLevels()

        Dim refLevel As Autodesk.Revit.DB.Level = Nothing
        Dim elevLevel As Single

        ' Level(s) in Revit project
        Dim iCollector1 As IList(Of Element) = (New FilteredElementCollector(Command.rvtDoc.Document).OfClass(GetType(Level))).ToElements
        Dim iRevitLevels As New List(Of Level)
        For Each elem In iCollector1
            Dim curlevel As Level = elem
            iRevitLevels.Add(curlevel)
        Next elem

        For p As Integer = 1 To NLEVEL
            ' Once every project level has been claimed, no further match is possible, so the
            ' matching loop stops early.
            If iRevitLevels.Count = 0 Then
                Exit For
            End If
            ' The imported elevation is divided by factor_Foot2Meter to bring it into the units of
            ' Level.Elevation before the comparison.
            elevLevel = (LEVELS(p).Elevation) / (factor_Foot2Meter)
            For Each iLevel In iRevitLevels
                ' Matching uses exact equality at single precision, so a level whose elevation
                ' differs by more than that rounding is not reused here and is handled by the next
                ' loop.
                If elevLevel = CSng(iLevel.Elevation) Then
                    LEVELS(p).Level = iLevel
                    ' The " - RC" suffix gives the level a temporary name, since level names must
                    ' be unique in a Revit document and other project levels still exist at this
                    ' point.
                    iLevel.Name = LEVELS(p).Name & " - RC"
                    ' Removing the level stops it from being matched twice. The Exit For that
                    ' follows is required, because changing a List inside For Each makes the
                    ' enumerator throw on its next step.
                    iRevitLevels.Remove(iLevel)
                    ' refLevel ends up as the last matched level and serves as the template for
                    ' copies below.
                    refLevel = iLevel
                    Exit For
                End If
            Next
        Next

        For p As Integer = 1 To NLEVEL
            If LEVELS(p).Level Is Nothing Then
                'create new level
                Dim newLevel As Autodesk.Revit.DB.Level = refLevel
                elevLevel = (LEVELS(p).Elevation) / (factor_Foot2Meter)
                ' A leftover project level is reused first, taken from the end of the list, and is
                ' moved to the new elevation on the lines below.
                If iRevitLevels.Count > 0 Then
                    newLevel = iRevitLevels.Last()
                    iRevitLevels.RemoveAt(iRevitLevels.Count - 1)
                ElseIf Not newLevel Is Nothing Then
                    ' Copies the template level with a vertical offset of elevLevel. The elevation
                    ' is still set explicitly below, so the final height does not depend on the
                    ' offset.
                    Dim newelemId As ElementId = ElementTransformUtils.CopyElement(Command.rvtDoc.Document, refLevel.Id, New XYZ(0, 0, elevLevel)).FirstOrDefault
                    newLevel = Command.rvtDoc.Document.GetElement(newelemId)
                Else
                    ' A new level is made from scratch only when there is no leftover level and no
                    ' level matched at all.
                    newLevel = Autodesk.Revit.DB.Level.Create(Command.rvtDoc.Document, elevLevel)
                End If

                newLevel.Name = LEVELS(p).Name & " - RC"
                newLevel.Elevation = elevLevel
                LEVELS(p).Level = newLevel
            End If
        Next

        ' Only project levels that matched nothing and were not reused are left in this list.
        ' They go before the renaming, so their names are free for the imported levels.
        For Each unusedLevel In iRevitLevels
            Command.rvtDoc.Document.Delete(unusedLevel.Id)
        Next

        For i = 1 To NLEVEL
            ' Renumbers the IDs 1 to NLEVEL in array order. The levelID lookups in the _All
            ' functions compare against these numbers.
            LEVELS(i).ID = i
            LEVELS(i).Level.Name = LEVELS(i).Name
        Next

    End Sub

#End Region

#Region "Revit Model Drawdown"
    ''' <summary>
    ''' Runs the whole import on Form1. It resets load cases and elements, builds load cases,
    ''' combinations and materials, then creates walls, beams, columns, slabs and loads, each only
    ''' if its checkbox is ticked and matching Revit types exist.
    ''' </summary>
    Async Function CreateElements_fromRCBuilding() As Threading.Tasks.Task(Of Integer)

        Form1.ProgressBar1.Visible = True
        Form1.ProgressBar1.Value = 0
        Form1.Label4.Text = " Importing structural elements..."
        Form1.Label4.Refresh()
        Form1.ImportRCBButton.Refresh()
        Form1.Refresh()
        ' Progress(Of T) posts each report to the context that created it, so the bar is updated
        ' from the UI context. Updates are dropped once the bar is hidden.
        Dim progress = New Progress(Of Integer)(Sub(percent)
                                                    If Form1.ProgressBar1.Visible = True Then
                                                        ProgressBarUpdate(percent, 100, Form1.ProgressBar1)
                                                    End If
                                                End Sub)

        CreatedFromBuilding = True

        ' Existing load case categories and model elements are removed before anything new is
        ' created, so repeated imports start from an empty state.
        deleteAllloadcase_category()

        deleteExistingRevitElements()

        ' Create new loadcases and loadcombinations
        For i = 1 To LCASE_MAX_RCBuilding
            ' All load cases are created before any load combination is created.
            create_Newloadcase(i, Command.rvtApp)
        Next

        For i = 1 To LCASE_MAX_RCBuilding
            create_Newloadcombination_RCBuilding(i, Command.rvtApp)
        Next

        ' Create Material
        getMaterialType(Command.rvtDoc)
        ' Materials are created only when getMaterialType found at least one concrete material
        ' type.
        If (nAvailableMaterialConcreteType > 0) Then CreateMaterialsInRevit()

        ' Create Beam, Wall, Column, Slab by levels
        Dim ilevel As Autodesk.Revit.DB.Level = Nothing
        Dim ilevel2 As Autodesk.Revit.DB.Level = Nothing

        ' The order is fixed as walls, beams, columns, slabs, then loads. ilevel and ilevel2 start
        ' as Nothing and are passed by value into each pass.
        If Form1.WallCheckbox.Checked = True Then
            Form1.Label4.Text = " Importing structural elements: wall..."
            Form1.Label4.Refresh()
            getWallType(Command.rvtDoc)
            If nAvailableWallType > 0 Then
                CreateWall_All(ilevel, ilevel2, progress)
            End If
        End If

        ' Create BEAM Types      
        If Form1.BeamCheckbox.Checked = True Then
            Form1.Label4.Text = " Importing structural elements: beam..."
            Form1.Label4.Refresh()
            getBeamType(Command.rvtDoc)
            If nAvailableBeamType > 0 Then
                If nAvailableBeamType > 0 Then
                    CreateBeam_All(ilevel, progress)
                End If
            End If
        End If

        ' Create COLUMN Types       
        If Form1.ColumnCheckbox.Checked = True Then
            Form1.Label4.Text = " Importing structural elements: column..."
            Form1.Label4.Refresh()
            getColumnType(Command.rvtDoc)
            If nAvailableColumnType > 0 Then
                CreateColumn_All(ilevel, ilevel2, progress)
            End If
        End If

        ' Create SLAB Types        
        If Form1.FloorCheckbox.Checked = True Then
            Form1.Label4.Text = " Importing structural elements: slab..."
            Form1.Label4.Refresh()
            getFloorType(Command.rvtDoc)
            If nAvailableFloorType > 0 Then
                CreateSlab_All(ilevel, progress)
            End If
        End If

        ' Create the Loads
        If NSLAB > 0 Then
            ' Every load kind, including line and point loads, is imported only when the model has
            ' at least one slab.
            If Form1.LineloadCheckbox.Checked = True Then
                ' Create the Loads - LINE Loads
                Form1.Label4.Text = " Importing elements: line loads..."
                Form1.Label4.Refresh()
                getLineloadType(Command.rvtDoc)
                If nAvailableLineloadType > 0 Then
                    CreateLineload_All(ilevel, progress)
                End If
            End If

            If Form1.PointloadCheckbox.Checked = True Then
                ' Create the Loads - POINT Loads
                Form1.Label4.Text = " Importing elements: Point loads..."
                Form1.Label4.Refresh()
                getPointloadType(Command.rvtDoc)
                If nAvailablePointloadType > 0 Then
                    CreatePointload_All(ilevel, progress)
                End If
            End If

            If Form1.AreaLoadCheckbox.Checked = True Then
                ' Create the Loads - AREA Loads
                Form1.Label4.Text = " Importing elements: Area/Pressure loads..."
                Form1.Label4.Refresh()
                getArealoadType(Command.rvtDoc)
                If nAvailableArealoadType > 0 Then
                    ' Area loads need NAREALOAD > 0. Pressure loads are created next without that
                    ' check, because they come from slab profiles and pressures.
                    If NAREALOAD > 0 Then CreateAreaload_All(ilevel, progress)
                    ' Create the Loads - PRESSURE
                    CreatePressureload_All(ilevel, progress)
                End If
            End If
        End If

        'limit extent
        For Each levelItem In LEVELS
            ' Entries without a Revit Level are skipped, so slots that SetUpBuildingLevels never
            ' filled do not fail here.
            If Not levelItem.Level Is Nothing Then levelItem.Level.Maximize3DExtents()
        Next

        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = False
        Form1.Label4.Text = ""
        Form1.RichTextBox1.Text = "Import successful."
        ' The only Return in this function gives -1. Exceptions thrown during the import are not
        ' caught at this level.
        Return -1

    End Function
#End Region

End Module
