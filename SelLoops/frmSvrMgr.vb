Public Class frmSvrMgr
    Dim svrList As UASvrList

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The server list is loaded from this fixed file each time the window is created.
        svrList = New UASvrList("C:\BioCommand\OPCUASvrList.xml")
        RefreshList()

    End Sub
    Public Sub RefreshList()
        Dim nm As String
        lstServers.Items.Clear()
        If svrList.Count() > 0 Then
            For Each nm In svrList.SvrNames()
                lstServers.Items.Add(nm)
            Next
        End If
        ' Clearing the list drops the selection, so Edit stays hidden until a non-LanvezaEquip
        ' entry is picked again.
        btnEdit.Visible = False
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim sprms As New UASettingsParameters
        Dim newUASettings As UASettings
        sprms.UAUserName = ""
        sprms.LanvezaEquip = False
        sprms.EndPointUrl = ""
        sprms.IPadd = ""
        sprms.UAPswd = ""
        sprms.AuthAnonymous = True
        sprms.SecurityPolicy = "Basic256"
        sprms.MsgSecurityMode = "Sign & Encrypt"
        newUASettings = New UASettings(sprms)
        If newUASettings.ShowDialog() = DialogResult.OK Then
            ' Same override as in the Edit path, applied before the new entry is stored.
            If sprms.LanvezaEquip Then
                sprms.UAUserName = "OPCClient"
                sprms.UAPswd = "<OPC_CLIENT_PASSWORD>"
                sprms.EndPointUrl = sprms.IPadd
                sprms.AuthAnonymous = False
            End If
            svrList.AddSvr(sprms)
            RefreshList()
        End If
    End Sub

    Private Sub btnRmv_Click(sender As Object, e As EventArgs) Handles btnRmv.Click
        If lstServers.SelectedIndex >= 0 Then
            If MsgBox("Remove server " & lstServers.SelectedItem & "?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                svrList.RmvSvr(lstServers.SelectedItem)
                RefreshList()
            End If
        End If
    End Sub

    Private Sub lstServers_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstServers.SelectedValueChanged
        If lstServers.SelectedIndex >= 0 Then
            Dim str As String
            str = lstServers.SelectedItem
            If svrList.Contains(str) Then
                ' LanvezaEquip entries never show Edit, and btnEdit_Click checks the flag again,
                ' so they cannot be edited from this window.
                If svrList.Item(str).LanvezaEquip Then
                    btnEdit.Visible = False
                Else
                    btnEdit.Visible = True
                End If

            Else
                btnEdit.Visible = False '1st element value for the last remove
            End If
        Else
            btnEdit.Visible = False   '1st element value for the last remove
        End If


    End Sub
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click

        Dim strSelSvr As String
        If lstServers.SelectedIndex >= 0 Then
            strSelSvr = lstServers.SelectedItem
            If svrList.Contains(strSelSvr) AndAlso Not svrList.Item(strSelSvr).LanvezaEquip Then
                Dim sprms As UASettingsParameters = svrList.Item(strSelSvr)
                Dim newUASettings As UASettings
                newUASettings = New UASettings(sprms)
                If newUASettings.ShowDialog() = DialogResult.OK Then
                    ' Entries flagged LanvezaEquip get a fixed user name and password, take their
                    ' endpoint from the IP field and turn anonymous login off, whatever the dialog
                    ' held.
                    If sprms.LanvezaEquip Then
                        sprms.UAUserName = "OPCClient"
                        sprms.UAPswd = "<OPC_CLIENT_PASSWORD>"
                        sprms.EndPointUrl = sprms.IPadd
                        sprms.AuthAnonymous = False
                    End If
                    ' Saving an edit goes through AddSvr, the same call Add uses.
                    svrList.AddSvr(sprms)
                    RefreshList()
                End If
            End If

        End If
    End Sub
End Class
