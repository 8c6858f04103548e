''' <summary>
''' The small window clsBatchDataLogger shows while it releases shut-down loops from supervisory
''' control (ReleaseOverrides shows, refreshes and closes it).
''' </summary>
Public Class frmProgress
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        Label1 = New System.Windows.Forms.Label
        Label1.Dock = DockStyle.Fill
        Label1.TextAlign = ContentAlignment.MiddleCenter
        Label1.Text = "Releasing shutdown loops from supervisory control, please wait..."
        Controls.Add(Label1)
        ClientSize = New Size(360, 80)
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "BioCommand Loops Release"
    End Sub
End Class
