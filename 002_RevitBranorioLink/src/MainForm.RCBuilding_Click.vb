Imports System.Drawing

Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports System.Windows.Forms
Imports Autodesk.Revit.DB.Plumbing
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Disables the form for the whole import, so every exit path below must re-enable it or the
    ''' form stays locked.
    ''' </summary>
    Private Async Sub RCBuilding_Click(sender As Object, e As EventArgs)

        'This sub checks the building data file opening process - a transaction is used as usual to create the Revit model
        DisableMainForm()


        'We can only have one model open at a time when importing
        'Model settings sets to FALSE all flags, so we want to know if we have any open model.
        If isAnymodelSucceffulyRead() = False AndAlso isAnyREVITModelsOpened() = False Then
            'OK to import- so continue
        Else
            'So, the system have read some model and some Revit model is open on the screen
            'At this point we must see in MSG BOX warning the user
            MessageBox.Show("There is a model opened. Please manually close it first.", "Import Model", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            EnableMainForm()
            'And return - with no import
            Exit Sub
        End If

        Form1.Refresh()
        Me.Refresh()

        OpenFileDialog1.InitialDirectory = DATA_DIR
        OpenFileDialog1.FileName = FILE_NAME
        If LegacyCheckbox.Checked = True Then
            OpenFileDialog1.Filter = "R/C Building data files (*.rcb)|*.rcb"
        Else
            OpenFileDialog1.Filter = "RCB data files (*.rcbx)|*.rcbx"
        End If
        ' The filter string always holds a single entry, so index 1 is the only valid choice.
        OpenFileDialog1.FilterIndex = 1


        ' Any result other than Cancel counts as a chosen file.
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            'Exit the button
            EnableMainForm()
            Exit Sub
        Else
            'Save the file name
            Dim RCBFile As String = OpenFileDialog1.FileName

            'Save the input (*.rcb, *.rcbx) in this variable
            OpenFilterIndex = OpenFileDialog1.FilterIndex

            'BuildingError receives the result of the import. 0 means no error
            Dim BuildingError As Integer = 0
            'start the first transaction
            Dim t3 As Autodesk.Revit.DB.Transaction = New Autodesk.Revit.DB.Transaction(Command.rvtDoc.Document, "BuildingTransactionBug")
            ' Started before the file is read, so a thrown exception can undo reading and element
            ' creation together.
            t3.Start()

            Try


                If LegacyCheckbox.Checked = True Then
                    'Import Legacy R/C Building data file - for R/C Buildings for Revit up to version 2009
                    ImportRCBuildingDataFile(RCBFile, BuildingError)
                Else
                    'Import primary R/C Building data file - for R/C Buildings for Revit 2016 or highers
                    ImportRCBDatafile_2016(RCBFile, BuildingError)
                End If


                ' A nonzero code skips element creation and rolls back what the reader made.
                If BuildingError = 0 Then
                    'Create the Revit R/C Building (Buildings, Levels, StoryWalls, Floor, Columns, StructuralLocal, MEP groups)
                    Await Module_RCBuilding.CreateElements_fromRCBuilding()
                Else
                    t3.RollBack()
                End If


            Catch ex As Exception
                EnableMainForm()


                Form1.ErrorReportButton.Visible = False

                'We have generated an exception... but what we create thanks to the RCB geometry generation? -> RollBack
                t3.RollBack()
                MessageBox.Show(ex.Message)

            End Try

            ' After a rollback the status is no longer Started, so only the non-exception path
            ' commits.
            If t3.GetStatus() = TransactionStatus.Started Then
                t3.Commit()
            End If

            Form1.ErrorReportButton.Visible = False
            EnableMainForm()

        End If
    End Sub

End Class
