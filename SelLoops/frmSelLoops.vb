' A Windows form that lets a user pick control loops for a batch or recipe database from OPC DA
' and OPC UA server browse trees, and stores them as Loops and Equipment rows through
' DbSetup.DatabaseSetup. Load sets the read-only state and two flags, and the first Timer1 tick
' acts on them by building the server tree with BrowseServers and filling dgvLoops with
' RefreshloopsGrid; expanding a tree node then browses that server into child nodes. A mouse-down
' records moDragNode, and a double-click, a drop on the grid or btnAddNBS sends it through
' AddNBSLoop, while third-party items are dropped into the PV, SP, OU, MD and UN boxes and saved
' by btnAddItems. Grid edits, removals and additions write to the database, rebind the grid and
' raise ParentNotify so the owner can react. One DA connection and one browse tree, held in moOPC
' and moItemTree, are shared by the browse and drop handlers and reflect the DA server browsed
' most recently.
Imports System.Drawing.Graphics
Imports System.Drawing
Imports System.Threading
Imports NbsEventLogger
Imports OPCDA.NET
Imports EvreRen.OPC
Imports EvreRen.OPC.Client
Imports System.Xml


Public Class frmSelLoops

    ''' <summary>
    ''' Raised with a ChildFormEventArgs whose text is "Loops Closing", "Loops Table Changed",
    ''' "Loops Table Edit" or "Deactivate Loop"; BatchName is set to the database name each time,
    ''' and the deactivate message also carries the LoopID in X.
    ''' </summary>
    Public Event ParentNotify(ByVal Sender As Object, ByVal e As ChildFormEventArgs)

    ''' <summary>
    ''' Only one DA connection is held: each browse disconnects it before connecting again, and a
    ''' failed connect or status check leaves it Nothing, which FormClosing tests before
    ''' disconnecting.
    ''' </summary>
    Private moOPC As OPCDA.NET.OpcServer       'OPC server instance
    ''' <summary>
    ''' Browse tree of the DA server connected last; MouseDown and the PV, SP, OU, MD and UN drop
    ''' handlers pass tree nodes back to it through isItem and ItemName to get OPC item names.
    ''' </summary>
    Private moItemTree As OPCDA.NET.BrowseTree

    ''' <summary>
    ''' Set in Load and cleared by the first Timer1 tick, which then calls BrowseServers, so the
    ''' slow server browse runs after Load has returned and the form has been activated.
    ''' </summary>
    Private mbBrowseFlag As Boolean = False
    ''' <summary>
    ''' Request to reload the grid on the next timer tick; set in Load and again after the
    ''' equipment-assignment dialog closes.
    ''' </summary>
    Private mbRefLpsFlag As Boolean = False
    ''' <summary>
    ''' True while RefreshloopsGrid rebuilds the grid, so CellValueChanged skips UpdateEditsRow for
    ''' the unbound Equipment and OPCServer cells it fills; without it each filled cell would save
    ''' its row and start another refresh from inside the refresh.
    ''' </summary>
    Private mbRefLpsBusy As Boolean = False
    ''' <summary>
    ''' Set by tvOPC_ItemDrag; while True the PV, SP, OU, MD and UN boxes and the grid refuse the
    ''' drop, which leaves txtLpName as the only target.
    ''' </summary>
    Private mbLpNameFlag As Boolean = False
    ''' <summary>
    ''' Node under the last mouse-down, or Nothing when that node cannot be added (tree roots, DA
    ''' server nodes, UA folders); a double-click, a grid drop and btnAddNBS add this node, and
    ''' txtLpName takes its text, instead of reading the dragged data.
    ''' </summary>
    Private moDragNode As TreeNode

    ''' <summary>
    ''' Batch database name or recipe name; it is sent as BatchName in every ParentNotify message
    ''' and matched against RecipeName to find the recipe key.
    ''' </summary>
    Private msDBName As String
    ''' <summary>
    ''' Compared with "Recipe" and "Batch": Load treats every value other than "Recipe" as a batch,
    ''' while the database calls use the recipe tables unless the value equals "Batch".
    ''' </summary>
    Private msDBType As String
    ''' <summary>
    ''' Created in Load; RefreshloopsGrid does nothing while it is Nothing, but the add and remove
    ''' helpers call it directly inside their Try blocks.
    ''' </summary>
    Private moDB As DbSetup.DatabaseSetup
    ''' <summary>
    ''' Recipe key from GetRecipeID in recipe mode and 0 in batch mode; it is written into RecipeID
    ''' of each new Loops and Equipment row and passed when reading the recipe's Loops table.
    ''' </summary>
    Private miRecipeID As Integer = 0
    ''' <summary>
    ''' Left Nothing by the first constructor, which is why each LogEvent call in this form is
    ''' guarded by a Nothing test.
    ''' </summary>
    Private moErrLog As NbsEventLogger.NBSEventLogger
    ''' <summary>
    ''' Localized texts filled by LocalizeForm; msNoItems is the placeholder child given to each
    ''' unexpanded server node, and msSameSvr is shown when an item box receives an item from a
    ''' server other than the PV item's.
    ''' </summary>
    Private msBrowsing As String
    Private msOPCServers As String
    Private msNoItems As String
    Private msCantDrop As String
    Private msConfirmRmv As String
    Private msWarnRmvLoop As String
    Private msMinReq As String
    Private msSameSvr As String

    Private mbReadOnly As Boolean = False 'inhibits adding/removing items being performed in the client
    ''' <summary>
    ''' Set once in Load when the recipe is marked as used in a batch; while True, ReadOnlyMode
    ''' cannot make the form editable again.
    ''' </summary>
    Private mbRecipeInUse As Boolean = False
    ''' <summary>
    ''' Set by the add and remove helpers whenever they write a Loops row, and cleared by the caller
    ''' when it raises "Loops Table Changed", so one event is sent per user action instead of one
    ''' per row.
    ''' </summary>
    Private mbLoopChanged As Boolean = False
    ''' <summary>
    ''' Counts Timer1 ticks so the EFT label is recomputed on every second tick.
    ''' </summary>
    Private miTimerCount As Integer = 0
    ''' <summary>
    ''' Start of the latest EFT period; in batch mode it is read from the database again on each
    ''' label update, and for recipes it is just the load time.
    ''' </summary>
    Private mdBatchStartTime As DateTime
    ''' <summary>
    ''' True when the last EFT row has an EndTime after 1800; the timer then shows "Batch Ended" and
    ''' the form stays read-only.
    ''' </summary>
    Private mbBatchEnded As Boolean = False
    ''' <summary>
    ''' Chooses decimal hours instead of hours:minutes:seconds for the EFT label.
    ''' </summary>
    Private mbDecHrs As Boolean = False

    Private memImage As Bitmap     'For get/print image
    ''' <summary>
    ''' Print dialog created and disposed inside btnPrt_Click.
    ''' </summary>
    Private PPD As PrintDialog

    ''' <summary>
    ''' Set by CellParsing when an InitialSetpoint entry is rejected, so CellValueChanged does not
    ''' save the restored value; cleared again when the next edit begins or ends.
    ''' </summary>
    Private cellEditCancelled As Boolean = False
    ''' <summary>
    ''' Value the cell held when editing began, put back by CellParsing when the new entry is
    ''' rejected.
    ''' </summary>
    Private prevCellValue As Object
    ''' <summary>
    ''' Set when the Loops table has more than 16 columns, after which RefreshloopsGrid hides the
    ''' extra tag and Unused columns; nothing in this form sets it back to False.
    ''' </summary>
    Private mbHasNewColumns As Boolean = False

    ''' <summary>
    ''' Turning read-only on disables every edit button and the grid; turning it off succeeds only
    ''' when the recipe is not in use and the batch has not ended, otherwise the form stays
    ''' read-only. The title is rebuilt in both cases.
    ''' </summary>
    Public Property ReadOnlyMode() As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(ByVal Value As Boolean)
            ' A set that does not change the state skips the button changes, but still reaches
            ' SetFormTitle below.
            If Value <> mbReadOnly Then
                If Value = True Then 'this means it is read only
                    'If client is reverting to readonly, it doesn't matter what the reason was
                    mbReadOnly = True
                    btnAddItems.Enabled = False
                    btnAddNBS.Enabled = False
                    btnRemove.Enabled = False
                    btnRmvAll.Enabled = False
                    btnAsEq.Enabled = False
                    dgvLoops.ReadOnly = True
                Else  'returning to an editable state
                    If Not (mbRecipeInUse) And Not mbBatchEnded Then 'do not leave readonly
                        'only if it wasn't readonly for some other reason
                        'Otherwise, you can forget about this
                        mbReadOnly = False
                        btnAddItems.Enabled = True
                        btnAddNBS.Enabled = True
                        btnRemove.Enabled = True
                        btnRmvAll.Enabled = True
                        btnAsEq.Enabled = True
                        dgvLoops.ReadOnly = False
                    End If
                End If
            End If
            ' Runs even when nothing changed, so the caption follows mbReadOnly after every set.
            SetFormTitle()
        End Set
    End Property

    Public ReadOnly Property Revision() As String
        Get
            Return VersionTracking.RevisionString
        End Get
    End Property

    ''' <summary>
    ''' Read by Timer1_Tick on each EFT update, so a change shows within two ticks.
    ''' </summary>
    Public Property DisplayDecimalEFT() As Boolean
        Get
            Return mbDecHrs
        End Get
        Set(ByVal Value As Boolean)
            mbDecHrs = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the caption from type and name; for example msDBType "Batch", msDBName "Run7" and
    ''' read-only mode give "Batch: Run7 - Loops (ReadOnly)".
    ''' </summary>
    Private Sub SetFormTitle()
        Dim strMsg As String
        'Set the form title bar.
        strMsg = msDBType & ": " & msDBName
        strMsg = strMsg & " - Loops"
        If mbReadOnly Then
            strMsg = strMsg & " (ReadOnly)"
        End If
        Me.Text = strMsg
    End Sub

    ''' <summary>
    ''' Enabling Timer1 here starts the deferred server browse and grid load that Load requested
    ''' through the two flags.
    ''' </summary>
    Private Sub frmSelLoops_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' The owner is told the form is closing before the shared DA connection is dropped; errors
    ''' from Disconnect are caught and ignored, so they do not stop the close.
    ''' </summary>
    Private Sub frmSelLoops_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim sMsg As New ChildFormEventArgs("Loops Closing")
        sMsg.BatchName = msDBName
        RaiseEvent ParentNotify(Me, sMsg)

        If Not (moOPC Is Nothing) Then
            Try
                moOPC.Disconnect()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' LocalizeForm runs first because the group-box text and the placeholder string it loads are
    ''' used right below and later by BrowseServers.
    ''' </summary>
    Private Sub frmSelLoops_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LocalizeForm()
        ' These flags only request the browse and grid load; the first Timer1 tick carries them
        ' out.
        mbBrowseFlag = True
        mbRefLpsFlag = True
        GroupBox1.Text = msBrowsing
        GroupBox2.Visible = False

        ' The logger handed to the database object may be Nothing when the first constructor was
        ' used.
        moDB = New DbSetup.DatabaseSetup(moErrLog)
        If moDB Is Nothing Then
            MsgBox("Create DBsetup failed")
        End If

        ' Recipe mode finds the recipe key and locks the form when the recipe is already used in a
        ' batch; the EFT start is just the load time.
        If msDBType = "Recipe" Then
            'Get the recipe ID from the recipe database, it will be used throughout the loops form.
            miRecipeID = GetRecipeID()
            If GetRecipeInUse() Then
                mbRecipeInUse = True
                mbReadOnly = True
                btnAddItems.Enabled = False
                btnAddNBS.Enabled = False
                btnRemove.Enabled = False
                btnRmvAll.Enabled = False
                dgvLoops.ReadOnly = True
                btnAsEq.Enabled = False
            End If
            mdBatchStartTime = Date.Now
        Else
            ' Batch mode covers every type other than "Recipe": equipment reassignment and Remove
            ' All are disabled, and the recipe key stays 0.
            btnAsEq.Enabled = False
            btnRmvAll.Enabled = False

            'Get the EFT for this batch
            miRecipeID = 0

            ' The last row of the EFT table is taken as the current period; an empty table makes
            ' Rows(-1) throw and ends in the message below.
            mdBatchStartTime = GetLastEFTReset()
            Try 'Check if the last Eft end time is set - if set, then this batch has ended
                Dim oEFTData As New System.Data.DataTable
                moDB.GetDb(False, oEFTData, msDBName, "EFT")
                Dim oDR As DataRow = oEFTData.Rows(oEFTData.Rows.Count - 1) 'batch will always have at least 1 eft

                ' An EndTime later than 1800 marks the batch as ended; earlier values or non-date
                ' values such as DBNull leave the form editable.
                If IsDate(oDR.Item("EndTime")) Then
                    If oDR.Item("EndTime") > CDate("1/1/1800") Then
                        mbBatchEnded = True
                        mbReadOnly = True
                        btnAddItems.Enabled = False
                        btnAddNBS.Enabled = False
                        btnRemove.Enabled = False
                        btnRmvAll.Enabled = False
                        dgvLoops.ReadOnly = True
                    End If
                End If

            Catch ex As Exception
                MsgBox("Error in RefreshloopsGrid - GetStartEFT - " & ex.ToString)
            End Try
        End If

        ' The title is built after the read-only decision so it carries the ReadOnly suffix when
        ' needed.
        SetFormTitle()
        Me.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Returns StartTime of the last EFT row, and falls back to the current time when there is no
    ''' database, the value is not a date or the read fails (a failure also shows a message); with
    ''' the fallback the EFT label reads close to zero.
    ''' </summary>
    Private Function GetLastEFTReset() As DateTime
        Dim dRetTime As DateTime
        If (moDB Is Nothing) Then
            dRetTime = Date.Now
        Else
            Dim oEFTData As New System.Data.DataTable
            Dim oDR As DataRow
            Try
                ' The whole EFT table is read on each call, and in batch mode this call runs on
                ' every second timer tick.
                moDB.GetDb(False, oEFTData, msDBName, "EFT")

                oDR = oEFTData.Rows(oEFTData.Rows.Count - 1)

                If IsDate(oDR.Item("StartTime")) Then
                    dRetTime = CType(oDR.Item("StartTime"), Date)
                Else
                    dRetTime = Date.Now
                End If

            Catch ex As Exception
                MsgBox("Error in ReadLastEFTTReset")
                dRetTime = Date.Now
            End Try
        End If

        Return dRetTime
    End Function

    ''' <summary>
    ''' Rebuilds tvOPC with three roots in order: Local Servers at index 0, Network Servers and OPC
    ''' UA Servers. Each section has its own Try, so a failure in one is logged and the others still
    ''' load. Every server or computer node gets one placeholder child so the tree shows an
    ''' expander; tvOPC_AfterExpand replaces it with the browse result.
    ''' </summary>
    Private Sub BrowseServers()
        Dim ob As New OPC.OpcServerBrowser
        Dim sa() As String = Nothing
        Dim i As Integer
        Dim n As TreeNode, nBuff As TreeNode, nData As TreeNode

        ' Clears the request so later ticks do not browse again.
        mbBrowseFlag = False
        Me.Cursor = Cursors.WaitCursor
        'Local Servers
        Try
            tvOPC.Nodes.Clear()
            ob.GetServerList(sa) 'this fakes it into running correctly the 1st time
            Thread.Sleep(400)
            ob.GetServerList(sa)
            ' The server list is sorted so local servers appear in alphabetical order.
            Array.Sort(Of String)(sa)
            tvOPC.Nodes.Add("Local Servers")
            For i = 0 To UBound(sa)
                nBuff = tvOPC.Nodes(0).Nodes.Add(sa(i))
                nBuff.ImageIndex = 11
                nBuff.SelectedImageIndex = 11
                nData = nBuff.Nodes.Add(msNoItems)
            Next

            ' Connecting to the first local server gives a browse tree whose ImageList supplies
            ' the icons for the image indexes set on the tree nodes.
            moOPC = New OPCDA.NET.OpcServer
            moOPC.Connect(sa(0))
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            tvOPC.ImageList = moItemTree.ImageList
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
            End If
        End Try

        'Network Servers
        Try
            'See if we have access to any remote servers - if so, list
            n = tvOPC.Nodes.Add("Network Servers")
            ' Each computer found becomes a node whose OPC servers are listed only when it is
            ' expanded.
            Dim sNames() As String = OPC.Common.ComApi.EnumComputers()
            For i = 0 To UBound(sNames)
                nBuff = n.Nodes.Add(sNames(i))
                nBuff.ImageIndex = 16
                nBuff.SelectedImageIndex = 16
                nData = nBuff.Nodes.Add(msNoItems)
            Next
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
            End If
        End Try

        'OPC UA Servers, from the server list: each is registered as equipment under its name and browsed on expand.
        Try
            n = tvOPC.Nodes.Add("OPC UA Servers")
            For Each uaServer As UASettingsParameters In New UASvrList("C:\BioCommand\OPCUASvrList.xml").Items()
                nBuff = n.Nodes.Add(uaServer.EqpName)
                nBuff.ImageIndex = 11
                nBuff.SelectedImageIndex = 11
                nData = nBuff.Nodes.Add(msNoItems)
                ' The equipment row uses the UA equipment name and its endpoint URL as the server;
                ' AddNBSLoop and btnAddItems later find this row by name alone.
                AddEquipToTable(uaServer.EqpName, uaServer.EndPointUrl)
            Next
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
            End If
        End Try

        Me.Cursor = Cursors.Arrow
        ' Only the local list is expanded; the network and UA roots stay collapsed until the user
        ' opens them.
        tvOPC.Nodes(0).Expand()

        GroupBox1.Text = msOPCServers
    End Sub

    ''' <summary>
    ''' Replaces the children of a local DA server node with that server's browse tree. It drops any
    ''' existing connection, connects, checks status, then builds moItemTree and copies its root
    ''' nodes. A failed connect or status check shows an error, logs it and returns with moOPC set
    ''' to Nothing; a failed tree build returns with the connection kept.
    ''' </summary>
    Private Sub BrowseOPCServer(ByVal Server As String, ByVal Node As TreeNode)
        Dim sti As OPCDA.SERVERSTATUS = Nothing
        Dim Hr As Integer

        Me.Cursor = Cursors.WaitCursor
        Try
            'shutdown the current connection just in case it is up.
            If Not (moOPC Is Nothing) Then
                ' Only one DA connection is held, so browsing a server ends the connection to the
                ' one browsed before.
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer disconnecting - " & ex.ToString)
            End If
        End Try

        Try
            moOPC = New OPCDA.NET.OpcServer
            ' A failing HRESULT and a thrown exception are handled the same way: message, log
            ' entry, moOPC cleared and early return.
            Hr = moOPC.Connect(Server)
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at connection to server.", , "NBS OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer - " & Hr.ToString)
                End If
                moOPC = Nothing
                Exit Sub
            End If
        Catch exi As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(exi.Message, , "NBS OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer connecting - " & exi.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End Try

        ' The status structure is not used afterwards; only the success of the call is checked.
        Hr = moOPC.GetStatus(sti)
        If OPC.HRESULTS.Failed(Hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & Hr.ToString & " at GetStatus.", , "NBS OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer get status - " & Hr.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End If

        Try
            ' The placeholder child is removed before the tree is built, so a failed build leaves
            ' the node with no children.
            Node.Nodes.Clear()
            'create browse tree and browse.
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            ' The tree object is created twice with a pause in between; only the second one is
            ' kept and browsed.
            Thread.Sleep(500)
            moItemTree = Nothing
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            Hr = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at browsing the server.", , "NBS OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & Hr.ToString)
                End If
                Exit Sub
            Else
                If moItemTree.Root IsNot Nothing Then
                    ' The root nodes of moItemTree are added themselves, and MouseDown and the
                    ' drop handlers later hand those same nodes back to moItemTree.isItem and
                    ' ItemName.
                    Node.Nodes.AddRange(moItemTree.Root)
                End If
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & ex.ToString)
            End If
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Same sequence as BrowseOPCServer, but connects to Server on the remote Machine;
    ''' tvOPC_AfterExpand calls it for a server node under a computer node under Network Servers.
    ''' </summary>
    Private Sub BrowseNetServer(ByVal Machine As String, ByVal Server As String, ByVal Node As TreeNode)
        Dim sti As OPCDA.SERVERSTATUS = Nothing
        Dim Hr As Integer

        Me.Cursor = Cursors.WaitCursor
        Try
            'shutdown the current connection just in case it is up.
            If Not (moOPC Is Nothing) Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer disconnecting - " & ex.ToString)
            End If
        End Try

        Try
            moOPC = New OPCDA.NET.OpcServer
            Hr = moOPC.Connect(Machine, Server)
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at connection to server.", , "NBS net OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer - " & Hr.ToString)
                End If
                moOPC = Nothing
                Exit Sub
            End If
        Catch exi As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(exi.Message, , "NBS net OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer connecting - " & exi.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End Try

        Hr = moOPC.GetStatus(sti)
        If OPC.HRESULTS.Failed(Hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & Hr.ToString & " at GetStatus.", , "NBS net OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer get status - " & Hr.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End If

        Try
            ' As in BrowseOPCServer, the children are cleared before the build, so a failed build
            ' leaves the node empty.
            Node.Nodes.Clear()
            'create browse tree and browse.
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            Thread.Sleep(500)
            moItemTree = Nothing
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            Hr = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at browsing the server.", , "NBS net OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer refresh tree - " & Hr.ToString)
                End If
                Exit Sub
            Else
                If moItemTree.Root IsNot Nothing Then
                    Node.Nodes.AddRange(moItemTree.Root)
                End If
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNetServer refresh tree - " & ex.ToString)
            End If
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Browses a local server accepted by IsNBSServer and builds a two-level copy of its tree: one
    ''' node per root child, and below it one node per grandchild that has children of its own.
    ''' Grandchildren without children are skipped and nothing deeper is copied, so the copied loop
    ''' nodes are leaves.
    ''' </summary>
    Private Sub BrowseNBSServer(ByVal Server As String, ByVal Node As TreeNode)
        Dim sti As OPCDA.SERVERSTATUS = Nothing
        Dim Hr As Integer

        Me.Cursor = Cursors.WaitCursor
        Try
            'shutdown the current connection just in case it is up.
            If Not (moOPC Is Nothing) Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer disconnecting - " & ex.ToString)
            End If
        End Try

        Try
            moOPC = New OPCDA.NET.OpcServer
            Hr = moOPC.Connect(Server)
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at connection to server.", , "NBS OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer connecting - " & Hr.ToString)
                End If
                moOPC = Nothing
                Exit Sub
            End If
        Catch exi As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(exi.Message, , "NBS OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer connecting - " & exi.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End Try

        Hr = moOPC.GetStatus(sti)
        If OPC.HRESULTS.Failed(Hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & Hr.ToString & " at GetStatus.", , "NBS OPC Browser")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer get status - " & Hr.ToString)
            End If
            moOPC = Nothing
            Exit Sub
        End If

        Try
            Dim NewNode As TreeNode
            Dim ChildNode As TreeNode
            Dim GrandChildNode As TreeNode
            Dim FunBothNode As TreeNode

            Node.Nodes.Clear()
            'create browse tree and browse.
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            ' As in the other DA browses, only the second tree object is kept.
            Thread.Sleep(500)
            moItemTree = Nothing
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)
            Hr = moItemTree.CreateTree()
            If OPC.HRESULTS.Failed(Hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & Hr.ToString & " at browsing the server.", , "NBS OPC Browser")
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer refresh tree - " & Hr.ToString)
                End If
                Exit Sub
            Else
                If moItemTree.Root IsNot Nothing Then
                    ' Root children become equipment nodes; AddNBSLoop later splits their text out
                    ' of the full path.
                    For Each ChildNode In moItemTree.Root()
                        NewNode = Node.Nodes.Add(ChildNode.Text)
                        For Each GrandChildNode In ChildNode.Nodes
                            ' Only grandchildren with children become loop nodes; the Tag records
                            ' whether one of their children is named "Shutdown", and
                            ' AddNBSLpToTable turns that into LoopShutdownable.
                            If GrandChildNode.Nodes.Count > 0 Then
                                FunBothNode = NewNode.Nodes.Add(GrandChildNode.Text)
                                FunBothNode.ImageIndex = 24
                                FunBothNode.SelectedImageIndex = 28
                                FunBothNode.Tag = "NoShutDn"
                                For Each tmpChild As TreeNode In GrandChildNode.Nodes
                                    If tmpChild.Text = "Shutdown" Then
                                        FunBothNode.Tag = "ShutDnOK"
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.BrowseNBSServer refresh tree - " & ex.ToString)
            End If
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Fills a UA server node, for servers accepted by IsNBSServer through the "OPCUA." prefix,
    ''' with one node per loop that has an alias. The settings come from the UA server list by node
    ''' name, and the client is set up with sign-and-encrypt, Basic256 and user authentication,
    ''' using the settings' IPadd as the address. A missing entry leaves the node empty, a failed
    ''' Init is logged and an exception is shown in a message box.
    ''' </summary>
    Private Sub BrowseEppOPCUAServer(ByVal Server As String, ByVal Node As TreeNode)
        Dim iTemp1 As Integer
        Dim strName As String
        Dim client As EvreRen.OPC.Client.UA.ClientUABase
        Dim newNode As TreeNode
        Dim svrxml As UASvrList
        Dim svr As UASettingsParameters
        Dim bInit As Boolean
        Dim iSecMode As Integer = SecurityMode.SignAndEncrypt
        Dim iSecPolicy As Integer = SecurityPolicy.Basic256
        Dim authMode As Integer = Frm_AuthenticationMode.FAM_USER

        Try

            Node.Nodes.Clear()
            ' A placeholder child is shown and painted now because Init and the browse run on the
            ' UI thread and block it until they finish.
            Node.Nodes.Add("(Browsing...  Please wait.)")
            tvOPC.Refresh()

            'get the EndPointUrl for the EPPOPC
            svrxml = New UASvrList("C:\BioCommand\OPCUASvrList.xml")
            ' Server is the node text, which is the equipment name listed in the UA server list.
            svr = svrxml.Item(Server)
            If svr Is Nothing Then
                Node.Nodes.Clear()
                tvOPC.Refresh()
                Exit Sub
            End If

            client = New EvreRen.OPC.Client.UA.ClientUABase()
            'set this to where the certificate store is
            client.CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"

            bInit = client.Init("CoreClient", svr.IPadd, "CoreClient", "OPCClient", "YOUR_OPC_PASSWORD", False, Nothing, Nothing, iSecMode, iSecPolicy, authMode, Nothing, True, False)
            ' The placeholder is removed whether or not Init succeeded, so a failed connection
            ' leaves the node empty.
            Node.Nodes.Clear()

            If bInit = True Then
                Dim lstSubItems As New List(Of String)
                ' Only the domains directly under Objects/ and the server name are listed, then
                ' sorted by name.
                client.BrowseDomains("Objects/" & Server, lstSubItems)
                If lstSubItems.Count > 0 Then
                    lstSubItems.Sort()

                    Dim strPtr As String
                    For iTemp1 = 0 To lstSubItems.Count - 1
                        strPtr = lstSubItems.Item(iTemp1)
                        'get the real name.
                        Dim pos As Integer
                        ' Entries without "Loop" are ignored; for the others the text from "Loop"
                        ' to the end is kept, e.g. "Unit1/Loop3" has "Loop" at position 7 and
                        ' gives "Loop3".
                        pos = InStr(strPtr, "Loop")
                        If pos > 0 Then
                            strName = Mid(strPtr, pos, Len(strPtr) - pos + 1)
                            Dim item As EvreRen.OPC.Client.ItemData = Nothing
                            client.Read(strPtr & "/AliasName", item, False)

                            ' Loops whose alias is empty or "NONE" in any case are not shown; the
                            ' node text is the alias and the Tag the loop name, which AddNBSLoop
                            ' passes on as loop name and alias to AddEppLpToTable.
                            If item.Value <> "" And UCase(item.Value) <> "NONE" Then
                                newNode = Node.Nodes.Add(item.Value)
                                newNode.ImageIndex = 24
                                newNode.SelectedImageIndex = 28
                                newNode.Tag = strName
                            End If
                        End If
                    Next
                End If
            Else
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmAsgnEq.BrowseEppOPCUAServer - ServerUrl - " & client.ServerUrl.ToString() & " SecMode - " & client.SecurityMode.ToString() & " SecPolicy - " & client.SecurityPolicy.ToString() & " AuthMode - " & client.AuthenticationMode & " ErrorMsg returned from connection - " & client.ErrorMessage)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a third-party UA server node by connecting with the settings stored under that server
    ''' name and walking its address space from Objects through BrowseDomainRecursive.
    ''' Authentication is anonymous or by user name as the settings say, and the Select blocks map
    ''' the policy and message-mode strings. A missing entry leaves the node empty and a failed Init
    ''' only logs the client's details.
    ''' </summary>
    Private Sub BrowseOPCUAServer(ByVal Server As String, ByVal Node As TreeNode)
        Try

            Node.Nodes.Clear()
            Node.Nodes.Add("(Browsing...  Please wait.)")
            tvOPC.Refresh()

            Dim dt As New DataTable
            Dim client As EvreRen.OPC.Client.UA.ClientUABase
            Dim strUrl, strUsr, strPsw, strSecPol As String
            Dim iSecPolicy As Integer = SecurityPolicy.Basic256
            Dim iSecMode As Integer = SecurityMode.SignAndEncrypt
            Dim authMode As Integer = Frm_AuthenticationMode.FAM_ANONYMOUS
            Dim bInit As Boolean

            strUsr = ""
            strPsw = ""

            Dim sxml As New UASvrList("C:\BioCommand\OPCUASvrList.xml")
            Dim svr As UASettingsParameters = sxml.Item(Server)
            If svr Is Nothing Then
                Node.Nodes.Clear()
                tvOPC.Refresh()
                Exit Sub
            End If

            strUrl = svr.EndPointUrl
            ' When AuthAnonymous is False, the stored user name and password are sent in Init.
            If svr.AuthAnonymous Then
                authMode = Frm_AuthenticationMode.FAM_ANONYMOUS
            Else
                authMode = Frm_AuthenticationMode.FAM_USER
            End If
            strUsr = svr.UAUserName
            strPsw = svr.UAPswd
            strSecPol = svr.SecurityPolicy

            ' Unknown policy names fall back to Basic256, which is also the default. "NONE" forces
            ' message mode None and skips the mode lookup below.
            Select Case strSecPol.ToUpper()
                Case "NONE"
                    iSecPolicy = SecurityPolicy.None
                    iSecMode = SecurityMode.None
                Case "BASIC256SHA256"
                    iSecPolicy = SecurityPolicy.Basic256SHA256
                Case "BASIC256"
                    iSecPolicy = SecurityPolicy.Basic256
                Case "AES128_SHA256_RSAOAEP"
                    iSecPolicy = SecurityPolicy.Aes128_Sha256_RsaOaep
                Case "AES256_SHA256_RSAPSS"
                    iSecPolicy = SecurityPolicy.Aes256_Sha256_RsaPss
                Case Else
                    iSecPolicy = SecurityPolicy.Basic256
            End Select

            ' Basic256Sha256 with Sign gives policy Basic256SHA256 and mode Sign. An unknown mode gives None.
            If iSecPolicy <> SecurityPolicy.None Then
                Select Case svr.MsgSecurityMode.ToUpper()
                    Case "SIGNANDENCRYPT"
                        iSecMode = SecurityMode.SignAndEncrypt
                    Case "SIGN"
                        iSecMode = SecurityMode.Sign
                    Case Else
                        iSecMode = SecurityMode.None
                End Select
            End If

            client = New EvreRen.OPC.Client.UA.ClientUABase()
            'set this to where the certificate store is
            client.CertificateStoreBasePath = "%CommonApplicationData%\DASGIP\CertificateStores\"
            ' Unlike BrowseEppOPCUAServer, this uses the endpoint URL from the settings and the
            ' stored credentials.
            bInit = client.Init("CoreClient", strUrl, "CoreClient", strUsr, strPsw, False, Nothing, Nothing, iSecMode, iSecPolicy, authMode, Nothing, True, False)

            ' The placeholder goes away before browsing, so a failed Init leaves the node empty.
            Node.Nodes.Clear()

            If bInit Then
                ' The server name is passed as IPAddr, so item tags carry the server name that
                ' GetServerFromFullPath later recovers.
                BrowseDomainRecursive(client, "Objects", Node, Server)
            Else
                If moErrLog Is Nothing Then
                Else
                    moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmAsgnEq.BrowseOPCUAServer1 - ServerUrl - " & client.ServerUrl.ToString() & " SecMode - " & client.SecurityMode.ToString() & " SecPolicy - " & client.SecurityPolicy.ToString() & " AuthMode - " & client.AuthenticationMode & " ErrorMsg returned from connection - " & client.ErrorMessage)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the items of domain as leaf nodes, then each subdomain as a folder node browsed
    ''' recursively, so items come before folders at every level and recursion stops at domains
    ''' without subdomains. A leaf Tag joins "3rdPOPCUAItem", the server name, "/", and the domain
    ''' path with slashes turned into dots; e.g. domain "Objects/Dev", item "Objects/Dev/Temp" and
    ''' server "S1" give node "Temp" with Tag "3rdPOPCUAItemS1/Objects.Dev.Temp".
    ''' </summary>
    Private Sub BrowseDomainRecursive(ByVal client As EvreRen.OPC.Client.UA.ClientUABase, ByVal domain As String, ByVal Node As TreeNode, ByVal IPAddr As String)
        Dim iTemp1 As Integer
        Dim lstItems, lstSubItems As New List(Of String)

        client.BrowseDomains(domain, lstSubItems, False, False)
        client.BrowseItems(domain, lstItems, False, False)

        Dim Node1, Node2 As TreeNode

        If lstItems.Count > 0 Then
            For iTemp1 = 0 To lstItems.Count - 1
                Dim strPtr As String = lstItems.Item(iTemp1)
                Dim tmparr1() As String = Split(strPtr, "/")
                If (tmparr1.Length > 0) Then
                    ' The last path segment becomes the node text.
                    Node2 = Node.Nodes.Add(tmparr1((tmparr1.Length - 1)))
                    Node2.ImageIndex = 24
                    Node2.SelectedImageIndex = 28
                    Node2.Tag = "3rdPOPCUAItem" & IPAddr & "/" & Replace(domain, "/", ".") & "." & Node2.Text
                End If
            Next
        End If

        If lstSubItems.Count > 0 Then
            For iTemp1 = 0 To lstSubItems.Count - 1
                Dim tmparr2() As String = Split(lstSubItems.Item(iTemp1), "/")
                If (tmparr2.Length > 0) Then
                    Node1 = Node.Nodes.Add(tmparr2((tmparr2.Length - 1)))
                    Node1.ImageIndex = 16
                    Node1.SelectedImageIndex = 16
                    ' Folder tags carry no marker, and MouseDown makes UA folders with children
                    ' impossible to add.
                    Node1.Tag = Replace(domain, "/", ".") & "." & Node1.Text
                End If

                ' The subdomain path is passed as returned, so deeper tags build on the full path,
                ' e.g. "Objects/Dev/Sub" becomes "Objects.Dev.Sub".
                BrowseDomainRecursive(client, lstSubItems.Item(iTemp1), Node1, IPAddr)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs the one-time browse and grid reload that the flags request, then on every second tick
    ''' refreshes the EFT label in batch mode. Each flag is cleared before its work runs.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If mbBrowseFlag Then
            mbBrowseFlag = False
            BrowseServers()
        End If

        If mbRefLpsFlag Then
            mbRefLpsFlag = False
            RefreshloopsGrid()
        End If

        miTimerCount += 1
        If miTimerCount >= 2 Then 'only need to do this every other time
            miTimerCount = 0

            If msDBType = "Batch" Then 'Find the last EFT started time and compute the difference from that time to now.
                ' An ended batch shows fixed text and skips the time calculation.
                If mbBatchEnded Then
                    lblEFT.Text = "EFT:  Batch Ended"
                    Exit Sub
                Else
                    mdBatchStartTime = GetLastEFTReset()

                    If Not (mbDecHrs) Then
                        Dim lTime As Long
                        Dim lHr As Long
                        Dim lMin As Long
                        ' Total seconds since the period start are split into
                        ' hours:minutes:seconds, with lMin ending up as hours and lHr as minutes:
                        ' 3725 s gives lHr 62 and lTime 5, then lMin 1 and lHr 2, shown as "EFT:
                        ' 1:02:05".
                        lTime = DateDiff(DateInterval.Second, mdBatchStartTime, Date.Now)

                        lHr = lTime \ 60 'compute minutes
                        lTime = lTime Mod 60
                        lMin = lHr \ 60
                        lHr = lHr Mod 60

                        lblEFT.Text = "EFT:  " & Format(lMin, "###0") & ":" & Format(lHr, "00") & ":" & Format(lTime, "00")
                    Else
                        Dim sngHours As Single
                        ' Decimal hours to three places: 5400 s gives 1.5, shown as "EFT:  1.500".
                        sngHours = DateDiff(DateInterval.Second, mdBatchStartTime, Date.Now) / 3600
                        lblEFT.Text = "EFT:  " & Format(sngHours, "###0.000")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebinds dgvLoops to a fresh read of the Loops table that keeps only rows with equipment,
    ''' hides the internal columns, and appends two unbound columns filled from the Equipment table.
    ''' The three stages have separate Try blocks, so a failure in one is logged and the next still
    ''' runs. Callers run it after each add, remove and edit; it does nothing while moDB is Nothing.
    ''' </summary>
    Private Sub RefreshloopsGrid()
        Dim drSelect() As System.Data.DataRow
        Dim dt As System.Data.DataTable
        Dim dtEqLst As System.Data.DataTable
        Dim iAliasNameLpId As Integer
        Dim ix As Integer
        Dim dgr As DataGridViewRow

        If Not moDB Is Nothing Then
            ' Stops CellValueChanged from saving rows while the grid is rebuilt.
            mbRefLpsBusy = True
            With dgvLoops
                Try
                    'Clear the current settings.
                    .DataSource = Nothing
                    .Columns.Clear()
                    dt = New System.Data.DataTable
                    ' Batch mode reads the batch database's Loops table; recipe mode reads the
                    ' recipe database, passing miRecipeID.
                    If msDBType = "Batch" Then
                        moDB.GetDb(False, dt, msDBName, "Loops")
                    Else
                        moDB.GetDb(miRecipeID, dt, "RecipeDatabase", "Loops")
                    End If

                    ' More than 16 columns means the table carries the extra tag columns hidden
                    ' further down.
                    If dt.Columns.Count > 16 Then
                        mbHasNewColumns = True
                    End If

                    ' If filtering fails it returns Nothing and the grid stays unbound.
                    dt = ShowOnlyHdwLoops(dt)

                    .DataSource = dt
                Catch ex As Exception
                    If moErrLog Is Nothing Then
                    Else
                        moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.RefreshloopsGrid set datasource - " & ex.ToString)
                    End If
                End Try

                'Set the column attributes.
                Try
                    ' Every column starts read-only; only AliasName and InitialSetpoint are opened
                    ' for editing afterwards.
                    For iAliasNameLpId = 0 To .Columns.Count - 1
                        .Columns(iAliasNameLpId).Width = 86
                        .Columns(iAliasNameLpId).ReadOnly = True
                    Next

                    ' These columns stay in the bound table because UpdateEditsRow and the remove
                    ' code read them back from the row cells.
                    .Columns("LoopID").Visible = False
                    .Columns("UserName").Visible = False
                    .Columns("EquipmentID").Visible = False
                    .Columns("OPCServerTagIDPV").Visible = False
                    .Columns("OPCServerTagIDSP").Visible = False
                    .Columns("OPCServerTagIDOUT").Visible = False
                    .Columns("OPCServerTagIDUNITS").Visible = False
                    .Columns("OPCServerTagIDMODE").Visible = False
                    .Columns("InActive").Visible = False
                    .Columns("AliasName").ReadOnly = False
                    .Columns("InitialSetpoint").ReadOnly = False
                    .Columns("LoopShutdown").Visible = False
                    .Columns("LoopShutdownable").Visible = False
                    If mbHasNewColumns Then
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

                    ' In recipe mode RecipeID is hidden and, when the form is read-only, the two
                    ' editable columns are locked again.
                    If msDBType = "Recipe" Then
                        .Columns("RecipeID").Visible = False
                        'Disable editing of parameters that don't show in the batch client
                        If mbReadOnly Then
                            .Columns("AliasName").ReadOnly = True
                            .Columns("InitialSetpoint").ReadOnly = True
                        End If
                    End If

                    ' Unbound display columns; UpdateEditsRow and the remove code do not read them
                    ' back.
                    .Columns.Add("OPCServer", "OPC Server")
                    .Columns("OPCServer").Width = 86
                    .Columns("OPCServer").ReadOnly = True

                    .Columns.Add("Equipment", "Equipment")
                    .Columns("Equipment").Width = 86
                    .Columns("Equipment").ReadOnly = True
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    If moErrLog Is Nothing Then
                    Else
                        moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.RefreshloopsGrid set columns - " & ex.ToString)
                    End If
                End Try

                'Fill in the Server and Equipment Display.
                Try
                    ' The Equipment table comes from the same database as the loops.
                    dtEqLst = New System.Data.DataTable
                    If msDBType = "Batch" Then
                        moDB.GetDb(dtEqLst, msDBName, "Equipment")
                    Else
                        moDB.GetDb(dtEqLst, "RecipeDatabase", "Equipment")
                    End If

                    ' Each row's EquipmentID is looked up in the Equipment table; rows with no
                    ' match keep blank Equipment and OPC Server cells.
                    For Each dgr In .Rows
                        ix = dgr.Cells("EquipmentID").Value
                        ' The quoted number is converted to the column's type by the DataTable
                        ' filter, e.g. "EquipmentID = '3'".
                        drSelect = dtEqLst.Select("EquipmentID = '" & ix & "'")
                        If drSelect.Length = 0 Then 'do not change any values if not found
                        Else
                            dgr.Cells("Equipment").Value = drSelect(0).Item("EquipmentName")
                            dgr.Cells("OPCServer").Value = drSelect(0).Item("OPCServer")
                        End If
                    Next
                Catch ex As Exception
                    If moErrLog Is Nothing Then
                    Else
                        moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.RefreshloopsGrid fill fields - " & ex.ToString)
                    End If
                End Try
            End With
        End If
        ' Cleared outside the moDB test so the flag does not stay set.
        mbRefLpsBusy = False
    End Sub

    ''' <summary>
    ''' Adds the loops under a tree node to the Loops table. Under OPC UA Servers the server name is
    ''' the equipment name, registered during BrowseServers, and the node is either the server (all
    ''' its loops) or one loop. Elsewhere the item path below the server is split at "\" into
    ''' equipment and loop, adding the equipment when missing. One "Loops Table Changed" event is
    ''' raised when any row was written.
    ''' </summary>
    Private Sub AddNBSLoop(ByVal Node As TreeNode)
        Dim drSelect() As System.Data.DataRow
        Dim drData As System.Data.DataTable
        Dim strBuff As String
        Dim strEqName As String
        Dim strLpName As String = ""
        Dim inxId As Integer
        Dim sServer As String
        Dim sTemp As String = ""
        Dim strChftName As String = ""
        Dim iTemp As Integer
        Dim trv As TreeNode

        Try
            strBuff = Node.FullPath
            'Determine which node was selected.
            'OPCUA Location
            If Strings.Left(strBuff, 14) = "OPC UA Servers" Then
                sTemp = GetServerFromFullPath(strBuff)
                ' For a UA path the item is the part below the server node, e.g. "OPC UA
                ' Servers\Unit1\Stirrer" gives server "Unit1" and item "Stirrer".
                strEqName = GetItemFromFullPath(strBuff)

                drData = New System.Data.DataTable
                If msDBType = "Batch" Then
                    moDB.GetDb(drData, msDBName, "Equipment")
                Else
                    moDB.GetDb(drData, "RecipeDatabase", "Equipment")
                End If
                ' UA equipment is matched by name only, because BrowseServers stored it with the
                ' endpoint URL as its server.
                drSelect = drData.Select("EquipmentName = '" + Replace(sTemp, "'", "''") + "'")
                If drSelect.Length > 0 Then
                    inxId = drSelect(0).Item("EquipmentID")

                    If inxId >= 0 Then
                        ' An empty item means the server node itself was chosen, so each child
                        ' loop is added with its Tag as loop name and its text as alias.
                        If strEqName = "" Then
                            'Show all loops.
                            For Each trv In Node.Nodes
                                AddEppLpToTable(trv.Tag, sTemp, inxId, trv.Text)
                            Next
                        Else
                            'Add loop.
                            AddEppLpToTable(Node.Tag, sTemp, inxId, strEqName)
                        End If
                    End If
                End If
                'If tree changes add event.
                If mbLoopChanged Then
                    mbLoopChanged = False
                    Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                    sMsg.BatchName = msDBName
                    RaiseEvent ParentNotify(Me, sMsg)
                End If
                ' The UA branch returns here so it does not reach the path parsing below.
                Exit Sub
            End If

            strEqName = GetItemFromFullPath(strBuff)
            sServer = GetServerFromFullPath(strBuff)

            'Check if the user named the loop.
            iTemp = InStr(strEqName, "\")
            If iTemp > 1 Then
                strChftName = Strings.Left(strEqName, iTemp - 1)
                strLpName = Strings.Right(strEqName, Len(strEqName) - iTemp)
                ' AddEquipToTable returns -1 on failure, which skips the add.
                inxId = AddEquipToTable(strChftName, sServer)
                If inxId >= 0 Then
                    'loop name is set.
                    AddNBSLpToTable(strLpName, strChftName, inxId, Node.Tag)
                End If
            Else
                'Add all the loops.
                inxId = AddEquipToTable(strEqName, sServer)
                If inxId >= 0 Then
                    For Each trv In Node.Nodes
                        ' Each child's Tag carries the shutdown marker set by BrowseNBSServer.
                        AddNBSLpToTable(trv.Text, strEqName, inxId, trv.Tag)
                    Next
                End If
            End If
            'If tree changes add event.
            If mbLoopChanged Then
                mbLoopChanged = False
                Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                sMsg.BatchName = msDBName
                RaiseEvent ParentNotify(Me, sMsg)
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.AddNBSLoop - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Loops record whose tag names are EqName.LpName plus a fixed suffix and either adds
    ''' it or, in batch mode only, updates the existing row with the same loop name and equipment.
    ''' An update keeps that row's LoopID, UserName and AliasName; in recipe mode an existing row is
    ''' left alone and mbLoopChanged is not set. Errors from the write are shown in a message box,
    ''' earlier errors are logged.
    ''' </summary>
    Private Sub AddNBSLpToTable(ByVal LpName As String, ByVal EqName As String, ByVal EqID As Integer, ByVal ShtDn As String)
        Dim drData As System.Data.DataTable
        Dim drSelect() As System.Data.DataRow
        Dim myNewLoop As DbSetup.Loops

        Try
            drData = New System.Data.DataTable
            If msDBType = "Batch" Then
                moDB.GetDb(True, drData, msDBName, "Loops")
            Else
                moDB.GetDb(miRecipeID, drData, "RecipeDatabase", "Loops")
            End If

            ' Both loop name and equipment are matched, so the same loop name can exist under
            ' different equipment; single quotes are doubled for the filter, e.g. "O'Ring" becomes
            ' "O''Ring".
            drSelect = drData.Select("LoopName = '" & Replace(LpName, "'", "''") & "' And EquipmentID = '" & EqID & "'")

            ' Each tag name follows EqName.LpName.Suffix, e.g. equipment "Bio1" and loop "Temp"
            ' give "Bio1.Temp.SP".
            myNewLoop = New DbSetup.Loops()
            myNewLoop.LoopName = LpName
            myNewLoop.OPCServerTagPV = EqName + "." + LpName + ".PV"
            myNewLoop.OPCServerTagSP = EqName + "." + LpName + ".SP"
            myNewLoop.OPCServerTagOUT = EqName + "." + LpName + ".OU"
            myNewLoop.OPCServerTagMODE = EqName + "." + LpName + ".Mode"
            myNewLoop.OPCServerTagUNITS = EqName + "." + LpName + ".Units"
            myNewLoop.OPCServerTagProp = EqName + "." + LpName + ".PGain"
            myNewLoop.OPCServerTagIntegral = EqName + "." + LpName + ".IGain"
            myNewLoop.OpcServerTagDerivative = EqName + "." + LpName + ".DGain"
            myNewLoop.OPCServerTagDeadBand = EqName + "." + LpName + ".DeadBand"
            myNewLoop.OPCServerTagTotalizer = EqName + "." + LpName + ".Total"
            myNewLoop.OPCServerTagControlMode = EqName + "." + LpName + ".CtrlMode"
            myNewLoop.OPCServerTagSPL = EqName + "." + LpName + ".SPLowLim"
            myNewLoop.OPCServerTagSPH = EqName + "." + LpName + ".SPHighLim"
            myNewLoop.Unused1 = EqName + "." + LpName + ".Primary"
            myNewLoop.EquipmentID = EqID
            myNewLoop.RecipeID = miRecipeID
            myNewLoop.LoopShutdown = False
            ' Only the "ShutDnOK" marker from BrowseNBSServer makes the loop shutdownable; any
            ' other Tag, including Nothing, does not.
            If ShtDn = "ShutDnOK" Then
                myNewLoop.LoopShutdownable = True
            Else
                myNewLoop.LoopShutdownable = False
            End If
            myNewLoop.InActive = False

            Try
                'If staement checks if we need to update or add to table.
                If drSelect.Length = 0 Then
                    ' A new loop's alias is the loop name plus the controller suffix, e.g. loop
                    ' "Temp" on "Bio_05" gives "Temp_05".
                    myNewLoop.AliasName = LpName & "_" & GetControllerSuffix(EqName)
                    If msDBType = "Batch" Then
                        moDB.AddDb(myNewLoop, msDBName, "Loops")
                    Else
                        moDB.AddDb(myNewLoop, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True 'Set if batch database is Update.
                Else
                    If msDBType = "Batch" Then
                        ' Keeping the stored LoopID, UserName and AliasName means adding a loop
                        ' again refreshes its tag names without losing the alias the user set.
                        myNewLoop.LoopID = drSelect(0).Item("LoopID")
                        myNewLoop.UserName = drSelect(0).Item("Username")
                        myNewLoop.AliasName = drSelect(0).Item("AliasName")
                        moDB.UpdateDb(myNewLoop, msDBName, "Loops")
                        mbLoopChanged = True 'Set if batch database is Update.
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.AddNBSLpToTable - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same add-or-update rule as AddNBSLpToTable, for loops from UA servers accepted by
    ''' IsNBSServer. It uses different suffixes for the mode, control-mode and Unused1 tags, always
    ''' marks the loop shutdownable, and builds a new alias from the browsed alias and the equipment
    ''' name, e.g. "Stirrer" on "Unit2" gives "Stirrer_Unit2".
    ''' </summary>
    Private Sub AddEppLpToTable(ByVal LpName As String, ByVal EqName As String, ByVal EqID As Integer, ByVal AliasName As String)
        Dim drData As System.Data.DataTable
        Dim drSelect() As System.Data.DataRow
        Dim myNewLoop As DbSetup.Loops

        Try
            drData = New System.Data.DataTable
            If msDBType = "Batch" Then
                moDB.GetDb(True, drData, msDBName, "Loops")
            Else
                moDB.GetDb(miRecipeID, drData, "RecipeDatabase", "Loops")
            End If
            ' As in AddNBSLpToTable, the match is on loop name and equipment, with quotes doubled.
            drSelect = drData.Select("LoopName = '" & Replace(LpName, "'", "''") & "' And EquipmentID = '" & EqID & "'")

            myNewLoop = New DbSetup.Loops()
            myNewLoop.LoopName = LpName
            myNewLoop.OPCServerTagPV = EqName + "." + LpName + ".PV"
            myNewLoop.OPCServerTagSP = EqName + "." + LpName + ".SP"
            myNewLoop.OPCServerTagOUT = EqName + "." + LpName + ".OU"
            myNewLoop.OPCServerTagMODE = EqName + "." + LpName + ".ControlMode"
            myNewLoop.OPCServerTagUNITS = EqName + "." + LpName + ".Units"
            myNewLoop.OPCServerTagProp = EqName + "." + LpName + ".PGain"
            myNewLoop.OPCServerTagIntegral = EqName + "." + LpName + ".IGain"
            myNewLoop.OpcServerTagDerivative = EqName + "." + LpName + ".DGain"
            myNewLoop.OPCServerTagDeadBand = EqName + "." + LpName + ".DeadBand"
            myNewLoop.OPCServerTagTotalizer = EqName + "." + LpName + ".Total"
            myNewLoop.OPCServerTagControlMode = EqName + "." + LpName + ".ControlModeEnum"
            myNewLoop.OPCServerTagSPL = EqName + "." + LpName + ".SPLowLim"
            myNewLoop.OPCServerTagSPH = EqName + "." + LpName + ".SPHighLim"
            myNewLoop.Unused1 = EqName + "." + LpName + ".Primary1"
            myNewLoop.EquipmentID = EqID
            myNewLoop.RecipeID = miRecipeID
            myNewLoop.LoopShutdown = False
            myNewLoop.LoopShutdownable = True
            myNewLoop.InActive = False

            Try
                'If staement checks if we need to update or add to table.
                If drSelect.Length = 0 Then
                    myNewLoop.AliasName = AliasName & "_" & EqName
                    If msDBType = "Batch" Then
                        moDB.AddDb(myNewLoop, msDBName, "Loops")
                    Else
                        moDB.AddDb(myNewLoop, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True 'Set if batch database is Update.
                Else
                    If msDBType = "Batch" Then
                        myNewLoop.LoopID = drSelect(0).Item("LoopID")
                        myNewLoop.UserName = drSelect(0).Item("Username")
                        myNewLoop.AliasName = drSelect(0).Item("AliasName")
                        moDB.UpdateDb(myNewLoop, msDBName, "Loops")
                        mbLoopChanged = True 'Set if batch database is Update.
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.AddNBSLpToTable - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text after the first "_", otherwise the text after the first space, otherwise
    ''' the whole name: "Ctrl_A_2" gives "A_2", "Bio 3" gives "3" and "Unit" gives "Unit".
    ''' </summary>
    Private Function GetControllerSuffix(ByVal Controller As String) As String
        Dim iLtr As Integer

        iLtr = InStr(Controller, "_")
        If iLtr > 0 Then
            GetControllerSuffix = Strings.Right(Controller, Len(Controller) - iLtr)
        Else
            iLtr = InStr(Controller, " ")
            If iLtr > 0 Then
                GetControllerSuffix = Strings.Right(Controller, Len(Controller) - iLtr)
            Else
                GetControllerSuffix = Controller
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the EquipmentID of the row matching both name and server, first adding a row when
    ''' none exists and reading the table again to find it. An optional description replaces the
    ''' default one, UserPW is stored as UserName and SecPolicy as Type. Returns -1 when the row
    ''' still cannot be found or any step throws.
    ''' </summary>
    Private Function AddEquipToTable(ByVal Equipment As String, ByVal Server As String, Optional ByVal OpcDesc As String = "", Optional ByVal UserPW As String = "", Optional ByVal SecPolicy As String = "") As Integer
        Dim drData As System.Data.DataTable
        Dim dtEq As DbSetup.Equipment
        Dim drFound() As DataRow

        Try
            drData = New System.Data.DataTable
            If msDBType = "Batch" Then
                moDB.GetDb(drData, msDBName, "Equipment")
            Else
                moDB.GetDb(drData, "RecipeDatabase", "Equipment")
            End If
            ' Single quotes are doubled in both values so names like "O'Ring" keep the filter
            ' expression valid.
            drFound = drData.Select("EquipmentName = '" + Replace(Equipment, "'", "''") + "' And OPCServer = '" + Replace(Server, "'", "''") + "'")
            If drFound.Length = 0 Then
                dtEq = New DbSetup.Equipment
                dtEq.EquipmentName = Equipment
                dtEq.OPCServerName = Server
                dtEq.UserName = UserPW
                dtEq.Type = SecPolicy
                ' New equipment takes the default description unless OpcDesc is given.
                If OpcDesc = "" Then
                    dtEq.Description = "NBS Controller"
                Else
                    dtEq.Description = OpcDesc
                End If
                dtEq.RecipeID = miRecipeID

                'to return the equipment id reread the table
                drData = New System.Data.DataTable
                If msDBType = "Batch" Then
                    moDB.AddDb(dtEq, msDBName, "Equipment")
                    moDB.GetDb(drData, msDBName, "Equipment")
                Else
                    moDB.AddDb(dtEq, "RecipeDatabase", "Equipment")
                    moDB.GetDb(drData, "RecipeDatabase", "Equipment")
                End If
                ' The same filter finds the row just added.
                drFound = drData.Select("EquipmentName = '" + Replace(Equipment, "'", "''") + "' And OPCServer = '" + Replace(Server, "'", "''") + "'")
            End If

            If drFound.Length <> 0 Then
                AddEquipToTable = CType(drFound(0).Item("EquipmentID"), Integer)
            Else
                Return -1
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.AddEquipToTable - " & ex.ToString)
            End If
            Return -1
        End Try
    End Function

    'Constructor: DBName - the database to connect, DBType - batch or recipe.
    Public Sub New(ByVal DBName As String, ByVal DBType As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' This constructor leaves moErrLog Nothing, so errors from this form are not written to a
        ' log.
        msDBName = DBName
        msDBType = DBType
        moErrLog = Nothing

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Same as the other constructor, but keeps ErrLog for the guarded LogEvent calls.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal ErrLog As NbsEventLogger.NBSEventLogger)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        msDBName = DBName
        msDBType = DBType
        moErrLog = ErrLog

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Replaces the window class style with a fixed value, instead of adding to the inherited
    ''' style, when the form's window is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = 520
            Return (cp)
        End Get
    End Property

    ''' <summary>
    ''' Dispatches an expanded node by its full path: a local server is browsed by BrowseNBSServer
    ''' or BrowseOPCServer, a computer under Network Servers lists its servers, a server under a
    ''' computer is browsed by BrowseNetServer, and a UA server by BrowseEppOPCUAServer or
    ''' BrowseOPCUAServer. Each expansion of a server node browses it again and replaces its
    ''' children.
    ''' </summary>
    Private Sub tvOPC_AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvOPC.AfterExpand
        Dim strBuff As String
        Dim myTreeSvr As OPC.OpcServerBrowser
        Dim mySa As String() = Nothing
        Dim i As Integer
        Dim n As TreeNode 'temporary
        Dim nb As TreeNode
        Dim nObj As TreeNode

        If Not e.Node Is Nothing Then
            strBuff = e.Node.Text
            ' The full-path test matches only direct children of the root, e.g. "Local
            ' Servers\SrvA".
            If e.Node.FullPath = "Local Servers\" & strBuff Then
                'Local Servers
                If IsNBSServer(strBuff) Then
                    BrowseNBSServer(strBuff, e.Node)
                Else
                    BrowseOPCServer(strBuff, e.Node)
                End If
            ElseIf e.Node.FullPath = "Network Servers\" & strBuff Then
                'Network Servers
                Try
                    ' Errors while listing a remote computer's servers are caught and ignored.
                    myTreeSvr = New OPC.OpcServerBrowser(strBuff)
                    myTreeSvr.GetServerList(mySa)
                    Array.Sort(Of String)(mySa)
                    e.Node.Nodes.Clear()
                    ' Each server found on the computer gets its own placeholder child so it can
                    ' be expanded and browsed.
                    For i = 0 To UBound(mySa)
                        nObj = e.Node.Nodes.Add(mySa(i))
                        nObj.ImageIndex = 11
                        nObj.SelectedImageIndex = 11
                        nb = nObj.Nodes.Add(msNoItems)
                    Next
                Catch ex As Exception

                End Try

            ElseIf Strings.Left(e.Node.FullPath, 16) = "Network Servers\" Then
                'Network Servers\xxx
                n = e.Node.Parent
                ' Only a node whose parent is a computer node is a server; deeper expansions under
                ' Network Servers match no branch.
                If Not (n Is Nothing) Then
                    If n.FullPath = "Network Servers\" & n.Text Then
                        BrowseNetServer(n.Text, strBuff, e.Node)
                    End If
                End If
            ElseIf Strings.Left(e.Node.FullPath, 15) = "OPC UA Servers\" Then
                ' Characters 16 to 20 of the path are the first five of the UA server name, e.g.
                ' "OPC UA Servers\UnitABC" tests "OPCUA.UnitA".
                If IsNBSServer("OPCUA." & Mid(e.Node.FullPath, 16, 5)) Then
                    BrowseEppOPCUAServer(strBuff, e.Node)
                Else
                    ' Only the server node itself is browsed; the folders below it were filled by
                    ' the recursive browse.
                    If e.Node.Parent.Text = "OPC UA Servers" Then
                        BrowseOPCUAServer(strBuff, e.Node)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the node from the last mouse-down when the manual item panel is hidden and the form is
    ''' editable, then reloads the grid.
    ''' </summary>
    Private Sub tvOPC_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvOPC.DoubleClick
        If Not (GroupBox2.Visible) Then
            'only handle this if logged in
            If Not (moDragNode Is Nothing) And Not (mbReadOnly) Then
                Call AddNBSLoop(moDragNode)
                RefreshloopsGrid()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a copy drag for moDragNode rather than e.Item, so nodes that MouseDown rejected
    ''' cannot be dragged. Leaves drag their full path, except third-party UA items, which drag
    ''' their Tag so the drop handlers can recover server and item path; nodes with children drag
    ''' their full path, and mbLpNameFlag tells the item boxes and the grid whether to accept them.
    ''' </summary>
    Private Sub tvOPC_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvOPC.ItemDrag
        If Not (moDragNode Is Nothing) Then
            If moDragNode.GetNodeCount(False) = 0 Then
                'No children
                If Strings.Left(moDragNode.Tag, 13) = "3rdPOPCUAItem" Then
                    DoDragDrop(moDragNode.Tag, DragDropEffects.Copy)
                    mbLpNameFlag = False
                Else
                    DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                    mbLpNameFlag = False
                End If
            Else
                'Functional Group or Equipment - No ALue
                If Not (moDragNode.Parent Is Nothing) Then
                    ' Equipment nodes under servers accepted by IsNBSServer, and UA servers that
                    ' pass the prefix test, may be dropped on the grid; other folders can only be
                    ' dropped on txtLpName.
                    If IsNBSServer(moDragNode.Parent.Text) Then
                        mbLpNameFlag = False
                        DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                    Else
                        If moDragNode.Parent.Text = "OPC UA Servers" Then
                            If IsNBSServer("OPCUA." & Mid(moDragNode.FullPath, 16, 5)) Then
                                mbLpNameFlag = False
                                DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                            Else
                                mbLpNameFlag = True
                                DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                            End If
                        Else
                            mbLpNameFlag = True
                            DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the clicked node as moDragNode, clears it for nodes that cannot be added, and shows
    ''' or hides the manual item panel (GroupBox2) depending on the server type. A click on empty
    ''' space gives no node, so reading FullPath throws and the Catch leaves sSvr empty, which shows
    ''' the panel.
    ''' </summary>
    Private Sub tvOPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvOPC.MouseDown
        Dim pntThis As Point
        Dim sSvr As String
        Dim strBuff As String
        Dim lLen As Integer

        Try
            pntThis.X = e.X
            pntThis.Y = e.Y
            ' Any mouse button selects the node under the pointer before the checks below.
            moDragNode = tvOPC.GetNodeAt(pntThis)
            tvOPC.SelectedNode = moDragNode
            strBuff = moDragNode.FullPath
            sSvr = GetServerFromFullPath(strBuff)
            lLen = Len(sSvr)

            'NOTE - if Lookup for tag is set, then handle this node as a folder, not as a tag
            'GetItem mar be an OPC item, but cannot be dragged to form
            If sSvr = "" Then
                moDragNode = Nothing
            ElseIf (Strings.Left(strBuff, 14) = "OPC UA Servers") And Not IsNBSServer("OPCUA." & Strings.Left(sSvr, 5)) Then
                If moDragNode.Nodes.Count > 0 Then
                    moDragNode = Nothing
                End If
            ElseIf Strings.Right(strBuff, lLen) = sSvr And Not Strings.Left(strBuff, 14) = "OPC UA Servers" Then
                moDragNode = Nothing
            End If
            If moDragNode IsNot Nothing And (Not Strings.Left(strBuff, 14) = "OPC UA Servers") Then
                If (moItemTree.isItem(moDragNode)) Then
                    strBuff = moItemTree.ItemName(moDragNode)
                End If
            End If

        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.tvOPCMouseDown - " & ex.ToString)
            End If
            sSvr = ""
        End Try


        ' Servers accepted by IsNBSServer add whole nodes, so the item panel is hidden and
        ' btnAddNBS enabled when editable; other servers use the panel and btnAddNBS is disabled.
        If IsNBSServer(sSvr) Then
            GroupBox2.Visible = False
            'Browse NBS loops.
            If Not mbReadOnly Then
                btnAddNBS.Enabled = True
            End If
        ElseIf (Strings.Left(strBuff, 14) = "OPC UA Servers") And (sSvr <> "") Then
            If (IsNBSServer("OPCUA." & Strings.Left(sSvr, 5))) Then
                GroupBox2.Visible = False
                If Not mbReadOnly Then
                    btnAddNBS.Enabled = True
                End If
            Else
                GroupBox2.Visible = True
                btnAddNBS.Enabled = False
            End If
        Else
            GroupBox2.Visible = True
            btnAddNBS.Enabled = False
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The PV drop records the server that the other item boxes must match: GroupBox2.Tag receives
    ''' the server name, prefixed by the marker for third-party UA items. The box gets the item path
    ''' for UA items or the DA item name from moItemTree, and txtLpName gets the same text when it
    ''' is empty.
    ''' </summary>
    Private Sub txtPV_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtPV.DragDrop
        Dim strBuff As String
        Dim bThirdParty As Boolean = False

        If mbReadOnly Then
            Exit Sub
        End If
        Try
            strBuff = e.Data.GetData(DataFormats.Text).ToString
            GroupBox2.Tag = GetServerFromFullPath(strBuff)
            ' InStr equal to 1 means the dragged text starts with the marker, so it came from a UA
            ' leaf Tag.
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                'Need to add the 3rdPartyOPCUA marker to the tag and also get the server from Itemname and not full path
                GroupBox2.Tag = "3rdPOPCUAItem" & GroupBox2.Tag
                strBuff = GetItemFromFullPath(strBuff)
                bThirdParty = True
            ElseIf Not (moItemTree Is Nothing) And Not (moDragNode Is Nothing) Then
                ' For DA items the OPC item name from moItemTree replaces the dragged full path.
                strBuff = moItemTree.ItemName(moDragNode)
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.txtPVDrop - " & ex.ToString)
            End If
            strBuff = ""
        End Try

        ' A leading "Objects." in any case is removed from UA paths, e.g. "Objects.Dev.Temp"
        ' becomes "Dev.Temp".
        If bThirdParty And UCase(Strings.Left(strBuff, 8)) = "OBJECTS." Then
            strBuff = Strings.Right(strBuff, Len(strBuff) - 8)
        End If

        txtPV.Text = strBuff
        If (txtLpName.Text = "") Then
            txtLpName.Text = strBuff
        End If
    End Sub

    Private Sub txtPV_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtPV.DragEnter
        ' The box accepts the drag only when it is not a folder-only drag and the form is
        ' editable.
        If mbLpNameFlag = False And Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Offers a copy effect only when the dragged data carries text; otherwise the effect is not
    ''' changed.
    ''' </summary>
    Private Sub DragEnterHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Copy
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.DragEnterHandler - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the server part of a tree path or of a UA item tag, returning "" for roots,
    ''' computer nodes, other text or errors. "Local Servers\SrvA\Grp\Item" gives "SrvA", "Network
    ''' Servers\PC1\SrvB\Grp" gives "PC1\SrvB", and "3rdPOPCUAItemS1/Objects.Dev.Temp" gives "S1",
    ''' the text before the last "/".
    ''' </summary>
    Private Function GetServerFromFullPath(ByVal Path As String) As String
        Dim strBuff As String
        Dim strBuff1 As String
        Dim lInt As Integer
        Dim strBuff2 As String

        'Returns empty string if cant find server
        strBuff = ""
        strBuff2 = ""
        strBuff1 = Path

        Try
            If InStr(strBuff1, "Local Servers\") = 1 Then
                ' 14 is the length of "Local Servers\"; the 16 and 15 below are the lengths of the
                ' other two root prefixes, and 13 the length of the item marker.
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 14)
                'Server name is next - look for next "\"
                lInt = InStr(strBuff1, "\")
                If lInt > 1 Then
                    strBuff = Strings.Left(strBuff1, lInt - 1)
                Else
                    'If this is the server, name, then just return it
                    strBuff = strBuff1
                End If

            ElseIf InStr(strBuff1, "Network Servers\") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 16)
                'Network Server name is next - look for next "\"
                lInt = InStr(strBuff1, "\")
                ' A computer node alone, e.g. "Network Servers\PC1", gives "", so computers are
                ' not treated as servers.
                If lInt > 1 Then
                    strBuff2 = Strings.Left(strBuff1, lInt - 1)
                    strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                    lInt = InStr(strBuff1, "\")
                    If lInt > 1 Then
                        'If this is a server, we are done
                        strBuff = Strings.Left(strBuff1, lInt - 1)
                        strBuff = strBuff2 & "\" & strBuff
                    Else
                        'If this is the server, name, then just return it
                        strBuff = strBuff2 & "\" & strBuff1
                    End If
                Else
                    strBuff = ""
                End If
            ElseIf InStr(strBuff1, "OPC UA Servers\") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 15)
                'Server name is next - look for next "\"
                lInt = InStr(strBuff1, "\")
                If lInt > 1 Then
                    strBuff = Strings.Left(strBuff1, lInt - 1)
                ElseIf strBuff1 = "<Click to add new server>" Then
                    strBuff = strBuff1
                Else
                    'If this is the server, name, then just return it
                    strBuff = strBuff1
                End If
            ElseIf InStr(strBuff1, "3rdPOPCUAItem") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 13)
                ' The last "/" separates server from item path; the dots in the path are not
                ' separators here.
                lInt = InStrRev(strBuff1, "/")
                If lInt > 0 Then
                    strBuff = Strings.Left(strBuff1, lInt - 1)
                Else
                    strBuff = ""
                End If
            End If
            GetServerFromFullPath = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.GetServerFromFullPath - " & ex.ToString)
            End If
            GetServerFromFullPath = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the part of a path below the server: "Local Servers\SrvA\Grp\Item" gives "Grp\Item",
    ''' "Network Servers\PC1\SrvB\Grp\Loop" gives "Grp\Loop", "OPC UA Servers\Unit1\Loop2" gives
    ''' "Loop2", and a UA item tag gives its dotted path after the last "/". A server node alone, a
    ''' trailing "\" or other text gives "".
    ''' </summary>
    Private Function GetItemFromFullPath(ByVal Path As String) As String
        Dim strBuff As String
        Dim strBuff1 As String
        Dim lInt As Integer

        'Returns empty string if cant find server
        strBuff = ""
        strBuff1 = Path
        Try
            If InStr(strBuff1, "Local Servers\") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 14)
                'Server name is next - look for next "\"
                lInt = InStr(strBuff1, "\")
                If (lInt > 1) And (lInt < Len(strBuff1)) Then
                    'This is the item
                    strBuff = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                End If

            ElseIf InStr(strBuff1, "Network Servers\") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 16)
                'Network Server name is next - look for next "\"
                'Skip this part
                lInt = InStr(strBuff1, "\")
                If (lInt > 1) And (lInt < Len(strBuff1)) Then
                    strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                End If
                'OPC Server name is next - look for next "\"
                'Skip this part
                lInt = InStr(strBuff1, "\")
                If (lInt > 1) And (lInt < Len(strBuff1)) Then
                    strBuff = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                End If
            ElseIf InStr(strBuff1, "OPC UA Servers\") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 15)
                'Server name is next - look for next "\"
                lInt = InStr(strBuff1, "\")
                If (lInt > 1) And (lInt < Len(strBuff1)) Then
                    'This is the item
                    strBuff = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                End If
            ElseIf InStr(strBuff1, "3rdPOPCUAItem") = 1 Then
                strBuff1 = Strings.Right(strBuff1, Len(strBuff1) - 13)
                lInt = InStrRev(strBuff1, "/")
                If lInt > 0 Then
                    strBuff = Strings.Right(strBuff1, Len(strBuff1) - lInt)
                Else
                    strBuff = ""
                End If
            End If
            GetItemFromFullPath = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.GetItemFromFullPath - " & ex.ToString)
            End If
            GetItemFromFullPath = ""
        End Try
    End Function

    ''' <summary>
    ''' Accepts an SP item only from the server recorded by the PV drop; on a mismatch msSameSvr is
    ''' shown and the box is left unchanged. The item text is derived as in txtPV_DragDrop.
    ''' </summary>
    Private Sub txtSP_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtSP.DragDrop
        Dim strBuff As String
        Dim sSvrTag As String
        Dim bThirdParty As Boolean = False

        If mbReadOnly Then
            Exit Sub
        End If
        Try
            strBuff = e.Data.GetData(DataFormats.Text).ToString
            sSvrTag = GetServerFromFullPath(strBuff)
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                sSvrTag = "3rdPOPCUAItem" & sSvrTag
            End If
            ' The marker-prefixed name is compared, so a DA server and a UA server with the same
            ' name do not match.
            If GroupBox2.Tag <> sSvrTag Then
                MsgBox(msSameSvr)
                Exit Sub
            End If
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                'Need to add the 3rdPartyOPCUA marker to the tag and also get the server from Itemname and not full path
                strBuff = GetItemFromFullPath(strBuff)
                bThirdParty = True
            ElseIf Not (moItemTree Is Nothing) And Not (moDragNode Is Nothing) Then
                strBuff = moItemTree.ItemName(moDragNode)
            End If
            If bThirdParty And UCase(Strings.Left(strBuff, 8)) = "OBJECTS." Then
                strBuff = Strings.Right(strBuff, Len(strBuff) - 8)
            End If
            txtSP.Text = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.txtSPDrop - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same acceptance rule as the PV box.
    ''' </summary>
    Private Sub txtSP_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtSP.DragEnter
        If mbLpNameFlag = False And Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Same steps as txtSP_DragDrop, filling txtOU.
    ''' </summary>
    Private Sub txtOU_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtOU.DragDrop
        Dim strBuff As String
        Dim sSvrTag As String
        Dim bThirdParty As Boolean = False

        If mbReadOnly Then
            Exit Sub
        End If
        Try
            strBuff = e.Data.GetData(DataFormats.Text).ToString
            sSvrTag = GetServerFromFullPath(strBuff)
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                sSvrTag = "3rdPOPCUAItem" & sSvrTag
            End If
            If GroupBox2.Tag <> sSvrTag Then
                MsgBox(msSameSvr)
                Exit Sub
            End If
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                'Need to add the 3rdPartyOPCUA marker to the tag and also get the server from Itemname and not full path
                strBuff = GetItemFromFullPath(strBuff)
                bThirdParty = True
            ElseIf Not (moItemTree Is Nothing) And Not (moDragNode Is Nothing) Then
                strBuff = moItemTree.ItemName(moDragNode)
            End If
            If bThirdParty And UCase(Strings.Left(strBuff, 8)) = "OBJECTS." Then
                strBuff = Strings.Right(strBuff, Len(strBuff) - 8)
            End If
            txtOU.Text = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.txtOUDrop - " & ex.ToString)
            End If
        End Try
    End Sub

    Private Sub txtOU_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtOU.DragEnter
        If mbLpNameFlag = False And Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Same steps as txtSP_DragDrop, filling txtMD.
    ''' </summary>
    Private Sub txtMD_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMD.DragDrop
        Dim strBuff As String
        Dim sSvrTag As String
        Dim bThirdParty As Boolean = False

        If mbReadOnly Then
            Exit Sub
        End If
        Try
            strBuff = e.Data.GetData(DataFormats.Text).ToString
            sSvrTag = GetServerFromFullPath(strBuff)
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                sSvrTag = "3rdPOPCUAItem" & sSvrTag
            End If
            If GroupBox2.Tag <> sSvrTag Then
                MsgBox(msSameSvr)
                Exit Sub
            End If
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                'Need to add the 3rdPartyOPCUA marker to the tag and also get the server from Itemname and not full path
                strBuff = GetItemFromFullPath(strBuff)
                bThirdParty = True
            ElseIf Not (moItemTree Is Nothing) And Not (moDragNode Is Nothing) Then
                strBuff = moItemTree.ItemName(moDragNode)
            End If
            If bThirdParty And UCase(Strings.Left(strBuff, 8)) = "OBJECTS." Then
                strBuff = Strings.Right(strBuff, Len(strBuff) - 8)
            End If
            txtMD.Text = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.txtMDDrop - " & ex.ToString)
            End If
        End Try
    End Sub

    Private Sub txtMD_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMD.DragEnter
        If mbLpNameFlag = False And Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Same steps as txtSP_DragDrop, filling txtUN.
    ''' </summary>
    Private Sub txtUN_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtUN.DragDrop
        Dim strBuff As String
        Dim sSvrTag As String
        Dim bThirdParty As Boolean = False

        If mbReadOnly Then
            Exit Sub
        End If
        Try
            strBuff = e.Data.GetData(DataFormats.Text).ToString
            sSvrTag = GetServerFromFullPath(strBuff)
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                sSvrTag = "3rdPOPCUAItem" & sSvrTag
            End If
            If GroupBox2.Tag <> sSvrTag Then
                MsgBox(msSameSvr)
                Exit Sub
            End If
            If InStr(strBuff, "3rdPOPCUAItem") = 1 Then
                'Need to add the 3rdPartyOPCUA marker to the tag and also get the server from Itemname and not full path
                strBuff = GetItemFromFullPath(strBuff)
                bThirdParty = True
            ElseIf Not (moItemTree Is Nothing) And Not (moDragNode Is Nothing) Then
                strBuff = moItemTree.ItemName(moDragNode)
            End If
            If bThirdParty And UCase(Strings.Left(strBuff, 8)) = "OBJECTS." Then
                strBuff = Strings.Right(strBuff, Len(strBuff) - 8)
            End If
            txtUN.Text = strBuff
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.txtUNDrop - " & ex.ToString)
            End If
        End Try
    End Sub

    Private Sub txtUN_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtUN.DragEnter
        If mbLpNameFlag = False And Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    Private Function IsThisNumeric(ByVal Value As Object) As Boolean
        'overload for IsNumeric because the windows locale defaults in from windows cannot be trusted
        'Cell values that contain a comma as separator will pass IsNumeric but then throw an error
        'Check for a comma
        If InStr(Value, ",") Then
            Return False
        Else
            ' Without a comma the usual IsNumeric check decides, e.g. "12" passes and "abc" fails,
            ' while "1,5" was already rejected above.
            Return IsNumeric(Value)
        End If
    End Function

    Private Sub dgvLoops_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgvLoops.CellBeginEdit
        'Store cell value to previous value in case new value is not acceptable
        cellEditCancelled = False
        prevCellValue = dgvLoops.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
    End Sub

    Private Sub dgvLoops_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvLoops.CellEndEdit
        'cell edit accepted
        cellEditCancelled = False
    End Sub

    ''' <summary>
    ''' Shows InitialSetpoint with at least one and at most four decimals, e.g. 7 as "7.0" and 0.25
    ''' as "0.25"; non-numeric values are left as they are.
    ''' </summary>
    Private Sub dgvLoops_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgvLoops.CellFormatting
        Dim iCol As Integer = e.ColumnIndex

        If dgvLoops.Columns(iCol).Name = "InitialSetpoint" Then
            'Use "##0" to ensure that there is a 0 to left of decimal 
            ' (and avoid temporary error dialog when typing a decimal number)
            If IsNumeric(e.Value) Then
                e.Value = Format(e.Value, "#####0.0###")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rejects a non-numeric InitialSetpoint entry when the edit is committed: it restores the
    ''' value held at CellBeginEdit, or 0.0 if that was DBNull, and marks the edit cancelled so
    ''' CellValueChanged does not save it. Empty and DBNull entries go on to normal parsing.
    ''' </summary>
    Private Sub dgvLoops_CellParsing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellParsingEventArgs) Handles dgvLoops.CellParsing
        ' EditedFormattedValue is the text as typed, before parsing.
        Dim cellVal As Object = dgvLoops.Rows(e.RowIndex).Cells(e.ColumnIndex).EditedFormattedValue

        If dgvLoops.Columns(e.ColumnIndex).Name = "InitialSetpoint" Then

            If Not (IsDBNull(cellVal)) Then
                If cellVal <> "" Then
                    If Not (IsThisNumeric(cellVal)) Then
                        'show error, revert to previous value, and cancel the edit
                        MsgBox("Only numeric characters and decimal separators are valid in this field.", , "BioCommand Loop Setup")
                        If (IsDBNull(prevCellValue)) Then
                            e.Value = 0.0
                        Else
                            e.Value = prevCellValue
                        End If
                        ' ParsingApplied tells the grid the value is already set, so it does not
                        ' parse the rejected text itself.
                        e.ParsingApplied = True
                        cellEditCancelled = True
                    End If
                End If
            End If

        End If
    End Sub

    Private Sub dgvLoops_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgvLoops.CellValidating
        'replaced by try catch on DataError
    End Sub

    ''' <summary>
    ''' Each accepted change saves its whole row at once, except while the grid is rebuilt or after
    ''' a rejected setpoint.
    ''' </summary>
    Private Sub dgvLoops_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvLoops.CellValueChanged
        If Not (mbRefLpsBusy) And Not (cellEditCancelled) Then
            UpdateEditsRow(e.RowIndex)
        End If
    End Sub

    ''' <summary>
    ''' Only InitialSetpoint data errors are reported to the user; errors in other columns get no
    ''' message from this handler.
    ''' </summary>
    Private Sub dgvLoops_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvLoops.DataError
        Dim iCol As Integer = e.ColumnIndex

        If dgvLoops.Columns(iCol).Name = "InitialSetpoint" Then
            MsgBox("Initial Setpoint values must be numeric.", , "BioCommand Loop Setup")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' A drop on the grid adds moDragNode, the node from the last mouse-down, through AddNBSLoop
    ''' and then reloads the grid; dgvLoops_DragEnter refuses drops while the item panel is visible.
    ''' </summary>
    Private Sub dgvLoops_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragDrop
        If GroupBox2.Visible = True Then
            'Don't process this if current function was an AddEq or delete function
            MsgBox(msCantDrop)
        End If

        If Not (moDragNode Is Nothing) And Not (mbReadOnly) Then
            AddNBSLoop(moDragNode)
            RefreshloopsGrid()
        End If
    End Sub

    ''' <summary>
    ''' The grid accepts drops only while the item panel is hidden, the form is editable and the
    ''' drag is not folder-only.
    ''' </summary>
    Private Sub dgvLoops_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragEnter
        If Not ((GroupBox2.Visible) Or (mbReadOnly)) Then
            If mbLpNameFlag = False Then
                DragEnterHandler(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same add as a double-click, behind a wait cursor; the button's enabled state, set by
    ''' MouseDown and ReadOnlyMode, stands in for a read-only check.
    ''' </summary>
    Private Sub btnAddNBS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddNBS.Click
        If Not (moDragNode Is Nothing) Then
            Me.Cursor = Cursors.WaitCursor
            Call AddNBSLoop(moDragNode)
            RefreshloopsGrid()
            Me.Cursor = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' The selected rows are removed after confirmation, then the grid is reloaded.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If MsgBox(msWarnRmvLoop, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "BioCommand") <> MsgBoxResult.No Then
            RemoveSelectedLoops()
            RefreshloopsGrid()
        End If
    End Sub

    ''' <summary>
    ''' Removes every row shown in the grid: batch loops are marked InActive and updated, recipe
    ''' loops are deleted, and a failed delete is reported by loop name. mbLoopChanged is set for
    ''' every row, so one "Loops Table Changed" follows even when deletes failed. Load disables this
    ''' button in batch mode.
    ''' </summary>
    Private Sub btnRmvAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRmvAll.Click
        Dim dgvr As DataGridViewRow
        Dim dbl As DbSetup.Loops

        If MsgBox(msWarnRmvLoop, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "BioCommand") <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        Try
            For Each dgvr In dgvLoops.Rows
                dbl = New DbSetup.Loops
                dbl.LoopID = dgvr.Cells("LoopID").Value
                If msDBType = "Recipe" Then
                    dbl.RecipeID = dgvr.Cells("RecipeID").Value
                End If
                dbl.EquipmentID = dgvr.Cells("EquipmentID").Value
                dbl.AliasName = dgvr.Cells("AliasName").Value
                ' A non-numeric setpoint leaves the record's InitialSetpoint unset.
                If IsNumeric(dgvr.Cells("InitialSetpoint").Value) Then
                    dbl.InitialSetpoint = dgvr.Cells("InitialSetpoint").Value
                End If
                dbl.LoopName = dgvr.Cells("LoopName").Value
                dbl.UserName = dgvr.Cells("UserName").Value
                dbl.OPCServerTagMODE = dgvr.Cells("OPCServerTagIDMODE").Value
                dbl.OPCServerTagOUT = dgvr.Cells("OPCServerTagIDOUT").Value
                dbl.OPCServerTagPV = dgvr.Cells("OPCServerTagIDPV").Value
                dbl.OPCServerTagSP = dgvr.Cells("OPCServerTagIDSP").Value
                dbl.OPCServerTagUNITS = dgvr.Cells("OPCServerTagIDUNITS").Value
                dbl.OPCServerTagProp = dgvr.Cells("OPCServerTagIDP").Value
                dbl.OPCServerTagIntegral = dgvr.Cells("OPCServerTagIDI").Value
                dbl.OpcServerTagDerivative = dgvr.Cells("OPCServerTagIDD").Value
                dbl.OPCServerTagDeadBand = dgvr.Cells("OPCServerTagIDDB").Value
                dbl.OPCServerTagControlMode = dgvr.Cells("OPCServerTagIDCM").Value
                dbl.OPCServerTagTotalizer = dgvr.Cells("OPCServerTagIDTotal").Value
                dbl.OPCServerTagSPL = dgvr.Cells("OPCServerTagIDSPL").Value
                dbl.OPCServerTagSPH = dgvr.Cells("OPCServerTagIDSPH").Value
                dbl.Unused1 = dgvr.Cells("Unused1").Value
                dbl.InActive = True

                If msDBType = "Batch" Then
                    moDB.UpdateDb(dbl, msDBName, "Loops")
                Else
                    'must recheck to be sure loop is not used in a view 
                    Try
                        ' DeleteDb reports failure through ExceptionMessage; exceptions it throws
                        ' are caught and ignored.
                        If moDB.DeleteDb(dbl, "RecipeDatabase", "Loops").ExceptionMessage IsNot Nothing Then
                            MsgBox("Unable to delete loop " & dbl.LoopName &
                               ".  The loop may still be used in one or more views.  Please check each view, remove any references to loop " & dbl.LoopName &
                               ", and then try removing the loop again.")
                        End If
                    Catch ex As Exception

                    End Try

                End If
                mbLoopChanged = True
            Next

            If mbLoopChanged Then
                mbLoopChanged = False
                Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                sMsg.BatchName = msDBName
                RaiseEvent ParentNotify(Me, sMsg)
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.btnRmvAll - " & ex.ToString)
            End If
        End Try

        RefreshloopsGrid()
    End Sub

    ''' <summary>
    ''' Saves one grid row by copying each stored column into a Loops record marked active, updating
    ''' the database and raising "Loops Table Edit", then reloads the grid. Because the reload
    ''' rebinds the grid, the current cell and selection are reset after every saved edit.
    ''' </summary>
    Private Sub UpdateEditsRow(ByVal Index As Integer)
        Try
            Dim dblUp As New DbSetup.Loops
            dblUp.LoopID = dgvLoops("LoopID", Index).Value
            If msDBType = "Recipe" Then
                dblUp.RecipeID = dgvLoops("RecipeID", Index).Value
            End If
            dblUp.EquipmentID = dgvLoops("EquipmentID", Index).Value
            dblUp.AliasName = dgvLoops("AliasName", Index).Value
            ' Only numeric setpoints are copied; CSng converts from whatever type the cell holds.
            If IsNumeric(dgvLoops("InitialSetpoint", Index).Value) Then
                dblUp.InitialSetpoint = CSng(dgvLoops("InitialSetpoint", Index).Value)
            End If
            dblUp.LoopName = dgvLoops("LoopName", Index).Value
            dblUp.UserName = dgvLoops("UserName", Index).Value
            dblUp.OPCServerTagMODE = dgvLoops("OPCServerTagIDMODE", Index).Value
            dblUp.OPCServerTagOUT = dgvLoops("OPCServerTagIDOUT", Index).Value
            dblUp.OPCServerTagPV = dgvLoops("OPCServerTagIDPV", Index).Value
            dblUp.OPCServerTagSP = dgvLoops("OPCServerTagIDSP", Index).Value
            dblUp.OPCServerTagUNITS = dgvLoops("OPCServerTagIDUNITS", Index).Value
            dblUp.OPCServerTagProp = dgvLoops("OPCServerTagIDP", Index).Value
            dblUp.OPCServerTagIntegral = dgvLoops("OPCServerTagIDI", Index).Value
            dblUp.OpcServerTagDerivative = dgvLoops("OPCServerTagIDD", Index).Value
            dblUp.OPCServerTagDeadBand = dgvLoops("OPCServerTagIDDB", Index).Value
            dblUp.OPCServerTagControlMode = dgvLoops("OPCServerTagIDCM", Index).Value
            dblUp.OPCServerTagTotalizer = dgvLoops("OPCServerTagIDTotal", Index).Value
            dblUp.OPCServerTagSPL = dgvLoops("OPCServerTagIDSPL", Index).Value
            dblUp.OPCServerTagSPH = dgvLoops("OPCServerTagIDSPH", Index).Value
            dblUp.LoopShutdownable = dgvLoops("LoopShutdownable", Index).Value
            dblUp.LoopShutdown = dgvLoops("LoopShutdown", Index).Value
            dblUp.Unused1 = dgvLoops("Unused1", Index).Value
            dblUp.InActive = False
            'Update database.
            Try
                If msDBType = "Batch" Then
                    moDB.UpdateDb(dblUp, msDBName, "Loops")
                Else
                    moDB.UpdateDb(dblUp, "RecipeDatabase", "Loops")
                End If

            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try

            ' Raised even when the update threw and showed a message.
            Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Edit")
            sMsg.BatchName = msDBName
            RaiseEvent ParentNotify(Me, sMsg)
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.UpdateEditRow - " & ex.ToString)
            End If
        End Try
        RefreshloopsGrid()
    End Sub

    ''' <summary>
    ''' The node's own text becomes the loop name, whatever text the drag carried.
    ''' </summary>
    Private Sub txtLpName_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLpName.DragDrop
        If Not (moDragNode Is Nothing) And Not (mbReadOnly) Then
            txtLpName.Text = moDragNode.Text
        End If
    End Sub

    ''' <summary>
    ''' Any text drag is accepted while editable, including folder drags that the item boxes refuse.
    ''' </summary>
    Private Sub txtLpName_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLpName.DragEnter
        If Not (mbReadOnly) Then
            DragEnterHandler(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Adds one loop from the manual item boxes and needs a name, a PV item and a recorded server.
    ''' For third-party UA items the equipment is found by server name; for DA items the equipment
    ''' name is the PV text before the first ".", e.g. "Reactor1.Temp.PV" gives "Reactor1", and it
    ''' is added when missing. The grid is then reloaded and the boxes and recorded server are
    ''' cleared, whether or not a loop was added.
    ''' </summary>
    Private Sub btnAddItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddItems.Click
        Dim iEqId As Integer = 0
        Dim sLpName As String
        Dim iLtr As Integer
        Dim drFind() As System.Data.DataRow
        Dim dtEq As System.Data.DataTable
        Dim sSvr As String
        Dim sTmp As String

        ' GroupBox2.Tag stays empty until a PV drop records a server.
        If txtLpName.Text = "" Or txtPV.Text = "" Or GroupBox2.Tag = "" Then
            'Need at least 3 items to add loop.
            MsgBox(msMinReq)
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor

        Try
            sLpName = txtLpName.Text
            sSvr = GroupBox2.Tag
            ' The marker in the recorded server means the items came from a third-party UA server;
            ' it is removed to get the equipment name.
            If Strings.Left(sSvr, 13) = "3rdPOPCUAItem" Then
                sSvr = Strings.Right(sSvr, Len(sSvr) - 13)
                dtEq = New System.Data.DataTable
                If msDBType = "Batch" Then
                    moDB.GetDb(dtEq, msDBName, "Equipment")
                Else
                    moDB.GetDb(dtEq, "RecipeDatabase", "Equipment")
                End If
                drFind = dtEq.Select("EquipmentName = '" + Replace(sSvr, "'", "''") + "'")
                If drFind.Length > 0 Then
                    iEqId = CType(drFind(0).Item("EquipmentID"), Integer)
                End If
            Else
                'Look for begining of AliasName
                sSvr = GroupBox2.Tag
                iLtr = InStr(txtPV.Text, ".")
                If iLtr > 1 Then
                    sTmp = Strings.Left(txtPV.Text, iLtr - 1)
                Else
                    sTmp = txtPV.Text
                End If
                'Add equipment to table.
                iEqId = AddEquipToTable(sTmp, sSvr)
            End If

            ' An EquipmentID of 0 (no UA equipment found) or -1 (AddEquipToTable failed) skips the
            ' add without a message.
            If iEqId > 0 Then
                Add3rdPLpToTable(iEqId)
                'If tree changes add event.
                If mbLoopChanged Then
                    mbLoopChanged = False
                    Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                    sMsg.BatchName = msDBName
                    RaiseEvent ParentNotify(Me, sMsg)
                End If
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.btnAddItems - " & ex.ToString)
            End If
        End Try
        ' Runs even after an error or a refused add.
        RefreshloopsGrid()
        txtLpName.Text = ""
        GroupBox2.Tag = ""
        txtPV.Text = ""
        txtSP.Text = ""
        txtOU.Text = ""
        txtMD.Text = ""
        txtUN.Text = ""
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Writes the loop typed into the item boxes. Existing rows are matched on loop name alone: an
    ''' active match is refused with a message, an inactive one is reactivated by an update that
    ''' keeps its LoopID, UserName and AliasName, and a new loop gets its name as alias. The extra
    ''' tag fields are not set here and LoopShutdownable is False.
    ''' </summary>
    Private Sub Add3rdPLpToTable(ByVal EqID As Integer)
        Dim dbl As DbSetup.Loops
        Dim drloops As System.Data.DataTable
        Dim drSelect() As System.Data.DataRow
        Dim sLpName As String = txtLpName.Text

        Try
            dbl = New DbSetup.Loops
            dbl.LoopName = sLpName
            dbl.OPCServerTagPV = txtPV.Text
            dbl.OPCServerTagSP = txtSP.Text
            dbl.OPCServerTagOUT = txtOU.Text
            dbl.OPCServerTagMODE = txtMD.Text
            dbl.OPCServerTagUNITS = txtUN.Text
            dbl.EquipmentID = EqID
            dbl.RecipeID = miRecipeID
            dbl.InActive = False
            dbl.LoopShutdown = False
            dbl.LoopShutdownable = False
            dbl.Unused1 = ""

            drloops = New System.Data.DataTable
            If msDBType = "Batch" Then
                moDB.GetDb(True, drloops, msDBName, "Loops")
            Else
                moDB.GetDb(miRecipeID, drloops, "RecipeDatabase", "Loops")
            End If
            ' Because only the name is matched, an active loop name cannot be used again,
            ' whichever equipment it belongs to.
            drSelect = drloops.Select("LoopName = '" + Replace(sLpName, "'", "''") + "'")

            Try
                'If statement checks if we need to update or add to table.
                If drSelect.Length = 0 Then
                    dbl.AliasName = sLpName
                    If msDBType = "Batch" Then
                        moDB.AddDb(dbl, msDBName, "Loops")
                    Else
                        moDB.AddDb(dbl, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True
                Else
                    'Check if looop is active.
                    If Not drSelect(0).Item("InActive") Then
                        MsgBox("An active loop with this name already exists.  Choose a different loop name or remove the existing loop.", , "BioCommand Add Loop")
                        Exit Sub
                    End If
                    dbl.LoopID = drSelect(0).Item("LoopID")
                    dbl.UserName = drSelect(0).Item("Username")
                    dbl.AliasName = drSelect(0).Item("AliasName")
                    If msDBType = "Batch" Then
                        moDB.UpdateDb(dbl, msDBName, "Loops")
                    Else
                        moDB.UpdateDb(dbl, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True 'Set if batch database is Update.
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.Add3rdPLpToTable - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads texts from the SelLoops.LangStrings resources of this assembly for the current UI
    ''' culture; a failure part way is logged and leaves the remaining texts unset.
    ''' </summary>
    Private Sub LocalizeForm()
        Dim res As System.Resources.ResourceManager
        res = New System.Resources.ResourceManager("SelLoops.LangStrings", GetType(frmSelLoops).Assembly)

        Try
            msOPCServers = res.GetString("strServerGrpBx")
            msBrowsing = res.GetString("strBrowsing")
            GroupBox2.Text = res.GetString("strLoopItems")
            GroupBox3.Text = res.GetString("strLoopsGrpBx")
            Label7.Text = res.GetString("strMainLabel")
            btnAddNBS.Text = res.GetString("strAdd")
            btnAddItems.Text = res.GetString("strAdd")
            btnRemove.Text = res.GetString("strRmv")
            btnRmvAll.Text = res.GetString("strRmvAll")
            Label1.Text = res.GetString("strName")
            Label2.Text = res.GetString("strPVItem")
            Label3.Text = res.GetString("strSPItem")
            Label4.Text = res.GetString("strMDItem")
            Label5.Text = res.GetString("strUNItem")
            Label6.Text = res.GetString("strOUItem")
            msNoItems = res.GetString("strNoItems")
            msCantDrop = res.GetString("strCantDrop")
            msConfirmRmv = res.GetString("strCfmRmv")
            msMinReq = res.GetString("strMinReq")
            msSameSvr = res.GetString("strSameServer")
            msWarnRmvLoop = res.GetString("strWarnRmvLp")
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.LocalizeForm - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Scans every recipe for one whose RecipeName equals msDBName and returns its RecipeID; when
    ''' none matches it shows a message, logs it and returns 0, the same value used for batches.
    ''' </summary>
    Private Function GetRecipeID() As Integer
        Dim arlRecipe As System.Collections.ArrayList
        Dim rctRecipe As DbSetup.Recipe
        Dim iInx As Integer

        Try
            arlRecipe = New System.Collections.ArrayList
            moDB.GetDb(arlRecipe, "RecipeDatabase", "Recipe")
            For iInx = 0 To arlRecipe.Count - 1
                rctRecipe = arlRecipe(iInx)
                If rctRecipe.RecipeName = msDBName Then
                    GetRecipeID = rctRecipe.RecipeID
                    Exit Function
                End If
            Next
            MsgBox("Could Not find the specified recipe")
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Could not find specied recipe")
            End If
            Return 0
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.GetRecipeID - " & ex.ToString)
            End If
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns UsedInBatch of the recipe named msDBName; no match or an error gives False.
    ''' </summary>
    Private Function GetRecipeInUse() As Boolean
        Dim arlRecipe As System.Collections.ArrayList
        Dim rctRecipe As DbSetup.Recipe
        Dim iInx As Integer

        Try
            arlRecipe = New System.Collections.ArrayList
            moDB.GetDb(arlRecipe, "RecipeDatabase", "Recipe")
            For iInx = 0 To arlRecipe.Count - 1
                rctRecipe = arlRecipe(iInx)
                If rctRecipe.RecipeName = msDBName Then
                    GetRecipeInUse = rctRecipe.UsedInBatch
                    Exit Function
                End If
            Next
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.GetRecipeInUse - " & ex.ToString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a table with the same columns holding only the rows whose EquipmentID is set and
    ''' above 0, which hides loops without equipment. InTbl itself is not changed; on an error the
    ''' result is Nothing.
    ''' </summary>
    Private Function ShowOnlyHdwLoops(ByVal InTbl As DataTable) As DataTable
        'Only show loops that are assigned to equipment
        Dim dt As DataTable
        Dim drSelect() As DataRow
        Dim iTemp As Integer

        Try
            ' Copy followed by Clear keeps the columns and drops the rows.
            dt = InTbl.Copy
            dt.Clear()

            'Assume we want Loops that have Equipment
            drSelect = InTbl.Select("EquipmentID IS NOT NULL And EquipmentID > '0'")
            'Copying rows to dt(OK to change values in dt).
            If drSelect.Length > 0 Then
                For iTemp = 0 To drSelect.Length - 1
                    dt.ImportRow(drSelect(iTemp))
                Next
            End If

            Return dt
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.ShowOnlyhdwLoops - " & ex.ToString)
            End If
            ShowOnlyHdwLoops = Nothing
        End Try
    End Function

    Public Sub MenuSelect(ByVal strMenu As String)
    End Sub

    Public Sub RestoreFromString(ByVal strRestore As String)
    End Sub

    Public Function SaveToString() As String
        'Return local variables.
        SaveToString = ""

    End Function

    ''' <summary>
    ''' Stretches the status panel to the client width and lines the buttons up from the right:
    ''' btnCls 130 pixels left of the form's right edge, then btnPrt, btnCpy and btnAsEq each 10
    ''' pixels left of the one before. A width of 800 with 75-pixel buttons gives 670, 585, 500 and
    ''' 415. The Layout handler repeats this.
    ''' </summary>
    Private Sub frmSelLoops_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'resize the status bar
        pnlStatus.Left = 0
        pnlStatus.Width = Me.ClientRectangle.Width

        'move the close button to left
        btnCls.Left = Me.Width - 130

        'move print button
        btnPrt.Left = btnCls.Left - btnPrt.Width - 10

        'move copy button
        btnCpy.Left = btnPrt.Left - btnCpy.Width - 10

        'move Assign Eq button
        btnAsEq.Left = btnCpy.Left - btnAsEq.Width - 10

        pnlStatus.BringToFront()
    End Sub

    ''' <summary>
    ''' The Delete key removes the selected loops when editable; the key is marked handled and the
    ''' grid reloaded either way.
    ''' </summary>
    Private Sub dgvLoops_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvLoops.KeyDown
        If e.KeyValue = 46 Then 'the delete key
            If Not (mbReadOnly) Then
                Call RemoveSelectedLoops()
            End If
            e.Handled = True
            Call RefreshloopsGrid()
        End If
    End Sub

    ''' <summary>
    ''' For each selected row, builds a Loops record from the row's cells and marks it InActive.
    ''' Batch loops are updated and announced one by one with "Deactivate Loop"; recipe loops are
    ''' deleted, with a message when DeleteDb reports an error. One "Loops Table Changed" follows
    ''' when at least one row was selected.
    ''' </summary>
    Private Sub RemoveSelectedLoops()
        Dim dbl As DbSetup.Loops
        Dim dgvr As DataGridViewRow
        Dim oBSL As ChildFormEventArgs

        Try
            If dgvLoops.SelectedRows Is Nothing Then
                Exit Sub
            End If
            For Each dgvr In dgvLoops.SelectedRows
                dbl = New DbSetup.Loops
                dbl.LoopID = dgvr.Cells("LoopID").Value
                If msDBType = "Recipe" Then
                    'reciapes can actually be deleted from view
                    dbl.RecipeID = dgvr.Cells("RecipeID").Value
                End If
                dbl.EquipmentID = dgvr.Cells("EquipmentID").Value
                dbl.AliasName = dgvr.Cells("AliasName").Value
                If IsNumeric(dgvr.Cells("InitialSetpoint").Value) Then
                    dbl.InitialSetpoint = CSng(dgvr.Cells("InitialSetpoint").Value)
                End If
                dbl.LoopName = dgvr.Cells("LoopName").Value
                dbl.UserName = dgvr.Cells("UserName").Value
                dbl.OPCServerTagMODE = dgvr.Cells("OPCServerTagIDMODE").Value
                dbl.OPCServerTagOUT = dgvr.Cells("OPCServerTagIDOUT").Value
                dbl.OPCServerTagPV = dgvr.Cells("OPCServerTagIDPV").Value
                dbl.OPCServerTagSP = dgvr.Cells("OPCServerTagIDSP").Value
                dbl.OPCServerTagUNITS = dgvr.Cells("OPCServerTagIDUNITS").Value
                dbl.OPCServerTagProp = dgvr.Cells("OPCServerTagIDP").Value
                dbl.OPCServerTagIntegral = dgvr.Cells("OPCServerTagIDI").Value
                dbl.OpcServerTagDerivative = dgvr.Cells("OPCServerTagIDD").Value
                dbl.OPCServerTagDeadBand = dgvr.Cells("OPCServerTagIDDB").Value
                dbl.OPCServerTagControlMode = dgvr.Cells("OPCServerTagIDCM").Value
                dbl.OPCServerTagTotalizer = dgvr.Cells("OPCServerTagIDTotal").Value
                dbl.OPCServerTagSPL = dgvr.Cells("OPCServerTagIDSPL").Value
                dbl.OPCServerTagSPH = dgvr.Cells("OPCServerTagIDSPH").Value
                dbl.Unused1 = dgvr.Cells("Unused1").Value
                dbl.InActive = True

                If msDBType = "Batch" Then
                    'In batch mode, set the loop inactive - do not remove it
                    moDB.UpdateDb(dbl, msDBName, "Loops")
                    oBSL = New ChildFormEventArgs("Deactivate Loop")
                    oBSL.BatchName = msDBName
                    ' X carries the LoopID so the owner can tell which loop was deactivated.
                    oBSL.X = dbl.LoopID
                    RaiseEvent ParentNotify(Me, oBSL)
                    oBSL = Nothing
                Else
                    'In recipe mode, remove the loop from the database, but first ensure it is not used in any views
                    Try
                        'Last check before actually deleting from recipe database
                        If moDB.DeleteDb(dbl, "RecipeDatabase", "Loops").ExceptionMessage IsNot Nothing Then
                            MsgBox("Unable to delete loop " & dbl.LoopName &
                               ".  The loop may still be used in one or more views.  Please check each view, remove any references to loop " & dbl.LoopName &
                               ", and then try removing the loop again.")
                        End If
                    Catch ex As Exception

                    End Try
                End If
                mbLoopChanged = True 'Set if recipe database is Update.
            Next

            If mbLoopChanged Then
                mbLoopChanged = False
                Dim sMsg As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                sMsg.BatchName = msDBName
                RaiseEvent ParentNotify(Me, sMsg)
            End If
        Catch ex As Exception
            If moErrLog Is Nothing Then
            Else
                moErrLog.LogEvent(NBSEventLogger.NBSEventLogger.LogType.Error, NBSEventLogger.NBSEventLogger.LogTargets.File, "Error in frmSelLoop.btnRemove - " & ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Created for each print in btnPrt_Click; WithEvents routes its PrintPage event to
    ''' PD_PrintPage.
    ''' </summary>
    Private WithEvents PD As System.Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Draws the form caption at (75, 75) and the captured memImage below it at (75, 100) on a
    ''' single page; memImage must be captured before printing, as btnPrt_Click does.
    ''' </summary>
    Private Sub PD_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PD.PrintPage
        'Print out the title and then draw the plot background/grid
        Dim br As Brush = New SolidBrush(Color.Black)
        Dim TitleFont As Font
        TitleFont = New Font("Arial", 8, FontStyle.Bold)

        e.Graphics.DrawString(Me.Text, TitleFont, br, 75, 75)  ' Page title
        e.Graphics.DrawImage(memImage, 75, 100)
        TitleFont.Dispose()
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the client area, minus the status strip height, from the screen into memImage and
    ''' places it on the clipboard; the previous image is disposed first and this one is kept until
    ''' the next capture. CopyFromScreen reads screen pixels, so anything covering the form is
    ''' captured too.
    ''' </summary>
    Private Sub btnCpy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCpy.Click
        Dim pointSource As Point = New Point(0, 0)
        pointSource = PointToScreen(pointSource)
        Dim gForm As Graphics = CreateGraphics()
        Dim sizeImage As Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height)

        'Capture an image of the screen that includes the menu and status bars.  Finished screen will remove them.
        If memImage IsNot Nothing Then memImage.Dispose()
        memImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height, gForm)
        Using gImg As Graphics = Graphics.FromImage(memImage)
            gImg.CopyFromScreen(pointSource.X, pointSource.Y, 0, 0, sizeImage)
        End Using
        gForm.Dispose()

        My.Computer.Clipboard.SetImage(memImage)
    End Sub

    ''' <summary>
    ''' Captures the same area as btnCpy_Click, prints it through PD_PrintPage if the dialog returns
    ''' OK, then disposes the document, the dialog and the image.
    ''' </summary>
    Private Sub btnPrt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrt.Click
        Dim pointSource As Point = New Point(0, 0)
        pointSource = PointToScreen(pointSource)
        Dim gForm As Graphics = CreateGraphics()
        Dim sizeImage As Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height)

        'Capture an image of the screen that includes the menu and status bars.  Finished screen will remove them.
        memImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height, gForm)
        Using gImg As Graphics = Graphics.FromImage(memImage)
            gImg.CopyFromScreen(pointSource.X, pointSource.Y, 0, 0, sizeImage)
        End Using
        gForm.Dispose()

        'PRINT
        PD = New System.Drawing.Printing.PrintDocument()
        PPD = New PrintDialog()
        PPD.Document = PD
        PPD.UseEXDialog = True
        ' Printing runs only when the user confirms; the objects are disposed either way.
        If PPD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            PD.Print()
        End If
        PD.Dispose()
        PPD.Dispose()
        memImage.Dispose()
    End Sub

    Private Sub btnCls_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCls.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only editable recipes may reassign equipment; after frmAsgnEq closes, the next timer tick
    ''' reloads the grid through mbRefLpsFlag.
    ''' </summary>
    Private Sub btnAsEq_Click(sender As Object, e As EventArgs) Handles btnAsEq.Click
        If (msDBType <> "Recipe") Or (mbReadOnly) Then
            MsgBox("Equipment may only be reassigned on Recipes.")
            Exit Sub
        Else
            Dim frm As New frmAsgnEq(msDBName, "Recipe", moErrLog)
            ' ShowDialog blocks until frmAsgnEq closes, so the reload request is set after the
            ' reassignment.
            frm.ShowDialog()
            mbRefLpsFlag = True
        End If
    End Sub

    ''' <summary>
    ''' Same placement as frmSelLoops_Resize, also applied on each layout pass.
    ''' </summary>
    Private Sub frmSelLoops_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
        'resize the status bar
        pnlStatus.Left = 0
        pnlStatus.Width = Me.ClientRectangle.Width

        'move the close button to left
        btnCls.Left = Me.Width - 130

        'move print button
        btnPrt.Left = btnCls.Left - btnPrt.Width - 10

        'move copy button
        btnCpy.Left = btnPrt.Left - btnCpy.Width - 10

        'move Assign Eq button
        btnAsEq.Left = btnCpy.Left - btnAsEq.Width - 10

        pnlStatus.BringToFront()
    End Sub

End Class
