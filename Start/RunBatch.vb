''' <summary>
''' The `run BATCH` command: logs a running batch with BCDataLogger's clsBatchDataLogger and shows its live
''' trend (TrendView's frmTrend on the same current-status table). While the window is open, each line
''' typed on standard input is handed to the logger's calls (see Commands); closing the window
''' disposes the logger.
''' </summary>
Module RunBatch

    ''' <summary>
    ''' The help text printed when a batch starts, and returned as the answer to any line whose
    ''' first word and word count match no case in Command.
    ''' </summary>
    Public ReadOnly Commands As String = String.Join(vbCrLf, New String() {
        "commands while a batch runs (one a line on standard input):",
        "  setpoint|pgain|igain|dgain|deadband|mode|direction LOOPID VALUE",
        "  shutdown LOOPID 1|0      lock|unlock EQUIPMENTID|all      initial      release      log"})

    ''' <summary>
    ''' Order matters: the logger and the trend window share one current-status table. Initial
    ''' setpoints go out before any typed line is read. Application.Run blocks until the trend
    ''' window closes, and only then does the Using block dispose the logger. Always returns 0.
    ''' </summary>
    Public Function Run(ByVal batch As String, ByVal out As IO.TextWriter) As Integer
        Dim status As New DataTable
        Dim db As New DbSetup.DatabaseSetup(ErrLog)
        ' The logger and frmTrend both receive this table.
        db.CreateCurrentStatusDT(status)
        Dim gv As New GlobalVariables.GlobalVar
        Dim trendLog As New QuavovexEventLogger.QUAVOVEXEventLogger("C:\BioCommand\errorLogTrend.txt", "Error", True)
        Using logger As New BCDataLogger.clsBatchDataLogger(batch, status, ErrLog, gv)
            logger.SendInitialSetpoints()
            out.WriteLine(Commands)
            Dim reader As New Threading.Thread(Sub()
                                                   Dim line As String = Console.In.ReadLine()
                                                   Do While line IsNot Nothing
                                                       out.WriteLine(Command(logger, line))
                                                       line = Console.In.ReadLine()
                                                   Loop
                                               End Sub)
            ' As a background thread, a reader still blocked in ReadLine does not keep the process
            ' alive once the window has closed.
            reader.IsBackground = True
            reader.Start()
            Application.Run(New TrendView.frmTrend(batch, "Batch", 1, status, trendLog, gv))
        End Using
        Return 0
    End Function

    ''' <summary>Hands one typed line to the logger; returns what the call answered.</summary>
    Public Function Command(ByVal logger As BCDataLogger.clsBatchDataLogger, ByVal line As String) As String
        ' Runs of spaces count as one separator, so "setpoint  3  20.5" gives three words; a blank
        ' line gets an empty answer.
        Dim w() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 Then Return ""
        Dim ok As Boolean = True
        Try
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' The key is the lowercased first word plus the word count, so "SetPoint 3 20.5"
            ' becomes "setpoint/3"; a wrong number of words falls to Case Else.
            Select Case w(0).ToLowerInvariant() & "/" & CStr(w.Length)
                ' The value uses the invariant culture, so "20.5" reads the same under any locale;
                ' an unparsable word throws and is answered by the Catch.
                Case "setpoint/3" : ok = logger.ChangeSetpoint(CInt(w(1)), Single.Parse(w(2), ci))
                Case "pgain/3" : ok = logger.ChangePGain(CInt(w(1)), Single.Parse(w(2), ci))
                Case "igain/3" : ok = logger.ChangeIGain(CInt(w(1)), Single.Parse(w(2), ci))
                Case "dgain/3" : ok = logger.ChangeDGain(CInt(w(1)), Single.Parse(w(2), ci))
                Case "deadband/3" : ok = logger.ChangeDBGain(CInt(w(1)), Single.Parse(w(2), ci))
                Case "mode/3" : ok = logger.ChangeCntrlMode(CInt(w(1)), Single.Parse(w(2), ci))
                Case "direction/3" : ok = logger.ChangeDirection(CInt(w(1)), Single.Parse(w(2), ci))
                ' Any value other than "0" turns shutdown on, so "1" and "yes" both count as on.
                Case "shutdown/3" : ok = logger.ChangeShutdown(CInt(w(1)), w(2) <> "0")
                Case "lock/2", "unlock/2"
                    Dim lock As Boolean = w(0).ToLowerInvariant() = "lock"
                    ok = If(w(1).ToLowerInvariant() = "all", logger.LockAllControllers(lock), logger.LockController(CInt(w(1)), lock))
                ' These three calls return nothing, so ok stays True and the answer is "done".
                Case "initial/1" : logger.SendInitialSetpoints()
                Case "release/1" : logger.ReleaseSupvControl()
                Case "log/1" : logger.DoDataLog()
                Case Else
                    Return Commands
            End Select
        Catch ex As Exception
            Return "error: " & ex.Message
        End Try
        Return If(ok, "done", "failed")
    End Function

End Module
