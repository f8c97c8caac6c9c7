<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ImportRCBButton = New System.Windows.Forms.Button()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.ErrorReportButton = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TextBox_RCBfile = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LegacyCheckbox = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.LineloadCheckbox = New System.Windows.Forms.CheckBox()
        Me.AreaLoadCheckbox = New System.Windows.Forms.CheckBox()
        Me.WallCheckbox = New System.Windows.Forms.CheckBox()
        Me.PointloadCheckbox = New System.Windows.Forms.CheckBox()
        Me.BeamCheckbox = New System.Windows.Forms.CheckBox()
        Me.FloorCheckbox = New System.Windows.Forms.CheckBox()
        Me.ColumnCheckbox = New System.Windows.Forms.CheckBox()
        Me.StatusStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 344)
        Me.ProgressBar1.MarqueeAnimationSpeed = 10
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(360, 12)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 4
        Me.ProgressBar1.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "R/C Building data files (*.rcb)|*.rcb"
        Me.OpenFileDialog1.FilterIndex = 0
        '
        'ImportRCBButton
        '
        Me.ImportRCBButton.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ImportRCBButton.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.ImportRCBButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ImportRCBButton.Location = New System.Drawing.Point(12, 294)
        Me.ImportRCBButton.Name = "ImportRCBButton"
        Me.ImportRCBButton.Size = New System.Drawing.Size(360, 31)
        Me.ImportRCBButton.TabIndex = 1
        Me.ImportRCBButton.Text = "Start Import"
        Me.ImportRCBButton.UseVisualStyleBackColor = False
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BackColor = System.Drawing.Color.White
        Me.RichTextBox1.Enabled = False
        Me.RichTextBox1.Location = New System.Drawing.Point(12, 362)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(360, 69)
        Me.RichTextBox1.TabIndex = 4
        Me.RichTextBox1.Text = ""
        '
        'ErrorReportButton
        '
        Me.ErrorReportButton.BackColor = System.Drawing.Color.White
        Me.ErrorReportButton.FlatAppearance.BorderSize = 0
        Me.ErrorReportButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ErrorReportButton.Image = CType(resources.GetObject("ErrorReportButton.Image"), System.Drawing.Image)
        Me.ErrorReportButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ErrorReportButton.Location = New System.Drawing.Point(12, 440)
        Me.ErrorReportButton.Name = "ErrorReportButton"
        Me.ErrorReportButton.Size = New System.Drawing.Size(97, 22)
        Me.ErrorReportButton.TabIndex = 5
        Me.ErrorReportButton.Text = "Show error(s)"
        Me.ErrorReportButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ErrorReportButton.UseVisualStyleBackColor = False
        Me.ErrorReportButton.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(44, Byte), Integer), CType(CType(52, Byte), Integer))
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 470)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(383, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.ForeColor = System.Drawing.Color.White
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(76, 17)
        Me.ToolStripStatusLabel1.Text = "Import Plug-in"
        '
        'TextBox_RCBfile
        '
        Me.TextBox_RCBfile.Enabled = False
        Me.TextBox_RCBfile.ForeColor = System.Drawing.Color.DimGray
        Me.TextBox_RCBfile.Location = New System.Drawing.Point(12, 37)
        Me.TextBox_RCBfile.Name = "TextBox_RCBfile"
        Me.TextBox_RCBfile.ReadOnly = True
        Me.TextBox_RCBfile.Size = New System.Drawing.Size(360, 20)
        Me.TextBox_RCBfile.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(12, 323)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(360, 13)
        Me.Label4.TabIndex = 24
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LegacyCheckbox)
        Me.GroupBox1.Controls.Add(Me.AreaLoadCheckbox)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.LineloadCheckbox)
        Me.GroupBox1.Controls.Add(Me.WallCheckbox)
        Me.GroupBox1.Controls.Add(Me.PointloadCheckbox)
        Me.GroupBox1.Controls.Add(Me.BeamCheckbox)
        Me.GroupBox1.Controls.Add(Me.FloorCheckbox)
        Me.GroupBox1.Controls.Add(Me.ColumnCheckbox)
        Me.GroupBox1.Controls.Add(Me.TextBox_RCBfile)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(360, 266)
        Me.GroupBox1.TabIndex = 26
        Me.GroupBox1.TabStop = False
        '
        'LegacyCheckbox
        '
        Me.LegacyCheckbox.Checked = True
        Me.LegacyCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.LegacyCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.LegacyCheckbox.Location = New System.Drawing.Point(15, 238)
        Me.LegacyCheckbox.Name = "LegacyCheckbox"
        Me.LegacyCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.LegacyCheckbox.TabIndex = 8
        Me.LegacyCheckbox.Text = "Legacy RCB file format (*.rcb)"
        Me.LegacyCheckbox.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(12, 192)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 23)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "Line load"
        '
        'LineloadCheckbox
        '
        Me.LineloadCheckbox.Checked = True
        Me.LineloadCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.LineloadCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.LineloadCheckbox.Location = New System.Drawing.Point(15, 169)
        Me.LineloadCheckbox.Name = "LineloadCheckbox"
        Me.LineloadCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.LineloadCheckbox.TabIndex = 1
        Me.LineloadCheckbox.Text = "Lineload"
        Me.LineloadCheckbox.UseVisualStyleBackColor = True
        '
        'AreaLoadCheckbox
        '
        Me.AreaLoadCheckbox.Checked = True
        Me.AreaLoadCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AreaLoadCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.AreaLoadCheckbox.Location = New System.Drawing.Point(15, 192)
        Me.AreaLoadCheckbox.Name = "AreaLoadCheckbox"
        Me.AreaLoadCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.AreaLoadCheckbox.TabIndex = 1
        Me.AreaLoadCheckbox.Text = "Area/Pressure load"
        Me.AreaLoadCheckbox.UseVisualStyleBackColor = True
        '
        'WallCheckbox
        '
        Me.WallCheckbox.Checked = True
        Me.WallCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.WallCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.WallCheckbox.Location = New System.Drawing.Point(15, 70)
        Me.WallCheckbox.Name = "WallCheckbox"
        Me.WallCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.WallCheckbox.TabIndex = 1
        Me.WallCheckbox.Text = "Wall"
        Me.WallCheckbox.UseVisualStyleBackColor = True
        '
        'PointloadCheckbox
        '
        Me.PointloadCheckbox.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.PointloadCheckbox.Checked = True
        Me.PointloadCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PointloadCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.PointloadCheckbox.Location = New System.Drawing.Point(15, 215)
        Me.PointloadCheckbox.Name = "PointloadCheckbox"
        Me.PointloadCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.PointloadCheckbox.TabIndex = 1
        Me.PointloadCheckbox.Text = "Point load"
        Me.PointloadCheckbox.UseVisualStyleBackColor = True
        '
        'BeamCheckbox
        '
        Me.BeamCheckbox.Checked = True
        Me.BeamCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.BeamCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.BeamCheckbox.Location = New System.Drawing.Point(15, 93)
        Me.BeamCheckbox.Name = "BeamCheckbox"
        Me.BeamCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.BeamCheckbox.TabIndex = 1
        Me.BeamCheckbox.Text = "Beam Schedule"
        Me.BeamCheckbox.UseVisualStyleBackColor = True
        '
        'FloorCheckbox
        '
        Me.FloorCheckbox.Checked = True
        Me.FloorCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.FloorCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.FloorCheckbox.Location = New System.Drawing.Point(15, 146)
        Me.FloorCheckbox.Name = "FloorCheckbox"
        Me.FloorCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.FloorCheckbox.TabIndex = 1
        Me.FloorCheckbox.Text = "Slab"
        Me.FloorCheckbox.UseVisualStyleBackColor = True
        '
        'ColumnCheckbox
        '
        Me.ColumnCheckbox.Checked = True
        Me.ColumnCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ColumnCheckbox.ForeColor = System.Drawing.Color.Gray
        Me.ColumnCheckbox.Location = New System.Drawing.Point(15, 116)
        Me.ColumnCheckbox.Name = "ColumnCheckbox"
        Me.ColumnCheckbox.Size = New System.Drawing.Size(332, 22)
        Me.ColumnCheckbox.TabIndex = 1
        Me.ColumnCheckbox.Text = "Column Schedule"
        Me.ColumnCheckbox.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AcceptButton = Me.ImportRCBButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(383, 492)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ErrorReportButton)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ImportRCBButton)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Branorio Import Plug-in for Autodesk Revit¨"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Public WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Public WithEvents ImportRCBButton As System.Windows.Forms.Button
    Public WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents ErrorReportButton As System.Windows.Forms.Button
    Public WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Public WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents TextBox_RCBfile As System.Windows.Forms.TextBox
    Public WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents Label9 As Label
    Public WithEvents LineloadCheckbox As CheckBox
    Public WithEvents AreaLoadCheckbox As CheckBox
    Public WithEvents WallCheckbox As CheckBox
    Public WithEvents PointloadCheckbox As CheckBox
    Public WithEvents BeamCheckbox As CheckBox
    Public WithEvents FloorCheckbox As CheckBox
    Public WithEvents ColumnCheckbox As CheckBox
    Public WithEvents LegacyCheckbox As CheckBox
End Class
