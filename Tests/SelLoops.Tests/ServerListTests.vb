''' <summary>
''' frmSvrMgr and UASettings keep the OPC UA server list in C:\BioCommand\OPCUASvrList.xml; Test connects
''' to the simulated OPC UA server (stubs/Opc.Ua, opc.tcp://localhost:4840).
''' </summary>
Public Class ServerListTests

    ''' <summary>In the settings dialog: the url, policy and mode, then Test; then OK when the test passed, else Cancel.</summary>
    Private Shared Function Settings(ByVal url As String, ByVal policy As String, ByVal mode As String, ByVal status As List(Of String)) As Func(Of Form, Boolean)
        ' An answer for Answering: any form other than UASettings returns False, so the wait goes
        ' on; the settings dialog is filled, tested and closed, and True ends the wait.
        Return Function(f)
                   If Not TypeOf f Is UASettings Then Return False
                   Member(Of TextBox)(f, "TxtEndPointUrl").Text = url
                   Member(Of ComboBox)(f, "CmbBoxSecurityPolicy").SelectedItem = policy
                   Member(Of ComboBox)(f, "CmbSecurtyMode").SelectedItem = mode
                   Member(Of Button)(f, "btnTest").PerformClick()
                   ' After Test, the status label, equipment name and description are joined with
                   ' |; on success Test is expected to fill in the name and description.
                   status.Add(Member(Of Label)(f, "lblStatus").Text & "|" & Member(Of TextBox)(f, "TxtEqpName").Text & "|" & Member(Of TextBox)(f, "txtDesc").Text)
                   ' OK is pressed only when it is enabled; the bad-URL test expects it to stay
                   ' disabled after a failed Test, so Cancel closes the dialog then.
                   Member(Of Button)(f, If(Member(Of Button)(f, "BtnOK").Enabled, "BtnOK", "BtnCancel")).PerformClick()
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub AddsEditsAndRemovesAServerTestedOnTheSimulatedServer()
        ' Nothing leaves the server list empty for this test; WithUaServer puts the earlier file
        ' back afterwards.
        WithUaServer(Nothing, Sub()
                Dim frm As New frmSvrMgr()
                frm.Show()
                Dim lst As ListBox = Member(Of ListBox)(frm, "lstServers")
                Dim status As New List(Of String)

                Answering(Settings("opc.tcp://localhost:4840", "Basic256", "SignAndEncrypt", status), Sub() Member(Of Button)(frm, "btnAdd").PerformClick())
                Assert.Equal(1, lst.Items.Count)
                Dim name As String = CStr(lst.Items(0))
                Dim saved As UASettingsParameters = New UASvrList(UaListFile).Item(name)
                ' On success the status label stays empty, and the name and description shown are
                ' the ones saved: |name|description.
                Assert.Equal("|" & name & "|" & saved.UADesc, status(0))
                Assert.NotEmpty(saved.UADesc)
                Assert.Equal("opc.tcp://localhost:4840", saved.EndPointUrl)
                ' A third-party server added this way is expected to be saved with AuthAnonymous
                ' set.
                Assert.True(saved.AuthAnonymous)

                lst.SelectedIndex = 0
                ' Editing the selected entry replaces it: the list still has one server, now with
                ' the new URL and policy.
                Answering(Settings("opc.tcp://127.0.0.1:4840", "None", "None", status), Sub() Member(Of Button)(frm, "btnEdit").PerformClick())
                Dim list As New UASvrList(UaListFile)
                Assert.Equal(1, list.Count())
                Assert.Equal({"opc.tcp://127.0.0.1:4840", "None"}, {list.Items().Single().EndPointUrl, list.Items().Single().SecurityPolicy})

                ' Another tab, then Cancel: the server stays a third-party one that Edit may open.
                lst.SelectedIndex = 0
                Answering(Function(f)
                              If Not TypeOf f Is UASettings Then Return False
                              ' Switching to the first tab and then cancelling is expected to
                              ' leave the entry unchanged, still a third-party server.
                              Member(Of TabControl)(f, "tabEqType").SelectedIndex = 0
                              Member(Of Button)(f, "BtnCancel").PerformClick()
                              Return True
                          End Function, Sub() Member(Of Button)(frm, "btnEdit").PerformClick())
                ' Selecting nothing and then the entry again raises the selection change, so
                ' btnEdit's visibility is worked out afresh.
                lst.SelectedIndex = -1
                lst.SelectedIndex = 0
                Assert.True(Member(Of Button)(frm, "btnEdit").Visible)

                lst.SelectedIndex = 0
                ' Removing an entry asks once for confirmation; answered OK, the entry leaves both
                ' the list box and the file.
                Dim asked As List(Of String) = Answering(Reply(DialogResult.OK), Sub() Member(Of Button)(frm, "btnRmv").PerformClick())
                Assert.Single(asked)
                Assert.Equal(0, lst.Items.Count)
                Assert.Equal(0, New UASvrList(UaListFile).Count())
                frm.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub AddsAControllerByItsIpAddressUnderItsOwnName()
        WithUaServer(Nothing, Sub()
                Dim frm As New frmSvrMgr()
                frm.Show()
                Dim name As String = ""
                Answering(Function(f)
                              If Not TypeOf f Is UASettings Then Return False
                              ' The first tab takes a controller by its IP address; Test is
                              ' expected to name it from the server, here BF320.
                              Member(Of TabControl)(f, "tabEqType").SelectedIndex = 0
                              Member(Of TextBox)(f, "TxtIPaddress").Text = "127.0.0.1"
                              Member(Of Button)(f, "btnTest").PerformClick()
                              name = Member(Of TextBox)(f, "TxtEqpName").Text
                              Member(Of Button)(f, "BtnOK").PerformClick()
                              Return True
                          End Function, Sub() Member(Of Button)(frm, "btnAdd").PerformClick())
                Assert.Equal("BF320", name)
                Dim saved As UASettingsParameters = New UASvrList(UaListFile).Item("BF320")
                Assert.Equal({"opc.tcp://127.0.0.1:4840/", "opc.tcp://127.0.0.1:4840/"}, {saved.IPadd, saved.EndPointUrl})
                Assert.True(saved.LanvezaEquip)
                Assert.False(saved.AuthAnonymous)
                Member(Of ListBox)(frm, "lstServers").SelectedIndex = 0
                ' For a controller entry btnEdit is expected to be hidden, unlike the third-party
                ' entry in the first test.
                Assert.False(Member(Of Button)(frm, "btnEdit").Visible)
                frm.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ABadUrlShowsTheConnectionErrorAndAddsNothing()
        WithUaServer(Nothing, Sub()
                Dim frm As New frmSvrMgr()
                frm.Show()
                Dim status As New List(Of String)
                Answering(Settings("opc.tcp://localhost:4999", "None", "None", status), Sub() Member(Of Button)(frm, "btnAdd").PerformClick())
                ' Test is expected to fail at port 4999: the single status line begins with the
                ' connection error, and Cancel leaves no entry and no list file.
                Assert.StartsWith("Connection Failed, Error- ", status.Single())
                Assert.Equal(0, Member(Of ListBox)(frm, "lstServers").Items.Count)
                Assert.False(File.Exists(UaListFile))
                frm.Close()
            End Sub)
    End Sub
End Class
