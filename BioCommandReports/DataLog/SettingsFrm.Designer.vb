Namespace Global.DataLog

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class SettingsFrm
        Inherits System.Windows.Forms.Form

        Private Sub InitializeComponent()
            Me.LabelStart = New System.Windows.Forms.Label()
            Me.DateTimePickerStart = New System.Windows.Forms.DateTimePicker()
            Me.LabelEnd = New System.Windows.Forms.Label()
            Me.DateTimePickerEnd = New System.Windows.Forms.DateTimePicker()
            Me.GroupBoxFormat = New System.Windows.Forms.GroupBox()
            Me.RadioButtonEFT = New System.Windows.Forms.RadioButton()
            Me.RadioButtonMilitary = New System.Windows.Forms.RadioButton()
            Me.RadioButtonNumeric = New System.Windows.Forms.RadioButton()
            Me.ButtonOK = New System.Windows.Forms.Button()
            Me.GroupBoxFormat.SuspendLayout()
            Me.SuspendLayout()
            '
            'LabelStart
            '
            Me.LabelStart.AutoSize = True
            Me.LabelStart.Location = New System.Drawing.Point(12, 18)
            Me.LabelStart.Name = "LabelStart"
            Me.LabelStart.Text = "Start time"
            '
            'DateTimePickerStart
            '
            Me.DateTimePickerStart.CustomFormat = "yyyy-MM-dd HH:mm:ss"
            Me.DateTimePickerStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
            Me.DateTimePickerStart.Location = New System.Drawing.Point(110, 14)
            Me.DateTimePickerStart.Name = "DateTimePickerStart"
            Me.DateTimePickerStart.Size = New System.Drawing.Size(200, 26)
            '
            'LabelEnd
            '
            Me.LabelEnd.AutoSize = True
            Me.LabelEnd.Location = New System.Drawing.Point(12, 54)
            Me.LabelEnd.Name = "LabelEnd"
            Me.LabelEnd.Text = "End time"
            '
            'DateTimePickerEnd
            '
            Me.DateTimePickerEnd.CustomFormat = "yyyy-MM-dd HH:mm:ss"
            Me.DateTimePickerEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
            Me.DateTimePickerEnd.Location = New System.Drawing.Point(110, 50)
            Me.DateTimePickerEnd.Name = "DateTimePickerEnd"
            Me.DateTimePickerEnd.ShowCheckBox = True
            Me.DateTimePickerEnd.Size = New System.Drawing.Size(200, 26)
            '
            'GroupBoxFormat
            '
            Me.GroupBoxFormat.Controls.Add(Me.RadioButtonEFT)
            Me.GroupBoxFormat.Controls.Add(Me.RadioButtonMilitary)
            Me.GroupBoxFormat.Controls.Add(Me.RadioButtonNumeric)
            Me.GroupBoxFormat.Location = New System.Drawing.Point(12, 88)
            Me.GroupBoxFormat.Name = "GroupBoxFormat"
            Me.GroupBoxFormat.Size = New System.Drawing.Size(298, 110)
            Me.GroupBoxFormat.Text = "Time format"
            '
            'RadioButtonEFT
            '
            Me.RadioButtonEFT.AutoSize = True
            Me.RadioButtonEFT.Location = New System.Drawing.Point(12, 24)
            Me.RadioButtonEFT.Name = "RadioButtonEFT"
            Me.RadioButtonEFT.Text = "Date and time"
            '
            'RadioButtonMilitary
            '
            Me.RadioButtonMilitary.AutoSize = True
            Me.RadioButtonMilitary.Location = New System.Drawing.Point(12, 50)
            Me.RadioButtonMilitary.Name = "RadioButtonMilitary"
            Me.RadioButtonMilitary.Text = "EFT (h:mm:ss)"
            '
            'RadioButtonNumeric
            '
            Me.RadioButtonNumeric.AutoSize = True
            Me.RadioButtonNumeric.Location = New System.Drawing.Point(12, 76)
            Me.RadioButtonNumeric.Name = "RadioButtonNumeric"
            Me.RadioButtonNumeric.Text = "EFT (decimal hours)"
            '
            'ButtonOK
            '
            Me.ButtonOK.Location = New System.Drawing.Point(222, 210)
            Me.ButtonOK.Name = "ButtonOK"
            Me.ButtonOK.Size = New System.Drawing.Size(88, 30)
            Me.ButtonOK.Text = "OK"
            '
            'SettingsFrm
            '
            Me.AcceptButton = Me.ButtonOK
            Me.ClientSize = New System.Drawing.Size(324, 252)
            Me.Controls.Add(Me.LabelStart)
            Me.Controls.Add(Me.DateTimePickerStart)
            Me.Controls.Add(Me.LabelEnd)
            Me.Controls.Add(Me.DateTimePickerEnd)
            Me.Controls.Add(Me.GroupBoxFormat)
            Me.Controls.Add(Me.ButtonOK)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "SettingsFrm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.GroupBoxFormat.ResumeLayout(False)
            Me.GroupBoxFormat.PerformLayout()
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

        Friend WithEvents LabelStart As System.Windows.Forms.Label
        Friend WithEvents DateTimePickerStart As System.Windows.Forms.DateTimePicker
        Friend WithEvents LabelEnd As System.Windows.Forms.Label
        Friend WithEvents DateTimePickerEnd As System.Windows.Forms.DateTimePicker
        Friend WithEvents GroupBoxFormat As System.Windows.Forms.GroupBox
        Friend WithEvents RadioButtonEFT As System.Windows.Forms.RadioButton
        Friend WithEvents RadioButtonMilitary As System.Windows.Forms.RadioButton
        Friend WithEvents RadioButtonNumeric As System.Windows.Forms.RadioButton
        Friend WithEvents ButtonOK As System.Windows.Forms.Button
    End Class

End Namespace
