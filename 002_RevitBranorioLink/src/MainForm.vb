' Imports the chosen RCB data file into the active Revit document from the main form. The click
' handler refuses to start while a model is already read or open. Otherwise it locks the form and
' lets the user pick either a legacy .rcb file or a .rcbx file. It then reads the file and builds
' elements inside one Revit transaction. The transaction is committed only when the reader's error
' count stays zero and nothing throws; otherwise it is rolled back. DisableMainForm and
' EnableMainForm bracket the run, and each path after the form is locked ends in EnableMainForm.
Imports System.Runtime.Remoting
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Async Sub ImportRCBFileButton_Click(sender As Object, e As EventArgs)
        ' This check comes before the form is locked, so this early exit needs no EnableMainForm.
        If isAnymodelSucceffulyRead() OrElse isAnyREVITModelsOpened() Then
            MessageBox.Show("There is a model opened. Please manually close it first.", "Import Model", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Refreshing both forms right after locking repaints the disabled controls before the
        ' modal file dialog opens.
        DisableMainForm()
        Form1.Refresh()
        Me.Refresh()
        OpenFileDialog1.InitialDirectory = DATA_DIR
        OpenFileDialog1.FileName = FILE_NAME
        ' The same checkbox chooses the filter here and the reader below, so a .rcb pick goes to
        ' ImportRCBuildingDataFile and a .rcbx pick to ImportRCBDatafile_2016.
        If LegacyCheckbox.Checked Then
            OpenFileDialog1.Filter = "R/C Building data files (*.rcb)|*.rcb"
        Else
            OpenFileDialog1.Filter = "RCB data files (*.rcbx)|*.rcbx"
        End If
        OpenFileDialog1.FilterIndex = 1
        ' Cancelling must unlock the form here, because no transaction has been started yet and
        ' nothing below runs.
        If OpenFileDialog1.ShowDialog() = DialogResult.Cancel Then
            EnableMainForm()
            Exit Sub
        End If
        Dim selectedFileName = OpenFileDialog1.FileName
        OpenFilterIndex = OpenFileDialog1.FilterIndex

        Dim nError = 0

        ' Start a transaction
        Dim curTransaction_1 As New Autodesk.Revit.DB.Transaction(Command.rvtDoc.Document, "BuildingTransactionBug")
        ' The transaction opens before the read, so whatever the reader and the element creators
        ' write to the document is committed or undone as one unit.
        curTransaction_1.Start()

        Try
            If LegacyCheckbox.Checked Then
                ImportRCBuildingDataFile(selectedFileName, nError)
            Else
                ImportRCBDatafile_2016(selectedFileName, nError)
            End If
            ' A nonzero reader error skips element creation, and what the reader made is rolled
            ' back below.
            If Not nError = 0 Then GoTo DONE
            '--------------------------------------------------------------------------------------------
            '   Create elements
            '--------------------------------------------------------------------------------------------
            Await CreateElements_fromRCBuilding()
' CreateElements_fromRCBuilding contains no Await of its own, so it runs to completion
' synchronously before control reaches this label.
DONE:
            '--------------------------------------------------------------------------------------------
            '  End transaction
            '--------------------------------------------------------------------------------------------
            ' End the transaction
            If nError = 0 Then curTransaction_1.Commit() Else curTransaction_1.RollBack()
        Catch ex As Exception
            ' An exception from the reader or from element creation rolls back the whole
            ' transaction; execution then continues after the Try, so EnableMainForm runs again
            ' below.
            EnableMainForm()
            Form1.ErrorReportButton.Visible = False
            curTransaction_1.RollBack()
            MessageBox.Show(ex.Message)
        End Try

        Form1.ErrorReportButton.Visible = False

        EnableMainForm()
    End Sub

    ''' <summary>
    ''' The FilterIndex the file dialog returned for the last import.
    ''' </summary>
    Public OpenFilterIndex As Integer

    ''' <summary>
    ''' Locks the import button and the options while an import runs; EnableMainForm unlocks them.
    ''' </summary>
    Public Sub DisableMainForm()
        ImportRCBButton.Enabled = False
        GroupBox1.Enabled = False
    End Sub

    Public Sub EnableMainForm()
        ImportRCBButton.Enabled = True
        GroupBox1.Enabled = True
    End Sub

End Class
