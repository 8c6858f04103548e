''' <summary>
''' Asks the description of a user event (frmTrend.btnEvent_Click); OK hands it on in
''' EventDescription, Cancel leaves DialogResult Cancel.
''' </summary>
Public Class frmEnterEv
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads and writes the textbox directly, so the text can still be read after ShowDialog
    ''' returns, provided the form is not yet disposed; the box is multiline, so entered line breaks
    ''' are kept.
    ''' </summary>
    Public Property EventDescription() As String
        Get
            Return txtDesc.Text
        End Get
        Set(ByVal value As String)
            txtDesc.Text = value
        End Set
    End Property

    Private Sub InitializeComponent()
        Me.lblDesc = New System.Windows.Forms.Label()
        Me.txtDesc = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.lblDesc.SetBounds(12, 12, 300, 16)
        Me.lblDesc.Text = "Event description:"
        Me.txtDesc.Multiline = True
        Me.txtDesc.SetBounds(12, 32, 300, 60)
        Me.btnOK.SetBounds(156, 104, 75, 24)
        Me.btnOK.Text = "OK"
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCancel.SetBounds(237, 104, 75, 24)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(324, 140)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblDesc, Me.txtDesc, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add User Event"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
