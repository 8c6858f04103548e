<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmReport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LabelBatchName = New System.Windows.Forms.Label()
        Me.ComboBoxBatchName = New System.Windows.Forms.ComboBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ButtonDisplayReport = New System.Windows.Forms.Button()
        Me.ButtonDisplayTrend = New System.Windows.Forms.Button()
        Me.CrystalReportViewer1 = New CrystalDecisions.Windows.Forms.CrystalReportViewer()
        Me.CrystalReport11 = New CrystalReportDisplayPV()
        Me.CrystalReportMain1 = New CrystalReportMain()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelBatchName
        '
        Me.LabelBatchName.AutoSize = True
        Me.LabelBatchName.Location = New System.Drawing.Point(264, 37)
        Me.LabelBatchName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelBatchName.Name = "LabelBatchName"
        Me.LabelBatchName.Size = New System.Drawing.Size(97, 20)
        Me.LabelBatchName.TabIndex = 1
        Me.LabelBatchName.Text = "Batch Name"
        '
        'ComboBoxBatchName
        '
        Me.ComboBoxBatchName.FormattingEnabled = True
        Me.ComboBoxBatchName.Location = New System.Drawing.Point(372, 32)
        Me.ComboBoxBatchName.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ComboBoxBatchName.Name = "ComboBoxBatchName"
        Me.ComboBoxBatchName.Size = New System.Drawing.Size(180, 28)
        Me.ComboBoxBatchName.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.Color.OldLace
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonDisplayReport)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonDisplayTrend)
        Me.SplitContainer1.Panel1.Controls.Add(Me.LabelBatchName)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ComboBoxBatchName)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.CrystalReportViewer1)
        Me.SplitContainer1.Size = New System.Drawing.Size(1188, 871)
        Me.SplitContainer1.SplitterDistance = 83
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 2
        '
        'ButtonDisplayReport
        '
        Me.ButtonDisplayReport.Location = New System.Drawing.Point(594, 32)
        Me.ButtonDisplayReport.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ButtonDisplayReport.Name = "ButtonDisplayReport"
        Me.ButtonDisplayReport.Size = New System.Drawing.Size(146, 35)
        Me.ButtonDisplayReport.TabIndex = 1
        Me.ButtonDisplayReport.Text = "Display Report"
        Me.ButtonDisplayReport.UseVisualStyleBackColor = True
        '
        'ButtonDisplayTrend
        '
        Me.ButtonDisplayTrend.Location = New System.Drawing.Point(778, 29)
        Me.ButtonDisplayTrend.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ButtonDisplayTrend.Name = "ButtonDisplayTrend"
        Me.ButtonDisplayTrend.Size = New System.Drawing.Size(138, 35)
        Me.ButtonDisplayTrend.TabIndex = 2
        Me.ButtonDisplayTrend.Text = "Display Trend"
        Me.ButtonDisplayTrend.UseVisualStyleBackColor = True
        '
        'CrystalReportViewer1
        '
        Me.CrystalReportViewer1.ActiveViewIndex = -1
        Me.CrystalReportViewer1.AutoScroll = True
        Me.CrystalReportViewer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CrystalReportViewer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.CrystalReportViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CrystalReportViewer1.Location = New System.Drawing.Point(0, 0)
        Me.CrystalReportViewer1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CrystalReportViewer1.Name = "CrystalReportViewer1"
        Me.CrystalReportViewer1.SelectionFormula = ""
        Me.CrystalReportViewer1.ShowGroupTreeButton = False
        Me.CrystalReportViewer1.ShowLogo = False
        Me.CrystalReportViewer1.ShowParameterPanelButton = False
        Me.CrystalReportViewer1.Size = New System.Drawing.Size(1188, 782)
        Me.CrystalReportViewer1.TabIndex = 0
        Me.CrystalReportViewer1.ToolPanelView = CrystalDecisions.Windows.Forms.ToolPanelViewType.None
        Me.CrystalReportViewer1.ToolPanelWidth = 300
        Me.CrystalReportViewer1.ViewTimeSelectionFormula = ""
        '
        'FrmReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1188, 871)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "FrmReport"
        Me.Text = "BioCommand Batch Reporting Tool"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CrystalReportViewer1 As CrystalDecisions.Windows.Forms.CrystalReportViewer
    Friend WithEvents CrystalReport11 As CrystalReportDisplayPV
    Friend WithEvents LabelBatchName As System.Windows.Forms.Label
    Friend WithEvents ComboBoxBatchName As System.Windows.Forms.ComboBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ButtonDisplayTrend As System.Windows.Forms.Button
    Friend WithEvents CrystalReportMain1 As CrystalReportMain
    Friend WithEvents ButtonDisplayReport As System.Windows.Forms.Button

End Class
