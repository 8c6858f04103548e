Partial Class frmTrend
    Inherits System.Windows.Forms.Form

    'Creates the form's controls in their plainest places; frmTrend_Resize and SetGraphWidth/Height arrange them.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.cmbTmMode = New System.Windows.Forms.ComboBox()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnPrint = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.picClose = New System.Windows.Forms.PictureBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblEFTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblEvDesc = New System.Windows.Forms.Label()
        Me.picLine1 = New System.Windows.Forms.PictureBox()
        Me.picLine2 = New System.Windows.Forms.PictureBox()
        Me.picLine3 = New System.Windows.Forms.PictureBox()
        Me.picLine4 = New System.Windows.Forms.PictureBox()
        Me.lblEFT = New System.Windows.Forms.Label()
        Me.txtEFT = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnLp0 = New System.Windows.Forms.Button()
        Me.btnLp1 = New System.Windows.Forms.Button()
        Me.btnLp2 = New System.Windows.Forms.Button()
        Me.btnLp3 = New System.Windows.Forms.Button()
        Me.btnLp4 = New System.Windows.Forms.Button()
        Me.btnLp5 = New System.Windows.Forms.Button()
        Me.btnLp6 = New System.Windows.Forms.Button()
        Me.btnLp7 = New System.Windows.Forms.Button()
        Me.txtPV0 = New System.Windows.Forms.TextBox()
        Me.txtPV1 = New System.Windows.Forms.TextBox()
        Me.txtPV2 = New System.Windows.Forms.TextBox()
        Me.txtPV3 = New System.Windows.Forms.TextBox()
        Me.txtPV4 = New System.Windows.Forms.TextBox()
        Me.txtPV5 = New System.Windows.Forms.TextBox()
        Me.txtPV6 = New System.Windows.Forms.TextBox()
        Me.txtPV7 = New System.Windows.Forms.TextBox()
        Me.txtSP0 = New System.Windows.Forms.TextBox()
        Me.txtSP1 = New System.Windows.Forms.TextBox()
        Me.txtSP2 = New System.Windows.Forms.TextBox()
        Me.txtSP3 = New System.Windows.Forms.TextBox()
        Me.txtSP4 = New System.Windows.Forms.TextBox()
        Me.txtSP5 = New System.Windows.Forms.TextBox()
        Me.txtSP6 = New System.Windows.Forms.TextBox()
        Me.txtSP7 = New System.Windows.Forms.TextBox()
        Me.txtOU0 = New System.Windows.Forms.TextBox()
        Me.txtOU1 = New System.Windows.Forms.TextBox()
        Me.txtOU2 = New System.Windows.Forms.TextBox()
        Me.txtOU3 = New System.Windows.Forms.TextBox()
        Me.txtOU4 = New System.Windows.Forms.TextBox()
        Me.txtOU5 = New System.Windows.Forms.TextBox()
        Me.txtOU6 = New System.Windows.Forms.TextBox()
        Me.txtOU7 = New System.Windows.Forms.TextBox()
        Me.picGraph = New System.Windows.Forms.PictureBox()
        Me.lblTm0 = New System.Windows.Forms.Label()
        Me.lblTm1 = New System.Windows.Forms.Label()
        Me.lblTm2 = New System.Windows.Forms.Label()
        Me.lblTm3 = New System.Windows.Forms.Label()
        Me.lblTm4 = New System.Windows.Forms.Label()
        Me.txtViewStart = New System.Windows.Forms.TextBox()
        Me.txtViewEnd = New System.Windows.Forms.TextBox()
        Me.HScrollBar1 = New System.Windows.Forms.HScrollBar()
        Me.btnSingle = New System.Windows.Forms.Button()
        Me.btnSummary = New System.Windows.Forms.Button()
        Me.lblSpan = New System.Windows.Forms.Label()
        Me.cmbSpan = New System.Windows.Forms.ComboBox()
        Me.btnEvent = New System.Windows.Forms.Button()
        Me.btnZoom = New System.Windows.Forms.Button()
        Me.btnZmOut = New System.Windows.Forms.Button()
        Me.btnRead = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'pnlStatus: the top bar with the time mode and the copy, print and close buttons
        '
        Me.pnlStatus.SetBounds(0, 0, 604, 30)
        Me.cmbTmMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTmMode.Items.AddRange(New Object() {"HH:MM", "Dec. Hours"})
        Me.cmbTmMode.SetBounds(8, 4, 90, 21)
        Me.btnCopy.SetBounds(304, 3, 70, 24)
        Me.btnCopy.Text = "Copy"
        Me.btnPrint.SetBounds(394, 3, 70, 24)
        Me.btnPrint.Text = "Print"
        Me.btnClose.SetBounds(480, 3, 70, 24)
        Me.btnClose.Text = "Close"
        Me.btnClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.picClose.Visible = False
        Me.pnlStatus.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmbTmMode, Me.btnCopy, Me.btnPrint, Me.btnClose, Me.picClose})
        '
        'StatusStrip1: the elapsed fermentation time
        '
        Me.StatusStrip1.Items.Add(Me.lblEFTime)
        Me.lblEFTime.Text = "EFT:"
        '
        'Event description, read and zoom overlays
        '
        Me.lblEvDesc.AutoSize = True
        Me.lblEvDesc.BackColor = System.Drawing.SystemColors.Info
        Me.lblEvDesc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblEvDesc.Visible = False
        For Each loLine As System.Windows.Forms.PictureBox In New System.Windows.Forms.PictureBox() {Me.picLine1, Me.picLine2, Me.picLine3, Me.picLine4}
            loLine.BackColor = System.Drawing.Color.Black
            loLine.Size = New System.Drawing.Size(1, 1)
            loLine.Visible = False
        Next
        Me.lblEFT.AutoSize = True
        Me.lblEFT.Location = New System.Drawing.Point(8, 290)
        Me.lblEFT.Visible = False
        Me.txtEFT.SetBounds(61, 287, 50, 20)
        Me.txtEFT.ReadOnly = True
        Me.txtEFT.Visible = False
        '
        'Loop buttons and their PV, SP and OU boxes (frmTrend_Resize sets their Left and Width)
        '
        Me.Label1.SetBounds(8, 38, 60, 16)
        Me.Label2.SetBounds(8, 61, 60, 16)
        Me.Label3.SetBounds(8, 81, 60, 16)
        Me.Label4.SetBounds(8, 101, 60, 16)
        Dim liX As Integer
        Dim loBtn() As System.Windows.Forms.Button = {Me.btnLp0, Me.btnLp1, Me.btnLp2, Me.btnLp3, Me.btnLp4, Me.btnLp5, Me.btnLp6, Me.btnLp7}
        Dim loPV() As System.Windows.Forms.TextBox = {Me.txtPV0, Me.txtPV1, Me.txtPV2, Me.txtPV3, Me.txtPV4, Me.txtPV5, Me.txtPV6, Me.txtPV7}
        Dim loSP() As System.Windows.Forms.TextBox = {Me.txtSP0, Me.txtSP1, Me.txtSP2, Me.txtSP3, Me.txtSP4, Me.txtSP5, Me.txtSP6, Me.txtSP7}
        Dim loOU() As System.Windows.Forms.TextBox = {Me.txtOU0, Me.txtOU1, Me.txtOU2, Me.txtOU3, Me.txtOU4, Me.txtOU5, Me.txtOU6, Me.txtOU7}
        For liX = 0 To 7
            loBtn(liX).SetBounds(70 + liX * 66, 34, 66, 22)
            loBtn(liX).ForeColor = System.Drawing.Color.White
            loPV(liX).SetBounds(70 + liX * 66, 58, 66, 20)
            loSP(liX).SetBounds(70 + liX * 66, 78, 66, 20)
            loOU(liX).SetBounds(70 + liX * 66, 98, 66, 20)
            loPV(liX).TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            loSP(liX).TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            loOU(liX).TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Next
        '
        'picGraph and its time axis (SetGraphWidth and SetGraphHeight place them)
        '
        Me.picGraph.BackColor = System.Drawing.Color.White
        Me.picGraph.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picGraph.SetBounds(61, 140, 535, 120)
        Dim loTm() As System.Windows.Forms.Label = {Me.lblTm0, Me.lblTm1, Me.lblTm2, Me.lblTm3, Me.lblTm4}
        For liX = 0 To 4
            loTm(liX).AutoSize = True
            loTm(liX).Location = New System.Drawing.Point(61 + liX * 130, 268)
        Next
        Me.txtViewStart.SetBounds(59, 265, 40, 20)
        Me.txtViewEnd.SetBounds(560, 265, 40, 20)
        Me.HScrollBar1.SetBounds(61, 287, 535, 17)
        '
        'Buttons along the bottom (frmTrend_Resize sets their Top, Left and Width)
        '
        Me.btnSingle.SetBounds(8, 315, 80, 24)
        Me.btnSummary.SetBounds(92, 315, 80, 24)
        Me.lblSpan.SetBounds(176, 319, 36, 16)
        Me.cmbSpan.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSpan.Items.AddRange(New Object() {"1", "2", "4", "8", "12", "24", "48"})
        Me.cmbSpan.SetBounds(212, 315, 50, 21)
        Me.btnEvent.SetBounds(268, 315, 80, 24)
        Me.btnZmOut.SetBounds(352, 315, 80, 24)
        Me.btnZoom.SetBounds(436, 315, 80, 24)
        Me.btnRead.SetBounds(520, 315, 80, 24)
        For Each loMode As System.Windows.Forms.Button In New System.Windows.Forms.Button() {Me.btnZoom, Me.btnRead}
            loMode.BackColor = System.Drawing.Color.MediumBlue
            loMode.ForeColor = System.Drawing.Color.White
        Next
        '
        'frmTrend
        '
        Me.ClientSize = New System.Drawing.Size(604, 371)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblEvDesc, Me.picLine1, Me.picLine2, Me.picLine3, Me.picLine4, Me.lblEFT, Me.txtEFT, Me.pnlStatus, Me.StatusStrip1})
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Label2, Me.Label3, Me.Label4})
        Me.Controls.AddRange(loBtn)
        Me.Controls.AddRange(loPV)
        Me.Controls.AddRange(loSP)
        Me.Controls.AddRange(loOU)
        Me.Controls.AddRange(loTm)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtViewStart, Me.txtViewEnd, Me.picGraph, Me.HScrollBar1, Me.btnSingle, Me.btnSummary, Me.lblSpan, Me.cmbSpan, Me.btnEvent, Me.btnZoom, Me.btnZmOut, Me.btnRead})
        Me.Name = "frmTrend"
        Me.Text = "Trend"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnLp0 As System.Windows.Forms.Button
    Friend WithEvents txtPV0 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP0 As System.Windows.Forms.TextBox
    Friend WithEvents txtOU0 As System.Windows.Forms.TextBox
    Friend WithEvents txtOU1 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP1 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV1 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp1 As System.Windows.Forms.Button
    Friend WithEvents txtOU3 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP3 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV3 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp3 As System.Windows.Forms.Button
    Friend WithEvents txtOU2 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP2 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV2 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp2 As System.Windows.Forms.Button
    Friend WithEvents txtOU7 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP7 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV7 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp7 As System.Windows.Forms.Button
    Friend WithEvents txtOU6 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP6 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV6 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp6 As System.Windows.Forms.Button
    Friend WithEvents txtOU5 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP5 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV5 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp5 As System.Windows.Forms.Button
    Friend WithEvents txtOU4 As System.Windows.Forms.TextBox
    Friend WithEvents txtSP4 As System.Windows.Forms.TextBox
    Friend WithEvents txtPV4 As System.Windows.Forms.TextBox
    Friend WithEvents btnLp4 As System.Windows.Forms.Button
    Friend WithEvents picGraph As System.Windows.Forms.PictureBox
    Friend WithEvents HScrollBar1 As System.Windows.Forms.HScrollBar
    Friend WithEvents lblTm0 As System.Windows.Forms.Label
    Friend WithEvents lblTm1 As System.Windows.Forms.Label
    Friend WithEvents lblTm2 As System.Windows.Forms.Label
    Friend WithEvents lblTm3 As System.Windows.Forms.Label
    Friend WithEvents lblTm4 As System.Windows.Forms.Label
    Friend WithEvents btnSingle As System.Windows.Forms.Button
    Friend WithEvents btnSummary As System.Windows.Forms.Button
    Friend WithEvents lblSpan As System.Windows.Forms.Label
    Friend WithEvents btnZoom As System.Windows.Forms.Button
    Friend WithEvents cmbSpan As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTmMode As System.Windows.Forms.ComboBox
    Friend WithEvents btnZmOut As System.Windows.Forms.Button
    Friend WithEvents btnRead As System.Windows.Forms.Button
    Friend WithEvents picLine1 As System.Windows.Forms.PictureBox
    Friend WithEvents picLine2 As System.Windows.Forms.PictureBox
    Friend WithEvents picLine3 As System.Windows.Forms.PictureBox
    Friend WithEvents picLine4 As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblEFT As System.Windows.Forms.Label
    Friend WithEvents txtEFT As System.Windows.Forms.TextBox
    Friend WithEvents txtViewStart As Windows.Forms.TextBox
    Friend WithEvents txtViewEnd As Windows.Forms.TextBox
End Class
