Imports System.Reflection
Imports System.Threading

''' <summary>
''' frmTrend's jobs through its own handlers, shown under Xvfb, on databases made here through the
''' SQL Server stand-in (.ci/run starts both).
''' </summary>
Public Class TrendViewTests

    Private Shared ReadOnly Log As New QuavovexEventLogger.QUAVOVEXEventLogger("C:\BioCommand\errorLogTrendTests.txt", "Error", True)
    ''' <summary>
    ''' Db here is this class's own DatabaseSetup, shared with the logger by every test in the
    ''' class.
    ''' </summary>
    Private Shared ReadOnly Db As New DbSetup.DatabaseSetup(Log)

    <Fact>
    Public Sub DrawsScrollsZoomsAndReadsOutTheLoggedTrendWithItsMarkers()
        MakeBatch("TrendDraw")
        ' View 1 of the batch, with a status table whose Temp PV is 42.5; the form shows that live
        ' value in txtPV0.
        Dim f As New TrendView.frmTrend("TrendDraw", "Batch", 1, Status(42.5F), Log)
        ShowAndPump(f)
        Dim g As PictureBox = Member(Of PictureBox)(f, "picGraph")
        Dim viewStart As TextBox = Member(Of TextBox)(f, "txtViewStart"), viewEnd As TextBox = Member(Of TextBox)(f, "txtViewEnd")

        Assert.Equal("Batch: TrendDraw - Main", f.Text)
        Assert.Equal("42.5", Member(Of TextBox)(f, "txtPV0").Text)
        ' The graph's screen area is grabbed and searched for the red of the Temp pen that
        ' MakeBatch set up.
        Assert.True(HasRed(Grab(g.PointToScreen(Point.Empty), g.ClientSize)))
        ' The graph spans 14400 seconds (the view row's range), so width * 1800 / 14400 is the
        ' alarm at 0:30; a point six pixels above the graph at that x is expected to describe it.
        Raise(f, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, g.Left + CInt(g.Width * 1800 / 14400), g.Top - 6, 0))
        Assert.Equal("Alarm: Temp - HiAlarm", Member(Of Label)(f, "lblEvDesc").Text)
        Raise(f, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, g.Left + CInt(g.Width * 3600 / 14400), g.Top - 6, 0))
        Assert.Equal("Feed started", Member(Of Label)(f, "lblEvDesc").Text)

        Dim bar As HScrollBar = Member(Of HScrollBar)(f, "HScrollBar1")
        ' Setting the bar to 3600 seconds and raising the end of the scroll moves the four-hour
        ' window to 01:00–05:00.
        bar.Value = 3600
        Raise(bar, "OnScroll", New ScrollEventArgs(ScrollEventType.EndScroll, 3600))
        Assert.Equal({"01:00", "05:00"}, {viewStart.Text, viewEnd.Text})

        Dim cursor As String = IO.Path.Combine(Application.StartupPath, "ZoomCursor.Cur")
        ' ZoomCursor.Cur is put beside the program (the test runner) before Zoom is pressed;
        ' unlike Sta's server list, it is left there afterwards.
        If Not IO.File.Exists(cursor) Then IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TrendViewTests).Assembly.Location), "ZoomCursor.Cur"), cursor)
        Member(Of Button)(f, "btnZoom").PerformClick()
        Dim w As Integer = g.ClientSize.Width, h As Integer = g.ClientSize.Height
        ' Dragging from a quarter to three quarters of the width zooms to the middle half: 1 h + 4
        ' h/4 = 02:00 and 1 h + 3·4 h/4 = 04:00.
        Raise(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, w \ 4, h \ 10, 0))
        Raise(g, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, w * 3 \ 4, h * 9 \ 10, 0))
        Raise(g, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, w * 3 \ 4, h * 9 \ 10, 0))
        Assert.Equal({"02:00", "04:00"}, {viewStart.Text, viewEnd.Text})
        Member(Of Button)(f, "btnZmOut").PerformClick()
        Assert.Equal({"01:00", "05:00"}, {viewStart.Text, viewEnd.Text})

        Pump(500)
        ' After a pause, Read mode and a press at the left edge read the view's start, minute 60:
        ' EFT 01:00 and that minute's Temp PV in the pen's 0.0 format.
        Member(Of Button)(f, "btnRead").PerformClick()
        Raise(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 10, 0))
        Assert.Equal("01:00", Member(Of TextBox)(f, "txtEFT").Text)
        Assert.Equal(Format(PV(60), "0.0"), Member(Of TextBox)(f, "txtPV0").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub APenSetUpIsSavedWithTheViewNamedOnCloseAndComesBack()
        MakeBatch("TrendPens")
        ' View 2 has no rows yet; the last argument names it "Trend View 2".
        Dim f As New TrendView.frmTrend("TrendPens", "Batch", 2, Status(42.5F), Log, "Trend View 2")
        ShowAndPump(f)
        Dim refused As String = Nothing
        ' Three steps: set up pen 3 with a minimum that is not a number, close the refusal message
        ' box, then correct the minimum to 2 in the still-open setup dialog and press OK.
        Dim setup As IDisposable = Answer(Sub(s)
                   Member(Of ComboBox)(s, "cmbLoops").SelectedItem = "pH"
                   Member(Of RadioButton)(s, "optSP").Checked = True
                   Member(Of ComboBox)(s, "cmbFormat").SelectedItem = "0.00"
                   Member(Of ComboBox)(s, "cmbColor").SelectedItem = "Green"
                   Member(Of TextBox)(s, "txtMax").Text = "14"
                   Member(Of TextBox)(s, "txtMin").Text = "low"
                   Member(Of Button)(s, "btnOK").PerformClick()
               End Sub,
               Sub(m)
                   refused = m.Text
                   m.Close()
               End Sub,
               Sub(s)
                   Member(Of TextBox)(s, "txtMin").Text = "2"
                   Member(Of Button)(s, "btnOK").PerformClick()
               End Sub)
        Member(Of Button)(f, "btnLp3").PerformClick()
        ' Stops the answers once the click has returned; the refusal box's title is checked next.
        setup.Dispose()
        Assert.Equal("BioCommand Trend Setup", refused)
        ' Closing the form asks for a view name; Acidity is given, and reopening without a name
        ' shows it in the title.
        Using Answer(Sub(r)
                         Member(Of TextBox)(r, "txtName").Text = "Acidity"
                         Member(Of Button)(r, "btnOK").PerformClick()
                     End Sub)
            f.Close()
        End Using

        f = New TrendView.frmTrend("TrendPens", "Batch", 2, Status(42.5F), Log)
        ShowAndPump(f)
        Assert.Equal("Batch: TrendPens - Acidity", f.Text)
        ' The pen button shows loop and parameter (pH, SP); index 3 of the form's arrays belongs
        ' to btnLp3's pen, which holds the range 2–14 and the format 0.00.
        Assert.Equal("pH.S", Member(Of Button)(f, "btnLp3").Text)
        Assert.Equal(Color.Green.ToArgb(), Member(Of Button)(f, "btnLp3").BackColor.ToArgb())
        Assert.Equal({2.0F, 14.0F}, {Member(Of Single())(f, "mfDispLow")(3), Member(Of Single())(f, "mfDispHigh")(3)})
        Assert.Equal("0.00", Member(Of String())(f, "msFormat")(3))

        ' Clearing the only pen removes the view's settings row; with the pen set up again, a settings change writes a new one.
        Using Answer(Sub(s)
                         Member(Of ComboBox)(s, "cmbLoops").SelectedIndex = 0
                         Member(Of Button)(s, "btnOK").PerformClick()
                     End Sub,
                     Sub(s)
                         Member(Of ComboBox)(s, "cmbLoops").SelectedItem = "pH"
                         Member(Of Button)(s, "btnOK").PerformClick()
                     End Sub)
            ' The first click clears pen 3 by choosing the first loop entry, and the second click
            ' sets pH again.
            Member(Of Button)(f, "btnLp3").PerformClick()
            Member(Of Button)(f, "btnLp3").PerformClick()
        End Using
        ' Summary serves as the settings change, after which exactly one TrendPOS 8 row is
        ' expected for view 2.
        Member(Of Button)(f, "btnSummary").PerformClick()
        Dim rows As New DataTable
        Db.GetDb(False, rows, "TrendPens", "Trend")
        Assert.Single(rows.Select("TrendID = 2 AND TrendPOS = 8"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AUserEventIsWrittenWithADataLogSnapshotAndShowsOnTheTrend()
        Dim t0 As Date = MakeBatch("TrendEvent")
        ' A loop whose Units item gave no value has a null Units in the status table.
        Dim stat As DataTable = Status(42.5F)
        ' The event is expected to be written even so.
        stat.Rows(0)("Units") = DBNull.Value
        Dim f As New TrendView.frmTrend("TrendEvent", "Batch", 1, stat, Log)
        ShowAndPump(f)
        ' The event dialog takes the description; the message box that follows is simply closed.
        Using Answer(Sub(d)
                         Member(Of TextBox)(d, "txtDesc").Text = "Inoculated"
                         Member(Of Button)(d, "btnOK").PerformClick()
                     End Sub,
                     Sub(m) m.Close())
            Member(Of Button)(f, "btnEvent").PerformClick()
        End Using

        Dim ev As New DataTable
        Db.GetDb(ev, "TrendEvent", "UserDefinedEventLog")
        Dim last As DataRow = ev.Rows(ev.Rows.Count - 1)
        Assert.Equal("Inoculated", last("Comments"))
        Dim snap As New DataTable
        ' The snapshot is picked out by the Auto mode its status row carries; its PV and time must
        ' match the live value and the event's TimeStamp.
        Db.GetDb("SELECT * FROM DataLog WHERE Mode = 'Auto'", snap, "TrendEvent")
        Assert.Equal(42.5, snap.Rows(0)("PV"))
        Assert.Equal(last("TimeStamp"), snap.Rows(0)("Datetime"))
        Dim g As PictureBox = Member(Of PictureBox)(f, "picGraph")
        ' As with the markers above, x is the event's seconds since t0 scaled over 14400 seconds.
        Raise(f, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, g.Left + CInt(g.Width * DateDiff(DateInterval.Second, t0, CDate(last("TimeStamp"))) / 14400), g.Top - 6, 0))
        Assert.Equal("Inoculated", Member(Of Label)(f, "lblEvDesc").Text)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub CopyPutsTheGraphOnTheClipboard()
        MakeBatch("TrendCopy")
        Dim f As New TrendView.frmTrend("TrendCopy", "Batch", 1, Status(42.5F), Log)
        ShowAndPump(f)
        ' Text is put on the clipboard first, so ContainsImage can only pass if the copy replaced
        ' it.
        Clipboard.SetText("before")
        Member(Of Button)(f, "btnCopy").PerformClick()

        ' Mono's clipboard takes the image but gives none back, so the copy is read where the form keeps it.
        Assert.True(Clipboard.ContainsImage())
        Dim img As Bitmap = Member(Of Bitmap)(f, "memImage")
        Dim g As PictureBox = Member(Of PictureBox)(f, "picGraph"), viewStart As TextBox = Member(Of TextBox)(f, "txtViewStart")
        ' The copy is expected to be the form's width and to reach from the graph's top to below
        ' the view-start box.
        Assert.Equal(New Size(f.ClientSize.Width, viewStart.Bottom - g.Top + 17), img.Size)
        ' The graph's area is cut out of the copy and searched for the red pen.
        Assert.True(HasRed(img.Clone(New Rectangle(g.Left + 2, 18, g.ClientSize.Width, g.ClientSize.Height), img.PixelFormat)))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ARecipeInUseShowsItsPensReadOnly()
        Dim dbs As New DataTable
        ' GetDatabaseInfo connects to RecipeDatabase, so on a fresh server it fails: the database is missing.
        If Db.GetDatabaseInfo(dbs).SqlError <> DbSetup.SqlInformation.SqlExceptionType.Success OrElse
            dbs.Select("DATABASE_NAME = 'RecipeDatabase'").Length = 0 Then Db.CreateDb("RecipeDatabase", "Recipe")
        ' RecipeDatabase is not deleted between runs, so the recipe, its Agit loop and a one-pen
        ' view are added only when RecipeID finds no TrendRecipe and returns 0.
        If RecipeID("TrendRecipe") = 0 Then
            Db.AddDb(New DbSetup.Recipe With {.RecipeName = "TrendRecipe", .UsedInBatch = True, .DateTime = Date.Now}, "RecipeDatabase", "Recipe")
            Db.AddDb(New DbSetup.Loops With {.AliasName = "Agit", .LoopName = "Agit", .RecipeID = RecipeID("TrendRecipe")}, "RecipeDatabase", "Loops")
            Dim loops As New DataTable
            Db.GetDb(RecipeID("TrendRecipe"), loops, "RecipeDatabase", "Loops")
            Db.AddDb(New DbSetup.Trend With {.TrendID = 1, .TrendPOS = 0, .TrendViewName = "Recipe view", .LoopID = loops.Rows(0)("LoopID"), .Param = "PV", .Format = "0", .DisplayHigh = 500, .DisplayLow = 0, .Color = "Navy", .RecipeID = RecipeID("TrendRecipe")}, "RecipeDatabase", "Trend")
        End If
        Dim f As New TrendView.frmTrend("TrendRecipe", "Recipe", 1, Nothing, Log)
        ShowAndPump(f)
        Dim opened As Boolean = False
        ' The step only records whether a setup dialog opened; the pause gives the timer ticks a
        ' chance to see one.
        Using Answer(Sub(s)
                         opened = True
                         s.Close()
                     End Sub)
            Member(Of Button)(f, "btnLp0").PerformClick()
            Pump(700)
        End Using

        Assert.Equal("Agit", Member(Of Button)(f, "btnLp0").Text)
        ' With UsedInBatch set, the view is expected to be read-only: a title suffix, a disabled
        ' scroll bar and no setup dialog from a pen button.
        Assert.EndsWith("(ReadOnly)", f.Text)
        Assert.False(Member(Of HScrollBar)(f, "HScrollBar1").Enabled)
        Assert.False(opened)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' A batch database started two hours ago: loops Temp (1) and pH (2) logged each minute, view 1
    ''' ("Main") drawing Temp's PV in red from 0 to 100, an alarm at 0:30 and a user event at 1:00.
    ''' </summary>
    Private Shared Function MakeBatch(ByVal name As String) As Date
        ' Any database of that name left by an earlier run is deleted, so each test starts from
        ' the same data.
        Db.DatabaseDelete(name)
        Db.CreateDb(name, "Batch")
        Dim t0 As Date = Date.Now.AddHours(-2)
        ' Drops the part below a second, e.g. 10:15:30.734 becomes 10:15:30, so every logged time
        ' is a whole number of seconds after t0.
        t0 = t0.AddTicks(-(t0.Ticks Mod TimeSpan.TicksPerSecond))
        Db.AddDb(New DbSetup.Batch With {.BatchName = name, .DataLogInterval = 60, .DateTime = t0}, name, "Batch")
        Db.AddDb(New DbSetup.Loops With {.AliasName = "Temp", .LoopName = "Temp"}, name, "Loops")
        Db.AddDb(New DbSetup.Loops With {.AliasName = "pH", .LoopName = "pH"}, name, "Loops")
        Db.AddDb(New DbSetup.EFT With {.StartTime = t0, .EndTime = #1/1/1800#}, name, "EFT")
        Dim rows As New ArrayList
        ' Minutes 0 to 120 give 121 rows per loop, two hours logged once a minute to match
        ' DataLogInterval 60; pH falls from 7 to 5.8.
        For m As Integer = 0 To 120
            rows.Add(New DbSetup.DataLog With {.LoopID = 1, .Datetime = t0.AddMinutes(m), .PV = PV(m), .SP = 40, .Output = m / 4.0F})
            rows.Add(New DbSetup.DataLog With {.LoopID = 2, .Datetime = t0.AddMinutes(m), .PV = 7 - m / 100.0F, .SP = 7, .Output = 0})
        Next
        Db.AddDb(rows, name, "DataLog")
        Db.AddDb(New DbSetup.Trend With {.TrendID = 1, .TrendPOS = 0, .TrendViewName = "Main", .LoopID = 1, .Param = "PV", .Format = "0.0", .DisplayHigh = 100, .DisplayLow = 0, .Color = "Red"}, name, "Trend")
        ' Position 8 is the view's settings row rather than a pen; its range of 0 to 14400 seconds
        ' is the four-hour window that the tests scale x positions by.
        Db.AddDb(New DbSetup.Trend With {.TrendID = 1, .TrendPOS = 8, .TrendViewName = "Main", .LoopID = 1, .Param = "True", .Format = "", .DisplayHigh = 0, .DisplayLow = 0, .StartTime = 0, .EndTime = 14400, .Color = ""}, name, "Trend")
        ' Marker events: the alarm at t0 + 30 min (1800 s) and the user event at t0 + 60 min (3600
        ' s).
        Db.AddDb(New DbSetup.AlarmLog With {.AlarmID = 1, .LoopID = 1, .Type = "HiAlarm", .Activity = "Generated", .Datetime = t0.AddMinutes(30), .Value = 47}, name, "AlarmLog")
        Db.AddDb(New DbSetup.UserDefinedEventLog With {.TimeStamp = t0.AddMinutes(60), .UserName = "test", .Comments = "Feed started"}, name, "UserDefinedEventLog")
        Return t0
    End Function

    Private Shared Function PV(ByVal minute As Integer) As Single
        ' A sine wave around 37 with amplitude 10, rounded to 0.1: minute 0 gives 37.0, and minute
        ' 60 gives 37 + 10·sin 4 ≈ 29.4.
        Return CSng(Math.Round(37 + 10 * Math.Sin(minute / 15.0), 1))
    End Function

    ''' <summary>A current-status table (as a logger keeps it) with Temp's live values.</summary>
    Private Shared Function Status(ByVal temp As Single) As DataTable
        Dim stat As New DataTable
        Db.CreateCurrentStatusDT(stat)
        ' CreateCurrentStatusDT supplies the columns; the fourth value, the temp argument, is
        ' Temp's live PV.
        stat.Rows.Add(1, "Temp", 40, temp, 12, "Auto", "C", "Good", Date.Now)
        Return stat
    End Function

    Private Shared Function RecipeID(ByVal name As String) As Integer
        Dim recipes As New DataTable
        Db.GetDb(recipes, "RecipeDatabase", "Recipe")
        Dim found() As DataRow = recipes.Select("RecipeName = '" & name & "'")
        ' 0 stands for no recipe of that name; the caller uses it to add TrendRecipe only once.
        Return If(found.Length = 0, 0, CInt(found(0)("RecipeID")))
    End Function

    ''' <summary>Shows a trend and pumps until its first timer tick has read the view's set-up, then a while more.</summary>
    Private Shared Sub ShowAndPump(ByVal f As TrendView.frmTrend)
        f.Show()
        Dim until As Date = Date.Now.AddSeconds(60)
        ' mbReadCfg is expected to clear once the first tick has read the set-up; the loop gives
        ' up after 60 seconds, and the assert then fails.
        Do While Member(Of Boolean)(f, "mbReadCfg") AndAlso Date.Now < until
            Pump(50)
        Loop
        Assert.False(Member(Of Boolean)(f, "mbReadCfg"))
        Pump(3000)
    End Sub

    ''' <summary>
    ''' Answers the dialogs the trend opens: each step waits until a dialog other than the one the step
    ''' before acted on is the newest form and has been shown, and acts on it from that dialog's message loop (a step
    ''' that opens a message box leaves the timer free to answer it). The next step waits until this one
    ''' has run. Disposing stops the answers.
    ''' </summary>
    Private Shared Function Answer(ByVal ParamArray steps() As Action(Of Form)) As IDisposable
        ' The steps run in order, one per dialog; busy keeps a tick from starting a step while the
        ' previous one still waits in BeginInvoke.
        Dim queue As New Queue(Of Action(Of Form))(steps)
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        Dim last As Form = Nothing, busy As Boolean = False
        AddHandler t.Tick, Sub()
                               If busy OrElse queue.Count = 0 Then Return
                               ' The newest visible form is taken as the last one in OpenForms;
                               ' the trend itself, the form just acted on and a form without a
                               ' handle are skipped.
                               Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(o) o.Visible AndAlso Not o.IsDisposed)
                               If top Is Nothing OrElse top Is last OrElse TypeOf top Is TrendView.frmTrend OrElse Not top.IsHandleCreated Then Return
                               ' Mono marks a form once its Shown event has been raised; a dialog closed before that stays open.
                               Dim shown As FieldInfo = GetType(Form).GetField("shown_raised", BindingFlags.Instance Or BindingFlags.NonPublic)
                               If shown IsNot Nothing AndAlso Not CBool(shown.GetValue(top)) Then Return
                               Dim stepToRun As Action(Of Form) = queue.Dequeue()
                               last = top
                               busy = True
                               ' BeginInvoke runs the step in the dialog's own message loop; busy
                               ' is cleared before the step runs, so a later tick can answer a
                               ' message box the step opens.
                               top.BeginInvoke(Sub()
                                                   busy = False
                                                   stepToRun(top)
                                               End Sub)
                           End Sub
        t.Start()
        ' The timer is the handle returned: disposing it stops the answers.
        Return t
    End Function

    Private Shared Function Grab(ByVal at As Point, ByVal size As Size) As Bitmap
        Dim bmp As New Bitmap(size.Width, size.Height)
        Using gr As Graphics = Graphics.FromImage(bmp)
            ' CopyFromScreen reads what is on the display, so the form must be shown and
            ' uncovered.
            gr.CopyFromScreen(at, Point.Empty, size)
        End Using
        Return bmp
    End Function

    Private Shared Function HasRed(ByVal bmp As Bitmap) As Boolean
        ' Every second column is checked, each pixel against pure red's exact ARGB value.
        For x As Integer = 0 To bmp.Width - 1 Step 2
            For y As Integer = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb() = Color.Red.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

End Class
