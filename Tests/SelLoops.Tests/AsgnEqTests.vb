''' <summary>frmAsgnEq moves a recipe's loops to other equipment of the simulated OPC DA server.</summary>
Public Class AsgnEqTests

    ''' <summary>A recipe with these loops on the controller, as frmSelLoops adds them.</summary>
    Private Shared Function RecipeOn(ByVal ctl As String, ByVal server As String, ParamArray loops() As String) As String
        ' Builds the recipe as frmSelLoops would have left it: one equipment row named ctl on the
        ' given server, then one loop row per name, each tag formed as ctl.loop.suffix, e.g. BF_1
        ' and Temp give BF_1.Temp.PV.
        Dim recipe As String = Db.NewRecipe()
        Dim id As Decimal = Db.RecipeID(recipe)
        Db.Setup.AddDb(New DbSetup.Equipment With {.EquipmentName = ctl, .OPCServerName = server, .Description = "NBS Controller", .RecipeID = id}, "RecipeDatabase", "Equipment")
        ' The recipe's equipment rows are read back and the last one is taken as the row just
        ' added, so its EquipmentID ties the loops to it.
        Dim eqID As Decimal = CDec(Db.Rows("RecipeDatabase", "Equipment", recipe).Last()("EquipmentID"))
        For Each lp As String In loops
            Dim t As String = ctl & "." & lp & "."
            Db.Setup.AddDb(New DbSetup.Loops With {.LoopName = lp, .AliasName = lp & "_1", .EquipmentID = eqID, .RecipeID = id, .OPCServerTagPV = t & "PV",
                .OPCServerTagSP = t & "SP", .OPCServerTagOUT = t & "OU", .OPCServerTagMODE = t & "Mode", .OPCServerTagUNITS = t & "Units",
                .OPCServerTagControlMode = t & "CtrlMode", .OPCServerTagTotalizer = t & "Total", .Unused1 = t & "Primary"}, "RecipeDatabase", "Loops")
        Next
        Return recipe
    End Function

    <Fact>
    Public Sub SavesALoopMovedToAnotherControllerOnCloseAndClearReloads()
        Dim recipe As String = RecipeOn("BF_1", "NBS.R320TCP.1", "Temp", "pH")
        ' Registers SimUA as equipment under a second recipe with no loops; the pH row is moved
        ' onto it further down.
        RecipeOn("SimUA", ThirdPartyUaServer().EndPointUrl)
        WithUaServer(ThirdPartyUaServer(),
            Sub()
                Dim frm As New frmAsgnEq(recipe, "Recipe", Nothing)
                frm.Show()
                Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC"), grid As DataGridView = Member(Of DataGridView)(frm, "dgvLoops")
                Dim svr As String = "Local Servers\NBS.R320TCP.1"
                Node(tv, svr).Expand()
                ' A screen point five pixels inside the first grid row, so drops there land on the
                ' Temp loop.
                Dim rowAt As Point = grid.PointToScreen(grid.GetRowDisplayRectangle(0, False).Location + New Size(5, 5))

                Press(tv, Node(tv, svr & "\BF_2"))
                ' Dropping a controller onto a row is expected to move every loop of the recipe to
                ' it, since both Equipment cells then read BF_2.
                Drop(grid, svr & "\BF_2", rowAt)
                Assert.Equal({"BF_2", "BF_2"}, Cells(grid, "Equipment"))
                ' Clear is expected to undo the assignment: each alias keeps only the loop name
                ' and underscore, and Equipment empties.
                Member(Of Button)(frm, "btnClear").PerformClick()
                Assert.Equal({"Temp_", "pH_"}, Cells(grid, "AliasName"))
                Assert.Equal({Nothing, Nothing}, Cells(grid, "Equipment"))

                Press(tv, Node(tv, svr & "\BF_2\Temp"))
                ' A double click on a loop node under BF_2 assigns that loop alone; the final
                ' check finds Temp on BF_2 with alias Temp_2.
                Raise(tv, "OnDoubleClick", EventArgs.Empty)
                ' A third-party OPC UA item that an earlier recipe registered, dropped onto the pH row.
                Node(tv, "OPC UA Servers\SimUA").Expand()
                Dim item As TreeNode = Node(tv, "OPC UA Servers\SimUA\BF_2\pH\PV")
                Press(tv, item)
                Drop(grid, CStr(item.Tag), grid.PointToScreen(grid.GetRowDisplayRectangle(1, False).Location + New Size(5, 5)))
                ' Closing saves the grid; the assertions below read the database after the STA
                ' thread has ended.
                frm.Close()
            End Sub)
        Dim loops As DataRow() = Db.Rows("RecipeDatabase", "Loops", recipe)
        Dim temp As DataRow = loops.Single(Function(r) CStr(r("LoopName")) = "Temp"), pH As DataRow = loops.Single(Function(r) CStr(r("LoopName")) = "pH")
        Assert.Equal({"BF_2", "Temp_2", "BF_2.Temp.PV", "BF_2.Temp.CtrlMode", "BF_2.Temp.Total", "BF_2.Temp.Primary"},
                     {Db.Equipment("RecipeDatabase", temp("EquipmentID"))("EquipmentName"), temp("AliasName"), temp("OPCServerTagIDPV"), temp("OPCServerTagIDCM"), temp("OPCServerTagIDTotal"), temp("Unused1")})
        ' pH ends up on SimUA with the PV tag Objects.BF_2.pH.PV, while Temp keeps the
        ' ctl.loop.item tags of BF_2.
        Assert.Equal({"SimUA", "Objects.BF_2.pH.PV"}, {Db.Equipment("RecipeDatabase", pH("EquipmentID"))("EquipmentName"), pH("OPCServerTagIDPV")})
    End Sub

    <Fact>
    Public Sub AssignsARecipesLoopsToAnOpcUaControllerThatAnEarlierRecipeRegistered()
        RecipeOn("BF320", UaController().EndPointUrl, "Loop1")
        ' BF320 comes from an earlier recipe; this recipe starts on BF120 at port 4999, an
        ' endpoint other than the one listed server.
        Dim recipe As String = RecipeOn("BF120", "opc.tcp://localhost:4999/", "Loop1", "Loop2")
        WithUaServer(UaController(),
            Sub()
                Dim frm As New frmAsgnEq(recipe, "Recipe", Nothing)
                frm.Show()
                Dim tv As TreeView = Member(Of TreeView)(frm, "tvOPC"), grid As DataGridView = Member(Of DataGridView)(frm, "dgvLoops")
                ' The tree lists the simulated controller's loops, Temp and pH, under BF320.
                Assert.Equal({"Temp", "pH"}, Node(tv, "OPC UA Servers\BF320").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                Press(tv, Node(tv, "OPC UA Servers\BF320"))
                ' Dropping the controller node's path onto the first row assigns all of the
                ' recipe's loops to BF320, as the loop below checks.
                Drop(grid, "OPC UA Servers\BF320", grid.PointToScreen(grid.GetRowDisplayRectangle(0, False).Location + New Size(5, 5)))
                frm.Close()
            End Sub)
        Dim loops As DataRow() = Db.Rows("RecipeDatabase", "Loops", recipe)
        Assert.Equal({"Temp", "pH"}, loops.Select(Function(r) r("AliasName")))
        For Each lp As DataRow In loops
            ' Tags are built from each row's own loop name, e.g. Loop2 gives BF320.Loop2.PV, while
            ' the aliases become Temp and pH.
            Dim n As String = "BF320." & CStr(lp("LoopName")) & "."
            Assert.Equal({"BF320", n & "PV", n & "Mode", n & "ControlModeEnum", n & "Total", n & "Primary1"},
                         {Db.Equipment("RecipeDatabase", lp("EquipmentID"))("EquipmentName"), lp("OPCServerTagIDPV"), lp("OPCServerTagIDMODE"), lp("OPCServerTagIDCM"), lp("OPCServerTagIDTotal"), lp("Unused1")})
        Next
    End Sub
End Class
