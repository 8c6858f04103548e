''' <summary>
''' frmSelLoops configures the loops of a recipe or a batch from the simulated OPC DA server
''' (stubs/OPCDA.NET, "NBS.R320TCP.1", named in NBSServerList.txt).
''' </summary>
Public Class SelLoopsTests
    ''' <summary>
    ''' Tree path of the simulated OPC DA server under the local servers node; Node splits it at
    ''' each backslash.
    ''' </summary>
    Private Const Svr As String = "Local Servers\NBS.R320TCP.1"

    ''' <summary>Shows the form and waits for its first timer tick, which browses the servers and fills the grid.</summary>
    Private Shared Function Open(ByVal name As String, ByVal type As String) As frmSelLoops
        Dim frm As New frmSelLoops(name, type, Nothing)
        frm.Show()
        Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC")
        ' Waits until the tree has its three root nodes (local, network and OPC UA servers, as the
        ' tests' paths show) with the first one expanded, which marks the first tick as done.
        Pump(Function()
                 Return tv.Nodes.Count = 3 AndAlso tv.Nodes(0).IsExpanded
             End Function)
        Return frm
    End Function

    ''' <summary>Types a value into a cell of the first row, here the last loop row, and presses Enter, as a person does.</summary>
    Private Shared Sub Edit(ByVal grid As DataGridView, ByVal column As String, ByVal value As String)
        ' Row 0 is made current and edited in place; BeginEdit(True) selects the cell's text so
        ' the new value replaces it.
        grid.CurrentCell = grid.Rows(0).Cells(column)
        grid.BeginEdit(True)
        grid.EditingControl.Text = value
        ' ProcessDialogKey is protected, so it is called by reflection: Enter then ends the edit
        ' the way the key would, and the test expects the value to reach the database.
        GetType(DataGridView).GetMethod("ProcessDialogKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid, {Keys.Enter})
    End Sub

    <Fact>
    Public Sub AddsAControllerLoopOfARecipeEditsItAndRemovesIt()
        Dim recipe As String = Db.NewRecipe()
        Sta(Sub()
                Dim frm As frmSelLoops = Open(recipe, "Recipe")
                Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC"), grid As DataGridView = Member(Of DataGridView)(frm, "dgvLoops")
                Node(tv, Svr).Expand()
                Assert.Equal({"BF_1", "BF_2", "BF320"}, Node(tv, Svr).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                Assert.Equal({"Temp", "pH", "DO", "Agit"}, Node(tv, Svr & "\BF_1").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))

                Press(tv, Node(tv, Svr & "\BF_1\Temp"))
                ' The pressed node is the one btnAddNBS adds; a single loop node gives one Loops
                ' row and its equipment row.
                Member(Of Button)(frm, "btnAddNBS").PerformClick()
                Dim lp As DataRow = Db.Rows("RecipeDatabase", "Loops", recipe).Single()
                Dim eq As DataRow = Db.Equipment("RecipeDatabase", lp("EquipmentID"))
                Assert.Equal({"BF_1", "NBS.R320TCP.1"}, {eq("EquipmentName"), eq("OPCServer")})
                ' The alias is expected to be the loop name plus the controller's suffix after its
                ' underscore (BF_1 gives Temp_1), and each tag reads controller.loop.item.
                Assert.Equal({"Temp", "Temp_1", "BF_1.Temp.PV", "BF_1.Temp.SP", "BF_1.Temp.CtrlMode", "BF_1.Temp.Total"},
                             {lp("LoopName"), lp("AliasName"), lp("OPCServerTagIDPV"), lp("OPCServerTagIDSP"), lp("OPCServerTagIDCM"), lp("OPCServerTagIDTotal")})
                ' A loop added from a controller is expected to be shutdownable.
                Assert.True(CBool(lp("LoopShutdownable")))
                Assert.Equal({"BF_1"}, Cells(grid, "Equipment"))

                ' Both edits are expected to reach the database at once, without the form being
                ' closed.
                Edit(grid, "AliasName", "Vessel temperature")
                Edit(grid, "InitialSetpoint", "37.5")
                lp = Db.Rows("RecipeDatabase", "Loops", recipe).Single()
                Assert.Equal("Vessel temperature", lp("AliasName"))
                Assert.Equal(37.5, CDbl(lp("InitialSetpoint")))

                ' The clipboard is emptied first, so ContainsImage can only pass because of the
                ' copy.
                Clipboard.Clear()
                Member(Of Button)(frm, "btnCpy").PerformClick()
                Assert.True(Clipboard.ContainsImage())
                Dim shot As Bitmap = Member(Of Bitmap)(frm, "memImage")
                ' The copy covers the client area except the status strip: its height is the
                ' client height less the strip's height.
                Assert.Equal(New Size(frm.ClientSize.Width, frm.ClientSize.Height - Member(Of StatusStrip)(frm, "StatusStrip1").Height), shot.Size)

                grid.Rows(0).Selected = True
                ' Delete on a selected recipe row removes the loop from both the database and the
                ' grid; for a batch (next test) the row stays and is marked InActive.
                Raise(grid, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                Assert.Empty(Db.Rows("RecipeDatabase", "Loops", recipe))
                Assert.Empty(Cells(grid, "LoopName"))
                frm.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub AddsAThirdPartyLoopOfABatchFromDroppedItemsAndMarksItInactiveOnRemove()
        Dim batch As String = Db.NewBatch()
        Sta(Sub()
                Dim frm As frmSelLoops = Open(batch, "Batch")
                Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC"), grid As DataGridView = Member(Of DataGridView)(frm, "dgvLoops")
                ' The same DA server is reached again under this machine's node of the network
                ' servers.
                Dim net As String = "Network Servers\" & Environment.MachineName
                Node(tv, net).Expand()
                Node(tv, net & "\NBS.R320TCP.1").Expand()
                For Each item As String In {"PV", "SP"}
                    Dim n As TreeNode = Node(tv, net & "\NBS.R320TCP.1\BF_2\pH\" & item)
                    Press(tv, n)
                    ' Each item is dropped by its tree path onto the text box of the same name,
                    ' txtPV or txtSP.
                    Drop(Member(Of TextBox)(frm, "txt" & item), n.FullPath)
                Next
                ' After the drops GroupBox2 is expected to be visible, and btnAddItems then makes
                ' the loop from the typed name and the two items.
                Assert.True(Member(Of GroupBox)(frm, "GroupBox2").Visible)
                Member(Of TextBox)(frm, "txtLpName").Text = "Acidity"
                Member(Of Button)(frm, "btnAddItems").PerformClick()

                Dim lp As DataRow = Db.Rows(batch, "Loops").Single()
                Dim eq As DataRow = Db.Equipment(batch, lp("EquipmentID"))
                ' For a network server, OPCServer holds the machine name, a backslash and the
                ' server name; the equipment is named after the item's controller part, BF_2.
                Assert.Equal({"BF_2", Environment.MachineName & "\NBS.R320TCP.1"}, {eq("EquipmentName"), eq("OPCServer")})
                ' Items that were not dropped are stored as empty strings, as OUT shows.
                Assert.Equal({"Acidity", "BF_2.pH.PV", "BF_2.pH.SP", ""}, {lp("LoopName"), lp("OPCServerTagIDPV"), lp("OPCServerTagIDSP"), lp("OPCServerTagIDOUT")})

                ' A setpoint that is not a number is expected to raise exactly one dialog,
                ' answered OK; the edit is then cancelled and the database keeps a null setpoint.
                Dim asked As List(Of String) = Answering(Reply(DialogResult.OK), Sub() Edit(grid, "InitialSetpoint", "warm"))
                Assert.Single(asked)
                grid.CancelEdit()
                Assert.True(IsDBNull(Db.Rows(batch, "Loops").Single()("InitialSetpoint")))

                grid.Rows(0).Selected = True
                Raise(grid, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                Assert.True(CBool(Db.Rows(batch, "Loops").Single()("InActive")))
                frm.Close()
            End Sub)
    End Sub
    <Fact>
    Public Sub AddsAThirdPartyLoopOfARecipeFromTheItemsOfAListedOpcUaServer()
        Dim recipe As String = Db.NewRecipe()
        WithUaServer(ThirdPartyUaServer(),
            Sub()
                Dim frm As frmSelLoops = Open(recipe, "Recipe")
                Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC")
                Node(tv, "OPC UA Servers\SimUA").Expand()
                Assert.Equal({"BF_1", "BF_2", "BF320"}, Node(tv, "OPC UA Servers\SimUA").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                For Each item As String In {"PV", "SP"}
                    Dim n As TreeNode = Node(tv, "OPC UA Servers\SimUA\BF_1\pH\" & item)
                    Press(tv, n)
                    ' UA items are dropped by their Tag, not by their tree path.
                    Drop(Member(Of TextBox)(frm, "txt" & item), CStr(n.Tag))
                Next
                Member(Of TextBox)(frm, "txtLpName").Text = "UA pH"
                Member(Of Button)(frm, "btnAddItems").PerformClick()
                frm.Close()
            End Sub)
        Dim lp As DataRow = Db.Rows("RecipeDatabase", "Loops", recipe).Single()
        ' Stored tags leave out the tree's server part, so BF_1\pH\PV becomes BF_1.pH.PV; the
        ' equipment takes the listed server's name and endpoint URL.
        Assert.Equal({"UA pH", "BF_1.pH.PV", "BF_1.pH.SP"}, {lp("LoopName"), lp("OPCServerTagIDPV"), lp("OPCServerTagIDSP")})
        Dim eq As DataRow = Db.Equipment("RecipeDatabase", lp("EquipmentID"))
        Assert.Equal({"SimUA", "opc.tcp://localhost:4840"}, {eq("EquipmentName"), eq("OPCServer")})
    End Sub

    <Fact>
    Public Sub ListsTheLoopsOfAnOpcUaControllerByAliasAndAddsOneToABatchAndAllToARecipe()
        Dim batch As String = Db.NewBatch(), recipe As String = Db.NewRecipe()
        Const Ctl As String = "OPC UA Servers\BF320"
        WithUaServer(UaController(),
            Sub()
                ' Each pass opens the form on one target and presses one node: the batch gets only
                ' the pH node, and the recipe gets the whole controller.
                For Each target As String() In {({batch, "Batch", Ctl & "\pH"}), ({recipe, "Recipe", Ctl})}
                    Dim frm As frmSelLoops = Open(target(0), target(1))
                    Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC")
                    Node(tv, Ctl).Expand()
                    Assert.Equal({"Temp", "pH"}, Node(tv, Ctl).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                    Press(tv, Node(tv, target(2)))
                    ' btnAddNBS adds the pressed node: a loop node adds that loop, and a
                    ' controller node adds all of its loops.
                    Member(Of Button)(frm, "btnAddNBS").PerformClick()
                    frm.Close()
                Next
            End Sub)
        Dim lp As DataRow = Db.Rows(batch, "Loops").Single()
        ' The tree shows aliases, but the row keeps the controller's loop name (Loop2 for pH) and
        ' an alias made of alias, underscore and controller: pH_BF320.
        Assert.Equal({"Loop2", "pH_BF320", "BF320.Loop2.PV", "BF320.Loop2.ControlMode", "BF320.Loop2.ControlModeEnum", "BF320.Loop2.Primary1"},
                     {lp("LoopName"), lp("AliasName"), lp("OPCServerTagIDPV"), lp("OPCServerTagIDMODE"), lp("OPCServerTagIDCM"), lp("Unused1")})
        Dim eq As DataRow = Db.Equipment(batch, lp("EquipmentID"))
        ' OPCServer is the controller's endpoint URL, trailing slash included.
        Assert.Equal({"BF320", "opc.tcp://127.0.0.1:4840/"}, {eq("EquipmentName"), eq("OPCServer")})
        Assert.Equal({"Temp_BF320", "pH_BF320"}, Db.Rows("RecipeDatabase", "Loops", recipe).Select(Function(r) r("AliasName")))
    End Sub
End Class
