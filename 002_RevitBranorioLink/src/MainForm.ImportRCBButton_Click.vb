' Handles the import button by refusing to run while any model is read or open, then asking for a
' data file whose extension depends on LegacyCheckbox and reading it with the matching reader
' inside one Revit transaction. The reader reports through nStatus, and zero leads on to
' CreateElements_fromRCBuilding, which builds elements inside that same open transaction. A
' nonzero status or an exception rolls back everything done so far. The main form stays disabled
' for the whole operation and is re-enabled on cancel, on error and at the end.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI

Partial Public Class MainForm

    ''' <summary>
    ''' Async Sub because it is an event handler, and the Await on element creation lets the form
    ''' keep repainting while elements are built.
    ''' </summary>
    Private Async Sub ImportRCBButton_ClickAsync(sender As Object, e As EventArgs) Handles ImportRCBButton.Click
        If isAnymodelSucceffulyRead() OrElse isAnyREVITModelsOpened() Then
            MessageBox.Show("There is a model opened. Please manually close it first.", "Import Model", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else

            Form1.Refresh()
            Me.Refresh()


            Me.DisableMainForm()

            Me.OpenFileDialog1.InitialDirectory = Module_Declaration.DATA_DIR
            Me.OpenFileDialog1.FileName = Module_Declaration.FILE_NAME

            ' The same checkbox later picks the reader, so the offered extension and the reader
            ' used always match: .rcb with the legacy reader, .rcbx otherwise.
            If LegacyCheckbox.Checked Then
                Me.OpenFileDialog1.Filter = "R/C Building data files (*.rcb)|*.rcb"
            Else
                Me.OpenFileDialog1.Filter = "RCB data files (*.rcbx)|*.rcbx"
            End If

            Me.OpenFileDialog1.FilterIndex = 1

            If Me.OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then

                Me.EnableMainForm()
                Exit Sub
            Else


                Dim strFileName As String = Me.OpenFileDialog1.FileName
                Me.OpenFilterIndex = Me.OpenFileDialog1.FilterIndex

                Dim nStatus As Integer = 0

                ' The reader's changes and the element creation both go into this one transaction,
                ' so a single rollback undoes both together.
                Dim t As New Transaction(Command.rvtDoc.Document, "BuildingTransactionBug")
                t.Start()

                Try
                    If LegacyCheckbox.Checked Then
                        '2009 version
                        ImportRCBuildingDataFile(strFileName, nStatus)

                    Else
                        '-----------------------
                        'below are functions for reading *.rcbx file created after 2015 version
                        '2016 is the first version where the *.rcbx is fully implemented

                        ImportRCBDataFile_2016(strFileName, nStatus)
                    End If

                    '--------------------------------
                    'Evaluating the results
                    If nStatus <> 0 Then
                        ' A nonzero status skips element creation and rolls back what the reader
                        ' made, such as the levels.
                        t.RollBack()
                        Exit Try
                    End If

                    Await CreateElements_fromRCBuilding()
                Catch ex As Exception

                    Me.EnableMainForm()

                    t.RollBack()
                    MessageBox.Show(ex.Message)
                End Try

                ' After either rollback path the status is no longer Started, so a rejected or
                ' failed import commits nothing and only a clean run commits.
                If t.GetStatus() = TransactionStatus.Started Then
                    t.Commit()
                End If

                ' Reached on success and on failure alike, so the form is always usable again
                ' afterwards.
                Form1.ErrorReportButton.Visible = False
                Me.EnableMainForm()
            End If

        End If
    End Sub
End Class
