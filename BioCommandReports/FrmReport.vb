' Builds a batch report in a Crystal Reports viewer from data stored for the batch chosen in a
' combo box. On load the form reads the Batch table of RecipeDatabase and binds it to the combo
' box. Pressing the display button or refreshing the viewer runs ReportPreparation. That method
' discards the old report, fills the header fields and builds a DataLogFrm. It shows a settings
' dialog, then fills the subreports one after another and hands the report to the viewer last. The
' fields batch, dataLog and MainReport carry state between these steps, so the Display methods
' only work once ReportPreparation has set them.
Imports DbSetup
Imports QuavovexEventLogger
Imports System.Globalization
Imports DataLog
Imports TrendView
Imports GlobalVariables

Public Class FrmReport
    ''' <summary>
    ''' Reads the recipe database and each batch's own data; it is created in the Load handler, so
    ''' no query can run before the form has loaded.
    ''' </summary>
    Dim db As DatabaseSetup
    Private errorLogger As QUAVOVEXEventLogger
    ''' <summary>
    ''' Holds the batch currently being reported. ReportPreparation and several Display methods set
    ''' BatchName from the combo box, and DisplayEventLog and DisplayUserDefinedEventLog read it
    ''' without setting it.
    ''' </summary>
    Dim batch As Batch = New Batch
    ''' <summary>
    ''' Replaced by a new instance on every ReportPreparation, so anything set on it is lost at the
    ''' next refresh.
    ''' </summary>
    Public MainReport As CrystalReportMain
    ''' <summary>
    ''' The batch list bound to the combo box. ReportPreparation also searches it for the selected
    ''' batch's description and recipe ID.
    ''' </summary>
    Public dtBatch As DataTable = New DataTable
    ''' <summary>
    ''' Passed to DataLogFrm. Only the parameterless constructor also applies it to the current
    ''' thread.
    ''' </summary>
    Dim culture As CultureInfo
    ''' <summary>
    ''' Stays Nothing until ReportPreparation creates it; DisplayPVMain, DisplayAllItems and
    ''' DisplayAllLoopParameter read its time format and time window.
    ''' </summary>
    Private dataLog As DataLogFrm
    Private gbls As GlobalVar
    'Loads the Report form to open the recipe database and search all the batch name
    Private Sub FrmReport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The logger is created first because every Catch in this form writes through it.
            errorLogger = New QUAVOVEXEventLogger("C:\BioCommand\errorLogReports.txt", "Error", True)
            db = New DatabaseSetup(errorLogger)
            ' The second argument names the source to read from; here it is the shared recipe
            ' database, while the report methods pass the batch name in that place.
            db.GetDb(dtBatch, "RecipeDatabase", "Batch")
            ComboBoxBatchName.DataSource = dtBatch
            ' Display and value members are both BatchName, so SelectedValue is the batch name
            ' string that the rest of the form uses.
            ComboBoxBatchName.DisplayMember = "BatchName"
            ComboBoxBatchName.ValueMember = "BatchName"
            ' Created here so MainReport is not Nothing when ReportPreparation disposes it for the
            ' first time.
            MainReport = New CrystalReportMain
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReport.FrmReport_Load -  " + ex.ToString())
        End Try
    End Sub

    'New Form for Batch Reporting Tool
    Public Sub New()
        InitializeComponent()
        ' Running standalone, the form fixes the thread culture to en-US so dates and numbers are
        ' formatted the same on any machine.
        Dim cultur As CultureInfo = New CultureInfo("en-US")
        System.Threading.Thread.CurrentThread.CurrentCulture = cultur
        culture = cultur
        gbls = New GlobalVar
        ' Marks this run as the batch reporting tool, since no caller supplied a GlobalVar.
        gbls.BioCommandType = GlobalVar.Type.BatchReporting
    End Sub
    Public Sub New(cultur As CultureInfo, gbl As GlobalVar)
        InitializeComponent()
        ' When hosted by another form, the caller's culture and globals are used as given and the
        ' thread culture is left unchanged.
        culture = cultur
        gbls = gbl
    End Sub

    'Calls the main reporting function and show all the data from the datalog between the period of time you want
    Private Sub DisplayPVMain()
        Dim dt, dt2 As DataTable
        Dim myIterator As Integer
        Try
            dt = New DataTable
            ' Fills dt with the PV data log of the current batch; dataLog must already exist, so
            ' this runs only from ReportPreparation.
            dataLog.DisplayPV(batch.BatchName, dt)

            'Converting the time format and adding DateTimeNew to dt 
            If dataLog.timeFrmt = DataLogFrm.TimeFormat.EFT Then
                dt.Columns.Add("DateTimeNew", GetType(DateTime))
            ElseIf dataLog.timeFrmt = DataLogFrm.TimeFormat.Military Then
                dt.Columns.Add("DateTimeNew", GetType(String))
            ElseIf dataLog.timeFrmt = DataLogFrm.TimeFormat.Numeric Then
                dt.Columns.Add("DateTimeNew", GetType(Single))
            End If
            For Each row As DataRow In dt.Rows
                row("DateTimeNew") = dataLog.DatalogDisplayEFT(CDate(row("DateTime")))
            Next
            'Removing the current time and adding the realtive time
            dt.PrimaryKey = Nothing
            dt.Columns.Remove("DateTime")
            dt.Columns("DateTimeNew").ColumnName = "DateTime"
            ' DateTime must be column 0, because the loop below binds the first subreport's Loop0
            ' field to whatever column 0 is.
            dt.Columns("DateTime").SetOrdinal(0)

            'Filling 13 sub reports with data
            dt2 = New DataTable
            myIterator = 0
            ' dt2 refers to the same table as dt, so both names see the converted DateTime column.
            dt2 = dt

            If dt2 IsNot Nothing Then
                ' Every subreport field below is written as {table.column} using this table's
                ' name, so the data source must be set before the formulas refer to it.
                MainReport.Database.Tables(0).SetDataSource(dt2)
                Dim myTableName As String = MainReport.Database.Tables(0).Name
                Dim formulaFieldCount As Integer = MainReport.DataDefinition.FormulaFields.Count
                Dim columnCount As Integer = dt2.Columns.Count
                Dim minCount As Integer = Math.Min(formulaFieldCount, columnCount)

                ' Index i walks the table columns while myIterator counts the slot (0 to 8) inside
                ' the current subreport. Each subreport shows DateTime in Loop0 and up to eight
                ' loops in Loop1 to Loop8. The first subreport takes columns 0 to 8, where column
                ' 0 is DateTime; each later one takes the next eight columns.
                For i As Integer = 0 To 104
                    Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
                    Select Case i
                        ' The Case ranges must stay in step with the myIterator reset at 9,
                        ' because one subreport is opened for every block of indexes.
                        Case 0 To 8
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 1 to 8)")
                        Case 9 To 16
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 9 to 16)")
                        Case 17 To 24
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 17 to 24)")
                        Case 25 To 32
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 25 to 32)")
                        Case 33 To 40
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 33 to 40)")
                        Case 41 To 48
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 41 to 48)")
                        Case 49 To 56
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 49 to 56)")
                        Case 57 To 64
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 57 to 64)")
                        Case 65 To 72
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 65 to 72)")
                        Case 73 To 80
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 73 to 80)")
                        Case 81 To 88
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 81 to 88)")
                        Case 89 To 96
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 89 to 96)")
                        Case 97 To 104
                            mySub = MainReport.OpenSubreport("DataLog Process Values( Loops 97 to 104)")
                        Case Else
                            mySub = Nothing
                            Exit For
                    End Select
                    ' Columns that exist are bound to fields. Indexes past the last column only
                    ' blank the unused headers.
                    If i < dt2.Columns.Count Then
                        Dim dataColumnName As String = dt2.Columns.Item(i).ColumnName
                        Dim loopCount As Integer = i
                        Dim columnType As Type = Nothing
                        If myIterator > 0 Then
                            columnType = dt2.Columns.Item(loopCount).DataType
                            If Not columnType.Equals(GetType(Integer)) AndAlso Not columnType.Equals(GetType(Decimal)) AndAlso columnType.Equals(GetType(Single)) Then
                            End If
                        ElseIf myIterator = 0 And i <> 0 Then
                            dataColumnName = "DateTime"
                            Dim subFieldName As String = "Loop" & CType(myIterator, String)
                            Dim fieldDef As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition =
                                mySub.DataDefinition.FormulaFields.Item(subFieldName)
                            If fieldDef IsNot Nothing Then
                                fieldDef.Text = "{" & myTableName & "." & dataColumnName & "}"
                            End If
                            myIterator += 1 'Changes the loop number to change the text to loop1 to 8 on the subreports field object
                            ' Restores the real column name that the Loop1 binding below needs
                            ' after the Loop0 step borrowed the variable.
                            dataColumnName = dt2.Columns.Item(i).ColumnName
                        End If
                        'Set the loop number column names 
                        Dim fieldName As String = "Loop" & CType(myIterator, String)
                        Dim fieldDefinition As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition =
                            mySub.DataDefinition.FormulaFields.Item(fieldName)
                        If fieldDefinition IsNot Nothing Then
                            fieldDefinition.Text = "{" & myTableName & "." & dataColumnName & "}"
                        End If
                        'Set the header column names 
                        If myIterator > 0 Then
                            Dim headerName As String = dt2.Columns.Item(i).ColumnName
                            Dim colName As String = "col" & CType(myIterator, String)
                            Dim textObjectCol As CrystalDecisions.CrystalReports.Engine.TextObject =
                            TryCast(mySub.ReportDefinition.ReportObjects.Item(colName),
                            CrystalDecisions.CrystalReports.Engine.TextObject)
                            If textObjectCol IsNot Nothing Then
                                textObjectCol.Text = headerName
                            End If
                        End If
                        'Set the report header
                        Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"),
                                                                                                       CrystalDecisions.CrystalReports.Engine.TextObject)
                        If textObjectTitle IsNot Nothing Then
                            textObjectTitle.Text = batch.BatchName + ": Data Log Only PV Items Report"
                        End If
                    Else
                        ' Unused slots get an empty header so the headers from the report template
                        ' do not show for loops the batch lacks.
                        If myIterator <> 0 Then
                            Dim colName As String = "col" & CType(myIterator, String)
                            Dim textObjectCol As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(
                            mySub.ReportDefinition.ReportObjects.Item(colName), CrystalDecisions.CrystalReports.Engine.TextObject)
                            If textObjectCol IsNot Nothing Then
                                textObjectCol.Text = ""
                            End If
                            ' Past the last column the Loop0 double step above never runs.
                            ' Repeating this index lets the reset slot 0 absorb it, so the next
                            ' subreport still starts at col1. With 5 columns, i = 8 blanks col8
                            ' and is visited again at slot 0, and then i = 9 is slot 1 of the
                            ' second subreport.
                            If myIterator = 8 Then
                                i -= 1
                            End If
                        End If
                    End If
                    myIterator += 1
                    ' After slot 8 the next subreport begins. Together with the Case ranges this
                    ' gives the blocks 0–8, 9–16, 17–24 and so on.
                    If myIterator = 9 Then
                        myIterator = 0
                    End If
                Next
            End If
            ' The count includes the DateTime column, so a batch with four loop columns sets this
            ' formula to 5.
            MainReport.DataDefinition.FormulaFields("CountOfLoops").Text = dt2.Columns.Count.ToString
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReport.DFGeneralSetDataSource -  " & ex.ToString())
        End Try
    End Sub

    'Retrieves the trend data from the database and allows user to enter date and time it wants to see specifically in the chart
    Private Sub ButtonDisplayTrend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDisplayTrend.Click
        Try
            ' The trend window gets the batch name and the logger and is shown modally, so this
            ' form waits until it closes.
            Dim TrendCursor As New frmTrend(CStr(ComboBoxBatchName.SelectedValue), "Report", errorLogger) With {
                .ReadOnlyMode = False
            }
            TrendCursor.ShowDialog()
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReport.ButtonDisplayTrend_Click -  " + ex.ToString())
        End Try
    End Sub

    'Displays the ALarm Log Report also allows user to get all the information aboutr and Alarm   
    Private Sub DisplayAlarmLog()
        Try
            Dim dtAlarmLog As DataTable = New DataTable
            ' Sets the shared batch name, which the two event-log methods read later.
            batch.BatchName = CStr(ComboBoxBatchName.SelectedValue)
            ' Joins each alarm to its loop to show the alias name. Unlike the data-log queries, no
            ' time window is applied, so every alarm of the batch is listed.
            Dim query As String = " Select [DateTime],AliasName,[Activity],[Type],[Value]," &
                        "[Acknowledgedby] From AlarmLog, Loops Where AlarmLog.LoopID = Loops.LoopID"
            ' The batch name takes the place where the recipe database name is passed elsewhere,
            ' so the query runs against that batch's own data.
            db.GetDb(query, dtAlarmLog, batch.BatchName)
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
            mySub = MainReport.OpenSubreport("Batch Alarm Log")
            ' Filling the subreport and setting its title are independent of other subreports, and
            ' any error here is caught and logged, so the remaining report sections are still
            ' prepared.
            mySub.SetDataSource(dtAlarmLog)
            textObjectTitle = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": Alarm Log Report"
            End If
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ButtonDisplayAll_Click -  " + ex.ToString())
        End Try
    End Sub

    'Display PI, deadband and totalizier reports
    Private Sub DisplayAllLoopParameter()
        Try
            Dim dt As DataTable = New DataTable
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim query As String
            batch.BatchName = CType(ComboBoxBatchName.SelectedValue, String)
            ' With no end time only the start bound is applied.
            If dataLog.UserEndTime = DataLogFrm.NoEndTime Then
                query = " Select [Datetime],AliasName,[Proportional],[Integral],[Derivative],[DeadBand],[Totalizer]" &
                " From DataLog, Loops Where DataLog.LoopID = Loops.LoopID and DataLog.Datetime > '" + dataLog.UserStartTime.ToString("s") + "'"
            Else
                ' Both bounds are strict, so rows stamped exactly at the start or end time are
                ' left out. The dates are inserted as sortable (ISO 8601) text, which SQL Server reads
                ' the same in any language.
                query = " Select [Datetime],AliasName,[Proportional],[Integral],[Derivative],[DeadBand],[Totalizer]" &
                " From DataLog, Loops Where DataLog.LoopID = Loops.LoopID and DataLog.Datetime < '" + dataLog.UserEndTime.ToString("s") +
                "' and DataLog.Datetime > '" + dataLog.UserStartTime.ToString("s") + "'"
            End If
            ' UserStartTime and UserEndTime come from dataLog, which the settings dialog in
            ' ReportPreparation was given just before this method runs.
            db.GetDb(query, dt, batch.BatchName)

            'Converting the time format and adding DateTimeNew to dt 
            dt.Columns.Add("DateTimeNew", Type.GetType("System.String"))
            For Each row As DataRow In dt.Rows
                row("DateTimeNew") = dataLog.DatalogDisplayEFT(CDate(row("DateTime")))
            Next
            ' DateTime can be removed without clearing a primary key first because the key is only
            ' cleared in DisplayPVMain. Renaming the new column keeps the field name the subreport
            ' expects.
            dt.Columns.Remove("DateTime")
            dt.Columns("DateTimeNew").ColumnName = "DateTime"
            Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
            mySub = MainReport.OpenSubreport("DataLog PI, DeadBand and Totalizer")
            mySub.SetDataSource(dt)
            textObjectTitle = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": DataLog PI, DeadBand and Totalizer"
            End If
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ButtonDisplayLoopParameters_Click -  " + ex.ToString())
        End Try
    End Sub

    'Display all the SP, PV, Output, Mode and Units
    Private Sub DisplayAllItems()
        Try
            Dim dt As DataTable = New DataTable
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim query As String
            batch.BatchName = CType(ComboBoxBatchName.SelectedValue, String)
            ' Uses the same time window rules as the loop parameter report, only with the
            ' setpoint, PV, output, mode and units columns.
            If dataLog.UserEndTime = DataLogFrm.NoEndTime Then
                query = " Select [Datetime],AliasName,[Setpoint],[PV],[Output],[Mode],[Units]" &
                " From DataLog, Loops Where DataLog.LoopID = Loops.LoopID and DataLog.Datetime > '" + dataLog.UserStartTime.ToString("s") + "'"
            Else
                query = " Select [Datetime],AliasName,[Setpoint],[PV],[Output],[Mode],[Units]" &
                " From DataLog, Loops Where DataLog.LoopID = Loops.LoopID and DataLog.Datetime < '" + dataLog.UserEndTime.ToString("s") +
                    "' and DataLog.Datetime > '" + dataLog.UserStartTime.ToString("s") + "'"
            End If
            db.GetDb(query, dt, batch.BatchName)

            'Converting the time format and adding DateTimeNew to dt 
            dt.Columns.Add("DateTimeNew", Type.GetType("System.String"))
            For Each row As DataRow In dt.Rows
                row("DateTimeNew") = dataLog.DatalogDisplayEFT(CDate(row("DateTime")))
            Next
            dt.Columns.Remove("DateTime")
            dt.Columns("DateTimeNew").ColumnName = "DateTime"
            Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
            mySub = MainReport.OpenSubreport("DataLog SP, PV, Output, Mode and Units")
            mySub.SetDataSource(dt)
            textObjectTitle = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": DataLog SP, PV, Output, Mode and Units"
            End If
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ButtonDisplayAll_Click -  " + ex.ToString())
        End Try
    End Sub

    'Displays the Event Log Report
    Private Sub DisplayEventLog()
        Try
            Dim dt As DataTable = New DataTable
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject
            ' Reads the whole EventLog table of the batch with no time filter; the batch name
            ' comes from the earlier Display methods or ReportPreparation.
            db.GetDb(dt, batch.BatchName, DatabaseSetup.DatabaseTables.EventLog.ToString)
            Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
            mySub = MainReport.OpenSubreport("Batch Event Log")
            mySub.SetDataSource(dt)
            textObjectTitle = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": Event Log Report"
            End If
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ButtonDisplayAll_Click -  " + ex.ToString())
        End Try
    End Sub

    'Displays the User Defined Event Log Report
    Private Sub DisplayUserDefinedEventLog()
        Try
            Dim dt As DataTable = New DataTable
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject
            ' Reads the whole UDEvents table of the current batch with no time filter.
            db.GetDb(dt, batch.BatchName, DatabaseSetup.DatabaseTables.UDEvents.ToString)
            Dim mySub As CrystalDecisions.CrystalReports.Engine.ReportDocument
            mySub = MainReport.OpenSubreport("User Defined Event Log")
            mySub.SetDataSource(dt)
            textObjectTitle = TryCast(mySub.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": User Defined Event Log Report"
            End If
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.DisplayUserDefinedEventLog -  " + ex.ToString())
        End Try
    End Sub

    'Opens up a message with can be closed to display all the details
    Private Sub ButtonDisplayReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDisplayReport.Click
        Try
            ' The wait message is shown without blocking. Update repaints it at once, because
            ' ReportPreparation runs on the UI thread and no repaint happens until it returns.
            Dim msg As New message("Please wait BioCommand is preparing your report...", 0, errorLogger)
            msg.Show()
            msg.Update()
            'Methods which will prepare the report
            ReportPreparation()
            ' ReportPreparation catches its own exceptions, so this Close is reached even when
            ' preparing the report fails.
            msg.Close()
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ButtonDisplayReports_Click -  " + ex.ToString())
        End Try
    End Sub

    'Sets that Report is assigned to BioCommandReports and shows it in the Passes Report name to the Crystal Report
    Private Sub ReportPreparation()
        Try
            'Set the Report name back to MainReport and new instance is created as we pass a new batch name
            MainReport.Dispose()
            MainReport = New CrystalReportMain
            batch.BatchName = CStr(ComboBoxBatchName.SelectedValue)
            'Get the selected batch detail from the main recipe database for batch
            Dim dt As DataTable
            Dim dr() As DataRow
            ' Quotes are doubled for the DataTable filter expression, so a batch named Run'A is
            ' searched as 'Run''A'. If no row matches, dr(0) throws and the whole preparation
            ' stops at the Catch.
            dr = dtBatch.Select("BatchName = '" & Replace(batch.BatchName, "'", "''") & "'")
            'Add the batch name to the report
            Dim textObjectBName As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("BatchName"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectBName IsNot Nothing Then
                textObjectBName.Text = batch.BatchName
            End If
            'Add the batch description to the report
            Dim textObjectBDescription As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("Description"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectBDescription IsNot Nothing Then
                ' Column 2 of the Batch row is used as the description and column 3 as the recipe
                ' ID further down.
                textObjectBDescription.Text = CStr(dr(0)(2))
            End If
            dt = New DataTable
            'Add the batch start and end time to the report
            db.GetDb(dt, batch.BatchName, DatabaseSetup.DatabaseTables.BatchInfo.ToString)
            Dim textObjectSTime As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("StartTime"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectSTime IsNot Nothing Then
                textObjectSTime.Text = CStr(dt.Rows(0)(1))
            End If
            Dim textObjectETime As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("EndTime"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectETime IsNot Nothing Then
                ' An end time equal to this exact text is shown as Batch Running; any other value
                ' is shown as stored.
                If dt.Rows(0)(2) = "1/1/1753 12:00:00 AM" Then
                    textObjectETime.Text = "Batch Running"
                Else
                    textObjectETime.Text = CStr(dt.Rows(0)(2))
                End If
            End If
            'Add the recipe name to the text object and if recipe name deleted then displays "recipe name deleted"
            Dim dtRecipe As DataTable = New DataTable
            db.GetDb(dtRecipe, "RecipeDatabase", DatabaseSetup.DatabaseTables.Recipe.ToString)
            Dim drRecipe() As DataRow
            ' The recipe ID is placed unquoted, so the filter treats it as a number taken from the
            ' Batch row.
            drRecipe = dtRecipe.Select("RecipeID = " & dr(0)(3))
            Dim textObjectRName As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("RecipeName"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectRName IsNot Nothing Then
                ' When column 2 of the recipe row holds Recipe Deleted, that text is shown in
                ' place of the recipe name in column 1.
                If drRecipe(0)(2) = "Recipe Deleted" Then
                    textObjectRName.Text = "Recipe Deleted"
                Else
                    textObjectRName.Text = CStr(drRecipe(0)(1))
                End If
            End If
            'Add the text object name to the report
            Dim textObjectTitle As CrystalDecisions.CrystalReports.Engine.TextObject = TryCast(MainReport.ReportDefinition.ReportObjects.Item("Text1"), CrystalDecisions.CrystalReports.Engine.TextObject)
            If textObjectTitle IsNot Nothing Then
                textObjectTitle.Text = batch.BatchName + ": Report"
            End If
            ' A new DataLogFrm is built for each preparation so its time format and time window
            ' belong to the selected batch.
            dataLog = New DataLogFrm(batch.BatchName, False, False, "Batch", errorLogger, culture)
            dataLog.DataLogInitialize()
            Dim dFrm As SettingsFrm = New SettingsFrm(batch.BatchName, dataLog, errorLogger)
            ' The settings dialog is modal and gets dataLog. The Display calls after it read the
            ' time window and format from dataLog, so this dialog must come first.
            dFrm.ShowDialog()
            ' Each Display method fills one subreport of the new MainReport and logs its own
            ' errors, so one failing section does not stop the others.
            DisplayAllItems()
            DisplayAllLoopParameter()
            DisplayAlarmLog()
            DisplayEventLog()
            DisplayUserDefinedEventLog()
            DisplayPVMain()
            'set the report source and viewer
            CrystalReportViewer1.ReportSource = MainReport
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "FrmReports.ReportPreparation -  " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' A refresh from the viewer rebuilds the whole report, including the settings dialog, instead
    ''' of reloading the existing one.
    ''' </summary>
    Private Sub CrystalReportViewer1_ReportRefresh(ByVal source As Object,
    ByVal e As CrystalDecisions.Windows.Forms.ViewerEventArgs) _
    Handles CrystalReportViewer1.ReportRefresh
        Try
            Dim msg As New message("Please wait while is report is refreshing...", 0, errorLogger)
            msg.Show()
            msg.Update()
            ' Same sequence as the display button: show the wait message, prepare, then close it.
            ReportPreparation()
            msg.Close()
        Catch ex As Exception
            errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "CrystalReportViewer1_ReportRefresh -  " + ex.ToString())
        End Try
    End Sub

End Class
