Imports System.Globalization
Imports DbSetup
Imports QuavovexEventLogger

Namespace Global.DataLog

    ''' <summary>
    ''' The data log of one database: the time range and time format the user picks in SettingsFrm, the process
    ''' values of its loops in that range, and each logged time converted to the chosen format.
    ''' </summary>
    Public Class DataLogFrm

        ''' <summary>How a logged time is shown: as the logged date and time (EFT), as the time elapsed since the
        ''' last EFT reset in hours:minutes:seconds (Military) or in decimal hours (Numeric).</summary>
        Public Enum TimeFormat
            EFT
            Military
            Numeric
        End Enum

        ''' <summary>The SQL Server datetime minimum: as UserEndTime it means no end, up to the last row.</summary>
        Friend Shared ReadOnly NoEndTime As DateTime = New DateTime(1753, 1, 1)

        Public timeFrmt As TimeFormat
        Public UserStartTime As DateTime
        Public UserEndTime As DateTime

        Private ReadOnly dbName As String
        Private ReadOnly inActive As Boolean
        Private ReadOnly dbType As String
        Private ReadOnly errorLogger As QUAVOVEXEventLogger
        Private ReadOnly culture As CultureInfo
        Private ReadOnly db As DatabaseSetup
        Private eftStart As DateTime

        ''' <param name="inActive">True takes the inactive loops into DisplayPV as well</param>
        ''' <param name="decimalHours">True starts with the Numeric time format, else EFT</param>
        ''' <param name="type">"Batch" for a batch database (only it logs EFT and data)</param>
        Public Sub New(batchName As String, inActive As Boolean, decimalHours As Boolean, type As String,
                       errLog As QUAVOVEXEventLogger, cultur As CultureInfo)
            dbName = batchName
            Me.inActive = inActive
            dbType = type
            errorLogger = errLog
            culture = cultur
            db = New DatabaseSetup(errLog)
            timeFrmt = If(decimalHours, TimeFormat.Numeric, TimeFormat.EFT)
        End Sub

        'Reads the batch's EFT rows: the range starts at the first start time, has no end, and elapsed times count from the last reset
        Public Sub DataLogInitialize()
            Try
                eftStart = DateTime.Now
                UserStartTime = NoEndTime
                UserEndTime = NoEndTime
                If dbType <> "Batch" Then Exit Sub
                Dim dtEFT As New DataTable
                db.GetDb(dtEFT, dbName, DatabaseSetup.DatabaseTables.EFT.ToString)
                If dtEFT.Rows.Count > 0 Then
                    UserStartTime = CDate(dtEFT.Rows(0)("StartTime"))
                    eftStart = CDate(dtEFT.Rows(dtEFT.Rows.Count - 1)("StartTime"))
                End If
            Catch ex As Exception
                errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "DataLogFrm.DataLogInitialize -  " & ex.ToString())
            End Try
        End Sub

        'Fills dt with one row per logged time in the range (column DateTime, the key) and the PV of each loop in a column named by its alias
        Public Sub DisplayPV(batchName As String, dt As DataTable)
            Try
                Dim dtLoops As New DataTable
                Dim dtLog As New DataTable
                db.GetDb(inActive, dtLoops, batchName, DatabaseSetup.DatabaseTables.Loops.ToString)
                db.GetDb("Select LoopID, Datetime, PV From DataLog Order By Datetime", dtLog, batchName)
                dt.Columns.Add("DateTime", GetType(DateTime))
                dt.PrimaryKey = {dt.Columns("DateTime")}
                Dim columns As New Dictionary(Of Decimal, String)
                For Each loopRow As DataRow In dtLoops.Rows
                    Dim name As String = If(IsDBNull(loopRow("AliasName")) OrElse CStr(loopRow("AliasName")) = "", CStr(loopRow("LoopName")), CStr(loopRow("AliasName")))
                    dt.Columns.Add(name, GetType(Single))
                    columns(CDec(loopRow("LoopID"))) = name
                Next
                For Each logRow As DataRow In dtLog.Rows
                    Dim time As DateTime = CDate(logRow("Datetime"))
                    If time <= UserStartTime OrElse (UserEndTime <> NoEndTime AndAlso time >= UserEndTime) Then Continue For
                    If Not columns.ContainsKey(CDec(logRow("LoopID"))) Then Continue For
                    Dim row As DataRow = dt.Rows.Find(time)
                    If row Is Nothing Then
                        row = dt.NewRow()
                        row("DateTime") = time
                        dt.Rows.Add(row)
                    End If
                    row(columns(CDec(logRow("LoopID")))) = logRow("PV")
                Next
            Catch ex As Exception
                errorLogger.LogEvent(QUAVOVEXEventLogger.LogType.Exception, QUAVOVEXEventLogger.LogTargets.EventLogFile, "DataLogFrm.DisplayPV -  " & ex.ToString())
            End Try
        End Sub

        'A logged time in the chosen format: the DateTime itself (EFT), "h:mm:ss" since the last EFT reset (Military) or hours since it (Numeric)
        Public Function DatalogDisplayEFT(time As DateTime) As Object
            Dim elapsed As TimeSpan = time - eftStart
            Select Case timeFrmt
                Case TimeFormat.Military
                    Return String.Format(culture, "{0}{1}:{2:00}:{3:00}", If(elapsed.Ticks < 0, "-", ""),
                                         Math.Floor(Math.Abs(elapsed.TotalHours)), Math.Abs(elapsed.Minutes), Math.Abs(elapsed.Seconds))
                Case TimeFormat.Numeric
                    Return CSng(Math.Round(elapsed.TotalHours, 3))
                Case Else
                    Return time
            End Select
        End Function

    End Class

End Namespace
