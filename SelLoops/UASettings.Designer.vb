<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UASettings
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
        Me.LblEqpName = New System.Windows.Forms.Label()
        Me.TxtEqpName = New System.Windows.Forms.TextBox()
        Me.ServerGroupBox = New System.Windows.Forms.GroupBox()
        Me.TxtEndPointUrl = New System.Windows.Forms.TextBox()
        Me.LblEndpointUrl = New System.Windows.Forms.Label()
        Me.GrpBoxsecurity = New System.Windows.Forms.GroupBox()
        Me.CmbSecurtyMode = New System.Windows.Forms.ComboBox()
        Me.LblMsgSecurityMode = New System.Windows.Forms.Label()
        Me.CmbBoxSecurityPolicy = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GrbBoxAuthentication = New System.Windows.Forms.GroupBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.TxtPswd = New System.Windows.Forms.TextBox()
        Me.LblPswd = New System.Windows.Forms.Label()
        Me.TxtUserName = New System.Windows.Forms.TextBox()
        Me.LblUserName = New System.Windows.Forms.Label()
        Me.RdBtnAnonymous = New System.Windows.Forms.RadioButton()
        Me.tabEqType = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TxtIPaddress = New System.Windows.Forms.TextBox()
        Me.LblIP = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDesc = New System.Windows.Forms.TextBox()
        Me.ServerGroupBox.SuspendLayout()
        Me.GrpBoxsecurity.SuspendLayout()
        Me.GrbBoxAuthentication.SuspendLayout()
        Me.tabEqType.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'LblEqpName
        '
        Me.LblEqpName.AutoSize = True
        Me.LblEqpName.Location = New System.Drawing.Point(31, 24)
        Me.LblEqpName.Name = "LblEqpName"
        Me.LblEqpName.Size = New System.Drawing.Size(88, 13)
        Me.LblEqpName.TabIndex = 0
        Me.LblEqpName.Text = "Equipment Name"
        '
        'TxtEqpName
        '
        Me.TxtEqpName.Location = New System.Drawing.Point(125, 21)
        Me.TxtEqpName.Name = "TxtEqpName"
        Me.TxtEqpName.ReadOnly = True
        Me.TxtEqpName.Size = New System.Drawing.Size(184, 20)
        Me.TxtEqpName.TabIndex = 1
        '
        'ServerGroupBox
        '
        Me.ServerGroupBox.Controls.Add(Me.TxtEndPointUrl)
        Me.ServerGroupBox.Controls.Add(Me.LblEndpointUrl)
        Me.ServerGroupBox.Location = New System.Drawing.Point(15, 15)
        Me.ServerGroupBox.Name = "ServerGroupBox"
        Me.ServerGroupBox.Size = New System.Drawing.Size(427, 79)
        Me.ServerGroupBox.TabIndex = 2
        Me.ServerGroupBox.TabStop = False
        Me.ServerGroupBox.Text = "Server Information"
        '
        'TxtEndPointUrl
        '
        Me.TxtEndPointUrl.Location = New System.Drawing.Point(138, 27)
        Me.TxtEndPointUrl.Name = "TxtEndPointUrl"
        Me.TxtEndPointUrl.Size = New System.Drawing.Size(191, 20)
        Me.TxtEndPointUrl.TabIndex = 2
        '
        'LblEndpointUrl
        '
        Me.LblEndpointUrl.AutoSize = True
        Me.LblEndpointUrl.Location = New System.Drawing.Point(6, 34)
        Me.LblEndpointUrl.Name = "LblEndpointUrl"
        Me.LblEndpointUrl.Size = New System.Drawing.Size(65, 13)
        Me.LblEndpointUrl.TabIndex = 0
        Me.LblEndpointUrl.Text = "Endpoint Url"
        '
        'GrpBoxsecurity
        '
        Me.GrpBoxsecurity.Controls.Add(Me.CmbSecurtyMode)
        Me.GrpBoxsecurity.Controls.Add(Me.LblMsgSecurityMode)
        Me.GrpBoxsecurity.Controls.Add(Me.CmbBoxSecurityPolicy)
        Me.GrpBoxsecurity.Controls.Add(Me.Label1)
        Me.GrpBoxsecurity.Location = New System.Drawing.Point(15, 112)
        Me.GrpBoxsecurity.Name = "GrpBoxsecurity"
        Me.GrpBoxsecurity.Size = New System.Drawing.Size(427, 100)
        Me.GrpBoxsecurity.TabIndex = 3
        Me.GrpBoxsecurity.TabStop = False
        Me.GrpBoxsecurity.Text = "Security Settings"
        '
        'CmbSecurtyMode
        '
        Me.CmbSecurtyMode.FormattingEnabled = True
        Me.CmbSecurtyMode.Location = New System.Drawing.Point(138, 56)
        Me.CmbSecurtyMode.Name = "CmbSecurtyMode"
        Me.CmbSecurtyMode.Size = New System.Drawing.Size(191, 21)
        Me.CmbSecurtyMode.TabIndex = 6
        '
        'LblMsgSecurityMode
        '
        Me.LblMsgSecurityMode.AutoSize = True
        Me.LblMsgSecurityMode.Location = New System.Drawing.Point(6, 59)
        Me.LblMsgSecurityMode.Name = "LblMsgSecurityMode"
        Me.LblMsgSecurityMode.Size = New System.Drawing.Size(121, 13)
        Me.LblMsgSecurityMode.TabIndex = 5
        Me.LblMsgSecurityMode.Text = "Message Security Mode"
        '
        'CmbBoxSecurityPolicy
        '
        Me.CmbBoxSecurityPolicy.FormattingEnabled = True
        Me.CmbBoxSecurityPolicy.Location = New System.Drawing.Point(138, 27)
        Me.CmbBoxSecurityPolicy.Name = "CmbBoxSecurityPolicy"
        Me.CmbBoxSecurityPolicy.Size = New System.Drawing.Size(191, 21)
        Me.CmbBoxSecurityPolicy.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Security Policy"
        '
        'GrbBoxAuthentication
        '
        Me.GrbBoxAuthentication.Controls.Add(Me.RadioButton1)
        Me.GrbBoxAuthentication.Controls.Add(Me.TxtPswd)
        Me.GrbBoxAuthentication.Controls.Add(Me.LblPswd)
        Me.GrbBoxAuthentication.Controls.Add(Me.TxtUserName)
        Me.GrbBoxAuthentication.Controls.Add(Me.LblUserName)
        Me.GrbBoxAuthentication.Controls.Add(Me.RdBtnAnonymous)
        Me.GrbBoxAuthentication.Location = New System.Drawing.Point(15, 227)
        Me.GrbBoxAuthentication.Name = "GrbBoxAuthentication"
        Me.GrbBoxAuthentication.Size = New System.Drawing.Size(427, 138)
        Me.GrbBoxAuthentication.TabIndex = 4
        Me.GrbBoxAuthentication.TabStop = False
        Me.GrbBoxAuthentication.Text = "Authentication Settings"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(16, 75)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(14, 13)
        Me.RadioButton1.TabIndex = 12
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'TxtPswd
        '
        Me.TxtPswd.Location = New System.Drawing.Point(138, 84)
        Me.TxtPswd.Name = "TxtPswd"
        Me.TxtPswd.Size = New System.Drawing.Size(191, 20)
        Me.TxtPswd.TabIndex = 6
        '
        'LblPswd
        '
        Me.LblPswd.AutoSize = True
        Me.LblPswd.Location = New System.Drawing.Point(32, 91)
        Me.LblPswd.Name = "LblPswd"
        Me.LblPswd.Size = New System.Drawing.Size(53, 13)
        Me.LblPswd.TabIndex = 5
        Me.LblPswd.Text = "Password"
        '
        'TxtUserName
        '
        Me.TxtUserName.Location = New System.Drawing.Point(138, 58)
        Me.TxtUserName.Name = "TxtUserName"
        Me.TxtUserName.Size = New System.Drawing.Size(191, 20)
        Me.TxtUserName.TabIndex = 4
        '
        'LblUserName
        '
        Me.LblUserName.AutoSize = True
        Me.LblUserName.Location = New System.Drawing.Point(32, 62)
        Me.LblUserName.Name = "LblUserName"
        Me.LblUserName.Size = New System.Drawing.Size(55, 13)
        Me.LblUserName.TabIndex = 3
        Me.LblUserName.Text = "Username"
        '
        'RdBtnAnonymous
        '
        Me.RdBtnAnonymous.AutoSize = True
        Me.RdBtnAnonymous.Location = New System.Drawing.Point(16, 19)
        Me.RdBtnAnonymous.Name = "RdBtnAnonymous"
        Me.RdBtnAnonymous.Size = New System.Drawing.Size(80, 17)
        Me.RdBtnAnonymous.TabIndex = 0
        Me.RdBtnAnonymous.TabStop = True
        Me.RdBtnAnonymous.Text = "Anonymous"
        Me.RdBtnAnonymous.UseVisualStyleBackColor = True
        '
        'tabEqType
        '
        Me.tabEqType.Controls.Add(Me.TabPage1)
        Me.tabEqType.Controls.Add(Me.TabPage2)
        Me.tabEqType.Location = New System.Drawing.Point(34, 75)
        Me.tabEqType.Name = "tabEqType"
        Me.tabEqType.SelectedIndex = 0
        Me.tabEqType.Size = New System.Drawing.Size(484, 399)
        Me.tabEqType.TabIndex = 5
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.TxtIPaddress)
        Me.TabPage1.Controls.Add(Me.LblIP)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(476, 373)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Velrora "
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TxtIPaddress
        '
        Me.TxtIPaddress.Location = New System.Drawing.Point(112, 61)
        Me.TxtIPaddress.Name = "TxtIPaddress"
        Me.TxtIPaddress.Size = New System.Drawing.Size(204, 20)
        Me.TxtIPaddress.TabIndex = 1
        '
        'LblIP
        '
        Me.LblIP.AutoSize = True
        Me.LblIP.Location = New System.Drawing.Point(22, 61)
        Me.LblIP.Name = "LblIP"
        Me.LblIP.Size = New System.Drawing.Size(57, 13)
        Me.LblIP.TabIndex = 0
        Me.LblIP.Text = "IP address"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ServerGroupBox)
        Me.TabPage2.Controls.Add(Me.GrbBoxAuthentication)
        Me.TabPage2.Controls.Add(Me.GrpBoxsecurity)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(476, 373)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Third-party"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.Location = New System.Drawing.Point(358, 480)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(75, 23)
        Me.BtnOK.TabIndex = 6
        Me.BtnOK.Text = "Ok"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(439, 480)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 7
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(38, 484)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnDelete.TabIndex = 8
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(205, 480)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(75, 23)
        Me.btnTest.TabIndex = 9
        Me.btnTest.Text = "Test"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(325, 23)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 13)
        Me.lblStatus.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(31, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Description:"
        '
        'txtDesc
        '
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Control
        Me.txtDesc.Location = New System.Drawing.Point(125, 47)
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.Size = New System.Drawing.Size(297, 20)
        Me.txtDesc.TabIndex = 12
        '
        'UASettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(553, 519)
        Me.Controls.Add(Me.txtDesc)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.tabEqType)
        Me.Controls.Add(Me.TxtEqpName)
        Me.Controls.Add(Me.LblEqpName)
        Me.Name = "UASettings"
        Me.Text = "OPCUASettings"
        Me.ServerGroupBox.ResumeLayout(False)
        Me.ServerGroupBox.PerformLayout()
        Me.GrpBoxsecurity.ResumeLayout(False)
        Me.GrpBoxsecurity.PerformLayout()
        Me.GrbBoxAuthentication.ResumeLayout(False)
        Me.GrbBoxAuthentication.PerformLayout()
        Me.tabEqType.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblEqpName As System.Windows.Forms.Label
    Friend WithEvents TxtEqpName As System.Windows.Forms.TextBox
    Friend WithEvents ServerGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents LblEndpointUrl As System.Windows.Forms.Label
    Friend WithEvents TxtEndPointUrl As System.Windows.Forms.TextBox
    Friend WithEvents GrpBoxsecurity As System.Windows.Forms.GroupBox
    Friend WithEvents CmbSecurtyMode As System.Windows.Forms.ComboBox
    Friend WithEvents LblMsgSecurityMode As System.Windows.Forms.Label
    Friend WithEvents CmbBoxSecurityPolicy As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GrbBoxAuthentication As System.Windows.Forms.GroupBox
    Friend WithEvents RdBtnAnonymous As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents TxtPswd As System.Windows.Forms.TextBox
    Friend WithEvents LblPswd As System.Windows.Forms.Label
    Friend WithEvents TxtUserName As System.Windows.Forms.TextBox
    Friend WithEvents LblUserName As System.Windows.Forms.Label
    Friend WithEvents tabEqType As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TxtIPaddress As System.Windows.Forms.TextBox
    Friend WithEvents LblIP As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
End Class
