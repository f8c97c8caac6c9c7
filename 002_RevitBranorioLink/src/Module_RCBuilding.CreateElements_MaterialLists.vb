' Turns the building data already read from an RCB file into Revit elements, running inside the
' transaction the main form opened. It first calls deleteAllloadcase_category, then creates one
' load case and one load combination per index. Next come materials, walls, beams, columns, slabs,
' line loads and point loads, in that order. Each category runs only when its checkbox is ticked
' and the document offers at least one matching type. The creators report through one shared
' Progress object, and columns are rotated in a final pass once creation is done.
Imports Autodesk.Revit.DB
Imports System.Runtime.Remoting.Contexts
Imports System.Threading.Tasks
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

Partial Module Module_RCBuilding
    Async Function CreateElements_fromRCBuilding() As Task(Of Integer)
        Form1.ProgressBar1.Visible = True
        Form1.ProgressBar1.Value = 0
        Form1.Label4.Text = " Importing structural elements..."
        Form1.Label4.Refresh()
        Form1.ImportRCBFileButton.Refresh()
        Form1.Refresh()

        ' Progress(Of T) captures the UI synchronization context here, so each Report from the
        ' creators is posted to ImportRCDesignProgress on that thread rather than called inline.
        Dim progress As New Progress(Of Integer)(AddressOf ImportRCDesignProgress)

        CreatedFromBuilding = True
        ' Preparation 
        deleteAllloadcase_category()
        ' Every load case is created before any combination; both loops cover indices 1 to
        ' LCASE_MAX_RCBuilding inclusive, so a value of 0 creates none.
        For i = 1 To LCASE_MAX_RCBuilding Step 1
            create_Newloadcase(i, Command.rvtApp)
        Next
        For i = 1 To LCASE_MAX_RCBuilding Step 1
            create_Newloadcombination_RCBuilding(i, Command.rvtApp)
        Next

        ' getMaterialType sets nAvailableMaterialConcreteType from the document; with a count of
        ' zero, CreateMaterialsInRevit is not called.
        getMaterialType(Command.rvtDoc)
        If nAvailableMaterialConcreteType > 0 Then
            CreateMaterialsInRevit()
        End If

        ' Both lists start as Nothing and are passed unchanged to the creators that take them.
        Dim listMaterial As List(Of Element) = Nothing
        Dim listOpening As List(Of Element) = Nothing

        '-----------------------------------------------------------------------------------
        ' Create Walls
        '-----------------------------------------------------------------------------------
        Dim runPreviousProgress As Integer = 0
        ' Each category follows the same pattern: update the label, read the available types from
        ' the document, and skip creation when the count is zero, so a ticked box with no matching
        ' type adds nothing.
        If Form1.WallCheckbox.Checked Then
            runPreviousProgress = 0
            Form1.Label4.Text = " Importing structural elements: wall..."
            Form1.Label4.Refresh()
            getWallType(Command.rvtDoc)
            If nAvailableWallType > 0 Then
                CreateWall_All(listMaterial, listOpening, progress)

            End If
        End If
        If Form1.BeamCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: beam..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getBeamType(Command.rvtDoc)
            If nAvailableBeamType > 0 Then
                If nAvailableBeamType > 0 Then
                    CreateBeam_All(listMaterial, progress)
                End If

            End If
        End If
        If Form1.ColumnCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: column..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getColumnType(Command.rvtDoc)
            If nAvailableColumnType > 0 Then
                CreateColumn_All(listMaterial, listOpening, progress)
            End If
        End If
        If Form1.FloorCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: slab..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getFloorType(Command.rvtDoc)
            If nAvailableFloorType > 0 Then
                CreateSlab_All(listMaterial, progress)
            End If
        End If
        If Form1.LineloadCheckbox.Checked Then
            Form1.Label4.Text = " Importing elements: line loads..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getLineloadType(Command.rvtDoc)
            If nAvailableLineloadType > 0 Then
                CreateLiveload_All(listMaterial, progress)
            End If
        End If

        If Form1.PointloadCheckbox.Checked Then
            Form1.Label4.Text = " Importing elements: Point loads..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getPointloadType(Command.rvtDoc)
            If nAvailablePointloadType > 0 Then
                CreatePointload_All(listMaterial, progress)
            End If
        End If

        ' The bar is hidden and the label cleared before rotation, so the rotation pass shows no
        ' progress.
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = False
        Form1.Label4.Text = ""

        '------------------------------------------------------------------------------------------
        '  Rotate columns
        ' Rotation runs after creation, so only columns whose Entity was set are turned.
        If Form1.ColumnCheckbox.Checked Then
            ' COLUMNS is walked from 1 to nCOL, so it is used 1-based here; a column whose Entity
            ' is Nothing has no element and is skipped.
            For ix = 1 To nCOL Step 1
                If Not COLUMNS(ix).Entity Is Nothing Then
                    Dim VerticalAxis As New XYZ(0, 0, 1)
                    ' The column's x and y are divided by factor_Foot2Meter and z is set to 0, so
                    ' the vertical axis passes through the column's plan position whatever its
                    ' level.
                    Dim OriginPoint As New XYZ(COLUMNS(ix).x / factor_Foot2Meter, COLUMNS(ix).y / factor_Foot2Meter, 0)
                    Dim OtherPt As New XYZ(OriginPoint.X, OriginPoint.Y, 0)
                    Dim anAngle As Single = COLUMNS(ix).Angle
                    ' Angle is in degrees and converted to radians for Rotate: 90 becomes 90 × π /
                    ' 180 ≈ 1.5708. An angle of exactly 0 skips the rotation.
                    If Math.Abs(anAngle) > 0 Then
                        Dim axis As Autodesk.Revit.DB.Line
                        axis = Autodesk.Revit.DB.Line.CreateUnbound(OtherPt, VerticalAxis)
                        COLUMNS(ix).Entity.Location.Rotate(axis, anAngle * Math.PI / 180.0#)
                    End If
                End If
            Next
        End If
        '------------------------------------------------------------------------------------------
        Form1.RichTextBox1.Text = "Import successful."
        ' This path always returns -1; the main form awaits the call but discards the result.
        Return -1

    End Function

End Module
