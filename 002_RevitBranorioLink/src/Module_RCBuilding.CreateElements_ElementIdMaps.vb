' Builds Revit content from data already held in Module_Declaration, first clearing and recreating
' load cases and combinations and creating materials. It then creates walls, beams, columns,
' slabs, line loads and point loads in that order, each only when its Form1 checkbox is ticked and
' the document offers at least one matching type. Two ElementId dictionaries, one for walls and
' one for columns, are handed from the wall creator on to the later creators. After creation,
' every column with a nonzero Angle is rotated about a vertical axis through its plan position.
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports System.Math
Imports Autodesk.Revit.UI.Selection

Partial Module Module_RCBuilding
    ''' <summary>
    ''' Returns -1 whenever it reaches the end, and exceptions go to the awaiting caller, which
    ''' already holds an open transaction, so nothing here starts or commits one.
    ''' </summary>
    Async Function CreateElements_fromRCBuilding() As Task(Of Integer)
        Form1.ProgressBar1.Visible = True
        Form1.ProgressBar1.Value = 0
        Form1.Label4.Text = " Importing structural elements..."
        Form1.Label4.Refresh()
        Form1.ImportRCBButton.Refresh()
        Form1.Refresh()

        ' The one-second delay yields to the message loop so the shown progress bar and label
        ' paint before the synchronous creation work begins.
        Await Task.Delay(TimeSpan.FromSeconds(1))
        ' Progress(Of Integer) is built here on the UI thread, so each report from the creators is
        ' posted back to that thread, where UpdateProgress can touch controls.
        Dim progress = New Progress(Of Integer)(Sub(v) UpdateProgress(v))

        '----------------------
        Module_Declaration.CreatedFromBuilding = True


        ' Existing load cases are cleared first so the 1-based loops below do not add to what the
        ' document already holds.
        Module_ModelSettings.deleteAllloadcase_category()

        'create loadcase
        For i As Integer = 1 To Module_Declaration.LCASE_MAX_RCBuilding
            create_Newloadcase(i, Command.rvtApp)
        Next
        ' Combinations are made in a second pass, only after every load case from 1 to
        ' LCASE_MAX_RCBuilding exists.
        For i As Integer = 1 To Module_Declaration.LCASE_MAX_RCBuilding
            create_Newloadcombination_RCBuilding(i, Command.rvtApp)
        Next


        'check the avaliable of the matierial types
        getMaterialType(Command.rvtDoc)
        ' getMaterialType sets the available count, and with zero concrete types no materials are
        ' created but the import carries on.
        If nAvailableMaterialConcreteType > 0 Then
            CreateMaterialsInRevit()
        End If

        ' Both maps start as Nothing and are passed, in the order below, from the wall creator to
        ' the later creators.
        Dim elementIds_Wall As IDictionary(Of Integer, ElementId) = Nothing
        Dim elementIds_Column As IDictionary(Of Integer, ElementId) = Nothing


        Dim nEachProgress As Integer = 8 ' theres are 8 type of element
        Dim runPreviousProgress As Integer = 0

        If Form1.WallCheckbox.Checked Then
            runPreviousProgress = 0
            Form1.Label4.Text = " Importing structural elements: wall..."
            Form1.Label4.Refresh()
            getWallType(Command.rvtDoc)
            ' Each element kind follows this pattern: update the label, call a get*Type that sets
            ' nAvailable*Type for the document, and create only when that count is above zero.
            If nAvailableWallType > 0 Then
                CreateWall_All(elementIds_Wall, elementIds_Column, progress)
            End If
        End If

        If Form1.BeamCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: beam..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getBeamType(Command.rvtDoc)
            If nAvailableBeamType > 0 AndAlso nAvailableBeamType > 0 Then

                CreateBeam_All(elementIds_Wall, progress)
            End If
        End If

        If Form1.ColumnCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: column..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getColumnType(Command.rvtDoc)
            If nAvailableColumnType > 0 Then

                CreateColumn_All(elementIds_Wall, elementIds_Column, progress)
            End If
        End If


        If Form1.FloorCheckbox.Checked Then
            Form1.Label4.Text = " Importing structural elements: slab..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getFloorType(Command.rvtDoc)
            If nAvailableFloorType > 0 Then

                CreateSlab_All(elementIds_Wall, progress)
            End If
        End If

        If Form1.LineloadCheckbox.Checked Then
            Form1.Label4.Text = " Importing elements: line loads..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getLineloadType(Command.rvtDoc)
            If nAvailableLineloadType > 0 Then
                CreateLiveload_All(elementIds_Wall, progress)
            End If
        End If

        If Form1.PointloadCheckbox.Checked Then
            Form1.Label4.Text = " Importing elements: Point loads..."
            Form1.Label4.Refresh()
            runPreviousProgress = 0
            getPointloadType(Command.rvtDoc)
            If nAvailablePointloadType > 0 Then
                CreatePointload_All(elementIds_Wall, progress)
            End If
        End If


        ' The progress display is cleared before the rotation pass, which reports no progress.
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = False
        Form1.Label4.Text = ""

        '--------------------------------------
        'rotating extrusion direction of a element (eg. column)
        If Form1.ColumnCheckbox.Checked Then

            ' Only columns with an Entity set are rotated; the array is walked 1-based up to NCOL.
            For i = 1 To Module_Declaration.NCOL
                If Not Module_Declaration.COLUMNS(i).Entity Is Nothing Then

                    '---------------------------------
                    ' rotating the element  in selected cell
                    Dim vcBaseZ As New XYZ(0, 0, 1)
                    ' x and y are divided by factor_Foot2Meter for the rotation origin, and Z is 0
                    ' because the axis is an unbound vertical line, so only the plan position
                    ' matters.
                    Dim v_Origin As New XYZ(Module_Declaration.COLUMNS(i).x / Module_Declaration.factor_Foot2Meter, Module_Declaration.COLUMNS(i).y / Module_Declaration.factor_Foot2Meter, 0)
                    Dim theAngle As Double

                    theAngle = Module_Declaration.COLUMNS(i).Angle
                    ' Angle is in degrees and converted to radians, so 90 becomes PI/2, about
                    ' 1.5708, while a zero angle skips the rotate call.
                    If Math.Abs(theAngle) > 0.0 Then
                        Dim a_Revit_line As Line = Line.CreateUnbound(New XYZ(v_Origin.X, v_Origin.Y, 0), vcBaseZ)
                        Module_Declaration.COLUMNS(i).Entity.Location.Rotate(a_Revit_line, theAngle * Math.PI / 180)
                    End If
                End If
            Next

        End If

        ' Set once creation and rotation finish, whatever number of elements was created.
        Form1.RichTextBox1.Text = "Import successful."

        Return -1
    End Function
End Module
