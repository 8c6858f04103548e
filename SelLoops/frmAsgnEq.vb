' Lets the user bind a recipe's hardware loops to equipment on OPC servers by dragging or
' double-clicking nodes of tvOPC onto the dgvLoops grid. On load it resolves the recipe ID, stops
' if a batch uses the recipe, fills the grid from the database and builds a tree of local, network
' and OPC UA servers. OPC DA servers are browsed only when expanded, through one shared
' connection; UA servers are browsed while the form loads. A drop goes through SelectEquipment,
' which registers equipment, writes tag paths into one grid row and colours it PaleGreen. On
' closing, only PaleGreen rows are written back, and then ParentNotify is raised.
Imports OPCDA.NET
Imports DbSetup
Imports NbsEventLogger.NBSEventLogger
Public Class frmAsgnEq

    ' Private Member Variables
    Private msDBName As String                     ' selected database name
    ''' <summary>
    ''' Only "Recipe" enables the recipe lookups and the grid fill. "Batch" switches the Equipment
    ''' table queries to the database named by msDBName.
    ''' </summary>
    Private msDBType As String                     ' selected database type
    Private moDB As DatabaseSetup                  ' database setup dll
    Private moErrLog As NbsEventLogger.NBSEventLogger = Nothing   ' Event logging dll
    ''' <summary>
    ''' The single OPC DA connection. Each Browse*Server call disconnects it before connecting to
    ''' the newly expanded server, and FormClosing disconnects whatever connection is left.
    ''' </summary>
    Private moOPC As OpcServer                     ' Opc server browser
    ''' <summary>
    ''' Rebuilt on every DA browse. The first one, made in BrowseServers, also supplies
    ''' tvOPC.ImageList, so every ImageIndex set on tree nodes in this class points into that list.
    ''' </summary>
    Private moItemTree As BrowseTree               ' Opc server Items
    ''' <summary>
    ''' Set by tvOPC_MouseDown to the node under the pointer. It is Nothing for roots, machines and
    ''' DA server nodes. The drop and double-click handlers act on this node, not on the drag
    ''' payload.
    ''' </summary>
    Private moDragNode As TreeNode                 ' Selected Node
    ''' <summary>
    ''' Resolved once on load, and 0 when the recipe name is not found. It keys the loop query and
    ''' is stored on every equipment row that AddEquipToTable creates.
    ''' </summary>
    Private miRecipeID As Integer                  ' RecipeID
    ''' <summary>
    ''' Recomputed on every mouse-down from the clicked node's server name. SelectEquipment reads it
    ''' to choose the controller tag layout for DA nodes.
    ''' </summary>
    Private mbNBSServer As Boolean = False         ' Is the selected server an NBS bioreactor controller
    ''' <summary>
    ''' Becomes True only when the loop table has more than 16 columns. It gates hiding the extended
    ''' tag columns and the Unused columns, which exist only in that wider schema.
    ''' </summary>
    Private mbHasNewColumns As Boolean = False          ' indicates database has column for displaying LANVEZA parameters (true for R6.1 or higher)
    ' Localization
    Private msOPCServers As String
    ''' <summary>
    ''' Text of the placeholder child placed under each server and machine node, so the tree shows
    ''' an expander before anything is browsed. The browse methods clear it.
    ''' </summary>
    Private msNoItems As String
    Private msBrowsing As String

    ' Events
    Public Event ParentNotify(ByVal Sender As Object, ByVal e As ChildFormEventArgs)

    '********************************************************************************************
    ' Constructor
    '********************************************************************************************
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal ErrLog As NbsEventLogger.NBSEventLogger)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Set database information
        msDBName = DBName
        msDBType = DBType
        moErrLog = ErrLog

        ' Close if database type is not recipe
        If Not msDBType = "Recipe" Then
            ' The same "Recipe" test also guards frmAsgnEq_Load and FillLoopsGrid, so a form
            ' created for another database type never queries recipes or loops.
            MsgBox("Assign equipment services are only available for recipes")
            Me.Close()
        End If

    End Sub


    '********************************************************************************************
    ' Form load operations
    '********************************************************************************************
    Private Sub frmAsgnEq_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Must run first. GroupBox1's caption below, and the placeholder text that BrowseServers
        ' adds under every server, both come from the strings this call loads.
        LocalizeForm()
        ' Fill the loop display grid
        GroupBox1.Text = msBrowsing
        ' The database helper shares the form's logger. Every later query, insert and update in
        ' this class goes through this one instance.
        moDB = New DatabaseSetup(moErrLog)

        If moDB Is Nothing Then
            MsgBox("Create DBsetup failed")
        End If

        ' The order matters. GetRecipeInUse needs moDB, and FillLoopsGrid needs miRecipeID to be
        ' set before it queries the recipe's loops.
        If msDBType = "Recipe" Then

            'updated ID function call
            miRecipeID = GetRecipeID()

            'if the loop is currently being used in a batch prevent modifications to the recipes
            If GetRecipeInUse() Then
                ' A recipe that a batch is using can never be re-assigned here. The user is told
                ' why before the form closes.
                MsgBox("Equipment cannot be re-assigned for a recipe that is in use.")
                Me.Close()

            End If
        End If

        ' The grid is filled before BrowseServers, which connects to every listed OPC UA server
        ' before returning.
        FillLoopsGrid()
        ' Brose servers
        BrowseServers()
        Me.Refresh()

    End Sub

    '********************************************************************************************
    ' User is resizing the window
    '********************************************************************************************
    Private Sub frmAsgnEq_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' Move btnClose button
        btnClose.Left = Me.Width - 150
        ' Keeps btnClose at a fixed offset from the lower-right corner. For example, a 900 by 600
        ' form puts the button at Left 750, Top 545.
        btnClose.Top = Me.Height - 55

    End Sub

    '********************************************************************************************
    ' Close the form
    '********************************************************************************************
    Private Sub frmAsgnEq_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Save loop-equipment assignments
        SaveLoopAssignments()

        ' Notify the parent (main form) that a child form is closing
        Dim NotifyArgs As New ChildFormEventArgs("Loops Closing")

        ' Set notification info
        NotifyArgs.BatchName = msDBName

        ' Notify the parent (main form) that a child form is closing
        RaiseEvent ParentNotify(Me, NotifyArgs)

        ' Runs after saving and after notifying the parent, so neither step depends on the DA
        ' connection. Disconnect errors are ignored because the form is going away.
        If Not moOPC Is Nothing Then
            Try
                moOPC.Disconnect()
            Catch ex As Exception
            End Try
        End If

    End Sub

    '********************************************************************************************
    ' Localization
    '********************************************************************************************
    Private Sub LocalizeForm()
        ' Set language specific strings
        Dim rm As New System.Resources.ResourceManager("SelLoops.LangStrings", GetType(frmSelLoops).Assembly)

        ' Strings come from the SelLoops.LangStrings resources in the assembly that holds
        ' frmSelLoops. A missing key gives Nothing, and any exception is logged, so the form still
        ' opens, with blank captions.
        Try
            msOPCServers = rm.GetString("strServerGrpBx")
            msBrowsing = rm.GetString("strBrowsing")
            msNoItems = rm.GetString("strNoItems")
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.LocalizeForm - " & ex.ToString)
            End If
        End Try
    End Sub

    '********************************************************************************************
    ' Find the RecipeID corresponding to the name
    '********************************************************************************************
    Private Function GetRecipeID() As Integer

        Try

            ' Get all recipes
            Dim aryRecipe As New ArrayList
            Dim oRecipe As Recipe
            Dim i As Integer

            ' Loads every recipe and scans the list in order. The first recipe whose name equals
            ' msDBName decides the result.
            moDB.GetDb(aryRecipe, "RecipeDatabase", "Recipe")

            For i = 0 To aryRecipe.Count - 1
                oRecipe = CType(aryRecipe(i), Recipe)
                If oRecipe.RecipeName = msDBName Then
                    ' The stored ID is converted to Integer. Exit Function leaves with the value
                    ' already assigned.
                    GetRecipeID = Convert.ToInt32(oRecipe.RecipeID)
                    Exit Function
                End If
            Next

            ' Could not find recipe
            MsgBox("Could Not find the specified recipe")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Could not find specied recipe")
            End If
            ' 0 marks not-found. The loop query in FillLoopsGrid then runs with RecipeID 0.
            GetRecipeID = 0

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.GetRecipeID - " & ex.ToString)
            End If
            ' A database failure also returns 0, so callers cannot tell an error from a missing
            ' recipe.
            Return 0

        End Try

    End Function

    '********************************************************************************************
    ' Find Whether the Recipe is in use
    '********************************************************************************************
    Private Function GetRecipeInUse() As Boolean

        Try

            ' Get all recipes
            Dim aryRecipe As New ArrayList
            Dim oRecipe As Recipe
            Dim i As Integer

            ' Same scan as GetRecipeID, but returns the matched recipe's UsedInBatch flag. When no
            ' recipe matches, the loop ends and the function returns its default, False, so an
            ' unknown recipe counts as not in use.
            moDB.GetDb(aryRecipe, "RecipeDatabase", "Recipe")

            For i = 0 To aryRecipe.Count - 1
                oRecipe = CType(aryRecipe(i), Recipe)
                If oRecipe.RecipeName = msDBName Then
                    GetRecipeInUse = oRecipe.UsedInBatch
                    Exit Function
                End If
            Next

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.GetRecipeInUse - " & ex.ToString)
            End If
            ' Errors also return False, which lets the form open.
            Return False

        End Try

    End Function

    '********************************************************************************************
    ' Fill the grid of loops
    '********************************************************************************************
    Private Sub FillLoopsGrid()

        ' Nothing is shown for other database types or when the database object is missing.
        If msDBType = "Recipe" Then

            If Not moDB Is Nothing Then

                With dgvLoops
                    Dim i As Integer
                    Dim Row As DataGridViewRow

                    Try

                        ' Clearing the data source and all columns first lets btnClear reuse this
                        ' method. The unbound OPCServer and Equipment columns are recreated empty,
                        ' so every row can be assigned again and unsaved PaleGreen colouring is
                        ' lost.
                        .DataSource = Nothing
                        .Columns.Clear()

                        ' Set the data source of the grid
                        Dim tblLoops As New DataTable

                        ' Get all loops
                        moDB.GetDb(CType(miRecipeID, Decimal), tblLoops, "RecipeDatabase", "Loops")
                        ' The newer schema is recognised only by its column count. More than 16
                        ' columns turns on hiding of the extended tag columns below.
                        If tblLoops.Columns.Count > 16 Then
                            mbHasNewColumns = True
                        End If

                        ' Display only loops that are assigned to hardware
                        tblLoops = ShowOnlyHdwLoops(tblLoops)

                        ' Display the loops
                        .DataSource = tblLoops

                    Catch ex As Exception
                        If Not moErrLog Is Nothing Then
                            moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.RefreshloopsGrid set datasource - " & ex.ToString)
                        End If
                    End Try

                    ' Set grid column attributes
                    Try

                        ' Set grid column widths and read only
                        For i = 0 To .Columns.Count - 1
                            ' Every column starts 86 pixels wide and read-only. LoopName and
                            ' AliasName are reopened for editing further down.
                            .Columns(i).Width = 86
                            .Columns(i).ReadOnly = True
                        Next

                        ' Set grid columns not displayed
                        .Columns("LoopID").Visible = False
                        ' These hidden cells are still read and written by name in the Change
                        ' methods and SaveLoopAssignments. The columns must stay in the table;
                        ' hiding them is all this step does.
                        .Columns("UserName").Visible = False
                        .Columns("EquipmentID").Visible = False
                        .Columns("OPCServerTagIDPV").Visible = False
                        .Columns("OPCServerTagIDSP").Visible = False
                        .Columns("OPCServerTagIDOUT").Visible = False
                        .Columns("OPCServerTagIDUNITS").Visible = False
                        .Columns("OPCServerTagIDMODE").Visible = False
                        .Columns("InitialSetpoint").Visible = False
                        .Columns("InActive").Visible = False
                        .Columns("LoopShutdown").Visible = False
                        .Columns("LoopShutdownable").Visible = False
                        If mbHasNewColumns Then          ' if the database has the new columns, hide them
                            .Columns("OPCServerTagIDP").Visible = False
                            .Columns("OPCServerTagIDI").Visible = False
                            .Columns("OPCServerTagIDD").Visible = False
                            .Columns("OPCServerTagIDDB").Visible = False
                            .Columns("OPCServerTagIDCM").Visible = False
                            .Columns("OPCServerTagIDTotal").Visible = False
                            .Columns("OPCServerTagIDSPL").Visible = False
                            .Columns("OPCServerTagIDSPH").Visible = False
                            .Columns("Unused1").Visible = False
                            .Columns("Unused2").Visible = False
                            .Columns("Unused3").Visible = False
                            .Columns("Unused4").Visible = False
                            .Columns("Unused5").Visible = False
                        End If
                        ' RecipeID is hidden, but SaveLoopAssignments reads it back for each loop
                        ' it updates.
                        .Columns("RecipeID").Visible = False

                        ' Set grid columns read only
                        .Columns("LoopName").ReadOnly = False
                        .Columns("AliasName").ReadOnly = False

                        ' Add New Columns
                        .Columns.Add("OPCServer", "OPC Server")
                        ' OPCServer and Equipment exist only in the grid and are never saved. An
                        ' empty Equipment cell is how the Change methods recognise a row that
                        ' still needs an assignment.
                        .Columns("OPCServer").Width = 86
                        .Columns("OPCServer").ReadOnly = True
                        .Columns.Add("Equipment", "Equipment")
                        .Columns("Equipment").Width = 86
                        .Columns("Equipment").ReadOnly = True

                    Catch ex As Exception
                        MsgBox(ex.ToString)
                        If Not moErrLog Is Nothing Then
                            moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.RefreshloopsGrid set columns - " & ex.ToString)
                        End If
                    End Try

                    ' Color assigned loops
                    Try

                        For Each Row In .Rows
                            ' Rows with a loop name are painted pink as still unassigned. A Change
                            ' method later repaints the row PaleGreen, and SaveLoopAssignments
                            ' keys off that colour.
                            If Row.Cells("LoopName").Value <> "" Then
                                Dim sLoop As String = CType(Row.Cells("LoopName").Value, String)
                                ' An alias holding "LoopName_" is cut back to just "LoopName_", so
                                ' the next assignment rebuilds the suffix. For example, loop pH
                                ' with alias pH_Bio12 becomes pH_, and a later drop of equipment
                                ' Tank_3 makes it pH_3.
                                If InStr(CType(Row.Cells("AliasName").Value, String), sLoop & "_") > 0 Then
                                    Row.Cells("AliasName").Value = sLoop & "_"
                                End If
                                Row.Cells("LoopName").Style.BackColor = Color.Pink
                                Row.Cells("Equipment").Style.BackColor = Color.Pink
                                Row.Cells("OPCServer").Style.BackColor = Color.Pink
                                Row.Cells("AliasName").Style.BackColor = Color.Pink
                            End If
                        Next

                    Catch ex As Exception
                    End Try
                End With

            End If

        End If

    End Sub

    '********************************************************************************************
    ' Return a table containing only the hardware loops from the given table
    '********************************************************************************************
    Private Function ShowOnlyHdwLoops(ByVal InTbl As DataTable) As DataTable

        ' Get only hardware loops
        Try

            ' Copy followed by Clear gives an empty table with the same columns. Imported rows
            ' therefore keep their schema, and an input with no matching rows still returns a
            ' usable empty table.
            Dim tblLoops As DataTable = InTbl.Copy()
            Dim aryLoops() As DataRow
            Dim i As Integer

            ' Remove all rows from output table
            tblLoops.Clear()

            ' Get all loops with equipment assigned
            aryLoops = InTbl.Select("EquipmentID IS NOT NULL And EquipmentID > '0'")
            If aryLoops.Length > 0 Then

                For i = 0 To aryLoops.Length - 1
                    ' ImportRow copies values and row state into the new table and leaves InTbl
                    ' unchanged.
                    tblLoops.ImportRow(aryLoops(i))
                Next

            End If

            ' Return loops found with acceptable types
            ShowOnlyHdwLoops = tblLoops

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.ShowOnlyhdwLoops - " & ex.ToString)
            End If
            ' With Nothing returned, the grid has no data source, and the column setup in
            ' FillLoopsGrid then raises and logs.
            Return Nothing
        End Try

    End Function

    '********************************************************************************************
    ' Add servers 
    '********************************************************************************************
    Private Sub BrowseServers()

        ' Create server browser object
        Dim oServerBrowser As OPC.OpcServerBrowser = New OPC.OpcServerBrowser()
        Dim Servers() As String = Nothing

        ' Set mouse
        Me.Cursor = Cursors.WaitCursor

        Try

            ' Browse for servers
            oServerBrowser.GetServerList(Servers)

            ' The server list is requested a second time after a 100 ms pause, and the second
            ' result is the one used. Array.Sort then orders the names alphabetically.
            Threading.Thread.Sleep(100)
            oServerBrowser.GetServerList(Servers)

            Array.Sort(Servers)

            ' Fill local server list
            Dim i As Integer
            ' Local Servers is added first, so it is tvOPC.Nodes(0), which the end of this method
            ' expands. Expanding that root matches no branch in tvOPC_AfterExpand, so nothing is
            ' browsed.
            tvOPC.Nodes.Add("Local Servers")

            ' Set Node text
            For i = 0 To UBound(Servers)
                Dim nodeOPC As TreeNode = tvOPC.Nodes(0).Nodes.Add(Servers(i))
                nodeOPC.ImageIndex = 11
                nodeOPC.SelectedImageIndex = 11
                ' One placeholder child gives each server an expander. Expanding the server calls
                ' BrowseOPCServer or BrowseNBSServer, which clear this placeholder.
                nodeOPC.Nodes.Add(msNoItems)
            Next

            ' The connection to the first listed server builds a BrowseTree whose ImageList the
            ' tree view then uses. An empty server list makes Servers(0) throw, which skips the
            ' rest of this block, including the network list.
            moOPC = New OpcServer
            moOPC.Connect(Servers(0))
            moItemTree = New BrowseTree(moOPC)
            tvOPC.ImageList = moItemTree.ImageList

            ' Fill network server list
            Dim Node As TreeNode

            Dim Network As TreeNode = tvOPC.Nodes.Add("Network Servers")
            ' Each network machine gets a placeholder child, so expanding the machine triggers a
            ' browse for servers on that machine.
            Dim Computers() As String = OPC.Common.ComApi.EnumComputers()
            For i = 0 To UBound(Computers)
                Node = Network.Nodes.Add(Computers(i))
                Node.ImageIndex = 16
                Node.SelectedImageIndex = 16
                Node.Nodes.Add(msNoItems)
            Next

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
            End If

        End Try

        Try
            'attempt to set nodes for OPCUA items.
            Dim oRoot As TreeNode = tvOPC.Nodes.Add("OPC UA Servers")
            ' The UA servers come from an XML list at a fixed path. BrowseLanvezaOPCUAServer and
            ' BrowseOPCUAServer reload the same file to find each server's settings.
            Dim oOpcUaSvrList As UASvrList = New UASvrList("C:\BioCommand\OPCUASvrList.xml")

            Dim oNode As TreeNode                                       ' Tree node

            ' Add loops only when the list is nonEmpty
            If oOpcUaSvrList.Count() > 0 Then
                ' If oOpcUaSvrList was not empty.
                For Each uaServer As UASettingsParameters In oOpcUaSvrList.Items()
                    ' UA servers are browsed here, one after another, while the form loads, rather
                    ' than when they are expanded.
                    Dim serverName As String = uaServer.EqpName
                    oNode = oRoot.Nodes.Add(serverName)
                    oNode.ImageIndex = 11
                    oNode.SelectedImageIndex = 11
                    ' Registering each UA server as equipment, with its endpoint URL as the
                    ' OPCServer value, must happen before any drop. SelectEquipment looks UA
                    ' equipment up by name only and does nothing when none is found.
                    AddEquipToTable(serverName, uaServer.EndPointUrl)
                    ' Servers marked LanvezaEquip show a flat list of loops. The others show their
                    ' whole address space.
                    If uaServer.LanvezaEquip Then
                        BrowseLanvezaOPCUAServer(serverName, oNode)
                    Else
                        BrowseOPCUAServer(serverName, oNode)
                    End If
                Next
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
            End If
        End Try

        ' Set mouse
        Me.Cursor = Cursors.Arrow

        ' Set caption
        tvOPC.Nodes(0).Expand()
        ' The caption switches from the browsing text to the server-group title only after all
        ' browsing above has finished.
        GroupBox1.Text = msOPCServers

    End Sub

    '********************************************************************************************
    ' Expand the selected node
    '********************************************************************************************
    Private Sub tvOPC_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvOPC.AfterExpand

        ' The branch is chosen by the node's full path. For example, expanding "Local
        ' Servers\SrvA" browses SrvA, while expanding deeper DA item nodes matches no branch,
        ' because CreateTree already filled them.
        If Not e.Node Is Nothing Then

            ' Get the name of the expanding node
            Dim Server As String = e.Node.Text

            ' Switch on the level of the node being expanded
            If e.Node.FullPath = "Local Servers\" & Server Then

                ' If a server node is expanded, browse the server
                If IsNBSServer(Server) Then
                    ' Servers named in the server list file get the two-level controller tree.
                    ' Every other local server gets its full browse tree.
                    BrowseNBSServer(Server, e.Node)
                Else
                    BrowseOPCServer(Server, e.Node)
                End If

            ElseIf e.Node.FullPath = "Network Servers\" & Server Then

                ' If a machine node is expanded, browse for servers on the machine
                Try

                    ' Create server browser object
                    Dim oServerBrowser As OPC.OpcServerBrowser = New OPC.OpcServerBrowser(Server)
                    ' Expanding a machine asks that machine for its servers and replaces the
                    ' placeholder with one expandable node per server. Any failure leaves the
                    ' placeholder in place and is ignored.
                    Dim Servers() As String = Nothing

                    ' Browse for servers
                    oServerBrowser.GetServerList(Servers)
                    Array.Sort(Servers)

                    ' Add servers
                    e.Node.Nodes.Clear()
                    Dim i As Integer

                    For i = 0 To UBound(Servers)
                        Dim nodeOPC As TreeNode = e.Node.Nodes.Add(Servers(i))
                        nodeOPC.ImageIndex = 11
                        nodeOPC.SelectedImageIndex = 11
                        nodeOPC.Nodes.Add(msNoItems)
                    Next

                Catch ex As Exception

                End Try

            ElseIf Strings.Left(e.Node.FullPath, 16) = "Network Servers\" Then

                ' Get parent node (machine)
                Dim Node As TreeNode = e.Node.Parent

                ' Only a direct child of a machine node is browsed. Nodes deeper under a network
                ' server were already filled by CreateTree.
                If Not Node Is Nothing Then

                    ' Check for a network server
                    If Node.FullPath = "Network Servers\" & Node.Text Then

                        ' OPC network server
                        BrowseNetServer(Node.Text, Server, e.Node)

                    End If
                End If

            ElseIf Strings.Left(e.Node.FullPath, 15) = "OPC UA Servers\" Then
                ' Mid from position 16 takes the first five characters after "OPC UA Servers\".
                ' For example, a server named Bio12A is checked as "OPCUA.Bio12" against the list
                ' file.
                If IsNBSServer("OPCUA." & Mid(e.Node.FullPath, 16, 5)) Then
                    BrowseLanvezaOPCUAServer(Server, e.Node)
                Else
                    ' A third-party UA server is browsed only when its own node is expanded;
                    ' deeper domain nodes were filled recursively. Each expansion reconnects and
                    ' rebuilds the whole subtree.
                    If e.Node.Parent.Text = "OPC UA Servers" Then
                        BrowseOPCUAServer(Server, e.Node)
                    End If
                End If
            End If
        End If

    End Sub


    '********************************************************************************************
    ' Double-click event for the loops treeview
    '********************************************************************************************
    Private Sub tvOPC_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvOPC.DoubleClick

        ' Assigns the node pressed, as a drop onto the grid does.
        If Not moDragNode Is Nothing Then
            ' RowNum -1 makes the Change methods search for a matching unassigned row instead of
            ' targeting a specific row.
            SelectEquipment(moDragNode, -1)
        End If

    End Sub

    '********************************************************************************************
    ' Drag handler
    '********************************************************************************************
    Private Sub tvOPC_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvOPC.ItemDrag

        ' Start drag drop operation
        If Not moDragNode Is Nothing Then
            ' A leaf sends either its UA item tag or its path as text. The payload only has to be
            ' text so that dgvLoops_DragEnter accepts it, because the drop handler reads
            ' moDragNode instead.
            If moDragNode.GetNodeCount(False) = 0 Then
                If Strings.Left(CType(moDragNode.Tag, String), 13) = "3rdPOPCUAItem" Then
                    DoDragDrop(moDragNode.Tag, DragDropEffects.Copy)
                Else
                    DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                End If
            Else
                ' A node with children can be dragged only when its parent is a server from the
                ' list file (a whole controller) or the OPC UA root (a whole UA server). Other
                ' folders start no drag.
                If Not moDragNode.Parent Is Nothing Then
                    If IsNBSServer(moDragNode.Parent.Text) Then
                        'this works when moving all of the equipment
                        DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                    Else
                        If moDragNode.Parent.Text = "OPC UA Servers" Then
                            If IsNBSServer("OPCUA." & Mid(moDragNode.FullPath, 16, 5)) Then
                                DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                            Else
                                DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                            End If

                        End If
                    End If
                End If
            End If
        End If

    End Sub

    '********************************************************************************************
    ' Mouse down handler for the loops treeview
    '********************************************************************************************
    Private Sub tvOPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvOPC.MouseDown

        Dim ptScreen As Point
        Dim Server As String

        Try

            ' Get the node being clicked
            ptScreen.X = e.X
            ptScreen.Y = e.Y
            ' Over empty space GetNodeAt returns Nothing. The FullPath access below then throws,
            ' the error is logged and Server becomes empty, so mbNBSServer ends up False.
            moDragNode = tvOPC.GetNodeAt(ptScreen)
            tvOPC.SelectedNode = moDragNode

            ' Get the server name
            Dim GetServerPath As String = moDragNode.FullPath
            Server = GetServerFromFullPath(GetServerPath)
            Dim LenServer As Integer = Len(Server)

            ' Nodes without a server name, such as the roots and machine nodes, cannot be dragged.
            ' A node whose path ends with its server name is the DA server node itself, for
            ' example "Network Servers\PC1\SrvA" with server "PC1\SrvA", and is blocked too. UA
            ' server nodes are exempt.
            If Server = "" Then
                moDragNode = Nothing
            ElseIf Strings.Right(GetServerPath, LenServer) = Server And Strings.Left(GetServerPath, 14) <> "OPC UA Servers" Then
                'don't let the root node be selected.
                moDragNode = Nothing
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.tvOPCMouseDown - " & ex.ToString)
            End If
            Server = ""
        End Try

        ' Is this an NBS server
        If IsNBSServer(Server) Then
            ' The flag is recomputed on every click, so when SelectEquipment runs it describes the
            ' server of the node clicked last.
            mbNBSServer = True
        Else
            mbNBSServer = False
        End If

        ' Refresh
        Refresh()

    End Sub

    '********************************************************************************************
    ' Is this a NBS server
    '********************************************************************************************
    Private Function IsNBSServer(ByVal Servername As String) As Boolean

        Try

            If Servername = "" Then
                Return False
            End If

            ' Names holding a backslash are the machine-qualified form built by
            ' GetServerFromFullPath, so network servers are never treated as list servers.
            If InStr(Servername, "\") > 0 Then
                Return False
            End If

            Dim path As String = Application.StartupPath

            ' The list file in the application folder is reread on every call and searched as a
            ' case-insensitive substring of its whole text. For example, a file containing
            ' "OPCUA.Bio12Plus" matches "opcua.bio12". A missing file is logged and gives False.
            Dim ServerList As String = System.IO.File.ReadAllText(path + "\NBSServerList.txt")
            If InStr(UCase(ServerList), UCase(Servername)) > 0 Then
                Return True
            End If

            Return False

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.IsNBSServer - " & ex.ToString)
            End If
            Return False

        End Try

    End Function

    '********************************************************************************************
    ' Brose for items in the specificed server and update the node
    '********************************************************************************************
    Private Sub BrowseOPCServer(ByVal Server As String, ByVal Node As TreeNode)

        ' Local variables
        Dim Status As OPCDA.SERVERSTATUS = Nothing

        ' Set mouse
        Me.Cursor = Cursors.WaitCursor

        ' Disconnect from current server
        Try
            ' Only one DA connection exists at a time. The previous server is disconnected first,
            ' and a failure there is logged but does not stop the new connection.
            If Not moOPC Is Nothing Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer disconnecting - " & ex.ToString)
            End If
        End Try

        ' Connect to the selected server
        Dim retval As Integer
        Try
            moOPC = New OpcServer
            ' Connect returns an HRESULT rather than throwing. On a failed result the error is
            ' reported, moOPC is cleared, and the node keeps its placeholder, because Clear has
            ' not run yet.
            retval = moOPC.Connect(Server)
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at connection to server.", , "NBS OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer - " & retval.ToString())
                End If
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "NBS OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer connecting - " & ex.ToString)
            End If
            moOPC = Nothing
            Return
        End Try

        ' Get the server status
        retval = moOPC.GetStatus(Status)
        ' GetStatus checks that the connected server answers before the tree is built. A failure
        ' clears moOPC and leaves the placeholder in place.
        If OPC.HRESULTS.Failed(retval) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & retval.ToString() & " at GetStatus.", , "NBS OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer get status - " & retval.ToString)
            End If
            moOPC = Nothing
            Return
        End If

        ' Browse the selected server
        Try

            ' The placeholder is removed only now, so if CreateTree then fails the node is left
            ' with no children.
            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            retval = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at browsing the server.", , "NBS OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & retval.ToString)
                End If
                Return
            End If

            If Not moItemTree.Root Is Nothing Then
                ' CreateTree builds the whole item hierarchy at once. Its root nodes move under
                ' the server node with all their descendants, so expanding them later needs no
                ' browsing.
                Node.Nodes.AddRange(moItemTree.Root)
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & ex.ToString)
            End If
        End Try

        ' Set mouse
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Same steps as BrowseOPCServer, but Connect receives the machine and the server separately,
    ''' so the DA connection goes to the remote machine. It is called only for nodes directly under
    ''' a machine node.
    ''' </summary>
    Private Sub BrowseNetServer(ByVal Machine As String, ByVal Server As String, ByVal Node As TreeNode)
        ' Local variables
        Dim Status As OPCDA.SERVERSTATUS = Nothing

        ' Set mouse
        Me.Cursor = Cursors.WaitCursor

        ' Disconnect from current server
        Try
            If Not moOPC Is Nothing Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer disconnecting - " & ex.ToString)
            End If
        End Try

        ' Connect to the selected server
        Dim retval As Integer

        Try
            moOPC = New OpcServer
            ' The two-argument Connect replaces the single-name form used for local servers. The
            ' HRESULT is checked the same way.
            retval = moOPC.Connect(Machine, Server)
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at connection to server.", , "NBS net OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer - " & retval.ToString())
                End If
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "NBS net OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer connecting - " & ex.ToString)
            End If
            moOPC = Nothing
            Return
        End Try

        ' Get the server status
        retval = moOPC.GetStatus(Status)
        If OPC.HRESULTS.Failed(retval) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & retval.ToString() & " at GetStatus.", , "NBS net OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer get status - " & retval.ToString)
            End If
            moOPC = Nothing
            Return
        End If

        ' Browse the selected server
        Try

            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            retval = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at browsing the server.", , "NBS net OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer refresh tree - " & retval.ToString())
                End If
                Return
            End If

            If Not moItemTree.Root Is Nothing Then
                Node.Nodes.AddRange(moItemTree.Root)
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNetServer refresh tree - " & ex.ToString)
            End If
        End Try

        ' Set mouse
        Me.Cursor = Cursors.Arrow

    End Sub

    '********************************************************************************************
    ' Brose for items in the specificed server and update the node
    '********************************************************************************************
    Private Sub BrowseNBSServer(ByVal Server As String, ByVal Node As TreeNode)

        ' Local variables
        Dim Status As OPCDA.SERVERSTATUS = Nothing

        ' Set mouse
        Me.Cursor = Cursors.WaitCursor

        ' Disconnect from current server
        Try
            If Not moOPC Is Nothing Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer disconnecting - " & ex.ToString)
            End If
        End Try

        ' Connect to the selected server
        Dim retval As Integer
        Try
            moOPC = New OpcServer
            retval = moOPC.Connect(Server)
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at connection to server.", , "NBS OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer connecting - " & retval.ToString())
                End If
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "NBS OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer connecting - " & ex.ToString)
            End If
            moOPC = Nothing
            Return
        End Try

        ' Get the server status
        retval = moOPC.GetStatus(Status)
        If OPC.HRESULTS.Failed(retval) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & retval.ToString() & " at GetStatus.", , "NBS OPC Browser")
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer get status - " & retval.ToString)
            End If
            moOPC = Nothing
            Return
        End If

        ' Browse the selected server
        Try

            ' As in BrowseOPCServer, the placeholder is cleared only after connecting and checking
            ' status have succeeded.
            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            retval = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(retval) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & retval.ToString() & " at browsing the server.", , "NBS OPC Browser")
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer refresh tree - " & retval.ToString)
                End If
                Return
            End If

            Dim Branch As TreeNode
            Dim Leaf As TreeNode
            Dim tn As TreeNode

            If Not moItemTree.Root Is Nothing Then

                ' Only two levels are copied: each top-level branch, and under it each child that
                ' itself has children, added without those children. For example, the tree Ctrl >
                ' pH > PV becomes SrvA\Ctrl\pH, so SelectEquipment reads Ctrl as the equipment and
                ' pH as the loop name.
                For Each Branch In moItemTree.Root

                    tn = Node.Nodes.Add(Branch.Text)

                    For Each Leaf In Branch.Nodes
                        If Leaf.Nodes.Count > 0 Then
                            Dim nodeOPC As TreeNode = tn.Nodes.Add(Leaf.Text)
                            ' The copied loop nodes are leaves, so ItemDrag sends their path. The
                            ' branch above them can be dragged as a whole controller because its
                            ' parent is a list server.
                            nodeOPC.ImageIndex = 24
                            nodeOPC.SelectedImageIndex = 28
                        End If
                    Next
                Next

            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.BrowseNBSServer refresh tree - " & ex.ToString)
            End If
        End Try

        ' Set mouse
        Me.Cursor = Cursors.Arrow

    End Sub

    '********************************************************************************************
    ' Get the server name from node path
    '********************************************************************************************
    Private Function GetServerFromFullPath(ByVal Path As String) As String

        Try

            Dim sMachine As String = ""
            Dim sServer As String = ""
            Dim sTemp As String = Path
            Dim i As Integer
            ' Each root prefix is stripped by its exact length: 14 for "Local Servers\", 16 for
            ' "Network Servers\", 15 for "OPC UA Servers\" and 13 for the "3rdPOPCUAItem" tag
            ' prefix. Any other input returns "".
            If InStr(sTemp, "Local Servers\") = 1 Then

                ' Local server
                sTemp = Strings.Right(sTemp, (Len(sTemp) - 14))
                i = InStr(sTemp, "\")

                ' For example, "Local Servers\SrvA\Ctrl\pH" leaves "SrvA\Ctrl\pH" and returns
                ' SrvA. The server node itself returns its whole remainder.
                If i > 1 Then
                    sServer = Strings.Left(sTemp, i - 1)
                Else
                    sServer = sTemp
                End If

            ElseIf InStr(sTemp, "Network Servers\") = 1 Then

                sTemp = Strings.Right(sTemp, (Len(sTemp) - 16))
                i = InStr(sTemp, "\")
                ' A network path returns machine and server joined by a backslash, so "Network
                ' Servers\PC1\SrvA\Item" gives "PC1\SrvA". A bare machine node has no second
                ' backslash and returns "", which MouseDown uses to block dragging machines.
                If i > 1 Then
                    sMachine = Strings.Left(sTemp, i - 1)
                    sTemp = Strings.Right(sTemp, (Len(sTemp) - i))
                    i = InStr(sTemp, "\")
                    If i > 1 Then
                        sServer = Strings.Left(sTemp, i - 1)
                        sServer = sMachine & "\" & sServer
                    Else
                        sServer = sMachine & "\" & sTemp
                    End If
                Else
                    sServer = ""
                End If

            ElseIf InStr(sTemp, "OPC UA Servers\") = 1 Then

                sTemp = Strings.Right(sTemp, (Len(sTemp) - 15))
                i = InStr(sTemp, "\")
                ' A UA path returns the first segment after the root, whether the node is the
                ' server itself or lies below it.
                If i > 1 Then
                    sServer = Strings.Left(sTemp, i - 1)
                Else
                    If sTemp = "<Click to add new server>" Then
                        sServer = sTemp
                    Else
                        sServer = sTemp
                    End If
                End If
            ElseIf InStr(sTemp, "3rdPOPCUAItem") = 1 Then
                ' Slashes in the domain were turned into dots when the tag was built, so the last
                ' slash is the one after the server name. For example,
                ' "3rdPOPCUAItemSrvB/Objects.Reactor.Temp" gives SrvB.
                sTemp = Strings.Right(sTemp, Len(Path) - 13)
                i = InStrRev(sTemp, "/")
                If i > 0 Then
                    sServer = Strings.Left(sTemp, i - 1)
                Else
                    sServer = ""
                End If
            End If

            ' Return final name
            GetServerFromFullPath = sServer

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.GetServerFromFullPath - " & ex.ToString)
            End If
            Return ""

        End Try

    End Function

    '********************************************************************************************
    ' Select equipment from the selected node 
    '********************************************************************************************
    Private Sub SelectEquipment(ByVal Node As TreeNode, ByVal RowNum As Integer)

        Dim sFullPath As String = Node.FullPath
        Dim sServer As String
        Dim sItem As String
        Dim sEquipment As String
        Dim sLoop As String
        Dim iEquipmentID As Integer
        Dim iLoc As Integer
        Dim childnode As TreeNode

        ' Get the name of the selected node    

        If InStr(CType(Node.Tag, String), "3rdPOPCUAItem") = 1 Then
            ' The item-tag test must come before the "OPC UA Servers" path test, because
            ' third-party UA leaves sit under that root too. For them the tag, not the path, names
            ' the server and the item.
            sLoop = GetItemFromFullPath(CType(Node.Tag, String))
            sEquipment = GetServerFromFullPath(CType(Node.Tag, String))
            Dim tblEquipment As New DataTable

            ' The Equipment table is read from the batch database for "Batch" and from the recipe
            ' database otherwise, the same choice AddEquipToTable makes.
            If msDBType = "Batch" Then
                moDB.GetDb(tblEquipment, msDBName, "Equipment")
            Else
                moDB.GetDb(tblEquipment, "RecipeDatabase", "Equipment")
            End If

            ' Quotes are doubled so that a name such as Tank'A stays a valid filter literal. Only
            ' the name is matched, and the first row is taken; BrowseServers registered that row
            ' for this server.
            Dim aryEquipment() As DataRow = tblEquipment.Select("EquipmentName = '" & Replace(sEquipment, "'", "''") & "'")
            If aryEquipment.Length > 0 Then
                iEquipmentID = CType(aryEquipment(0)("EquipmentID"), Integer)
                If iEquipmentID >= 0 Then
                    ' For third-party UA items the equipment name is also passed as the server.
                    ' RowNum passes the drop row through, so the item lands on that row when the
                    ' row is in range.
                    Change3PEquipment(sEquipment, sLoop, sEquipment, iEquipmentID, RowNum)
                End If
            End If
            Exit Sub
        ElseIf Strings.Left(sFullPath, 14) = "OPC UA Servers" Then
            ' This node belongs to a server that BrowseLanvezaOPCUAServer filled: its text is the
            ' alias and its Tag is the loop name.
            sEquipment = GetServerFromFullPath(sFullPath)
            sLoop = GetItemFromFullPath(sFullPath)
            Dim tblEquipment As New DataTable

            If msDBType = "Batch" Then
                moDB.GetDb(tblEquipment, msDBName, "Equipment")
            Else
                moDB.GetDb(tblEquipment, "RecipeDatabase", "Equipment")
            End If
            Dim aryEquipment() As DataRow = tblEquipment.Select("EquipmentName = '" & Replace(sEquipment, "'", "''") & "'")
            If aryEquipment.Length > 0 Then
                iEquipmentID = CType(aryEquipment(0)("EquipmentID"), Integer)
                If iEquipmentID >= 0 Then
                    ' An empty item means the server node itself was dropped, so each child loop
                    ' is assigned in turn. Otherwise only this node is assigned.
                    If sLoop = "" Then
                        For Each childnode In Node.Nodes
                            ChangeLanvezaUAEquipment(CType(childnode.Tag, String), childnode.Text, sEquipment, iEquipmentID)
                        Next
                    Else
                        ChangeLanvezaUAEquipment(CType(Node.Tag, String), sLoop, sEquipment, iEquipmentID)
                        Exit Sub
                    End If
                End If
            End If

        Else
            ' GetItemFromFullPath returns everything after the server segment, such as "Ctrl\pH"
            ' for "Local Servers\SrvA\Ctrl\pH". That is split into the equipment part before the
            ' first backslash and the loop part after it.
            sServer = GetServerFromFullPath(sFullPath)
            sLoop = GetItemFromFullPath(sFullPath)

            ' Add equipment to equipment table (if it is not already in the table) and set the equipment ID
            iLoc = InStr(sLoop, "\")
            If (iLoc > 1) Then
                sItem = Strings.Left(sLoop, iLoc - 1)
                sEquipment = Strings.Right(sLoop, Len(sLoop) - iLoc)
                ' The first segment becomes the equipment, added under this server if it is new. A
                ' negative ID means no row could be found or created, so nothing is assigned.
                iEquipmentID = AddEquipToTable(sItem, sServer)
                If iEquipmentID >= 0 Then
                    ' List servers use the controller tag layout. For other servers only a node
                    ' with no descendants is assigned, so dropping a third-party folder does
                    ' nothing.
                    If mbNBSServer Then
                        ChangeNBSEquipment(sServer, sEquipment, sItem, iEquipmentID)
                    Else
                        'new if statement to check for third party
                        If Node.GetNodeCount(True) = 0 Then
                            Change3PEquipment(sServer, sEquipment, sItem, iEquipmentID, -1)
                        End If
                    End If
                End If
            Else
                ' Controller, so each of it's parameters
                If mbNBSServer Then
                    iEquipmentID = AddEquipToTable(sLoop, sServer)
                    If iEquipmentID >= 0 Then
                        For Each childnode In Node.Nodes
                            ChangeNBSEquipment(sServer, childnode.Text, sLoop, iEquipmentID)
                        Next
                    End If
                End If
            End If

        End If

    End Sub

    '********************************************************************************************
    ' Select equipment from the selected node 
    '********************************************************************************************
    Private Sub ChangeLanvezaUAEquipment(ByVal LpName As String, ByVal AliasName As String, ByVal Equipment As String, ByVal EqID As Integer)
        ' Update grid 
        Dim iRow As Integer = 0

        ' Takes the first row whose LoopName equals the node's Tag and whose Equipment cell is
        ' still empty. A second row with the same loop name needs another drop.
        For iRow = 0 To dgvLoops.RowCount - 1

            ' Found empty field
            If dgvLoops.Rows(iRow).Cells("LoopName").Value = LpName And dgvLoops.Rows(iRow).Cells("Equipment").Value = Nothing Then

                ' Change equipment ID
                dgvLoops.Rows(iRow).Cells("Equipment").Value = Equipment
                dgvLoops.Rows(iRow).Cells("EquipmentID").Value = EqID
                ' Tags are built as equipment.loop.suffix, for example Srv1.Loop_pH.PV. The
                ' control-mode and primary suffixes written here, ControlModeEnum and Primary1,
                ' differ from the ones ChangeNBSEquipment writes.
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDPV").Value = Equipment & "." & LpName & ".PV"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSP").Value = Equipment & "." & LpName & ".SP"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDOUT").Value = Equipment & "." & LpName & ".OU"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDMODE").Value = Equipment & "." & LpName & ".Mode"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDUNITS").Value = Equipment & "." & LpName & ".Units"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDP").Value = Equipment & "." & LpName & ".PGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDI").Value = Equipment & "." & LpName & ".IGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDD").Value = Equipment & "." & LpName & ".DGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDDB").Value = Equipment & "." & LpName & ".DeadBand"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDCM").Value = Equipment & "." & LpName & ".ControlModeEnum"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDTotal").Value = Equipment & "." & LpName & ".Total"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPL").Value = Equipment & "." & LpName & ".SPLowLim"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPH").Value = Equipment & "." & LpName & ".SPHighLim"
                dgvLoops.Rows(iRow).Cells("Unused1").Value = Equipment & "." & LpName & ".Primary1"
                ' The alias always takes the node text read from the server. The other Change
                ' methods replace the alias only when it ends with an underscore.
                dgvLoops.Rows(iRow).Cells("AliasName").Value = AliasName
                ' PaleGreen on LoopName is the mark SaveLoopAssignments checks, so this colour
                ' must stay in step with that method.
                dgvLoops.Rows(iRow).Cells("LoopName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("AliasName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("Equipment").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("OPCServer").Style.BackColor = Color.PaleGreen

                Exit Sub

            End If

        Next

    End Sub

    '********************************************************************************************
    ' Select equipment from the selected node 
    '********************************************************************************************
    Private Sub ChangeNBSEquipment(ByVal Server As String, ByVal LpName As String, ByVal Equipment As String, ByVal EqID As Integer)

        ' Update grid 
        Dim iRow As Integer = 0

        ' Finds the first row whose LoopName equals LpName exactly and whose Equipment cell is
        ' empty. Each call therefore assigns at most one row and skips loops already assigned
        ' since the grid was last filled.
        For iRow = 0 To dgvLoops.RowCount - 1

            ' Found empty field
            If dgvLoops.Rows(iRow).Cells("LoopName").Value = LpName And dgvLoops.Rows(iRow).Cells("Equipment").Value = Nothing Then

                ' Change equipment ID
                dgvLoops.Rows(iRow).Cells("OPCServer").Value = Server
                dgvLoops.Rows(iRow).Cells("Equipment").Value = Equipment
                dgvLoops.Rows(iRow).Cells("EquipmentID").Value = EqID
                ' Every tag is Equipment.LpName.suffix; for example, equipment Ctrl and loop pH
                ' give Ctrl.pH.PV, Ctrl.pH.SP and so on.
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDPV").Value = Equipment & "." & LpName & ".PV"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSP").Value = Equipment & "." & LpName & ".SP"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDOUT").Value = Equipment & "." & LpName & ".OU"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDMODE").Value = Equipment & "." & LpName & ".Mode"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDUNITS").Value = Equipment & "." & LpName & ".Units"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDP").Value = Equipment & "." & LpName & ".PGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDI").Value = Equipment & "." & LpName & ".IGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDD").Value = Equipment & "." & LpName & ".DGain"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDDB").Value = Equipment & "." & LpName & ".DeadBand"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDCM").Value = Equipment & "." & LpName & ".CtrlMode"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDTotal").Value = Equipment & "." & LpName & ".Total"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPL").Value = Equipment & "." & LpName & ".SPLowLim"
                dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPH").Value = Equipment & "." & LpName & ".SPHighLim"
                dgvLoops.Rows(iRow).Cells("Unused1").Value = Equipment & "." & LpName & ".Primary"
                ' Only an alias ending in an underscore is rebuilt; for example, pH_ with
                ' equipment Tank_3 becomes pH_3. An alias the user typed without a trailing
                ' underscore is kept.
                If Strings.Right(dgvLoops.Rows(iRow).Cells("AliasName").Value, 1) = "_" Then
                    dgvLoops.Rows(iRow).Cells("AliasName").Value = LpName & "_" & GetControllerSuffix(Equipment)
                End If
                dgvLoops.Rows(iRow).Cells("LoopName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("AliasName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("Equipment").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(iRow).Cells("OPCServer").Style.BackColor = Color.PaleGreen

                Exit Sub

            End If

        Next

    End Sub

    '********************************************************************************************
    ' Select equipment from a server other than NBS bioreactor controller 
    '********************************************************************************************
    Private Sub Change3PEquipment(ByVal Server As String, ByVal LpName As String, ByVal Equipment As String, ByVal EqID As Integer, Optional ByVal RowNum As Integer = -1)

        ' Check if loop name contains sp from out 
        If Strings.Right(LpName, 3) <> ".SP" And Strings.Right(LpName, 3) <> ".OU" And Strings.Right(LpName, 6) <> ".Units" And Strings.Right(LpName, 5) <> ".Mode" Then

            ' A drop below the last row searches for the loop
            If RowNum >= dgvLoops.RowCount Then
                ' A drop below the last row, as computed in dgvLoops_DragDrop, falls back to
                ' searching, the same as a double-click.
                RowNum = -1
            End If

            If RowNum = -1 Then
                ' Update grid 
                Dim iRow As Integer = 0
                ' Takes the first row that has a non-empty LoopName occurring anywhere inside the
                ' item name and no equipment yet. For example, loop Temp matches item
                ' Objects.Reactor.Temp.
                For iRow = 0 To dgvLoops.RowCount - 1

                    ' Found empty field
                    If dgvLoops.Rows(iRow).Cells("LoopName").Value <> "" And InStr(LpName, CType(dgvLoops.Rows(iRow).Cells("LoopName").Value, String)) > 0 And dgvLoops.Rows(iRow).Cells("Equipment").Value = Nothing Then
                        RowNum = iRow
                        Exit For
                    End If

                Next iRow
            End If

            ' A value of -1 after the search means no row qualified, and the drop is ignored. With
            ' an explicit row the loop name is not checked, so any displayed row can be
            ' overwritten.
            If RowNum >= 0 Then
                ' Change equipment ID
                dgvLoops.Rows(RowNum).Cells("OPCServer").Value = Server
                dgvLoops.Rows(RowNum).Cells("Equipment").Value = Equipment
                dgvLoops.Rows(RowNum).Cells("EquipmentID").Value = EqID
                ' The full item name becomes the PV tag with no equipment prefix. The secondary
                ' tags are blanked until separate .SP, .OU, .Mode or .Units items are dropped.
                dgvLoops.Rows(RowNum).Cells("OPCServerTagIDPV").Value = LpName
                dgvLoops.Rows(RowNum).Cells("OPCServerTagIDSP").Value = ""
                dgvLoops.Rows(RowNum).Cells("OPCServerTagIDOUT").Value = ""
                dgvLoops.Rows(RowNum).Cells("OPCServerTagIDMODE").Value = ""
                dgvLoops.Rows(RowNum).Cells("OPCServerTagIDUNITS").Value = ""
                dgvLoops.Rows(RowNum).Cells("Unused1").Value = ""
                If Strings.Right(dgvLoops.Rows(RowNum).Cells("AliasName").Value, 1) = "_" Then
                    dgvLoops.Rows(RowNum).Cells("AliasName").Value = LpName & "_" & GetControllerSuffix(Equipment)
                End If
                dgvLoops.Rows(RowNum).Cells("LoopName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(RowNum).Cells("AliasName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(RowNum).Cells("Equipment").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(RowNum).Cells("OPCServer").Style.BackColor = Color.PaleGreen

            End If

        Else

            ' Update grid 
            Dim iRow As Integer = 0
            Dim sLoopVal As String

            ' A secondary item attaches to the row already holding the same equipment and server
            ' whose loop name occurs in the item, so the PV item must be dropped first. For
            ' example, after Temp, dropping Temp.SP sets the SP tag to the equipment name followed
            ' by ".Temp.SP".
            For iRow = 0 To dgvLoops.RowCount - 1

                sLoopVal = CType(dgvLoops.Rows(iRow).Cells("LoopName").Value, String)

                ' Found empty field
                If InStr(LpName, sLoopVal) > 0 And dgvLoops.Rows(iRow).Cells("Equipment").Value = Equipment And dgvLoops.Rows(iRow).Cells("OPCServer").Value = Server Then

                    If Strings.Right(LpName, 3) = ".SP" Then
                        dgvLoops.Rows(iRow).Cells("OPCServerTagIDSP").Value = Equipment & "." & LpName
                    ElseIf Strings.Right(LpName, 3) = ".OU" Then
                        dgvLoops.Rows(iRow).Cells("OPCServerTagIDOUT").Value = Equipment & "." & LpName
                    ElseIf Strings.Right(LpName, 5) = ".Mode" Then
                        dgvLoops.Rows(iRow).Cells("OPCServerTagIDMODE").Value = Equipment & "." & LpName
                    ElseIf Strings.Right(LpName, 6) = ".Units" Then
                        dgvLoops.Rows(iRow).Cells("OPCServerTagIDUNITS").Value = Equipment & "." & LpName
                    End If

                    Exit Sub

                End If

            Next iRow


        End If

    End Sub

    '********************************************************************************************
    ' Return the item name from the path
    '********************************************************************************************
    Private Function GetItemFromFullPath(ByVal Path As String) As String
        Try

            Dim sItem As String = ""
            Dim sTemp As String = Path
            Dim iLoc As Integer

            If InStr(sTemp, "Local Servers\") = 1 Then

                ' Local server
                sTemp = Strings.Right(sTemp, (Len(sTemp) - 14))
                iLoc = InStr(sTemp, "\")

                ' The item is everything after the server segment, and only when something follows
                ' the backslash. "Local Servers\SrvA\Ctrl\pH" gives "Ctrl\pH", while "Local
                ' Servers\SrvA" gives "".
                If iLoc > 1 And iLoc < Len(sTemp) Then
                    sItem = Strings.Right(sTemp, Len(sTemp) - iLoc)
                End If

            ElseIf InStr(sTemp, "Network Servers\") = 1 Then

                ' Network server
                sTemp = Strings.Right(sTemp, (Len(sTemp) - 16))

                iLoc = InStr(sTemp, "\")
                ' A network path skips two segments, machine then server, so "Network
                ' Servers\PC1\SrvA\Item" gives "Item", and a machine or server node gives "".
                If iLoc > 1 And iLoc < Len(sTemp) Then
                    sTemp = Strings.Right(sTemp, Len(sTemp) - iLoc)
                End If

                iLoc = InStr(sTemp, "\")
                If iLoc > 1 And iLoc < Len(sTemp) Then
                    sItem = Strings.Right(sTemp, Len(sTemp) - iLoc)
                End If

            ElseIf InStr(sTemp, "OPC UA Servers\") = 1 Then
                sTemp = Strings.Right(sTemp, (Len(sTemp) - 15))

                iLoc = InStr(sTemp, "\")
                ' For UA paths the result is everything below the server node. An empty result
                ' tells SelectEquipment that the server node itself was dropped.
                If iLoc > 1 And iLoc < Len(sTemp) Then
                    sItem = Strings.Right(sTemp, Len(sTemp) - iLoc)
                End If
            ElseIf InStr(sTemp, "3rdPOPCUAItem") = 1 Then
                ' For item tags the result is the dotted domain path after the last slash, such as
                ' "Objects.Reactor.Temp" from "3rdPOPCUAItemSrvB/Objects.Reactor.Temp".
                sTemp = Strings.Right(sTemp, Len(Path) - 13)
                iLoc = InStrRev(sTemp, "/")
                If iLoc > 0 Then
                    sItem = Strings.Right(sTemp, Len(sTemp) - iLoc)
                Else
                    sItem = ""
                End If
            End If

            ' Return final name
            GetItemFromFullPath = sItem

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.GetItemFromFullPath - " & ex.ToString)
            End If
            Return ""

        End Try

    End Function

    '********************************************************************************************
    ' Add Equipment to the equipment table and retrieve the equipment id
    '********************************************************************************************
    Private Function AddEquipToTable(ByVal Equipment As String, ByVal Server As String, Optional ByVal OpcDesc As String = "", Optional ByVal UserPW As String = "", Optional ByVal SecPolicy As String = "") As Integer

        Try

            Dim tblEquipment As New DataTable
            Dim oEquipment As DbSetup.Equipment

            ' Reads the whole Equipment table of the current database and filters it in memory by
            ' name and server together. Quotes are doubled so that names with apostrophes still
            ' form a valid filter.
            If msDBType = "Batch" Then
                moDB.GetDb(tblEquipment, msDBName, "Equipment")
            Else
                moDB.GetDb(tblEquipment, "RecipeDatabase", "Equipment")
            End If

            Dim aryEquipment() As DataRow = tblEquipment.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "'" & " And OPCServer = '" & Replace(Server, "'", "''") & "'")
            If aryEquipment.Length = 0 Then

                ' Add equipment
                oEquipment = New DbSetup.Equipment
                ' A missing name and server pair is inserted with the optional credential and
                ' policy values in UserName and Type, a fixed default description unless OpcDesc
                ' is given, and the current recipe ID.
                oEquipment.EquipmentName = Equipment
                oEquipment.OPCServerName = Server
                oEquipment.UserName = UserPW
                oEquipment.Type = SecPolicy
                If OpcDesc = "" Then
                    oEquipment.Description = "NBS Controller"
                Else
                    oEquipment.Description = OpcDesc
                End If
                oEquipment.RecipeID = miRecipeID

                ' The table is reloaded after the insert because the database assigns the new
                ' EquipmentID, and the same filter then finds it.
                tblEquipment = New DataTable
                If msDBType = "Batch" Then
                    moDB.AddDb(oEquipment, msDBName, "Equipment")
                    moDB.GetDb(tblEquipment, msDBName, "Equipment")
                Else
                    moDB.AddDb(oEquipment, "RecipeDatabase", "Equipment")
                    moDB.GetDb(tblEquipment, "RecipeDatabase", "Equipment")
                End If
                aryEquipment = tblEquipment.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "'" & " And OPCServer = '" & Replace(Server, "'", "''") & "'")
            End If

            ' -1 means no row could be found or added. SelectEquipment checks for a non-negative
            ' ID before it touches the grid.
            If (aryEquipment.Length > 0) Then
                ' Return equipment ID
                AddEquipToTable = CType(aryEquipment(0)("EquipmentID"), Integer)
            Else
                ' Cannot add equipment
                AddEquipToTable = -1
            End If

        Catch ex As Exception

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmSelLoop.AddEquipToTable - " & ex.ToString)
            End If
            Return -1

        End Try

    End Function

    '********************************************************************************************
    ' Get suffix for controller
    '********************************************************************************************
    Private Function GetControllerSuffix(ByVal Controller As String) As String

        ' The suffix is the text after the first underscore, or else after the first space, or
        ' else the whole name. Tank_3 gives 3, A_B_C gives B_C, Tank 3 gives 3 and Tank3 gives
        ' Tank3.
        Dim i As Integer = InStr(Controller, "_")

        If i > 0 Then
            GetControllerSuffix = Strings.Right(Controller, Len(Controller) - i)
        Else
            i = InStr(Controller, " ")
            If i > 0 Then
                GetControllerSuffix = Strings.Right(Controller, Len(Controller) - i)
            Else
                GetControllerSuffix = Controller
            End If
        End If

    End Function

    '********************************************************************************************
    ' Button handler
    '********************************************************************************************
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        ' Close the form
        Me.Close()

    End Sub

    '********************************************************************************************
    ' Clear loops grid to default
    '********************************************************************************************
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click

        ' Refilling throws away unsaved assignments, since nothing is written until the form
        ' closes.
        FillLoopsGrid()

    End Sub

    '********************************************************************************************
    ' DragDrop handler
    '********************************************************************************************
    Private Sub dgvLoops_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragDrop
        If Not moDragNode Is Nothing Then
            ' Get the selected controller and its loops 
            Dim iRowNum As Integer = -1
            Dim iFirstRow As Integer = dgvLoops.FirstDisplayedScrollingRowIndex
            Dim ptTarget As New Point(e.X, e.Y)
            Dim rect As Rectangle
            Dim iRowOffset As Integer

            ' Determine closest loop row from the drop location
            ptTarget = dgvLoops.PointToClient(ptTarget)
            ' e.X and e.Y are screen coordinates, converted to client ones above. The row is the
            ' first visible row plus whole row heights below its top edge. For example, first
            ' visible row 3, top 22, height 22 and drop Y 80 give (80 - 22) \ 22 = 2, so row 5.
            ' Only the third-party path uses this row.
            rect = dgvLoops.GetRowDisplayRectangle(iFirstRow, False)
            iRowOffset = (ptTarget.Y - rect.Top) \ rect.Height
            iRowNum = iFirstRow + iRowOffset

            ' Drop equipment
            SelectEquipment(moDragNode, iRowNum)

        End If

    End Sub

    '********************************************************************************************
    ' DragEnter handler
    '********************************************************************************************
    Private Sub dgvLoops_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragEnter

        ' Any text payload is accepted as a copy. The data is never inspected, because the drop
        ' acts on moDragNode.
        Try
            ' Check that the data is text
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Copy
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmAsgnEq.DragEnterHandler - " & ex.ToString)
            End If
        End Try

    End Sub

    '********************************************************************************************
    ' Save all changes
    '********************************************************************************************
    Private Sub SaveLoopAssignments()

        ' Local Variables
        Dim oLoops As DbSetup.Loops
        Dim iRow As Integer = 0

        ' Only rows coloured PaleGreen by a Change method and having a positive LoopID are
        ' written, so pink rows and rows reset by btnClear cause no update.
        For iRow = 0 To dgvLoops.RowCount() - 1

            ' Change equipment ID
            If dgvLoops.Rows(iRow).Cells("LoopName").Style.BackColor = Color.PaleGreen Then
                If dgvLoops.Rows(iRow).Cells("LoopID").Value > 0 Then
                    ' Update datbase
                    Try
                        ' Every loop field is copied back from the grid, including the hidden
                        ' ones, so UpdateDb receives the whole row. The unbound OPCServer and
                        ' Equipment columns are not part of it.
                        oLoops = New DbSetup.Loops()
                        oLoops.LoopID = CType(dgvLoops.Rows(iRow).Cells("LoopID").Value, Decimal)
                        oLoops.RecipeID = CType(dgvLoops.Rows(iRow).Cells("RecipeID").Value, Decimal)
                        oLoops.LoopName = CType(dgvLoops.Rows(iRow).Cells("LoopName").Value, String)
                        oLoops.AliasName = CType(dgvLoops.Rows(iRow).Cells("AliasName").Value, String)
                        oLoops.EquipmentID = CType(dgvLoops.Rows(iRow).Cells("EquipmentID").Value, Nullable(Of Decimal))
                        oLoops.OPCServerTagMODE = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDMODE").Value, String)
                        oLoops.OPCServerTagOUT = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDOUT").Value, String)
                        oLoops.OPCServerTagPV = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDPV").Value, String)
                        oLoops.OPCServerTagSP = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDSP").Value, String)
                        oLoops.OPCServerTagUNITS = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDUNITS").Value, String)

                        oLoops.OPCServerTagProp = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDP").Value, String)
                        oLoops.OPCServerTagIntegral = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDI").Value, String)
                        oLoops.OpcServerTagDerivative = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDD").Value, String)
                        oLoops.OPCServerTagDeadBand = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDDB").Value, String)
                        oLoops.OPCServerTagControlMode = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDCM").Value, String)
                        oLoops.OPCServerTagTotalizer = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDTotal").Value, String)
                        oLoops.OPCServerTagSPL = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPL").Value, String)
                        oLoops.OPCServerTagSPH = CType(dgvLoops.Rows(iRow).Cells("OPCServerTagIDSPH").Value, String)

                        oLoops.Unused1 = CType(dgvLoops.Rows(iRow).Cells("Unused1").Value, String)
                        oLoops.InActive = CType(dgvLoops.Rows(iRow).Cells("InActive").Value, Boolean)
                        ' InitialSetpoint stays unset when the cell holds DBNull rather than being
                        ' converted.
                        If Not IsDBNull(dgvLoops.Rows(iRow).Cells("InitialSetpoint").Value) Then
                            oLoops.InitialSetpoint = New Nullable(Of Single)(CType(dgvLoops.Rows(iRow).Cells("InitialSetpoint").Value, Single))
                        End If
                        oLoops.LoopShutdown = CType(dgvLoops.Rows(iRow).Cells("LoopShutdown").Value, Boolean)
                        oLoops.LoopShutdownable = CType(dgvLoops.Rows(iRow).Cells("LoopShutdownable").Value, Boolean)
                        oLoops.UserName = CType(dgvLoops.Rows(iRow).Cells("UserName").Value, String)

                        ' Updates always go to the recipe database. A failure is shown and the
                        ' loop moves on to the next row, so one bad row does not stop the rest.
                        moDB.UpdateDb(oLoops, "RecipeDatabase", "Loops")

                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Result of TryOPCUAConnection: name, description, endpoint address and software version. All
    ''' four stay empty strings when the connection or the browse yields nothing.
    ''' </summary>
    Private Structure opcuaInfo
        Dim Name As String
        Dim Desc As String
        Dim EndPt As String
        Dim SWVer As String
    End Structure

    Private Function TryOPCUAConnection(ByVal IPAddr As String, _
                                        Optional ByVal Port As String = "4840", _
                                        Optional ByVal UAServerUrl As String = "", _
                                        Optional UserName As String = "", _
                                        Optional ByVal PW As String = "", _
                                        Optional ByVal SecPolicy As String = "Basic256", _
                                        Optional ByVal SecMode As String = "SignAndEncrypt") As opcuaInfo
        ' this now appears to be unused.
        Dim Result As New opcuaInfo
        Result.Name = "" : Result.Desc = "" : Result.EndPt = "" : Result.SWVer = ""

        Dim client As EvreRen.OPC.Client.UA.ClientUABase
        Dim domains As Object
        Dim NBSserver As Boolean

        Dim uaSecPolicy As EvreRen.OPC.Client.SecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256
        Dim uaSecMode As EvreRen.OPC.Client.SecurityMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt
        Dim authMode As EvreRen.OPC.Client.AuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.Anonymous

        ' A non-empty user name switches from anonymous to user-name authentication.
        If UserName = "" Then
            authMode = EvreRen.OPC.Client.AuthenticationMode.Anonymous
        Else
            authMode = EvreRen.OPC.Client.AuthenticationMode.UserNamePassword
        End If

        ' Because the mode is chosen before the policy, a NONE policy overrides it to no security.
        ' Any unrecognised policy becomes Basic256.
        If UCase(SecMode) = "SIGN" Then
            uaSecMode = EvreRen.OPC.Client.SecurityMode.Sign
        Else
            uaSecMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt
        End If
        Select Case UCase(SecPolicy)
            Case "NONE"
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.None
                uaSecMode = EvreRen.OPC.Client.SecurityMode.None
            Case "BASIC256SHA256"
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256Sha256
            Case "BASIC128RSA15"
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic128Rsa15
            Case "AES128_SHA256_RSAOAEP"
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes128_Sha256_RsaOaep
            Case "AES256_SHA256_RSAPSS"
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes256_Sha256_RsaPss
            Case Else
                uaSecPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256
        End Select

        client = New EvreRen.OPC.Client.UA.ClientUABase
        client.CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"
        If UAServerUrl = "" Then
            UAServerUrl = "opc.tcp://" & IPAddr & ":" & Port & "/"
        End If
        If client.Init("CoreClient", UAServerUrl, "CoreClient", UserName, PW, False, Nothing, Nothing, uaSecMode, uaSecPolicy, authMode) Then
            ' Entries 2 and 3 of client.Information provide the application name and endpoint
            ' address stored in the result.
            Dim appName As String = client.Information(2).Item2
            Dim endpointAddress As String = client.Information(3).Item2
            Dim ctrlName As String = Nothing

            domains = New System.Collections.Generic.List(Of String)
            client.BrowseDomains("Objects", domains, False, False)
            NBSserver = False
            If domains.Count > 0 Then
                For i As Integer = 0 To domains.Count - 1
                    ctrlName = domains(i)
                    ' Each domain path loses its first eight characters, the length of "Objects/",
                    ' so Objects/Bio12 becomes Bio12. Its first five characters are then checked
                    ' against the server list, and the first match wins.
                    ctrlName = Strings.Right(ctrlName, Len(ctrlName) - 8)
                    If IsNBSServer(Strings.Left(ctrlName, 5)) Then
                        NBSserver = True
                        Result.Name = ctrlName
                        Exit For
                    End If
                Next i
                If NBSserver Then
                    'assumes there is ONLY one controller listed in the nodeset.
                    Result.Desc = appName
                    Result.EndPt = endpointAddress
                    ' The software version is read from the SoftwareVersion item under the matched
                    ' controller.
                    Dim value As EvreRen.OPC.Client.ItemData = New EvreRen.OPC.Client.ItemData
                    client.Read("Objects/" & ctrlName & "/SoftwareVersion", value, _
                                False)
                    Result.SWVer = value.Value
                Else
                    ' Otherwise the application name serves as both name and description. With no
                    ' domains at all, the result stays empty.
                    Result.Name = appName
                    Result.Desc = appName
                    Result.EndPt = endpointAddress
                End If
            End If
        Else
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmAsgnEq.TryOPCUAConnection - " & _
                                  "ServerUrl - " & client.ServerUrl.ToString() & _
                                  " SecMode - " & client.SecurityMode.ToString() & _
                                  " SecPolicy - " & client.SecurityPolicy.ToString() & _
                                  " AuthMode - " & client.AuthenticationMode & _
                                  " ErrorMsg returned from connection - " & client.ErrorMessage)
            End If
        End If
        Return Result
    End Function

    '********************************************************************************************
    ' Brose for the opcua items created in from LANVEZA notifications and update the node
    '********************************************************************************************
    Private Sub BrowseLanvezaOPCUAServer(ByVal Server As String, ByVal Node As TreeNode)
        Try
            Node.Nodes.Clear()
            ' A temporary child is shown and the tree repainted so the user sees progress while
            ' the connection and browse run on the UI thread.
            Node.Nodes.Add("(Browsing...  Please wait.)")
            tvOPC.Refresh()
            Dim client As EvreRen.OPC.Client.UA.ClientUABase
            Dim svrList As UASvrList = New UASvrList("C:\BioCommand\OPCUASvrList.xml")
            ' Settings are looked up by the node text in the list file. An unknown server leaves
            ' the node with no children.
            Dim controller As UASettingsParameters = svrList.Item(Server)
            If controller Is Nothing Then
                Node.Nodes.Clear()
                tvOPC.Refresh()
                Exit Sub
            End If
            Dim ok As Boolean
            client = New EvreRen.OPC.Client.UA.ClientUABase
            client.CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"
            ' Connects to the configured address with fixed user-name authentication,
            ' SignAndEncrypt and Basic256, whatever security settings are stored for this server.
            ok = client.Init("CoreClient", controller.IPadd, "CoreClient", _
                             "OPCClient", "OPC_PASSWORD_PLACEHOLDER", False, Nothing, Nothing, _
                             EvreRen.OPC.Client.SecurityMode.SignAndEncrypt, _
                             EvreRen.OPC.Client.SecurityPolicy.Basic256, _
                             EvreRen.OPC.Client.AuthenticationMode.UserNamePassword)
            Node.Nodes.Clear()
            If ok Then
                Dim loopPaths As Object
                Dim loopPath As String

                loopPaths = New System.Collections.Generic.List(Of String)

                ' The loops are the domains directly under Objects/<server>. They are sorted so
                ' the nodes appear in name order.
                client.BrowseDomains("Objects/" & Server, loopPaths, False, False)
                If loopPaths.Count > 0 Then
                    loopPaths.sort()
                    For k As Integer = 0 To loopPaths.Count - 1
                        loopPath = loopPaths(k)

                        ' The loop name runs from the first "Loop" to the end. Example:
                        ' "Objects/Bio12/Loop_pH" gives "Loop_pH". It goes into Tag and must equal
                        ' the grid's LoopName for ChangeLanvezaUAEquipment to match.
                        Dim LoopNm As Integer = InStr(loopPath, "Loop")
                        If LoopNm > 0 Then
                            Dim lpname As String = Mid(loopPath, LoopNm, Len(loopPath) - LoopNm + 1)
                            Dim value As EvreRen.OPC.Client.ItemData = New EvreRen.OPC.Client.ItemData
                            client.Read(loopPath & "/AliasName", value, _
                                        False)
                            ' A loop whose AliasName is empty or NONE, in any case, gets no node
                            ' and so cannot be assigned from this tree.
                            If value.Value <> "" And UCase(value.Value) <> "NONE" Then
                                With Node.Nodes.Add(value.Value)
                                    .ImageIndex = 24
                                    .SelectedImageIndex = 28
                                    .Tag = lpname
                                End With
                            End If
                        End If
                    Next k
                End If
            Else
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmAsgnEq.BrowseLanvezaOPCUAServer - " & _
                                      "ServerUrl - " & client.ServerUrl.ToString() & _
                                      " SecMode - " & client.SecurityMode.ToString() & _
                                      " SecPolicy - " & client.SecurityPolicy.ToString() & _
                                      " AuthMode - " & client.AuthenticationMode & _
                                      " ErrorMsg returned from connection - " & client.ErrorMessage)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    '********************************************************************************************
    ' Brose for the opcua items created using 3rd party vendors and update the node
    '********************************************************************************************
    Private Sub BrowseOPCUAServer(ByVal Server As String, ByVal Node As TreeNode)
        Try
            Node.Nodes.Clear()
            Node.Nodes.Add("(Browsing...  Please wait.)")
            tvOPC.Refresh()
            Dim sDBTblEquip As New DataTable
            Dim client As EvreRen.OPC.Client.UA.ClientUABase
            Dim ok As Boolean
            Dim remoteAddress As String
            Dim user As String = ""
            Dim W As String = ""

            Dim secPolicy As EvreRen.OPC.Client.SecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256
            Dim secMode As EvreRen.OPC.Client.SecurityMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt
            Dim authMode As EvreRen.OPC.Client.AuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.Anonymous

            Dim oSvrList As UASvrList = New UASvrList("C:\BioCommand\OPCUASvrList.xml")
            Dim sSettingsT As UASettingsParameters

            ' Settings come from the list entry with the same name as the node. Its endpoint URL,
            ' anonymous flag, credentials, policy and message mode drive the connection.
            sSettingsT = oSvrList.Item(Server)
            If sSettingsT Is Nothing Then
                Node.Nodes.Clear()
                tvOPC.Refresh()
                Exit Sub
            End If
            remoteAddress = sSettingsT.EndPointUrl
            If sSettingsT.AuthAnonymous Then
                authMode = EvreRen.OPC.Client.AuthenticationMode.Anonymous
            Else
                authMode = EvreRen.OPC.Client.AuthenticationMode.UserNamePassword
            End If
            user = sSettingsT.UAUserName()       ' Login
            W = sSettingsT.UAPswd()              ' Password
            Dim sPolicy As String = sSettingsT.SecurityPolicy()

            ' NONE forces both policy and mode to none. Any other unlisted policy name falls back
            ' to Basic256.
            Select Case sPolicy.ToUpper
                Case "NONE"
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.None
                    secMode = EvreRen.OPC.Client.SecurityMode.None
                Case "BASIC256SHA256"
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256Sha256
                Case "BASIC256"
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256
                Case "AES128_SHA256_RSAOAEP"
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes128_Sha256_RsaOaep
                Case "AES256_SHA256_RSAPSS"
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes256_Sha256_RsaPss
                Case Else
                    secPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256
            End Select

            ' The message mode is read only when a policy is in effect. Any value other than
            ' SIGNANDENCRYPT or SIGN means no signing or encryption.
            If secPolicy <> EvreRen.OPC.Client.SecurityPolicy.None Then
                If sSettingsT.MsgSecurityMode.ToUpper = "SIGNANDENCRYPT" Then
                    secMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt
                ElseIf sSettingsT.MsgSecurityMode.ToUpper = "SIGN" Then
                    secMode = EvreRen.OPC.Client.SecurityMode.Sign
                Else
                    secMode = EvreRen.OPC.Client.SecurityMode.None
                End If
            End If

            client = New EvreRen.OPC.Client.UA.ClientUABase
            client.CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"
            ok = client.Init("CoreClient", remoteAddress, "CoreClient", user, W, False, Nothing, Nothing, _
                             secMode, secPolicy, authMode)
            Node.Nodes.Clear()
            ' The whole address space under Objects is browsed at once. The node text is passed as
            ' the name that ends up in each item's tag.
            If ok Then
                BrowseDomainRecursive(client, "Objects", Node, Server)
            Else
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(LogType.Errors, LogTargets.File, "Error in frmAsgnEq.BrowseOPCUAServer - " & _
                                      "ServerUrl - " & client.ServerUrl.ToString() & _
                                      " SecMode - " & client.SecurityMode.ToString() & _
                                      " SecPolicy - " & client.SecurityPolicy.ToString() & _
                                      " AuthMode - " & client.AuthenticationMode & _
                                      " ErrorMsg returned from connection - " & client.ErrorMessage)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    '********************************************************************************************
    ' Recursively traverse
    '********************************************************************************************
    Private Sub BrowseDomainRecursive(ByVal client As EvreRen.OPC.Client.UA.ClientUABase, ByVal domain As String, ByVal Node As TreeNode, ByVal IPAddr As String)
        Dim domains As Object
        Dim tags As Object
        Dim t As TreeNode
        Dim d As TreeNode = Nothing

        domains = New System.Collections.Generic.List(Of String)
        tags = New System.Collections.Generic.List(Of String)
        ' A domain's items are added before its subdomains, so leaves come first among siblings.
        ' Each subdomain is then browsed in turn, one browse call per domain at every depth.
        client.BrowseDomains(domain, domains, False, False)
        client.BrowseItems(domain, tags, False, False)
        If tags.Count > 0 Then
            For i As Integer = 0 To tags.Count - 1
                Dim sTags As String() = Strings.Split(tags(i), "/")
                If sTags.Length > 0 Then
                    ' Only the last slash-separated segment of the browsed path is shown as node
                    ' text.
                    t = Node.Nodes.Add(sTags(sTags.Length - 1))
                    t.ImageIndex = 24
                    t.SelectedImageIndex = 28
                    ' The tag gives SelectEquipment both server and item. IPAddr carries the
                    ' server's list name, so SrvB, domain Objects/Reactor and item Temp give
                    ' "3rdPOPCUAItemSrvB/Objects.Reactor.Temp", and the only slash left follows
                    ' the server name.
                    t.Tag = "3rdPOPCUAItem" & IPAddr & "/" & Replace(domain, "/", ".") & "." & t.Text
                End If
            Next
        End If
        If domains.Count > 0 Then
            For i As Integer = 0 To domains.Count - 1
                Dim sDoms As String() = Strings.Split(domains(i), "/")
                If sDoms.Length > 0 Then
                    d = Node.Nodes.Add(sDoms(sDoms.Length - 1))
                    d.ImageIndex = 16
                    d.SelectedImageIndex = 16
                    ' Folder tags hold the dotted path without the item prefix, so SelectEquipment
                    ' handles a folder node through its tree path instead of its tag.
                    d.Tag = Replace(domain, "/", ".") & "." & d.Text
                End If
                BrowseDomainRecursive(client, domains(i), d, IPAddr)
            Next
        End If
    End Sub

End Class
