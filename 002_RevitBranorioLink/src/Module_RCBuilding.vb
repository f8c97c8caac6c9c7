' Loads Revit model data into Form1 for the chosen export type. The RC building type fills the
' level list, then reads load cases and combinations, then structural elements, updating the
' status label between steps. Other types read only load cases.
Imports RevitBranorioLink.Module_Declaration

Partial Module Module_RCBuilding


    Sub REVITModelInformation(itype As ExportImportType)
        ' Called first so both branches work with the settings for itype.
        SetVariables(itype)

        If itype = ExportImportType.RCBuilding Then

            Form1.ProgressBar1.Visible = True : Form1.Label4.Text = "" : Form1.Refresh()
            Form1.Label4.Text = " Read level data..." : Form1.Label4.Refresh()
            Form1.ProgressBar1.Visible = False
            Form1.ProgressBar1.Value = 0 : Form1.Label4.Text = ""

            PopulateRLEVEL()
            ' Levels are 1-based up to NLEVEL as set by PopulateRLEVEL, so zero levels adds
            ' nothing.
            For I = 1 To NLEVEL
                Form1.LevelToExportComboBox.Items.Add(" " & (LEVELS(I).Name))
            Next
            Form1.Refresh()

            Form1.RichTextBox1.Text = "" : Form1.Label4.Text = "Read load cases / load combinations"
            Form1.Label4.Refresh()
            GetLoadCaseCombination_fromREVIT(LCASE_MAX_RCBuilding)
            Form1.Refresh()

            Form1.RichTextBox1.Text = "" : Form1.Label4.Text = ""

            '---------------Read General inf and Structural members info--------------------
            If SHOW_FORM_TYPE = 1 Then
                Form1.ProgressBar1.Visible = True : Form1.ProgressBar1.Value = 0 : Form1.Label4.Text = " Read structural element data..." : Form1.Label4.Refresh()
            Else
                ' Any SHOW_FORM_TYPE other than 1 hides the export button instead of showing
                ' progress.
                Form1.ExportToRCBButton.Visible = False
            End If

            Form1.GetRevitModelElements()

            Form1.ProgressBar1.Visible = False
            Form1.ProgressBar1.Value = 0 : Form1.Label4.Text = ""


        Else
            ' Reads only load cases and combinations, capped by the slab limit instead of the
            ' building one.
            GetLoadCaseCombination_fromREVIT(LCASE_MAX_SLABS4)

        End If

    End Sub

End Module
