Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' FrmReport's jobs through its own buttons, shown under Xvfb, on a recipe database and batch databases made here
''' through the SQL Server stand-in (.ci/run starts both). The report is read as the viewer shows it.
''' </summary>
Public Class ReportTests

    Private Shared ReadOnly Log As New QuavovexEventLogger.QUAVOVEXEventLogger("C:\BioCommand\errorLogReportTests.txt", "Error", True)
    Private Shared ReadOnly Db As New DbSetup.DatabaseSetup(Log)

    <Fact>
    Public Sub ShowsEverySectionOfARunningBatchOfADeletedRecipeInTheChosenRangeAsDecimalHours()
        Dim t0 As Date = MakeBatch("RptRunning", recipeDeleted:=True, ended:=False)
        Dim f As FrmReport = Open("RptRunning")
        Answer(Sub(s)
                   Member(Of DateTimePicker)(s, "DateTimePickerEnd").Checked = True
                   Member(Of DateTimePicker)(s, "DateTimePickerEnd").Value = t0.AddSeconds(150)
                   Member(Of RadioButton)(s, "RadioButtonNumeric").Checked = True
                   Member(Of Button)(s, "ButtonOK").PerformClick()
               End Sub)
        Member(Of Button)(f, "ButtonDisplayReport").PerformClick()
        Dim report As String = Shown(f)

        For Each line As String In {"BatchName: RptRunning", "Description: Report test batch", "StartTime: " & t0.ToString(),
                                    "EndTime: Batch Running", "RecipeName: Recipe Deleted", "CountOfLoops = 3",
                                    "Temp 37 31 10 Auto C 0.017", "pH 7 7.5 0 Auto pH 0.033",
                                    "Temp 5 60 0 0.5 100 0.017", t0.AddMinutes(2).ToString() & " Temp Generated HiAlarm 47",
                                    "Batch started", "Feed started", "DateTime Temp pH", "0.017 31 7.25", "0.033 32 7.5", "col2: pH"}
            Assert.Contains(line, report)
        Next
        Assert.DoesNotContain("Temp 37 33", report)
        f.Dispose()

        ' Made with the caller's culture on a thread that writes dates day first, with no end time: every row.
        Dim caller As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            f = Open("RptRunning", Thread.CurrentThread.CurrentCulture)
            Answer(Sub(s) Member(Of Button)(s, "ButtonOK").PerformClick())
            Member(Of Button)(f, "ButtonDisplayReport").PerformClick()
            report = Shown(f)
            Assert.Contains("EndTime: Batch Running", report)
            Assert.Contains("Temp 37 33", report)
            Assert.Contains("Temp 5 60 0 0,5 300", report)
            f.Dispose()
        Finally
            Thread.CurrentThread.CurrentCulture = caller
        End Try
    End Sub

    <Fact>
    Public Sub ShowsAFinishedBatchWithItsRecipeAndEndTimeFromTheStartOnAsDateAndTime()
        Dim t0 As Date = MakeBatch("RptEnded", recipeDeleted:=False, ended:=True)
        Dim f As FrmReport = Open("RptEnded")
        Answer(Sub(s) Member(Of Button)(s, "ButtonOK").PerformClick())
        Member(Of Button)(f, "ButtonDisplayReport").PerformClick()
        Dim report As String = Shown(f)

        Assert.Contains("RecipeName: RptEndedRecipe", report)
        Assert.Contains("EndTime: " & t0.AddHours(3).ToString(), report)
        Assert.Contains("Temp 37 33 30 Auto C " & t0.AddMinutes(3).ToString(), report)
        Assert.Contains(t0.AddMinutes(3).ToString() & " 33 7.75", report)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub DisplayReportWithNoBatchChosenLogsTheFailureAndShowsNoReport()
        MakeBatch("RptRunning", recipeDeleted:=True, ended:=False)
        Dim f As FrmReport = Open("RptRunning")
        Dim asked As Boolean = False
        Dim waiting As Windows.Forms.Timer = Answer(Sub(s)
                   asked = True
                   s.Close()
               End Sub)
        Member(Of ComboBox)(f, "ComboBoxBatchName").SelectedIndex = -1
        Member(Of Button)(f, "ButtonDisplayReport").PerformClick()
        Pump(700)
        waiting.Dispose()

        Assert.False(asked)
        Assert.Equal("", Shown(f))
        Assert.Contains("FrmReports.ReportPreparation", IO.File.ReadAllText("C:\BioCommand\errorLogReports.txt"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub DisplayTrendOpensTheTrendOfTheChosenBatchInReportMode()
        MakeBatch("RptRunning", recipeDeleted:=True, ended:=False)
        Dim f As FrmReport = Open("RptRunning")
        Dim title As String = Nothing, eft As String = Nothing
        Answer(Sub(t)
                   Pump(1500)
                   title = t.Text
                   eft = Member(Of ToolStripStatusLabel)(t, "lblEFTime").Text
                   t.Close()
               End Sub)
        Member(Of Button)(f, "ButtonDisplayTrend").PerformClick()

        Assert.StartsWith("Batch: RptRunning", title)
        Assert.Equal("EFT: Report Mode", eft)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' A batch database started three hours ago with loops Temp (1) and pH (2) logged at minutes 1 to 3, an alarm,
    ''' an event and a user event; its row in the recipe database and its recipe, marked deleted or not.
    ''' </summary>
    Private Shared Function MakeBatch(name As String, recipeDeleted As Boolean, ended As Boolean) As Date
        ' Made once a run: a pooled connection of an earlier test would keep the batch database from being dropped.
        If Made.ContainsKey(name) Then Return Made(name)
        ' Asks master, until the server answers: GetDatabaseInfo opens RecipeDatabase, and a failed open holds that
        ' pool in error for a while; a CreateDb that fails shows a message box no test answers.
        Dim dbs As New DataTable
        Dim until As Date = Date.Now.AddSeconds(60)
        Do Until Db.GetDb("exec sp_databases", dbs, "master").SqlError = DbSetup.SqlInformation.SqlExceptionType.Success
            Assert.True(Date.Now < until, "The SQL Server stand-in does not answer")
            Thread.Sleep(500)
        Loop
        Dim t0 As Date = Date.Now.AddHours(-3)
        t0 = t0.AddTicks(-(t0.Ticks Mod TimeSpan.TicksPerSecond))
        Db.DatabaseDelete(name)
        Db.CreateDb(name, "Batch")
        Db.AddDb(New DbSetup.Loops With {.AliasName = "Temp", .LoopName = "Temp"}, name, "Loops")
        Db.AddDb(New DbSetup.Loops With {.AliasName = "pH", .LoopName = "pH"}, name, "Loops")
        Db.AddDb(New DbSetup.EFT With {.StartTime = t0, .EndTime = If(ended, t0.AddHours(3), #1/1/1753#)}, name, "EFT")
        Dim rows As New ArrayList
        For m As Integer = 1 To 3
            rows.Add(New DbSetup.DataLog With {.LoopID = 1, .Datetime = t0.AddMinutes(m), .SP = 37, .PV = 30 + m, .Output = 10 * m,
                     .Mode = "Auto", .Units = "C", .Proportional = 5, .Integral = 60, .Derivative = 0, .Deadband = 0.5F, .Totalizer = 100 * m})
            rows.Add(New DbSetup.DataLog With {.LoopID = 2, .Datetime = t0.AddMinutes(m), .SP = 7, .PV = 7 + m * 0.25F, .Output = 0, .Mode = "Auto", .Units = "pH"})
        Next
        Db.AddDb(rows, name, "DataLog")
        Db.AddDb(New DbSetup.AlarmLog With {.AlarmID = 1, .LoopID = 1, .Type = "HiAlarm", .Activity = "Generated", .Datetime = t0.AddMinutes(2), .Value = 47}, name, "AlarmLog")
        Db.AddDb(New DbSetup.EventLog With {.TimeStamp = t0, .Description = "Batch started", .UserName = "test"}, name, "EventLog")
        Db.AddDb(New DbSetup.UserDefinedEventLog With {.TimeStamp = t0.AddMinutes(1), .UserName = "test", .Comments = "Feed started"}, name, "UserDefinedEventLog")

        If dbs.Select("DATABASE_NAME = 'RecipeDatabase'").Length = 0 Then Db.CreateDb("RecipeDatabase", "Recipe")
        If Find("Recipe", "RecipeName", name & "Recipe") Is Nothing Then
            Db.AddDb(New DbSetup.Recipe With {.RecipeName = name & "Recipe", .Description = If(recipeDeleted, "Recipe Deleted", "A recipe"),
                     .UsedInBatch = True, .DateTime = t0}, "RecipeDatabase", "Recipe")
        End If
        If Find("Batch", "BatchName", name) Is Nothing Then
            Db.AddDb(New DbSetup.Batch With {.BatchName = name, .Description = "Report test batch", .DateTime = t0,
                     .RecipeID = CDec(Find("Recipe", "RecipeName", name & "Recipe")("RecipeID"))}, "RecipeDatabase", "Batch")
        End If
        Made(name) = t0
        Return t0
    End Function

    Private Shared ReadOnly Made As New Dictionary(Of String, Date)

    Private Shared Function Find(table As String, column As String, value As String) As DataRow
        Dim dt As New DataTable
        Db.GetDb(dt, "RecipeDatabase", table)
        Return dt.Select(column & " = '" & value & "'").FirstOrDefault()
    End Function

    ''' <summary>The program's main form, made with the caller's culture when one is given, shown, with the batch chosen.</summary>
    Private Shared Function Open(batch As String, Optional culture As Globalization.CultureInfo = Nothing) As FrmReport
        Dim f As FrmReport = If(culture Is Nothing, New FrmReport, New FrmReport(culture, New GlobalVariables.GlobalVar))
        f.Show()
        Pump(1000)
        Member(Of ComboBox)(f, "ComboBoxBatchName").SelectedValue = batch
        Return f
    End Function

    ''' <summary>The report as the viewer shows it, runs of spaces made one.</summary>
    Private Shared Function Shown(f As FrmReport) As String
        Dim viewer As Control = Member(Of Control)(f, "CrystalReportViewer1")
        Return Regex.Replace(viewer.Controls.OfType(Of TextBox)().Single().Text, " +", " ")
    End Function

    ''' <summary>Hands the next modal dialog the form opens to the answer.</summary>
    Private Shared Function Answer(reply As Action(Of Form)) As Windows.Forms.Timer
        Dim t As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o.Visible AndAlso o.Modal)
                               If dialog Is Nothing Then Return
                               t.Dispose()
                               reply(dialog)
                           End Sub
        t.Start()
        Return t
    End Function

End Class
