''' <summary>
''' Asks the name of a trend view (frmTrend.RenameView, when a new view closes). Viewname holds the
''' name shown on opening and the name entered on OK; Cancel gives an empty name.
''' </summary>
Public Class frmRenameView
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Viewname() As String
        Get
            ' Escape also gives Cancel, since CancelButton is btnCancel.
            If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then Return ""
            ' Trimmed, so a name of only spaces comes back empty, the same as a cancelled dialog.
            Return txtName.Text.Trim()
        End Get
        Set(ByVal value As String)
            txtName.Text = value
        End Set
    End Property

    Private Sub InitializeComponent()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.lblName.SetBounds(12, 12, 260, 16)
        Me.lblName.Text = "Name of this trend view:"
        Me.txtName.SetBounds(12, 32, 260, 20)
        Me.btnOK.SetBounds(116, 64, 75, 24)
        Me.btnOK.Text = "OK"
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCancel.SetBounds(197, 64, 75, 24)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 100)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblName, Me.txtName, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "BioCommand Trend View"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
