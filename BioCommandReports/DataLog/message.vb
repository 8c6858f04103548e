Imports QuavovexEventLogger

Namespace Global.DataLog

    ''' <summary>
    ''' A small window that tells the user what the program is doing. It stays until its caller closes it, or
    ''' closes itself after the given number of seconds when that is above 0.
    ''' </summary>
    Public Class message
        Inherits System.Windows.Forms.Form

        Private ReadOnly errorLogger As QUAVOVEXEventLogger
        Private WithEvents CloseTimer As System.Windows.Forms.Timer

        Public Sub New(text As String, seconds As Integer, errLog As QUAVOVEXEventLogger)
            errorLogger = errLog
            Dim label As New System.Windows.Forms.Label With {
                .Text = text, .Dock = System.Windows.Forms.DockStyle.Fill,
                .TextAlign = System.Drawing.ContentAlignment.MiddleCenter}
            Controls.Add(label)
            Me.Text = "BioCommand"
            ClientSize = New System.Drawing.Size(420, 90)
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            ControlBox = False
            If seconds > 0 Then
                CloseTimer = New System.Windows.Forms.Timer With {.Interval = seconds * 1000, .Enabled = True}
            End If
        End Sub

        Private Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles CloseTimer.Tick
            Try
                CloseTimer.Stop()
                Close()
            Catch ex As Exception
                errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "message.CloseTimer_Tick -  " & ex.ToString())
            End Try
        End Sub
    End Class

End Namespace
