''' <summary>
''' Runs a modal dialog that edits an OPC UA connection record (UASettingsParameters) held in
''' uaParam, with two tabs that choose between an IP-address form and a full endpoint form. Load
''' copies the record into the controls. Test tries a connection and only its success enables OK. OK
''' writes the controls back and returns DialogResult.OK. The tab change handler flips LanvezaEquip
''' on the shared record as soon as the tab changes, and FormClosed restores the saved value unless
''' OK closed the dialog. Delete, once allowed, returns Abort.
''' </summary>
Public Class UASettings

    ''' <summary>
    ''' Order matters: Load selects policies by index 0 to 4 in this order.
    ''' </summary>
    Private SecurityPolicy() As String = {"None", "Basic256", "Basic256Sha256", "AES128_SHA256_RSAOAEP", "AES256_SHA256_RSAPSS"}
    Private SecurityMode() As String = {"None", "Sign", "SignAndEncrypt"}

    Private uaParam As UASettingsParameters
    ''' <summary>
    ''' Snapshot taken in New so FormClosed can undo tab-driven changes to LanvezaEquip.
    ''' </summary>
    Private origLanvezaEquip As Boolean
    Public Sub New(ByRef uaSetParam As UASettingsParameters)
        InitializeComponent()
        uaParam = uaSetParam
        origLanvezaEquip = uaParam.LanvezaEquip
        ' Delete stays hidden unless the caller calls AllowDelete before showing the dialog.
        btnDelete.Visible = False
    End Sub

    Public Sub AllowDelete()
        btnDelete.Visible = True
    End Sub

    Private Sub UASettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CmbBoxSecurityPolicy.DataSource = SecurityPolicy
        CmbSecurtyMode.DataSource = SecurityMode
        ' OK stays disabled until btnTest_Click gets a reply that has a name.
        BtnOK.Enabled = False
        TxtEqpName.Text = uaParam.EqpName
        If uaParam.LanvezaEquip Then
            tabEqType.SelectedTab = TabPage1
            TxtIPaddress.Text = Strings.Replace(Strings.Replace(uaParam.IPadd, "opc.tcp://", ""), ":4840/", "")
            TxtEndPointUrl.Text = ""
            TxtEqpName.Enabled = False
            If TxtEqpName.Text = "" Then
                ' An empty read-only name box is hidden rather than shown blank.
                TxtEqpName.Visible = False
            End If
        Else
            tabEqType.SelectedTab = TabPage2
            TxtIPaddress.Text = ""
            TxtEndPointUrl.Text = uaParam.EndPointUrl
            TxtEqpName.Enabled = True
        End If
        If uaParam.AuthAnonymous Then
            RdBtnAnonymous.Checked = True
            RadioButton1.Checked = False
            TxtUserName.Text = ""
            TxtPswd.Text = ""
        Else
            RdBtnAnonymous.Checked = False
            RadioButton1.Checked = True
            TxtUserName.Text = uaParam.UAUserName
            TxtPswd.Text = uaParam.UAPswd
        End If
        'Check Enum SecurityPolicy
        If uaParam.SecurityPolicy = "None" Then
            ' The mode chosen here is replaced below by the MsgSecurityMode lookup.
            CmbBoxSecurityPolicy.SelectedIndex = 0
            CmbSecurtyMode.SelectedIndex = 0
        ElseIf uaParam.SecurityPolicy = "Basic256" Then
            CmbBoxSecurityPolicy.SelectedIndex = 1
        ElseIf uaParam.SecurityPolicy = "Basic256Sha256" Then
            CmbBoxSecurityPolicy.SelectedIndex = 2
        ElseIf uaParam.SecurityPolicy = "AES128_SHA256_RSAOAEP" Then
            CmbBoxSecurityPolicy.SelectedIndex = 3
        ElseIf uaParam.SecurityPolicy = "AES256_SHA256_RSAPSS" Then
            CmbBoxSecurityPolicy.SelectedIndex = 4
        Else
            ' Any unrecognised or empty policy falls back to index 1, Basic256.
            CmbBoxSecurityPolicy.SelectedIndex = 1
        End If

        ' Anything other than "None" or "Sign", including an empty value, selects SignAndEncrypt.
        If uaParam.MsgSecurityMode = "None" Then
            CmbSecurtyMode.SelectedIndex = 0
        ElseIf uaParam.MsgSecurityMode = "Sign" Then
            CmbSecurtyMode.SelectedIndex = 1
        Else
            'Set initial value to SignAndEncrypt
            CmbSecurtyMode.SelectedIndex = 2
        End If


    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        uaParam.EqpName = TxtEqpName.Text
        uaParam.UADesc = txtDesc.Text
        ' On this path only the name, description and rebuilt address are saved. Endpoint,
        ' security and credential fields keep their previous values.
        If uaParam.LanvezaEquip Then
            uaParam.IPadd = "opc.tcp://" + TxtIPaddress.Text + ":4840/"
        Else
            uaParam.IPadd = ""
            uaParam.EndPointUrl = TxtEndPointUrl.Text
            uaParam.SecurityPolicy = CmbBoxSecurityPolicy.Text
            uaParam.MsgSecurityMode = CmbSecurtyMode.Text
            If RdBtnAnonymous.Checked Then
                uaParam.AuthAnonymous = True
                uaParam.UAUserName = ""
                uaParam.UAPswd = ""
            Else
                uaParam.AuthAnonymous = False
                uaParam.UAUserName = TxtUserName.Text
                uaParam.UAPswd = TxtPswd.Text
            End If
        End If
        ' Setting DialogResult on a modal form closes it. FormClosed then sees OK and keeps the
        ' new LanvezaEquip.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Closing without OK (Cancel, or the window's close box) takes back the tab's equipment-type flag.
    ''' </summary>
    Private Sub UASettings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Me.DialogResult <> DialogResult.OK Then uaParam.LanvezaEquip = origLanvezaEquip
    End Sub
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim Response As Int32
        ' vbDefaultButton2 makes No the default, so pressing Enter does not delete.
        Response = MsgBox("Are you sure you want to delete this equipment?", vbYesNo + vbDefaultButton2)
        If Response = MsgBoxResult.Yes Then       ' User chose Yes.
            ' Abort tells the caller to delete. Because it is not OK, FormClosed also restores
            ' LanvezaEquip.
            Me.DialogResult = DialogResult.Abort
        End If

    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        Dim opcuaTest As opcuaInfo

        lblStatus.Text = "Trying Connection - Please wait..."
        ' Repaints the label now, because the connection attempt below blocks the UI thread.
        lblStatus.Refresh()
        If uaParam.LanvezaEquip Then
            ' This path uses port 4840 and fixed user, security policy and mode values, not the
            ' combo boxes or credential boxes.
            opcuaTest = TryOPCUAConnection(TxtIPaddress.Text, "4840", "", "OpcUaUser", "<PASSWORD>", "BASIC256SHA256", "SignAndEncrypt")
            ' An empty Name is treated as failure. ErrReturned, when not empty, is added to the
            ' status text.
            If opcuaTest.Name <> "" Then
                lblStatus.Text = ""
                TxtEqpName.Text = opcuaTest.Name
                txtDesc.Text = opcuaTest.Desc
                BtnOK.Enabled = True
            Else
                lblStatus.Text = "Connection Failed"
                If opcuaTest.ErrReturned <> "" Then
                    lblStatus.Text = lblStatus.Text + ", Error- " + opcuaTest.ErrReturned
                End If
            End If
        Else
            ' The endpoint path passes the URL, the typed credentials and the selected combo
            ' items. On success the equipment name is taken from EndPt.
            opcuaTest = TryOPCUAConnection("", "", TxtEndPointUrl.Text, TxtUserName.Text, TxtPswd.Text, CmbBoxSecurityPolicy.SelectedItem, CmbSecurtyMode.SelectedItem)
            If opcuaTest.Name <> "" Then
                lblStatus.Text = ""
                txtDesc.Text = opcuaTest.Desc
                TxtEqpName.Text = opcuaTest.EndPt
                BtnOK.Enabled = True
            Else
                lblStatus.Text = "Connection Failed"
                If opcuaTest.ErrReturned <> "" Then
                    lblStatus.Text = lblStatus.Text + ", Error- " + opcuaTest.ErrReturned
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Which tab is selected decides the LanvezaEquip flag that Load, OK and Test branch on.
    ''' Selecting TabPage2 in Load fires this too and sets the same value.
    ''' </summary>
    Private Sub tabEqType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabEqType.SelectedIndexChanged
        ' The late-bound sender is tabEqType. Index 1 clears the flag, and any other index sets
        ' it.
        If sender.SelectedIndex = 1 Then
            uaParam.LanvezaEquip = False
        Else
            uaParam.LanvezaEquip = True
        End If
    End Sub

End Class
