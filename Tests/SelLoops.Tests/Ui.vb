Imports System.Reflection
Imports System.Threading

' The forms share the message loop's open forms, the clipboard and the server list file: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the forms as a person would, on an STA thread with a message loop: presses the mouse on tree nodes,
''' clicks buttons, drops text and answers the modal dialogs the forms open. Needs a display with a window manager
''' (frmSelLoops starts its timer in Activated).
''' </summary>
Friend Module Ui
    ''' <summary>
    ''' Runs the body on an STA thread and fails the test with its exception. The forms read NBSServerList.txt beside
    ''' the program, here the test runner: it is put there for the run.
    ''' </summary>
    Sub Sta(ByVal body As Action)
        Dim list As String = Path.Combine(Application.StartupPath, "NBSServerList.txt")
        Dim placed As Boolean = Not File.Exists(list)
        If placed Then File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Ui).Assembly.Location), "NBSServerList.txt"), list)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Dim ended As Boolean = t.Join(TimeSpan.FromMinutes(2))
        If placed Then File.Delete(list)
        ' A dialog nobody answers would hold the run: fail with what is open instead.
        If Not ended Then Throw New TimeoutException("open: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Text)))
        If err IsNot Nothing Then Throw New Exception(err.Message, err)
    End Sub

    ''' <summary>The OPC UA server list the forms keep (C:\BioCommand\OPCUASvrList.xml).</summary>
    Friend ReadOnly UaListFile As String = Path.Combine("C:", "BioCommand", "OPCUASvrList.xml")

    ''' <summary>Runs the body as Sta does, with only this entry (none when Nothing) in the OPC UA server list; then puts the list back.</summary>
    Sub WithUaServer(ByVal entry As UASettingsParameters, ByVal body As Action)
        Dim saved As Byte() = If(File.Exists(UaListFile), File.ReadAllBytes(UaListFile), Nothing)
        File.Delete(UaListFile)
        If entry IsNot Nothing Then Call New UASvrList(UaListFile).AddSvr(entry)
        Try
            Sta(body)
        Finally
            If saved Is Nothing Then File.Delete(UaListFile) Else File.WriteAllBytes(UaListFile, saved)
        End Try
    End Sub

    ''' <summary>The simulated controller that is its own OPC UA server, as frmSvrMgr adds it by its IP address.</summary>
    Function UaController() As UASettingsParameters
        Return New UASettingsParameters With {.EqpName = "BF320", .LanvezaEquip = True, .IPadd = "opc.tcp://127.0.0.1:4840/", .EndPointUrl = "opc.tcp://127.0.0.1:4840/",
                                              .SecurityPolicy = "Basic256", .MsgSecurityMode = "Sign & Encrypt", .UAUserName = "OPCClient"}
    End Function

    ''' <summary>The simulated plant's OPC UA server listed as a third-party server (not a controller of its own).</summary>
    Function ThirdPartyUaServer() As UASettingsParameters
        Return New UASettingsParameters With {.EqpName = "SimUA", .EndPointUrl = "opc.tcp://localhost:4840", .SecurityPolicy = "None", .MsgSecurityMode = "None", .AuthAnonymous = True}
    End Function

    ''' <summary>The node at a tree path such as "Local Servers\NBS.R320TCP.1\BF_1".</summary>
    Function Node(ByVal tv As TreeView, ByVal path As String) As TreeNode
        Dim nodes As TreeNodeCollection = tv.Nodes, n As TreeNode = Nothing
        For Each part As String In path.Split("\"c)
            n = nodes.Cast(Of TreeNode)().First(Function(x) x.Text = part)
            nodes = n.Nodes
        Next
        Return n
    End Function

    ''' <summary>The values of a column in the grid's rows of loops.</summary>
    Function Cells(ByVal grid As DataGridView, ByVal column As String) As Object()
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(column).Value).ToArray()
    End Function

    ''' <summary>Presses the left mouse button on a node, which the forms remember as the node to add or drag.</summary>
    Sub Press(ByVal tv As TreeView, ByVal n As TreeNode)
        n.EnsureVisible()
        Application.DoEvents()
        Raise(tv, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, n.Bounds.X + 2, n.Bounds.Y + n.Bounds.Height \ 2, 0))
    End Sub

    ''' <summary>Drops text on a control at a point of the screen.</summary>
    Sub Drop(ByVal c As Control, ByVal text As String, Optional ByVal at As Point = Nothing)
        Dim data As New DataObject(DataFormats.Text, text)
        Raise(c, "OnDragEnter", New DragEventArgs(data, 0, at.X, at.Y, DragDropEffects.Copy, DragDropEffects.None))
        Raise(c, "OnDragDrop", New DragEventArgs(data, 0, at.X, at.Y, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>
    ''' Hands each modal dialog that opens while the action runs to the answer (a message box, a form), until the
    ''' answer returns True; returns the texts of the dialogs seen.
    ''' </summary>
    Function Answering(ByVal answer As Func(Of Form, Boolean), ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim done As Boolean = False, handled As New HashSet(Of Form)
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.Modal AndAlso f.Visible AndAlso Not done AndAlso handled.Add(f) Then
                                           seen.Add(f.Text & ": " & String.Join(" ", AllText(f)))
                                           done = answer(f)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Closes each dialog with this result (a message box's button).</summary>
    Function Reply(ByVal result As DialogResult) As Func(Of Form, Boolean)
        Return Function(f)
                   f.DialogResult = result
                   Return False
               End Function
    End Function

    Private Function AllText(ByVal c As Control) As IEnumerable(Of String)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x.Text}.Concat(AllText(x)))
    End Function
End Module
