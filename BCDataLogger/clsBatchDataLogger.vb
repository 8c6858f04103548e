' Runs logging and supervisory control for one batch. It keeps an in-memory status table with one
' row per loop, which the OPC client connections fill through UpdateLoopData and
' UpdateLoopDataNBS, and which all threads share under moCSMutex. A data-log thread copies good
' rows into the DataLog table at a set interval and refreshes or reconnects the connections. A
' program thread runs every 10 seconds: it snapshots the status table and evaluates user-defined
' program elements (arithmetic, logic, time profiles, compiled scripts), and their results become
' calculated loop values or setpoint, gain, direction and mode writes. Construction and Rebuild
' both read settings, build the status table, open connections and then start both threads, while
' Rebuild and Dispose stop the threads before they touch any connection.
Imports System.Threading
Public Class clsBatchDataLogger
    Implements IDisposable
    ''' <summary>
    ''' Database access object; every table read and write in this class goes through it with
    ''' msDBName as the database name, and Dispose sets it to Nothing.
    ''' </summary>
    Private moDB As DbSetup.DatabaseSetup
    Private moGV As GlobalVariables.GlobalVar = Nothing
    ''' <summary>
    ''' Caller-supplied status table, one row per loop. BuildCurrentStatusTable fills it,
    ''' UpdateLoopData* and the program thread write it, and DataLogThread reads it, each while
    ''' holding moCSMutex. It must already have every column this class reads or writes, since
    ''' nothing here adds columns.
    ''' </summary>
    Private moCurrStat As DataTable
    ''' <summary>
    ''' Guards moCurrStat. A Mutex belongs to the thread that waited on it, so each WaitOne must be
    ''' matched by a ReleaseMutex on that same thread.
    ''' </summary>
    Private moCSMutex As Threading.Mutex
    Private moErrLog As NbsEventLogger.NBSEventLogger
    Private msDBName As String
    ''' <summary>
    ''' Seconds between scheduled DataLog inserts.
    ''' </summary>
    Private miLogInterval As Integer
    ''' <summary>
    ''' Schedule anchor for DataLogThread; it starts at a fixed past date, so the first pass logs at
    ''' once and resets the anchor to that moment.
    ''' </summary>
    Private mdLastLogTime As Date
    ''' <summary>
    ''' One connection per distinct OPCServer string from the Equipment table, keyed by that string;
    ''' DataLogThread may replace an entry when it reconnects.
    ''' </summary>
    Private moServers As Dictionary(Of String, clsOPCClientConn)
    Private mtDataLogThread, mtProgramThread As Threading.Thread
    ''' <summary>
    ''' Loop flags the two worker threads poll. Clearing one lets that thread finish its current
    ''' pass, and whoever stops it then Joins with a timeout.
    ''' </summary>
    Private mbRunDataLog, mbRunProgCalc As Boolean
    ''' <summary>
    ''' Schedule anchor for the 10-second program cycle; like mdLastLogTime, it starts in the past
    ''' so the first cycle runs at once.
    ''' </summary>
    Private mdLastCalcTime As Date
    ''' <summary>
    ''' Program element records, reloaded from the Program table every cycle; EvaluateProgramElement
    ''' scans this list to resolve element inputs by RecordID.
    ''' </summary>
    Private moProgArr As ArrayList = Nothing
    ''' <summary>
    ''' Per-cycle copies of loop values keyed by LoopID, taken from moCurrStat so expression
    ''' evaluation can read them without holding moCSMutex.
    ''' </summary>
    Private moSnapPV, moSnapSP, moSnapPGain, moSnapIGain, moSnapControlMode, moSnapPrimary, moSnapOU As Dictionary(Of Integer, Single)
    Private moSnapNames As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Hours since the batch start in the newest EFT row, fixed once per cycle so every element
    ''' sees the same time; 5400 seconds after the start gives 1.5.
    ''' </summary>
    Private mfSnapEFT As Single
    Private mdBatchStartTime As Date
    ''' <summary>
    ''' Global and per-element static variable records, loaded when the program thread starts; the
    ''' Get/Set helpers read them and write each change back to the database.
    ''' </summary>
    Private arrGlobals, arrStatics As ArrayList
    ''' <summary>
    ''' Set by DoDataLog and cleared by DataLogThread to force one log pass outside the interval.
    ''' </summary>
    Private mbEvLogRequest As Boolean
    ''' <summary>
    ''' Thread running one EvalProgElement call, so the cycle can bound it with a 5-second Join.
    ''' </summary>
    Private moEvalThread As Threading.Thread = Nothing
    ''' <summary>
    ''' True while ShowMsgBox has a box open; messages arriving meanwhile are not shown.
    ''' </summary>
    Private MsgFlag As Boolean = False
    ''' <summary>
    ''' Error text from the current evaluation, copied into the element's ErrorText by
    ''' EvalProgElement.
    ''' </summary>
    Private msEvalErrMsg As String = ""
    ''' <summary>
    ''' Script text and compiled assembly for each VB element, keyed by the element's RecordID, so a
    ''' script is compiled again only when its text changes.
    ''' </summary>
    Private moScripts As Dictionary(Of Integer, String)
    Private moAssemblies As Dictionary(Of Integer, System.Reflection.Assembly)
    ''' <summary>
    ''' When set, Rebuild and Dispose wait up to 60 seconds for this thread before stopping the
    ''' others.
    ''' </summary>
    Private mtReleaseThread As Threading.Thread
    Public Event ShutdownComplete()
    ''' <summary>
    ''' Set by BuildCurrentStatusTable when the Loops table has more than 16 columns.
    ''' </summary>
    Private mbHasNewColumns As Boolean = False

    ''' <summary>
    ''' DBName is both the database name and the BatchName looked up in the Batch table. Every
    ''' constructor ends in InitializeBatchLogger, which starts both worker threads, so the object
    ''' is already running when New returns.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal CurrStat As DataTable)
        MyBase.New()

        msDBName = DBName
        moCurrStat = CurrStat
        moCSMutex = New Threading.Mutex
        moErrLog = Nothing

        InitializeBatchLogger()
    End Sub
    ''' <summary>
    ''' With ErrLog given, each handled error is written to it; the first overload leaves it
    ''' Nothing, so handled errors are caught without a record.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal CurrStat As DataTable, ByVal ErrLog As NbsEventLogger.NBSEventLogger)
        MyBase.New()

        msDBName = DBName
        moCurrStat = CurrStat
        moCSMutex = New Threading.Mutex
        moErrLog = ErrLog

        InitializeBatchLogger()
    End Sub
    ''' <summary>
    ''' GV supplies the culture ConvertObjToSingle uses for numeric OPC values; without it the
    ''' current culture applies.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal CurrStat As DataTable, ByVal ErrLog As NbsEventLogger.NBSEventLogger, ByVal GV As GlobalVariables.GlobalVar)
        MyBase.New()

        msDBName = DBName
        moCurrStat = CurrStat
        moCSMutex = New Threading.Mutex
        moErrLog = ErrLog
        moGV = GV

        InitializeBatchLogger()
    End Sub
    Public ReadOnly Property Revision() As String
        Get
            Return VersionTracking.RevisionString
        End Get
    End Property
    ''' <summary>
    ''' Starts everything in a fixed order: read the log interval, build the status table, open
    ''' connections, start the data-log thread, create the snapshot dictionaries, then start the
    ''' program thread. Each stage catches and logs its own errors, so a failure in one does not
    ''' stop the stages after it.
    ''' </summary>
    Private Sub InitializeBatchLogger()
        Dim i As Integer
        Dim obj As Object

        Try
            moDB = New DbSetup.DatabaseSetup(moErrLog)

            moServers = New Dictionary(Of String, clsOPCClientConn)
            ' A fixed past time makes the first pass of each thread treat the schedule as overdue.
            mdLastLogTime = CDate("1/1/2000 12:00AM")
            mdLastCalcTime = CDate("1/1/2000 12:00AM")

            Dim dt As New DataTable
            ' Reads the Batch table; the row used is the first whose BatchName equals the database
            ' name.
            moDB.GetDb(dt, msDBName, "Batch")
            ' With rows present but none matching, miLogInterval keeps its default of 0, so
            ' DataLogThread logs on every 2-second pass because any elapsed time is at least 0.
            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    If dt.Rows(i).Item("BatchName") = msDBName Then
                        obj = dt.Rows(i).Item("DataLogInterval")
                        If IsNumeric(obj) Then
                            miLogInterval = CType(obj, Integer)
                        Else ' not numeric
                            ' A non-numeric interval is replaced by 60 and written back, so later
                            ' starts read 60 directly.
                            miLogInterval = 60
                            dt.Rows(i).Item("DataLogInterval") = miLogInterval
                            moDB.UpdateDb(dt, msDBName, "Batch")
                        End If
                        Exit For
                    End If
                Next
            Else ' empty table
                ' An empty Batch table gives the 60-second default without writing anything.
                miLogInterval = 60
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.InitializeBatchLogger setup - " & ex.ToString)
            End If
        End Try

        ' The status rows must exist before connections deliver values, because UpdateLoopData
        ' drops updates for loops with no row.
        BuildCurrentStatusTable()
        SetupOPCConnections()

        Try
            mtDataLogThread = New Threading.Thread(AddressOf DataLogThread)
            ' The run flag is set before Start so the thread's loop condition is already True on
            ' its first check.
            mbRunDataLog = True
            mtDataLogThread.Start()
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.InitializeBatchLogger start DLog thread - " & ex.ToString)
            End If
        End Try
        ' The snapshot dictionaries are created before ProgramCalculationThread starts because its
        ' first cycle clears them; the data-log thread started above never touches them.
        moSnapPV = New Dictionary(Of Integer, Single)
        moSnapSP = New Dictionary(Of Integer, Single)
        moSnapOU = New Dictionary(Of Integer, Single)
        moSnapIGain = New Dictionary(Of Integer, Single)
        moSnapPGain = New Dictionary(Of Integer, Single)
        moSnapControlMode = New Dictionary(Of Integer, Single)
        moSnapNames = New Dictionary(Of Integer, String)
        moScripts = New Dictionary(Of Integer, String)
        moSnapPrimary = New Dictionary(Of Integer, Single)
        moAssemblies = New Dictionary(Of Integer, Reflection.Assembly)
        Try
            mtProgramThread = New Threading.Thread(AddressOf ProgramCalculationThread)
            mbRunProgCalc = True
            mtProgramThread.Start()
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.InitializeBatchLogger start Prog thread - " & ex.ToString)
            End If
        End Try
    End Sub
    Friend ReadOnly Property ErrLog() As NbsEventLogger.NBSEventLogger
        Get
            Return moErrLog
        End Get
    End Property
    ''' <summary>
    ''' A new value takes effect on DataLogThread's next pass; it is not written to the Batch table
    ''' here.
    ''' </summary>
    Public Property LogInterval() As Integer
        Get
            Return miLogInterval
        End Get
        Set(ByVal Value As Integer)
            miLogInterval = Value
        End Set
    End Property
    ''' <summary>
    ''' Sends each loop's InitialSetpoint from the Loops table, one ChangeSetpoint call per loop,
    ''' skipping blank or non-numeric entries. The first exception stops the remaining loops and is
    ''' logged.
    ''' </summary>
    Public Sub SendInitialSetpoints()
        Try
            Dim dt As New DataTable
            moDB.GetDb(False, dt, msDBName, "Loops")
            For Each dr As DataRow In dt.Select
                If IsNumeric(dr("InitialSetpoint")) Then
                    ' The row items are Object, so the overload is chosen at run time; a numeric
                    ' pair reaches the single-loop form.
                    ChangeSetpoint(dr("LoopID"), dr("InitialSetpoint"))
                End If
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.SendInitialSetpoints - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Only raises a flag. DataLogThread sees it within about 2 seconds, logs every good row, and
    ''' also advances the schedule by one interval. With a 60-second interval and the last log at
    ''' t=0, a request at t=20 moves the anchor to t=60, so the next timed log comes at t=120.
    ''' </summary>
    Public Sub DoDataLog()
        mbEvLogRequest = True
    End Sub
    ''' <summary>
    ''' Tears down and recreates the connections and both worker threads from the current database
    ''' contents, with a Join of at most 5 seconds for each thread.
    ''' </summary>
    Public Sub Rebuild()
        If Not mtReleaseThread Is Nothing Then
            mtReleaseThread.Join(60000)
            mtReleaseThread = Nothing
        End If

        Dim ex As Exception
        Try
            ' The program thread stops first because its cycle calls the Change* methods, which
            ' use the connections disposed below.
            mbRunProgCalc = False
            If Not mtProgramThread Is Nothing Then
                mtProgramThread.Join(5000)
                mtProgramThread = Nothing
            End If
        Catch ex
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.Rebuild stop prog thread - " & ex.ToString)
            End If
        End Try

        Try
            mbRunDataLog = False
            If Not mtDataLogThread Is Nothing Then
                mtDataLogThread.Join(5000)
                mtDataLogThread = Nothing
            End If
            ' Every connection is disposed and the dictionary emptied, so SetupOPCConnections
            ' creates fresh ones and pays its 6-second pause for each distinct server.
            For Each cn As clsOPCClientConn In moServers.Values
                cn.Dispose()
            Next
            moServers.Clear()
        Catch ex
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.Rebuild stop Dlog thread - " & ex.ToString)
            End If
        End Try

        ' Status rows are reset to Bad/Off defaults and filled again as the new connections
        ' report.
        BuildCurrentStatusTable()
        SetupOPCConnections()

        Try
            mtDataLogThread = New Threading.Thread(AddressOf DataLogThread)
            mbRunDataLog = True
            mtDataLogThread.Start()
        Catch ex
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.Rebuild start thread - " & ex.ToString)
            End If
        End Try

        Try
            mtProgramThread = New Threading.Thread(AddressOf ProgramCalculationThread)
            mbRunProgCalc = True
            mtProgramThread.Start()
        Catch ex
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.Rebuild start Prog thread - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Works in two phases: each (loop, setpoint) pair is queued on every connection, then each
    ''' connection is asked to write its queue. The arrays pair by index, so NewSPs needs at least
    ''' as many entries as LoopIDs; a shorter one throws, is logged and returns False. An empty
    ''' LoopIDs queues nothing but still calls every write. The result is True only when every write
    ''' reports success.
    ''' </summary>
    Public Function ChangeSetpoint(ByVal LoopIDs() As Integer, ByVal NewSPs() As Single) As Boolean
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                ' Each request goes to every connection, not to one chosen for the loop.
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddSPChgRequest(LoopIDs(i), NewSPs(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeSetpoint add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                ' A failed write clears OK but the loop goes on, so the other connections still
                ' write.
                If Not cn.WriteSetpoints() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeSetpoint WriteSPs - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps one pair as one-element arrays for the array form.
    ''' </summary>
    Public Function ChangeSetpoint(ByVal LoopID As Integer, ByVal NewSP As Single) As Boolean
        Dim aID(0) As Integer
        Dim aSP(0) As Single

        aID(0) = LoopID
        aSP(0) = NewSP

        Return ChangeSetpoint(aID, aSP)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern and return rules as ChangeSetpoint, for proportional gain.
    ''' </summary>
    Public Function ChangePGain(ByVal LoopIDs() As Integer, ByVal NewPG() As Single) As Boolean
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddPGainChgRequest(LoopIDs(i), NewPG(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangePGain add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WritePGain() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangePGain WriteIGains - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangePGain(ByVal LoopID As Integer, ByVal NewPG As Single) As Boolean
        Dim aID(0) As Integer
        Dim aPG(0) As Single

        aID(0) = LoopID
        aPG(0) = NewPG

        Return ChangePGain(aID, aPG)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern and return rules as ChangeSetpoint, for integral gain.
    ''' </summary>
    Public Function ChangeIGain(ByVal LoopIDs() As Integer, ByVal NewIG() As Single) As Boolean
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddIGainChgRequest(LoopIDs(i), NewIG(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangePGain add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WriteIGain() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeIGain WriteIGains - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeIGain(ByVal LoopID As Integer, ByVal NewIG As Single) As Boolean
        Dim aID(0) As Integer
        Dim aIG(0) As Single

        aID(0) = LoopID
        aIG(0) = NewIG

        Return ChangeIGain(aID, aIG)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern and return rules as ChangeSetpoint, for derivative gain.
    ''' </summary>
    Public Function ChangeDGain(ByVal LoopIDs() As Integer, ByVal NewDG() As Single) As Boolean
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddDGainChgRequest(LoopIDs(i), NewDG(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangePGain add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WriteDGain() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeDGain WriteDGains - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeDGain(ByVal LoopID As Integer, ByVal NewDG As Single) As Boolean
        Dim aID(0) As Integer
        Dim aDG(0) As Single

        aID(0) = LoopID
        aDG(0) = NewDG

        Return ChangeDGain(aID, aDG)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern and return rules as ChangeSetpoint, for the DB gain value.
    ''' </summary>
    Public Function ChangeDBGain(ByVal LoopIDs() As Integer, ByVal NewDBG() As Single) As Boolean
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddDBGainChgRequest(LoopIDs(i), NewDBG(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeDBGain add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WriteDBGain() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeDBGain WriteDBGains - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeDBGain(ByVal LoopID As Integer, ByVal NewDBG As Single) As Boolean
        Dim aID(0) As Integer
        Dim aDBG(0) As Single

        aID(0) = LoopID
        aDBG(0) = NewDBG

        Return ChangeDBGain(aID, aDBG)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern as ChangeSetpoint, for control mode. Values pass through
    ''' unchanged, so this form can send 2, unlike the single-loop form.
    ''' </summary>
    Public Function ChangeCntrlMode(ByVal LoopIDs() As Integer, ByVal NewCntrlModes() As Single) As Boolean
        '0=manual, 1=local, 2=remote
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddCntrlModeChgRequest(LoopIDs(i), NewCntrlModes(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeCntrlMode add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WriteCntrlMode() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeCntrlMode WriteCntrlModes - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeCntrlMode(ByVal LoopID As Integer, ByVal NewCntrlMode As Single) As Boolean
        Dim aID(0) As Integer
        Dim aCM(0) As Single

        aID(0) = LoopID
        ' Any value at or below 0 becomes 0 and anything above becomes 1, so a requested 2 is sent
        ' as 1.
        If NewCntrlMode <= 0 Then aCM(0) = 0 Else aCM(0) = 1

        Return ChangeCntrlMode(aID, aCM)
    End Function
    ''' <summary>
    ''' Same queue-then-write pattern as ChangeSetpoint, for control direction; values pass through
    ''' unchanged.
    ''' </summary>
    Public Function ChangeDirection(ByVal LoopIDs() As Integer, ByVal NewPrimary() As Single) As Boolean
        '0=inverse, 1=direct
        Dim i As Integer
        Dim OK As Boolean = True

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddPrimaryChgRequest(LoopIDs(i), NewPrimary(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeDirection add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WritePrimary() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangePrimary WritePrimary - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeDirection(ByVal LoopID As Integer, ByVal NewPrimaryVal As Single) As Boolean
        Dim aID(0) As Integer
        Dim aPrim(0) As Single

        aID(0) = LoopID
        ' Same 0/1 collapse as ChangeCntrlMode: 0.4 is sent as 1 and -1 as 0.
        If NewPrimaryVal <= 0 Then aPrim(0) = 0 Else aPrim(0) = 1

        Return ChangeDirection(aID, aPrim)
    End Function
    ''' <summary>
    ''' Three phases: queue on every connection, record the new shutdown state in the Loops table,
    ''' then write to the controllers. A database failure is logged but does not stop the controller
    ''' write. A queueing failure returns False before either later phase runs.
    ''' </summary>
    Public Function ChangeShutdown(ByVal LoopIDs() As Integer, ByVal NewSDs() As Boolean) As Boolean
        Dim i, j As Integer
        Dim OK As Boolean = True
        Dim al As ArrayList

        Try
            For i = 0 To UBound(LoopIDs)
                For Each cn As clsOPCClientConn In moServers.Values
                    cn.AddSDChgRequest(LoopIDs(i), NewSDs(i))
                Next
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeShutdown add reqs - " & ex.ToString)
            End If
            Return False
        End Try

        al = New ArrayList

        Try
            ' Every Loops record is written back, changed or not, so the database cost grows with
            ' the total loop count rather than with the number of loops requested.
            moDB.GetDb(al, False, msDBName, "Loops")
            For i = 0 To al.Count - 1
                Dim tmptpLoops As New DbSetup.Loops
                tmptpLoops = CType(al(i), DbSetup.Loops)
                ' If a loop ID appears more than once in LoopIDs, its last entry in NewSDs wins.
                For j = 0 To UBound(LoopIDs)
                    If tmptpLoops.LoopID = LoopIDs(j) Then
                        tmptpLoops.LoopShutdown = NewSDs(j)
                    End If
                Next
                ' The record is stored back into the list before the update loop below reads from
                ' the list.
                al(i) = tmptpLoops
            Next
            For Each tpLoops As DbSetup.Loops In al : moDB.UpdateDb(tpLoops, msDBName, "Loops") : Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeShutdown UpdateDB - " & ex.ToString)
            End If
        End Try

        Try
            For Each cn As clsOPCClientConn In moServers.Values
                If Not cn.WriteShutdown() Then OK = False
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ChangeShutdown WriteSDs - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    Public Function ChangeShutdown(ByVal LoopID As Integer, ByVal NewSD As Boolean) As Boolean
        Dim aID(0) As Integer
        Dim aSD(0) As Boolean

        aID(0) = LoopID
        aSD(0) = NewSD

        Return ChangeShutdown(aID, aSD)
    End Function
    ''' <summary>
    ''' Finds the equipment row by ID and passes the lock request to the connection for that row's
    ''' OPCServer string. It returns False when moDB is Nothing or no row matches. It also returns
    ''' False when a row matches but no connection exists for its server, because a VB Function that
    ''' ends without Return gives its type's default.
    ''' </summary>
    Public Function LockController(ByVal EqID As Integer, ByVal Lock As Boolean) As Boolean
        If moDB Is Nothing Then
            Return False
        End If
        Dim ctlrServer, EqName As String
        Dim DT As DataTable = New DataTable
        moDB.GetDb(DT, msDBName, "Equipment")
        Dim DR() As DataRow = DT.Select("EquipmentID = '" & EqID & "'")
        If DR.Length > 0 Then
            ctlrServer = DR(0).Item("OPCServer")
            EqName = DR(0).Item("EquipmentName")
            If moServers.ContainsKey(ctlrServer) Then
                Return moServers(ctlrServer).LockController(EqName, Lock)
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Locks each distinct equipment referenced by the Loops table once: EqHash skips repeated IDs,
    ''' so three loops on equipment 4 make one LockController(4) call. It returns False if any lock
    ''' fails; an exception ends the pass, leaving the remaining equipment unlocked.
    ''' </summary>
    Public Function LockAllControllers(ByVal Lock As Boolean) As Boolean
        Dim OK As Boolean = True
        Dim EqID As Integer
        Try
            Dim EqHash As New Dictionary(Of Integer, Integer)
            Dim dt As New DataTable
            moDB.GetDb(False, dt, msDBName, "Loops")
            For Each dr As DataRow In dt.Select("EquipmentID IS NOT NULL And EquipmentID > '0'")
                EqID = CType(dr("EquipmentID"), Integer)
                If Not EqHash.ContainsKey(EqID) Then
                    EqHash.Add(EqID, EqID)
                    If Not LockController(EqID, Lock) Then OK = False
                End If
            Next
            Return OK
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.LockAllControllers - " & ex.ToString)
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces every row of moCurrStat with one default row per Loops record: quality Bad, zero
    ''' values, empty units, mode Off, and the loop's AliasName as its name. UpdateLoopData* fills
    ''' the rows later, so until a good PV arrives a loop stays Bad and DataLogThread skips it.
    ''' </summary>
    Private Sub BuildCurrentStatusTable()
        Dim bHeld As Boolean = False
        Try
            Dim dr As DataRow = Nothing
            Dim newdr As DataRow
            Dim DTLoops As New DataTable
            ' The database read happens before the mutex is taken, so the lock covers only the
            ' in-memory rebuild.
            moDB.GetDb(False, DTLoops, msDBName, "Loops")
            If DTLoops.Columns.Count > 16 Then mbHasNewColumns = True
            Dim DRLoops() As DataRow = DTLoops.Select

            moCSMutex.WaitOne()
            ' bHeld records whether this thread owns the mutex, so the handler releases only an
            ' owned one; releasing a Mutex the thread does not own throws.
            bHeld = True
            moCurrStat.Clear()
            For Each dr In DRLoops
                newdr = moCurrStat.NewRow
                newdr.Item("LoopID") = dr.Item("LoopID")
                newdr.Item("Quality") = "Bad"
                newdr.Item("PV") = 0.0
                newdr.Item("SP") = 0.0
                newdr.Item("Output") = 0.0
                newdr.Item("Units") = ""
                newdr.Item("Mode") = "Off"
                newdr.Item("Loop Name") = dr.Item("AliasName")
                moCurrStat.Rows.Add(newdr)
            Next
            moCSMutex.ReleaseMutex()
            bHeld = False

        Catch ex As Exception
            If bHeld Then moCSMutex.ReleaseMutex()
            ' The error is also shown in a message box, which blocks the calling thread until it
            ' is closed.
            MsgBox(ex.ToString)

            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.BuildCurrentStatusTable - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' For each active loop whose EquipmentID is numeric and above 0, finds the equipment row,
    ''' reuses or creates the connection for its OPCServer string, and registers the loop's tags on
    ''' it. Loops with no equipment row or an empty server string are skipped. The whole pass sits
    ''' in one Try, so an exception on one loop ends setup for every loop after it.
    ''' </summary>
    Private Sub SetupOPCConnections()
        Dim dt As DataTable
        Dim al As ArrayList = Nothing
        Dim tpLoops As DbSetup.Loops
        Dim DRs() As DataRow
        Dim EqID As Integer
        Dim OpcServer As String
        Dim EqName, UCEqName As String
        Dim cnx As clsOPCClientConn

        Try
            dt = New DataTable
            ' Loops is read here as a list of records because the shutdown branch below updates
            ' records directly.
            moDB.GetDb(al, msDBName, "Loops")

            moDB.GetDb(dt, msDBName, "Equipment")
            For Each tpLoops In al
                If Not tpLoops.InActive And IsNumeric(tpLoops.EquipmentID) Then
                    EqID = Convert.ToInt32(tpLoops.EquipmentID.Value)
                    If EqID > 0 Then
                        DRs = dt.Select("EquipmentID = '" & EqID & "'")
                        If DRs.Length > 0 Then
                            OpcServer = DRs(0).Item("OPCServer")
                            EqName = DRs(0).Item("EquipmentName")
                            ' First five characters of the equipment name, upper-cased, for
                            ' comparison with a fixed set of prefixes below.
                            UCEqName = UCase(Left(EqName, 5))
                            If OpcServer <> "" Then
                                ' Loops whose equipment shares an OPCServer string share one
                                ' connection.
                                If moServers.ContainsKey(OpcServer) Then
                                    cnx = moServers(OpcServer)
                                Else
                                    ' One connection serves all equipment that shares an OPCServer
                                    ' string.
                                    cnx = NewServerConn(OpcServer, EqName)
                                    moServers.Add(OpcServer, cnx)
                                    ' Each newly created connection adds a 6-second pause, so
                                    ' setup time grows by 6 seconds per distinct server string.
                                    Threading.Thread.Sleep(6000)
                                End If

                                ' Equipment whose name begins with opc.tcp gets no controller
                                ' group.
                                If Left(EqName, 7) <> "opc.tcp" Then cnx.AddControllerGroup(EqName)

                                ' Characters 5 through 11 of the server string, upper-cased, are
                                ' compared with a fixed code to choose the full tag set.
                                If UCase(Mid(OpcServer, 5, 7)) = "R320TCP" Then
                                    ' The full form registers 14 tags in the same order as
                                    ' parameter indices 0 to 13 decoded by UpdateLoopData: PV, SP,
                                    ' OUT, MODE, UNITS, control mode, totalizer, deadband, P, I,
                                    ' D, setpoint low, setpoint high and Unused1.
                                    cnx.AddLoopToServerGroup(Convert.ToInt32(tpLoops.LoopID), tpLoops.OPCServerTagPV, tpLoops.OPCServerTagSP, tpLoops.OPCServerTagOUT, tpLoops.OPCServerTagMODE, tpLoops.OPCServerTagUNITS, _
                                        tpLoops.OPCServerTagControlMode, tpLoops.OPCServerTagTotalizer, tpLoops.OPCServerTagDeadBand, tpLoops.OPCServerTagProp, tpLoops.OPCServerTagIntegral, tpLoops.OpcServerTagDerivative, tpLoops.OPCServerTagSPL, tpLoops.OPCServerTagSPH, tpLoops.Unused1)
                                ElseIf Left(OpcServer, 8) = "opc.tcp:" And (UCEqName = "BF120" Or UCEqName = "BF320" Or UCEqName = "BF720") Then        ' switching to new Biostat tags
                                    cnx.AddLoopToServerGroup(Convert.ToInt32(tpLoops.LoopID), tpLoops.OPCServerTagPV, tpLoops.OPCServerTagSP, tpLoops.OPCServerTagOUT, tpLoops.OPCServerTagMODE, tpLoops.OPCServerTagUNITS, _
                                        tpLoops.OPCServerTagControlMode, tpLoops.OPCServerTagTotalizer, tpLoops.OPCServerTagDeadBand, tpLoops.OPCServerTagProp, tpLoops.OPCServerTagIntegral, tpLoops.OpcServerTagDerivative, tpLoops.OPCServerTagSPL, tpLoops.OPCServerTagSPH, tpLoops.Unused1)
                                Else
                                    ' The short form registers only the first five tags, matching
                                    ' the five parameter indices UpdateLoopDataNBS decodes.
                                    cnx.AddLoopToServerGroup(Convert.ToInt32(tpLoops.LoopID), tpLoops.OPCServerTagPV, tpLoops.OPCServerTagSP, tpLoops.OPCServerTagOUT, tpLoops.OPCServerTagMODE, tpLoops.OPCServerTagUNITS)
                                End If
                                Dim FullLoopName As String = EqName & "." & tpLoops.LoopName
                                ' Shutdown items are added only when the server string starts with
                                ' a fixed four-character prefix, ignoring case, and the connection
                                ' reports the controller as lockable; a successful add marks the
                                ' loop shutdownable in the Loops table.
                                If UCase(Left(OpcServer, 4)) = "NBS." And cnx.IsControllerLockable(DRs(0).Item("EquipmentName")) Then
                                    If cnx.AddLoopSDItem(Convert.ToInt32(tpLoops.LoopID), FullLoopName) Then
                                        tpLoops.LoopShutdownable = True
                                        moDB.UpdateDb(tpLoops, msDBName, "Loops")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.SetupOPCConnections - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Body of the program thread. It first loads global variables, creating one all-zero record if
    ''' none exists, and static variables, then polls once a second and runs a cycle whenever 10
    ''' seconds have passed. Each cycle snapshots moCurrStat, computes user loops, then evaluates
    ''' SetPt, PGain, IGain, Direction and Mode elements in that order. Writes are sent only when a
    ''' result changes or disagrees with the live value. UserLp runs first so the later passes read
    ''' its fresh values.
    ''' </summary>
    Private Sub ProgramCalculationThread()
        Dim tpProg As DbSetup.Program
        Dim s As Single
        Dim dr As DataRow
        Dim drS() As DataRow
        Dim gv As DbSetup.GlobalVariables

        ' Without a database object the thread ends at once and no program element ever runs.
        If moDB Is Nothing Then Exit Sub
        moDB.GetDb(arrGlobals, msDBName, "GlobalVariables")
        ' GetGlobalVar and SetGlobalVar use only the first global record, so one is created when
        ' the table is empty.
        If arrGlobals.Count = 0 Then
            gv = New DbSetup.GlobalVariables
            gv.Global1 = CType(0.0, Single)
            gv.Global2 = CType(0.0, Single)
            gv.Global3 = CType(0.0, Single)
            gv.Global4 = CType(0.0, Single)
            gv.Global5 = CType(0.0, Single)
            gv.Global6 = CType(0.0, Single)
            gv.Global7 = CType(0.0, Single)
            gv.Global8 = CType(0.0, Single)
            gv.Global9 = CType(0.0, Single)
            gv.Global10 = CType(0.0, Single)
            gv.Global11 = CType(0.0, Single)
            gv.Global12 = CType(0.0, Single)
            gv.Global13 = CType(0.0, Single)
            gv.Global14 = CType(0.0, Single)
            gv.Global15 = CType(0.0, Single)
            gv.Global16 = CType(0.0, Single)
            moDB.AddDb(gv, msDBName, "GlobalVariables")
            ' Reloaded after the add so arrGlobals holds the stored record.
            moDB.GetDb(arrGlobals, msDBName, "GlobalVariables")
        End If
        moDB.GetDb(arrStatics, msDBName, "StaticVariables")

        Do While mbRunProgCalc
            ' Example: last cycle at 12:00:00 and now 12:00:11 gives s = 11, so the anchor moves
            ' to 12:00:10 and cycles stay on a 10-second grid. More than 30 seconds behind, as on
            ' the first pass, the anchor jumps to now instead of running catch-up cycles.
            s = DateDiff(DateInterval.Second, mdLastCalcTime, Date.Now)
            If s >= 10 Then
                If s > 30 Then
                    mdLastCalcTime = Date.Now
                Else
                    mdLastCalcTime = DateAdd(DateInterval.Second, 10, mdLastCalcTime)
                End If
                Try
                    ' Snapshots are rebuilt from nothing each cycle, so a loop missing from
                    ' moCurrStat is missing from them and GetInputValue returns Nothing for it.
                    moSnapPV.Clear()
                    moSnapSP.Clear()
                    moSnapOU.Clear()
                    moSnapIGain.Clear()
                    moSnapPGain.Clear()
                    moSnapControlMode.Clear()
                    moSnapNames.Clear()
                    moSnapPrimary.Clear()

                    Dim DTEFT As New DataTable
                    moDB.GetDb(False, DTEFT, msDBName, "EFT")
                    ' The newest EFT row sets the batch start, and a non-date start counts as now,
                    ' giving an EFT of 0. An empty EFT table throws here; the outer handler logs
                    ' it and the rest of this cycle is skipped.
                    Dim DREFT As DataRow = DTEFT.Rows(DTEFT.Rows.Count - 1)
                    If IsDate(DREFT.Item("StartTime")) Then
                        mdBatchStartTime = DREFT.Item("StartTime")
                    Else
                        mdBatchStartTime = Date.Now
                    End If
                    ' DateDiff gives whole seconds, divided by 3600 for hours: 9000 seconds gives
                    ' 2.5.
                    mfSnapEFT = DateDiff(DateInterval.Second, mdBatchStartTime, Date.Now) / 3600

                    Dim DT As New DataTable
                    moDB.GetDb(False, DT, msDBName, "Loops")
                    Try

                        ' The mutex is held only while rows are copied into the snapshot
                        ' dictionaries.
                        moCSMutex.WaitOne()
                        For Each dr In moCurrStat.Rows
                            If IsNumeric(dr.Item("LoopID")) Then
                                Dim bIsEquipment As Boolean
                                ' A loop whose Loops row has a numeric EquipmentID copies only
                                ' numeric values, so a missing value leaves its key absent. Other
                                ' loops store 0 for any non-numeric value, so their keys are
                                ' always present. Dictionary.Add throws on a repeated LoopID; the
                                ' handler below logs it and the snapshot stays partial.
                                drS = DT.Select("LoopID = '" & dr.Item("LoopID") & "'")
                                If drS.Length > 0 Then
                                    If IsNumeric(drS(0).Item("EquipmentID")) Then
                                        bIsEquipment = True
                                    Else
                                        bIsEquipment = False
                                    End If
                                    If bIsEquipment Then
                                        If IsNumeric(dr.Item("PV")) Then moSnapPV.Add(dr.Item("LoopID"), CType(dr.Item("PV"), Single))
                                        If IsNumeric(dr.Item("SP")) Then moSnapSP.Add(dr.Item("LoopID"), CType(dr.Item("SP"), Single))
                                        If IsNumeric(dr.Item("Proportional")) Then moSnapPGain.Add(dr.Item("LoopID"), CType(dr.Item("Proportional"), Single))
                                        If IsNumeric(dr.Item("Integral")) Then moSnapIGain.Add(dr.Item("LoopID"), CType(dr.Item("Integral"), Single))
                                        If IsNumeric(dr.Item("ControlMode")) Then moSnapControlMode.Add(dr.Item("LoopID"), CType(dr.Item("ControlMode"), Single))
                                        ' Unused1 holds the direction value, which UpdateLoopData
                                        ' stores as 1 or 0, so it feeds moSnapPrimary.
                                        If dr.Item("Unused1") IsNot DBNull.Value Then moSnapPrimary.Add(dr.Item("LoopID"), CType(dr.Item("Unused1"), Single))
                                        If IsNumeric(dr.Item("Output")) Then moSnapOU.Add(dr.Item("LoopID"), CType(dr.Item("Output"), Single))
                                        moSnapNames.Add(dr.Item("LoopID"), CType(dr.Item("Loop Name"), String))
                                    Else
                                        If Not IsNumeric(dr.Item("PV")) Then moSnapPV.Add(dr.Item("LoopID"), 0.0) Else moSnapPV.Add(dr.Item("LoopID"), CType(dr.Item("PV"), Single))
                                        If Not IsNumeric(dr.Item("SP")) Then moSnapSP.Add(dr.Item("LoopID"), 0.0) Else moSnapSP.Add(dr.Item("LoopID"), CType(dr.Item("SP"), Single))
                                        If Not IsNumeric(dr.Item("Proportional")) Then moSnapPGain.Add(dr.Item("LoopID"), 0.0) Else moSnapPGain.Add(dr.Item("LoopID"), CType(dr.Item("Proportional"), Single))
                                        If Not IsNumeric(dr.Item("Integral")) Then moSnapIGain.Add(dr.Item("LoopID"), 0.0) Else moSnapIGain.Add(dr.Item("LoopID"), CType(dr.Item("Integral"), Single))
                                        If Not IsNumeric(dr.Item("ControlMode")) Then moSnapControlMode.Add(dr.Item("LoopID"), 0.0) Else moSnapControlMode.Add(dr.Item("LoopID"), CType(dr.Item("ControlMode"), Single))
                                        If Not IsNumeric(dr.Item("Unused1")) Then moSnapPrimary.Add(dr.Item("LoopID"), 0.0) Else moSnapPrimary.Add(dr.Item("LoopID"), CType(dr.Item("Unused1"), Single))
                                        moSnapNames.Add(dr.Item("LoopID"), CType(dr.Item("Loop Name"), String))
                                    End If
                                End If
                            End If
                        Next
                        moCSMutex.ReleaseMutex()
                    Catch ex As Exception
                        moCSMutex.ReleaseMutex()
                        If Not moErrLog Is Nothing Then
                            moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ProgCalcThread- SnapshotCurrentStatus - " & ex.ToString)
                        End If
                    End Try

                    ' Program records are reloaded every cycle, so edits to the Program table take
                    ' effect on the next cycle.
                    moDB.GetDb(moProgArr, msDBName, "Program")

                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            ' A UserLp element computes a loop's PV instead of reading it from a
                            ' controller.
                            If tpProg.Element = "UserLp" And tpProg.LoopID1.HasValue Then
                                Try
                                    ' The mutex stays held while the element is evaluated, for up
                                    ' to 5 seconds, and UpdateLoopData* and DataLogThread wait
                                    ' meanwhile. The evaluation thread reads only snapshots and
                                    ' never waits on this mutex, so holding it here cannot block
                                    ' the evaluation.
                                    moCSMutex.WaitOne()
                                    drS = moCurrStat.Select("LoopID = '" & tpProg.LoopID1.Value & "'")
                                    ' Exactly one status row must match; no row or several rows
                                    ' skip the element.
                                    If drS.Length = 1 Then
                                        drS(0).BeginEdit()
                                        drS(0).Item("Mode") = "Calc"
                                        If tpProg.Active Then
                                            ' Value is cleared first, so an evaluation that fails
                                            ' or does not finish shows as no value and marks the
                                            ' row Bad.
                                            tpProg.Value = Nothing
                                            moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                            moEvalThread.Start()
                                            ' Join returns after 5 seconds even if evaluation is
                                            ' still running; the cycle then goes on with whatever
                                            ' Value holds at that point.
                                            moEvalThread.Join(5000)
                                            moEvalThread = Nothing
                                            If tpProg.Value.HasValue Then
                                                drS(0).Item("PV") = tpProg.Value.Value
                                                drS(0).Item("Time Stamp") = Date.Now
                                                drS(0).Item("Quality") = "Good"
                                            Else
                                                drS(0).Item("Time Stamp") = Date.Now
                                                drS(0).Item("Quality") = "Bad"
                                            End If
                                            moDB.UpdateDb(tpProg, msDBName, "Program")
                                        Else
                                            drS(0).Item("Time Stamp") = Date.Now
                                            ' An inactive UserLp element marks its loop Stopped
                                            ' and keeps the last PV.
                                            drS(0).Item("Quality") = "Stopped"
                                        End If
                                        drS(0).EndEdit()
                                    End If
                                    moCSMutex.ReleaseMutex()
                                Catch ex As Exception
                                    moCSMutex.ReleaseMutex()
                                    If Not moErrLog Is Nothing Then
                                        moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ProgCalcThread- UpdateUserLoops - " & ex.ToString)
                                    End If
                                End Try
                            End If
                        Next
                        ' Copies each active UserLp result into moSnapPV, so the SetPt, gain,
                        ' direction and mode elements below read this cycle's computed PV instead
                        ' of the value snapshotted before it.
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            If tpProg.Active And tpProg.Element = "UserLp" Then
                                If moSnapPV.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                    If tpProg.Value.HasValue Then moSnapPV(Convert.ToInt32(tpProg.LoopID1.Value)) = tpProg.Value.Value
                                End If
                            End If
                        Next
                    End If

                    Dim newVal As Single
                    Dim newChg, newSnap As Nullable(Of Boolean)
                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            If tpProg.Active And tpProg.Element = "SetPt" Then
                                ' newVal keeps the previous stored result, or 0 if none. A
                                ' setpoint is written when the new result differs from it or from
                                ' the loop's snapshot SP. With previous 37, snapshot 36.5 and
                                ' result 37, the write goes out because the controller no longer
                                ' matches. A loop with no snapshot SP is never written.
                                If tpProg.Value.HasValue Then newVal = tpProg.Value.Value Else newVal = 0.0
                                tpProg.Value = Nothing
                                moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                moEvalThread.Start()
                                moEvalThread.Join(5000)
                                moEvalThread = Nothing
                                If tpProg.Value.HasValue Then
                                    If moSnapSP.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                        newChg = tpProg.Value.Value <> newVal
                                        newSnap = tpProg.Value.Value <> moSnapSP.Item(Convert.ToInt32(tpProg.LoopID1.Value))
                                        If newChg = True Or newSnap = True Then ChangeSetpoint(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                    End If
                                Else
                                    ' When evaluation gives nothing, the previous result is put
                                    ' back, so the next cycle compares against it.
                                    tpProg.Value = newVal
                                End If
                                ' The result, or the restored previous value, is saved every
                                ' cycle.
                                moDB.UpdateDb(tpProg, msDBName, "Program")
                            End If
                        Next
                    End If
                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            ' Same rules as the SetPt pass, compared with the snapshot
                            ' proportional gain.
                            If tpProg.Active And tpProg.Element = "PGain" Then
                                If tpProg.Value.HasValue Then newVal = tpProg.Value.Value Else newVal = 0.0
                                tpProg.Value = Nothing
                                moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                moEvalThread.Start()
                                moEvalThread.Join(5000)
                                moEvalThread = Nothing
                                If tpProg.Value.HasValue Then
                                    If moSnapPGain.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                        newChg = tpProg.Value.Value <> newVal
                                        newSnap = tpProg.Value.Value <> moSnapPGain.Item(Convert.ToInt32(tpProg.LoopID1.Value))
                                        If newChg = True Or newSnap = True Then ChangePGain(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                    End If
                                Else
                                    tpProg.Value = newVal
                                End If
                                moDB.UpdateDb(tpProg, msDBName, "Program")
                            End If
                        Next
                    End If
                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            ' Same rules as the SetPt pass, compared with the snapshot integral
                            ' gain.
                            If tpProg.Active And tpProg.Element = "IGain" Then
                                If tpProg.Value.HasValue Then newVal = tpProg.Value.Value Else newVal = 0.0
                                tpProg.Value = Nothing
                                moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                moEvalThread.Start()
                                moEvalThread.Join(5000)
                                moEvalThread = Nothing
                                If tpProg.Value.HasValue Then
                                    If moSnapIGain.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                        newChg = tpProg.Value.Value <> newVal
                                        newSnap = tpProg.Value.Value <> moSnapIGain.Item(Convert.ToInt32(tpProg.LoopID1.Value))
                                        If newChg = True Or newSnap = True Then ChangeIGain(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                    End If
                                Else
                                    tpProg.Value = newVal
                                End If
                                moDB.UpdateDb(tpProg, msDBName, "Program")
                            End If
                        Next
                    End If
                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            If tpProg.Active And tpProg.Element = "Direction" Then
                                ' Direction and Mode start from -999 when there is no previous
                                ' value, so any first result differs from it and is sent.
                                If tpProg.Value.HasValue Then newVal = tpProg.Value.Value Else newVal = -999
                                tpProg.Value = Nothing
                                moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                moEvalThread.Start()
                                moEvalThread.Join(5000)
                                moEvalThread = Nothing
                                If tpProg.Value.HasValue Then
                                    If moSnapPrimary.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                        newChg = tpProg.Value.Value <> newVal
                                        newSnap = tpProg.Value.Value <> moSnapPrimary.Item(Convert.ToInt32(tpProg.LoopID1.Value))
                                        ' The single-loop ChangeDirection sends 0 for results at
                                        ' or below 0 and 1 for anything above.
                                        If newChg = True Or newSnap = True Then ChangeDirection(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                    End If
                                Else
                                    tpProg.Value = newVal
                                End If
                                moDB.UpdateDb(tpProg, msDBName, "Program")
                            End If
                        Next
                    End If
                    If moProgArr.Count > 0 Then
                        For j As Integer = 0 To moProgArr.Count - 1
                            tpProg = CType(moProgArr(j), DbSetup.Program)
                            If tpProg.Active And tpProg.Element = "Mode" Then
                                If tpProg.Value.HasValue Then newVal = tpProg.Value.Value Else newVal = -999
                                tpProg.Value = Nothing
                                moEvalThread = New Threading.Thread(Sub() EvalProgElement(tpProg))
                                moEvalThread.Start()
                                moEvalThread.Join(5000)
                                moEvalThread = Nothing
                                If tpProg.Value.HasValue Then
                                    If moSnapControlMode.ContainsKey(Convert.ToInt32(tpProg.LoopID1.Value)) Then
                                        ' A zero result is written when it differs from the
                                        ' previous result or the snapshot mode. A nonzero result
                                        ' is written when it differs from the previous result or
                                        ' the snapshot mode is below 1. Result 2, previous 2,
                                        ' snapshot 1 sends nothing; with snapshot 0 it sends a
                                        ' request that the single-loop ChangeCntrlMode turns into
                                        ' 1.
                                        newChg = tpProg.Value.Value = 0
                                        If newChg = True Then
                                            newChg = tpProg.Value.Value <> newVal
                                            newSnap = tpProg.Value.Value <> moSnapControlMode.Item(Convert.ToInt32(tpProg.LoopID1.Value))
                                            If newChg = True Or newSnap = True Then ChangeCntrlMode(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                        Else
                                            newChg = tpProg.Value.Value <> newVal
                                            newChg = moSnapControlMode(Convert.ToInt32(tpProg.LoopID1.Value)) < 1.0 Or newChg
                                            If newChg = True Then ChangeCntrlMode(Convert.ToInt32(tpProg.LoopID1.Value), tpProg.Value.Value)
                                        End If
                                    End If
                                Else
                                    tpProg.Value = newVal
                                End If
                                moDB.UpdateDb(tpProg, msDBName, "Program")
                            End If
                        Next
                    End If
                Catch ex As Exception
                    If Not moErrLog Is Nothing Then
                        moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.ProgramCalculationThread - " & ex.ToString)
                    End If
                End Try
            End If
            ' The thread wakes once a second, so after the run flag clears it ends within about a
            ' second plus any cycle in progress.
            Threading.Thread.Sleep(1000)
        Loop
    End Sub
    ''' <summary>
    ''' Shows a script error on its own thread so the modal box does not hold up evaluation. While a
    ''' box is open, MsgFlag makes later calls return at once, so those messages are not shown.
    ''' </summary>
    Private Sub ShowMsgBox(ByVal Message As String)
        If MsgFlag Then Exit Sub
        MsgFlag = True
        MsgBox(Message, MsgBoxStyle.OkOnly, "BioCommand Script Processor")
        MsgFlag = False
    End Sub

    ''' <summary>
    ''' Thread body for one element: evaluates the element wired to Input1 and stores the result as
    ''' a Single in ProgObj.Value, or Nothing when the chain gives no value. An exception is logged
    ''' and leaves Value as the caller cleared it. ErrorText receives any script error from the
    ''' chain, and is empty when none occurred.
    ''' </summary>
    Private Sub EvalProgElement(ByVal ProgObj As DbSetup.Program)
        Dim temp As Object
        msEvalErrMsg = ""

        Try
            temp = EvaluateProgramElement(ProgObj.Input1.Value)
            If temp Is Nothing Then ProgObj.Value = Nothing Else ProgObj.Value = CType(temp, Single)
        Catch ex As Exception
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.EvalProgElement - " & ex.ToString)
            End If
        End Try
        ProgObj.ErrorText = msEvalErrMsg
    End Sub
    ''' <summary>
    ''' Recursively evaluates the element whose RecordID is InID, following its inputs to other
    ''' elements and reading loop values from the snapshots. Nothing means no value and spreads
    ''' upward: an operation with a Nothing operand returns Nothing. InID 0 means no input is wired.
    ''' Results that would be infinite are replaced by the two constants below. Operands are Object,
    ''' so arithmetic and comparisons are late-bound.
    ''' </summary>
    Private Function EvaluateProgramElement(ByVal InID As Integer) As Object
        ' Values returned in place of positive and negative infinite results.
        Const lcPosDivByZero As Single = 1.0E+15
        Const lcNegDivByZero As Single = -1.0E+15
        Dim Obj1, Obj2, Obj3 As Object
        Dim IPCard As DbSetup.Program
        Dim IP As Integer

        Dim ci As New Globalization.CultureInfo("en-us")

        If InID = 0 Then Return Nothing

        ' A linear scan, repeated for each nested input, so cost grows with the number of program
        ' records and the depth of the chain.
        For IP = 0 To moProgArr.Count - 1
            IPCard = CType(moProgArr(IP), DbSetup.Program)
            If IPCard.RecordID = InID Then
                Select Case IPCard.Element
                    ' Passes through the value of the element it links to.
                    Case "Link"
                        Return EvaluateProgramElement(IPCard.Input1.Value)
                    Case "Input"
                        ' A constant, the batch time or a snapshot loop value, resolved by
                        ' GetInputValue.
                        Return GetInputValue(IPCard.LoopID1, IPCard.Param1)
                    Case "Add"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            Return Obj1 + Obj2
                        End If
                    Case "Sub"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            Return Obj1 - Obj2
                        End If
                    Case "Mult"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            Return Obj1 * Obj2
                        End If
                    Case "Div"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            ' Division by zero: 0/0 gives 0, a positive numerator gives 1.0E+15
                            ' and a negative one -1.0E+15, so 5/0 returns 1.0E+15.
                            If Obj2 = 0 Then
                                If Obj1 = 0 Then Return 0 Else If Obj1 > 0 Then Return lcPosDivByZero Else Return lcNegDivByZero
                            Else
                                Return Obj1 / Obj2
                            End If
                        End If
                    Case "Abs"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            Return Math.Abs(Obj1)
                        End If
                    Case "Exp"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            ' Inputs above 35 return 1.0E+15 instead of e raised to the input.
                            If Obj1 > 35.0 Then Return lcPosDivByZero Else Return Math.Exp(Obj1)
                        End If
                    Case "Inv"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            If Obj1 = 0 Then
                                ' 1/0 gives 1.0E+15.
                                Return lcPosDivByZero
                            Else
                                Return 1.0 / Obj1
                            End If
                        End If
                    Case "Sqrt"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            ' Negative inputs give 0 instead of an error.
                            If Obj1 < 0 Then Return 0.0 Else Return Math.Sqrt(Obj1)
                        End If
                    Case "Log"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            ' Zero or negative inputs give -1.0E+15; others give the natural log.
                            If Obj1 <= 0.0 Then Return lcNegDivByZero Else Return Math.Log(Obj1)
                        End If
                    Case "And"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            ' Logic elements treat any nonzero value as true and return 1.0 or
                            ' 0.0.
                            If Obj1 <> 0 And Obj2 <> 0 Then Return 1.0 Else Return 0.0
                        End If
                    Case "Or"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            If Obj1 <> 0 Or Obj2 <> 0 Then Return 1.0 Else Return 0.0
                        End If
                    Case "Xor"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Or Obj2 Is Nothing Then
                            Return Nothing
                        Else
                            ' 1 only when exactly one input is nonzero: (3, 0) gives 1, while (3,
                            ' 2) and (0, 0) give 0.
                            If Obj1 <> 0 And Obj2 <> 0 Then
                                Return 0.0
                            ElseIf Obj1 = 0.0 And Obj2 = 0.0 Then
                                Return 0.0
                            Else
                                Return 1.0
                            End If
                        End If
                    Case "Not"
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return Nothing
                        Else
                            If Obj1 <> 0 Then
                                Return 0.0
                            Else
                                Return 1.0
                            End If
                        End If
                    Case "If"
                        ' Compares two direct inputs (constants, batch time or loop values, not
                        ' other elements) using the operator in ProgramText; any other operator
                        ' text gives Nothing.
                        Obj1 = GetInputValue(IPCard.LoopID1, IPCard.Param1)
                        Obj2 = GetInputValue(IPCard.LoopID2, IPCard.Param2)
                        If IPCard.ProgramText = ">" Then
                            If Obj1 > Obj2 Then Return 1.0 Else Return 0.0
                        ElseIf IPCard.ProgramText = ">=" Then
                            If Obj1 >= Obj2 Then Return 1.0 Else Return 0.0
                        ElseIf IPCard.ProgramText = "<" Then
                            If Obj1 < Obj2 Then Return 1.0 Else Return 0.0
                        ElseIf IPCard.ProgramText = "<=" Then
                            If Obj1 <= Obj2 Then Return 1.0 Else Return 0.0
                        Else
                            Return Nothing
                        End If
                    Case "Set"
                        ' Chooses between two direct inputs by the element on Input1: nonzero
                        ' picks the first, zero the second, and the chosen one may itself be
                        ' Nothing.
                        Obj1 = GetInputValue(IPCard.LoopID1, IPCard.Param1)
                        Obj2 = GetInputValue(IPCard.LoopID2, IPCard.Param2)
                        Obj3 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj3 Is Nothing Then
                            Return Nothing
                        Else
                            If Obj3 <> 0 Then Return Obj1 Else Return Obj2
                        End If

                    Case "Limit"
                        ' Param1 is the upper bound and Param2 the lower, both parsed as en-US
                        ' numbers: with 100 and 0, an input of 130 gives 100 and -5 gives 0. A
                        ' non-numeric bound gives Nothing.
                        If Not IsNumericUS(IPCard.Param1) Then Return Nothing
                        Obj1 = Convert.ToSingle(IPCard.Param1, ci)
                        If Not IsNumericUS(IPCard.Param2) Then Return Nothing
                        Obj2 = Convert.ToSingle(IPCard.Param2, ci)
                        Obj3 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj3 Is Nothing Then
                            Return Nothing
                        ElseIf Obj3 > Obj1 Then
                            Return Obj1
                        ElseIf Obj3 < Obj2 Then
                            Return Obj2
                        Else
                            Return Obj3
                        End If

                    Case "Total"
                        ' Running total kept in static slot 1 of this element. Each evaluation
                        ' adds Param1 / 6 times the input, so with Param1 = 3 and input 2 each
                        ' cycle adds 1.0. The reset input is evaluated before the main input is
                        ' checked.
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        Obj2 = EvaluateProgramElement(IPCard.Input2.Value)  ' reset input - nonzero resets total to zero
                        If Obj1 Is Nothing Then
                            Return Nothing
                        ElseIf Not IsNumericUS(IPCard.Param1) Then
                            Return Nothing
                        Else
                            Obj3 = Convert.ToSingle(IPCard.Param1, ci)
                            If Not Obj2 Is Nothing Then
                                If Obj2 <> 0 Then
                                    SetStaticVar(Convert.ToInt32(IPCard.RecordID), 1, 0.0)   ' reset total to zero
                                    Return 0.0
                                End If
                            End If
                            Obj3 = Obj3 / 6 * Obj1
                            Obj3 = Obj3 + GetStaticVar(IPCard.RecordID, 1)
                            SetStaticVar(Convert.ToInt32(IPCard.RecordID), 1, CType(Obj3, Single))
                            Return Obj3
                        End If
                    Case "PWM"
                        If Not IsNumericUS(IPCard.Param1) Then Return Nothing
                        ' Pulses on the batch clock: Param1 is the period and Param2 the on time.
                        ' The output is 1 during the first part of each period. With a 10-minute
                        ' period, 2 minutes on and EFT 1.55 hours (5580 s), 5580 mod 600 = 180 s,
                        ' which is past 120, so it returns 0.
                        Obj1 = CInt(Convert.ToSingle(IPCard.Param1, ci) * 60)    ' convert from minutes to seconds
                        If Not IsNumericUS(IPCard.Param2) Then Return Nothing
                        Obj2 = CInt(Convert.ToSingle(IPCard.Param2, ci) * 60)    ' convert from minutes to seconds
                        ' Conversion to Long rounds the batch time to whole seconds before the
                        ' modulo.
                        Obj3 = CType(mfSnapEFT * 3600, Long) Mod Obj1
                        If Obj3 < Obj2 Then
                            Return 1.0
                        Else
                            Return 0.0
                        End If

                    Case "TimePro"
                        ' With the input giving Nothing, including when none is wired, the profile
                        ' runs on batch time itself. Otherwise the profile clock starts at the EFT
                        ' stored in static slot 1. A start recorded at EFT 0 is not above 0, so
                        ' the next positive input records the start again.
                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            Return TimeProValue(IPCard.ProgramText, mfSnapEFT)

                        ElseIf GetStaticVar(IPCard.RecordID, 1) > 0.0 Then
                            ' profile already started - use saved start time
                            Return TimeProValue(IPCard.ProgramText, mfSnapEFT - GetStaticVar(IPCard.RecordID, 1))
                        Else
                            ' start profile when input goes positive
                            If Obj1 > 0 Then
                                SetStaticVar(Convert.ToInt32(IPCard.RecordID), 1, mfSnapEFT)
                                Return TimeProValue(IPCard.ProgramText, mfSnapEFT - GetStaticVar(IPCard.RecordID, 1))
                            Else
                                Return Nothing
                            End If
                        End If

                    ' Runs a user script compiled from ProgramText. Its argument array holds the
                    ' four inputs, with Nothing read as 0, plus EFT; the loop names with their PV,
                    ' SP and output arrays in matching order; this element's 16 statics; the 16
                    ' globals; and the database name. The returned array carries the result in
                    ' item 0 and the new statics and globals in items 1 and 2.
                    Case "VB"
                        Dim obR As Object
                        Dim iv1(4), OS1(15), OS2(15) As Single
                        Dim OSN() As String
                        Dim OSPV(), OSSP(), OSOU() As Single
                        Dim ii As Integer
                        Dim oScriptEng As VBScriptEngine.clsScriptEng
                        Dim oScriptArgs(7) As Object

                        Obj1 = EvaluateProgramElement(IPCard.Input1.Value)
                        If Obj1 Is Nothing Then
                            iv1(0) = 0.0
                        Else
                            iv1(0) = Convert.ToSingle(Obj1, ci)
                        End If
                        Obj1 = EvaluateProgramElement(IPCard.Input2.Value)
                        If Obj1 Is Nothing Then
                            iv1(1) = 0.0
                        Else
                            iv1(1) = Convert.ToSingle(Obj1, ci)
                        End If
                        Obj1 = EvaluateProgramElement(IPCard.Input3.Value)
                        If Obj1 Is Nothing Then
                            iv1(2) = 0.0
                        Else
                            iv1(2) = Convert.ToSingle(Obj1, ci)
                        End If
                        Obj1 = EvaluateProgramElement(IPCard.Input4.Value)
                        If Obj1 Is Nothing Then
                            iv1(3) = 0.0
                        Else
                            iv1(3) = Convert.ToSingle(Obj1, ci)
                        End If
                        ' The fifth input slot is the batch time in hours.
                        iv1(4) = mfSnapEFT

                        ii = 0
                        ' The name, PV, SP and output arrays share one index per loop, in
                        ' moSnapNames key order; a loop missing from a value dictionary gets 0 in
                        ' that array.
                        ReDim OSN(moSnapNames.Count - 1)
                        ReDim OSPV(moSnapNames.Count - 1)
                        ReDim OSSP(moSnapNames.Count - 1)
                        ReDim OSOU(moSnapNames.Count - 1)
                        For Each ilp As Integer In moSnapNames.Keys
                            OSN(ii) = moSnapNames(ilp)
                            If moSnapPV.ContainsKey(ilp) Then
                                OSPV(ii) = CType(moSnapPV.Item(ilp), Single)
                            Else
                                OSPV(ii) = 0.0
                            End If
                            If moSnapSP.ContainsKey(ilp) Then
                                OSSP(ii) = CType(moSnapSP.Item(ilp), Single)
                            Else
                                OSSP(ii) = 0.0
                            End If
                            If moSnapOU.ContainsKey(ilp) Then
                                OSOU(ii) = CType(moSnapOU.Item(ilp), Single)
                            Else
                                OSOU(ii) = 0.0
                            End If
                            ii += 1
                        Next

                        For ii = 0 To 15
                            OS1(ii) = GetStaticVar(IPCard.RecordID, ii + 1)     ' index static array starting at 1 (all other database references start at 1)
                            OS2(ii) = GetGlobalVar(ii + 1)                      ' index global array starting at 1 (all other database references start at 1)
                        Next

                        oScriptArgs(0) = iv1
                        oScriptArgs(1) = OSN
                        oScriptArgs(2) = OSPV
                        oScriptArgs(3) = OSSP
                        oScriptArgs(4) = OSOU
                        oScriptArgs(5) = OS1
                        oScriptArgs(6) = OS2
                        oScriptArgs(7) = msDBName

                        ' A new engine is made for every evaluation, though the compiled assembly
                        ' is reused.
                        oScriptEng = New VBScriptEngine.clsScriptEng
                        oScriptEng.ErrorLogger = moErrLog
                        oScriptEng.ScriptCode = IPCard.ProgramText

                        ' The assembly is cached per element RecordID and rebuilt only when the
                        ' stored text differs, so an unchanged script compiles once. A compile
                        ' result of Nothing is cached as well, and the element returns Nothing
                        ' until its text changes.
                        If moScripts.ContainsKey(InID) = False Then
                            moScripts.Add(InID, IPCard.ProgramText)
                            moAssemblies.Add(InID, oScriptEng.CompileToAssembly)
                        End If
                        If moScripts.Item(InID) <> IPCard.ProgramText Then
                            moScripts.Item(InID) = IPCard.ProgramText
                            moAssemblies.Item(InID) = oScriptEng.CompileToAssembly
                        End If
                        If moAssemblies.ContainsKey(InID) Then
                            If Not moAssemblies.Item(InID) Is Nothing Then
                                obR = oScriptEng.ExecuteAssembly(moAssemblies.Item(InID), oScriptArgs)
                            Else
                                obR = Nothing
                            End If
                        Else
                            obR = Nothing
                        End If

                        oScriptEng.Dispose()
                        oScriptEng = Nothing

                        If Not obR Is Nothing Then
                            ' A result of Nothing with Script Error in item 1 marks a failed
                            ' script: the message goes to a message box and to the element's error
                            ' text, the element gives no value, and statics and globals stay as
                            ' they were.
                            If obR(0) Is Nothing Then
                                If obR(1) = "Script Error" Then
                                    Dim t1 As New Threading.Thread(AddressOf ShowMsgBox)
                                    t1.Start("Script Error: " & obR(2))
                                    msEvalErrMsg = "Script Error: " & obR(2)
                                    Return Nothing
                                End If
                            End If
                            OS1 = CType(obR(1), Single())
                            OS2 = CType(obR(2), Single())

                            ' NaN becomes 0 and infinities become plus or minus 1.0E+15 before
                            ' storing. Each Set call writes a database record, so one script
                            ' evaluation makes 32 writes.
                            For ii = 0 To 15
                                If Single.IsNaN(OS1(ii)) Then
                                    SetStaticVar(Convert.ToInt32(IPCard.RecordID), ii + 1, 0.0)
                                ElseIf Single.IsPositiveInfinity(OS1(ii)) Then
                                    SetStaticVar(Convert.ToInt32(IPCard.RecordID), ii + 1, lcPosDivByZero)
                                ElseIf Single.IsNegativeInfinity(OS1(ii)) Then
                                    SetStaticVar(Convert.ToInt32(IPCard.RecordID), ii + 1, lcNegDivByZero)
                                Else
                                    SetStaticVar(Convert.ToInt32(IPCard.RecordID), ii + 1, CType(OS1(ii), Single))
                                End If

                                If Single.IsNaN(OS2(ii)) Then
                                    SetGlobalVar(ii + 1, 0.0)
                                ElseIf Single.IsPositiveInfinity(OS2(ii)) Then
                                    SetGlobalVar(ii + 1, lcPosDivByZero)
                                ElseIf Single.IsNegativeInfinity(OS2(ii)) Then
                                    SetGlobalVar(ii + 1, lcNegDivByZero)
                                Else
                                    SetGlobalVar(ii + 1, CType(OS2(ii), Single))
                                End If
                            Next

                            Dim tRes As Single
                            ' A result that cannot convert to Single gives 0, after statics and
                            ' globals have already been saved.
                            Try
                                tRes = CType(obR(0), Single)
                            Catch ex As Exception
                                Return 0.0
                            End Try

                            If Single.IsNaN(tRes) Then
                                Return 0.0
                            ElseIf Single.IsPositiveInfinity(tRes) Then
                                Return lcPosDivByZero
                            ElseIf Single.IsNegativeInfinity(tRes) Then
                                Return lcNegDivByZero
                            Else
                                Return CType(tRes, Single)
                            End If
                        End If

                        ' Reached when the script run gave no result array at all.
                        Return Nothing
                End Select
            End If
        Next
        ' No record has RecordID InID, or its Element name matched no case.
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves a direct input. With no loop ID, Param is either EFT or an en-US number, so 12.5
    ''' gives 12.5 and 12,5 gives Nothing. With a loop ID, Param names a snapshot value (PV, SP,
    ''' PGain, IGain, Mode, Direction or Output); a loop missing from that snapshot, or any other
    ''' name, gives Nothing.
    ''' </summary>
    Private Function GetInputValue(ByVal LpID As Nullable(Of Decimal), ByVal Param As String) As Object
        Dim ci As New Globalization.CultureInfo("en-us")
        If LpID Is Nothing Then
            If Param = "EFT" Then
                Return mfSnapEFT
            Else
                If IsNumericUS(Param) Then
                    Return Convert.ToSingle(Param, ci)
                Else
                    Return Nothing
                End If
            End If
        Else
            If Param = "PV" Then
                If moSnapPV.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapPV(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "SP" Then
                If moSnapSP.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapSP(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "PGain" Then
                If moSnapPGain.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapPGain(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "IGain" Then
                If moSnapIGain.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapIGain(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "Mode" Then
                If moSnapControlMode.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapControlMode(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "Direction" Then
                If moSnapPrimary.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapPrimary(Convert.ToInt32(LpID.Value)) Else Return Nothing
            ElseIf Param = "Output" Then
                If moSnapOU.ContainsKey(Convert.ToInt32(LpID.Value)) Then Return moSnapOU(Convert.ToInt32(LpID.Value)) Else Return Nothing
            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads a profile made of the marker TimeProfile plus a tab, then lines of start time, tab,
    ''' value, tab, interpolation keyword and line end. Segments at or before Tm become the last
    ''' known point. At the first later segment: with no earlier point the result is Nothing; Step
    ''' returns the last value; any other keyword interpolates linearly. With (0, 10) and (2, 30)
    ''' and Tm 1 the result is 10 + 20 x 1/2 = 20, or 10 for Step. Past all segments, the last value
    ''' is returned.
    ''' </summary>
    Private Function TimeProValue(ByVal ProgTxt As String, ByVal Tm As Single) As Object
        Dim StP, InterV As String
        Dim SegV As String = ""
        Dim SeLen As String = ""
        Dim StPos As Integer
        Dim piStep, pdFinV As Single
        Dim ci As New Globalization.CultureInfo("en-us")
        Dim pdPrevT As Object = Nothing     ' time
        Dim pdStep As Object = Nothing      ' value

        StP = ProgTxt
        StPos = InStr(StP, "TimeProfile" & vbTab, CompareMethod.Binary)
        If StPos > 0 Then
            ' Drops the first 12 characters, the marker and its tab, so the marker is expected at
            ' the very start of the text.
            StP = Right(StP, Len(StP) - 12)
            StPos = InStr(StP, vbTab, CompareMethod.Binary)
            Do While StPos > 1
                SegV = Left(StP, StPos - 1)
                StP = Right(StP, Len(StP) - StPos)
                StPos = InStr(StP, vbTab, CompareMethod.Binary)
                If StPos > 1 Then
                    SeLen = Left(StP, StPos - 1)
                    StP = Right(StP, Len(StP) - StPos)
                    StPos = InStr(StP, vbLf, CompareMethod.Binary)
                    If StPos > 2 Then
                        ' StPos - 2 also leaves out the one character just before the line feed.
                        InterV = Left(StP, StPos - 2)
                        If IsNumericUS(SegV) And IsNumericUS(SeLen) Then
                            ' SegV is segment start time and SeLen is segment start value
                            If Convert.ToSingle(SegV, ci) > Tm Then
                                ' segment is in future
                                If pdPrevT Is Nothing Then   ' first segment - saved values are in past
                                    Return Nothing
                                ElseIf InterV = "Step" Then
                                    Return pdStep    ' use last value
                                Else
                                    piStep = Convert.ToSingle(SegV, ci)
                                    pdFinV = Convert.ToSingle(SeLen, ci)        ' save until interpolation
                                    Return pdStep + (pdFinV - pdStep) * (Tm - pdPrevT) / (piStep - pdPrevT)
                                    ' linear interpolation from last step
                                End If
                            Else
                                pdPrevT = Convert.ToSingle(SegV, ci)    ' set start values for lineary interplation start point
                                pdStep = Convert.ToSingle(SeLen, ci)
                            End If
                        End If
                        StP = Right(StP, Len(StP) - StPos)
                        StPos = InStr(StP, vbTab, CompareMethod.Binary)
                    End If
                End If
            Loop
            ' Every segment lies at or before Tm, so the last parsed value holds.
            If IsNumericUS(SeLen) And IsNumericUS(SegV) Then Return Convert.ToSingle(SeLen, ci)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads slot Index, 1 to 16, of the first global record; an empty list or an index outside
    ''' that range gives 0.
    ''' </summary>
    Private Function GetGlobalVar(ByVal Index As Integer) As Single
        If arrGlobals.Count < 1 Then Return 0.0
        Dim tpGlobalVar As DbSetup.GlobalVariables = CType(arrGlobals(0), DbSetup.GlobalVariables)
        Select Case Index
            Case 1 : Return tpGlobalVar.Global1.Value
            Case 2 : Return tpGlobalVar.Global2.Value
            Case 3 : Return tpGlobalVar.Global3.Value
            Case 4 : Return tpGlobalVar.Global4.Value
            Case 5 : Return tpGlobalVar.Global5.Value
            Case 6 : Return tpGlobalVar.Global6.Value
            Case 7 : Return tpGlobalVar.Global7.Value
            Case 8 : Return tpGlobalVar.Global8.Value
            Case 9 : Return tpGlobalVar.Global9.Value
            Case 10 : Return tpGlobalVar.Global10.Value
            Case 11 : Return tpGlobalVar.Global11.Value
            Case 12 : Return tpGlobalVar.Global12.Value
            Case 13 : Return tpGlobalVar.Global13.Value
            Case 14 : Return tpGlobalVar.Global14.Value
            Case 15 : Return tpGlobalVar.Global15.Value
            Case 16 : Return tpGlobalVar.Global16.Value
            Case Else
                Return 0.0
        End Select
    End Function
    ''' <summary>
    ''' Sets one slot and writes the whole record back to the database on each call; an empty list
    ''' or an index outside 1 to 16 changes nothing.
    ''' </summary>
    Private Sub SetGlobalVar(ByVal Index As Integer, ByVal NewVal As Single)
        If arrGlobals.Count < 1 Then Exit Sub
        If Index < 1 Or Index > 16 Then Exit Sub
        Dim tpGlobalVar As DbSetup.GlobalVariables = CType(arrGlobals(0), DbSetup.GlobalVariables)
        Select Case Index
            Case 1 : tpGlobalVar.Global1 = NewVal
            Case 2 : tpGlobalVar.Global2 = NewVal
            Case 3 : tpGlobalVar.Global3 = NewVal
            Case 4 : tpGlobalVar.Global4 = NewVal
            Case 5 : tpGlobalVar.Global5 = NewVal
            Case 6 : tpGlobalVar.Global6 = NewVal
            Case 7 : tpGlobalVar.Global7 = NewVal
            Case 8 : tpGlobalVar.Global8 = NewVal
            Case 9 : tpGlobalVar.Global9 = NewVal
            Case 10 : tpGlobalVar.Global10 = NewVal
            Case 11 : tpGlobalVar.Global11 = NewVal
            Case 12 : tpGlobalVar.Global12 = NewVal
            Case 13 : tpGlobalVar.Global13 = NewVal
            Case 14 : tpGlobalVar.Global14 = NewVal
            Case 15 : tpGlobalVar.Global15 = NewVal
            Case 16 : tpGlobalVar.Global16 = NewVal
        End Select
        moDB.UpdateDb(tpGlobalVar, msDBName, "GlobalVariables")
    End Sub
    ''' <summary>
    ''' Finds the static record for an element, creating an all-zero one if none exists. A new
    ''' record is added to the database, the whole list reloaded, and the search run from the end so
    ''' the newest match wins. It returns -1 only when the reload still holds no record for the
    ''' element.
    ''' </summary>
    Private Function GetStaticsRowIndex(ByVal ElementID As Integer) As Integer
        Dim i, rv As Integer
        Dim tmptpStatics As DbSetup.StaticVariables

        rv = -1
        If arrStatics.Count > 0 Then
            For i = 0 To arrStatics.Count - 1
                tmptpStatics = CType(arrStatics(i), DbSetup.StaticVariables)
                If tmptpStatics.ElementID = ElementID Then rv = i : Exit For
            Next
        End If
        If rv >= 0 Then Return rv
        tmptpStatics = New DbSetup.StaticVariables
        tmptpStatics.ElementID = ElementID
        tmptpStatics.Static1 = 0.0
        tmptpStatics.Static2 = 0.0
        tmptpStatics.Static3 = 0.0
        tmptpStatics.Static4 = 0.0
        tmptpStatics.Static5 = 0.0
        tmptpStatics.Static6 = 0.0
        tmptpStatics.Static7 = 0.0
        tmptpStatics.Static8 = 0.0
        tmptpStatics.Static9 = 0.0
        tmptpStatics.Static10 = 0.0
        tmptpStatics.Static11 = 0.0
        tmptpStatics.Static12 = 0.0
        tmptpStatics.Static13 = 0.0
        tmptpStatics.Static14 = 0.0
        tmptpStatics.Static15 = 0.0
        tmptpStatics.Static16 = 0.0
        moDB.AddDb(tmptpStatics, msDBName, "StaticVariables")
        moDB.GetDb(arrStatics, msDBName, "StaticVariables")
        For i = arrStatics.Count - 1 To 0 Step -1
            tmptpStatics = CType(arrStatics(i), DbSetup.StaticVariables)
            If tmptpStatics.ElementID = ElementID Then rv = i : Exit For
        Next
        Return rv
    End Function
    ''' <summary>
    ''' Reading a slot creates the element's record on first use, so the first read for a new
    ''' element writes to the database and returns 0; an index outside 1 to 16 also gives 0.
    ''' </summary>
    Private Function GetStaticVar(ByVal ElementID As Object, ByVal Index As Object) As Single
        Dim RowNdx As Integer
        Dim tpStaticVar As DbSetup.StaticVariables

        RowNdx = GetStaticsRowIndex(ElementID)
        If RowNdx < 0 Then Return 0.0
        tpStaticVar = CType(arrStatics(RowNdx), DbSetup.StaticVariables)
        Select Case Index
            Case 1 : Return tpStaticVar.Static1.Value
            Case 2 : Return tpStaticVar.Static2.Value
            Case 3 : Return tpStaticVar.Static3.Value
            Case 4 : Return tpStaticVar.Static4.Value
            Case 5 : Return tpStaticVar.Static5.Value
            Case 6 : Return tpStaticVar.Static6.Value
            Case 7 : Return tpStaticVar.Static7.Value
            Case 8 : Return tpStaticVar.Static8.Value
            Case 9 : Return tpStaticVar.Static9.Value
            Case 10 : Return tpStaticVar.Static10.Value
            Case 11 : Return tpStaticVar.Static11.Value
            Case 12 : Return tpStaticVar.Static12.Value
            Case 13 : Return tpStaticVar.Static13.Value
            Case 14 : Return tpStaticVar.Static14.Value
            Case 15 : Return tpStaticVar.Static15.Value
            Case 16 : Return tpStaticVar.Static16.Value
            Case Else
                Return 0.0
        End Select
    End Function
    Private Sub SetStaticVar(ByVal ElementID As Integer, ByVal Index As Integer, ByVal NewVal As Single)
        ' The index is checked before the lookup, so an invalid slot never creates a record.
        If Index < 1 Or Index > 16 Then Exit Sub
        Dim RowNdx As Integer
        Dim tpStaticVar As DbSetup.StaticVariables
        RowNdx = GetStaticsRowIndex(ElementID)
        If RowNdx < 0 Then Exit Sub
        tpStaticVar = CType(arrStatics(RowNdx), DbSetup.StaticVariables)
        Select Case Index
            Case 1 : tpStaticVar.Static1 = NewVal
            Case 2 : tpStaticVar.Static2 = NewVal
            Case 3 : tpStaticVar.Static3 = NewVal
            Case 4 : tpStaticVar.Static4 = NewVal
            Case 5 : tpStaticVar.Static5 = NewVal
            Case 6 : tpStaticVar.Static6 = NewVal
            Case 7 : tpStaticVar.Static7 = NewVal
            Case 8 : tpStaticVar.Static8 = NewVal
            Case 9 : tpStaticVar.Static9 = NewVal
            Case 10 : tpStaticVar.Static10 = NewVal
            Case 11 : tpStaticVar.Static11 = NewVal
            Case 12 : tpStaticVar.Static12 = NewVal
            Case 13 : tpStaticVar.Static13 = NewVal
            Case 14 : tpStaticVar.Static14 = NewVal
            Case 15 : tpStaticVar.Static15 = NewVal
            Case 16 : tpStaticVar.Static16 = NewVal
        End Select
        ' Each valid call writes the full record back to the database.
        moDB.UpdateDb(tpStaticVar, msDBName, "StaticVariables")
    End Sub
    ''' <summary>
    ''' Applies one item update to moCurrStat. The handle packs loop and parameter as 100 + 14 x
    ''' LoopID + parameter: handle 201 gives loop 7 (101 \ 14) and parameter 3 (101 mod 14), the
    ''' Mode column. Only the PV item sets the time stamp and Good quality. Updates for a loop
    ''' without exactly one matching row are dropped.
    ''' </summary>
    Friend Sub UpdateLoopData(ByVal ClientHandle As Integer, ByVal Value As Object, ByVal Quality As Short, ByVal TimeStamp As Date)
        If moCSMutex Is Nothing Then Exit Sub
        If moCurrStat Is Nothing Then Exit Sub
        Dim LoopID As Integer = (ClientHandle - 100) \ 14
        Dim Param As Integer = (ClientHandle - 100) Mod 14
        Dim dr() As DataRow
        Try
            moCSMutex.WaitOne()
            dr = moCurrStat.Select("LoopID = '" & LoopID & "'")
            If dr.Length = 1 Then
                dr(0).BeginEdit()
                ' Only quality 192 updates values; other qualities go to the Else branch.
                If Quality = 192 Then
                    Select Case Param
                        Case 0
                            If IsNumeric(Value) Then
                                dr(0).Item("PV") = ConvertObjToSingle(Value)
                                dr(0).Item("Time Stamp") = TimeStamp.ToLocalTime
                                dr(0).Item("Quality") = "Good"
                            End If
                        Case 1 : If IsNumeric(Value) Then dr(0).Item("SP") = ConvertObjToSingle(Value)
                        Case 2 : If IsNumeric(Value) Then dr(0).Item("Output") = ConvertObjToSingle(Value)
                        ' A Nothing mode is stored as an empty string.
                        Case 3 : If Not Value Is Nothing Then dr(0).Item("Mode") = CType(Value, String) Else dr(0).Item("Mode") = ""
                        Case 4 : If Not Value Is Nothing Then dr(0).Item("Units") = CType(Value, String) Else dr(0).Item("Units") = CType(Value, String)
                        Case 5 : If Not Value Is Nothing Then dr(0).Item("ControlMode") = CType(Value, String) Else dr(0).Item("ControlMode") = CType(Value, String)
                        Case 6 : If IsNumeric(Value) Then dr(0).Item("Totalizer") = ConvertObjToSingle(Value)
                        Case 7 : If IsNumeric(Value) Then dr(0).Item("DeadBand") = ConvertObjToSingle(Value)
                        Case 8 : If IsNumeric(Value) Then dr(0).Item("Proportional") = ConvertObjToSingle(Value)
                        Case 9 : If IsNumeric(Value) Then dr(0).Item("Integral") = ConvertObjToSingle(Value)
                        Case 10 : If IsNumeric(Value) Then dr(0).Item("Derivative") = ConvertObjToSingle(Value)
                        Case 11 : If IsNumeric(Value) Then dr(0).Item("SPL") = ConvertObjToSingle(Value)
                        Case 12 : If IsNumeric(Value) Then dr(0).Item("SPH") = ConvertObjToSingle(Value)
                        ' The boolean item is stored as 1 or 0 in Unused1, which the program
                        ' snapshot reads as the loop's direction.
                        Case 13 : If Not Value Is Nothing Then If Value = True Then dr(0).Item("Unused1") = 1 Else dr(0).Item("Unused1") = 0
                    End Select
                Else
                    ' Any other quality marks the row Bad only for the PV item; on other items it
                    ' is ignored.
                    If Param = 0 Then dr(0).Item("Quality") = "Bad"
                End If
                dr(0).EndEdit()
            End If
            moCSMutex.ReleaseMutex()
        Catch ex As Exception
            moCSMutex.ReleaseMutex()
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.UpdateLoopData - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same handling as UpdateLoopData, with five items per loop: handle = 100 + 5 x LoopID +
    ''' parameter, so 137 gives loop 7 and parameter 2, the Output column.
    ''' </summary>
    Friend Sub UpdateLoopDataNBS(ByVal ClientHandle As Integer, ByVal Value As Object, ByVal Quality As Short, ByVal TimeStamp As Date)
        If moCSMutex Is Nothing Then Exit Sub
        If moCurrStat Is Nothing Then Exit Sub
        Dim LoopID As Integer = (ClientHandle - 100) \ 5
        Dim Param As Integer = (ClientHandle - 100) Mod 5
        Dim dr() As DataRow
        Try
            moCSMutex.WaitOne()
            dr = moCurrStat.Select("LoopID = '" & LoopID & "'")
            If dr.Length = 1 Then
                dr(0).BeginEdit()
                If Quality = 192 Then
                    Select Case Param
                        Case 0
                            If IsNumeric(Value) Then
                                dr(0).Item("PV") = ConvertObjToSingle(Value)
                                dr(0).Item("Time Stamp") = TimeStamp.ToLocalTime
                                dr(0).Item("Quality") = "Good"
                            End If
                        Case 1 : If IsNumeric(Value) Then dr(0).Item("SP") = ConvertObjToSingle(Value)
                        Case 2 : If IsNumeric(Value) Then dr(0).Item("Output") = ConvertObjToSingle(Value)
                        Case 3 : If Not Value Is Nothing Then dr(0).Item("Mode") = CType(Value, String) Else dr(0).Item("Mode") = ""
                        Case 4 : If Not Value Is Nothing Then dr(0).Item("Units") = CType(Value, String) Else dr(0).Item("Units") = CType(Value, String)
                    End Select
                Else
                    If Param = 0 Then dr(0).Item("Quality") = "Bad"
                End If
                dr(0).EndEdit()
            End If
            moCSMutex.ReleaseMutex()
        Catch ex As Exception
            moCSMutex.ReleaseMutex()
            If Not moErrLog Is Nothing Then
                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.UpdateLoopData - " & ex.ToString)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Converts a numeric value using moGV's culture, or the current culture without moGV. NaN
    ''' becomes 0, infinities become plus or minus 1.0E+15, and magnitudes below 1.0E-15 become 0,
    ''' so 3.0E-20 is stored as 0. Non-numeric input gives 0.
    ''' </summary>
    Private Function ConvertObjToSingle(ByVal Obj As Object) As Single
        Dim Val As Single
        Dim ci As Globalization.CultureInfo
        If moGV Is Nothing Then
            ci = Globalization.CultureInfo.CurrentCulture
        Else
            ci = moGV.SysCulture
        End If
        If IsNumeric(Obj) Then
            If Not ci Is Nothing Then
                Val = Convert.ToSingle(Obj, ci)
            Else
                Val = Convert.ToSingle(Obj)
            End If
            If Single.IsNaN(Val) Then
                Return 0.0
            ElseIf Single.IsPositiveInfinity(Val) Then
                Return 1.0E+15
            ElseIf Single.IsNegativeInfinity(Val) Then
                Return -1.0E+15
            Else
                If Math.Abs(Val) < 1.0E-15 Then Return 0.0 Else Return Val
            End If
        Else
            Return 0.0
        End If
    End Function
    ''' <summary>
    ''' Body of the data-log thread, one pass every 2 seconds. Each pass first logs, under
    ''' moCSMutex, when the interval has elapsed or a log was requested. It then refreshes each
    ''' connected server and tries to reconnect the others. The thread culture is set to en-US for
    ''' all conversions it makes.
    ''' </summary>
    Private Sub DataLogThread()
        Dim s As Long
        Dim DateTimeAct As Date
        Dim dr As DataRow
        Dim dl As DbSetup.DataLog
        Dim cnx As clsOPCClientConn
        Dim ci As New System.Globalization.CultureInfo("en-US")
        Threading.Thread.CurrentThread.CurrentCulture = ci

        Do While mbRunDataLog
            Try
                ' The mutex is held for the whole log pass, including database inserts, so status
                ' updates wait until the rows are written.
                moCSMutex.WaitOne()
                DateTimeAct = Date.Now
                s = DateDiff(DateInterval.Second, mdLastLogTime, DateTimeAct)
                If s >= miLogInterval Or mbEvLogRequest Then
                    mbEvLogRequest = False
                    For Each dr In moCurrStat.Rows
                        Try
                            ' Only rows with Good quality, a numeric LoopID and PV, and a date
                            ' time stamp are logged. Each row's errors are caught separately, so
                            ' one bad row does not stop the rest, and every row in a pass gets the
                            ' same DateTimeAct.
                            If dr.Item("Quality") = "Good" AndAlso IsNumeric(dr.Item("LoopID")) And IsNumeric(dr.Item("PV")) And IsDate(dr.Item("Time Stamp")) Then
                                dl = New DbSetup.DataLog
                                dl.LoopID = CType(dr.Item("LoopID"), Decimal)
                                dl.Datetime = DateTimeAct
                                dl.PV = CType(dr.Item("PV"), Nullable(Of Single))
                                If IsNumeric(dr.Item("SP")) Then dl.SP = CType(dr.Item("SP"), Nullable(Of Single))
                                If IsNumeric(dr.Item("Output")) Then dl.Output = CType(dr.Item("Output"), Nullable(Of Single))
                                If Not dr.Item("Mode") Is DBNull.Value Then dl.Mode = CType(dr.Item("Mode"), String)
                                If Not dr.Item("Units") Is DBNull.Value Then dl.Units = CType(dr.Item("Units"), String)
                                If Not dr.Item("ControlMode") Is DBNull.Value Then dl.ControlMode = CType(dr.Item("ControlMode"), Nullable(Of Single))
                                If Not dr.Item("Totalizer") Is DBNull.Value Then dl.Totalizer = CType(dr.Item("Totalizer"), Nullable(Of Single))
                                If Not dr.Item("Proportional") Is DBNull.Value Then dl.Proportional = CType(dr.Item("Proportional"), Nullable(Of Single))
                                If Not dr.Item("Integral") Is DBNull.Value Then dl.Integral = CType(dr.Item("Integral"), Nullable(Of Single))
                                If Not dr.Item("Derivative") Is DBNull.Value Then dl.Derivative = CType(dr.Item("Derivative"), Nullable(Of Single))
                                If Not dr.Item("DeadBand") Is DBNull.Value Then dl.Deadband = CType(dr.Item("DeadBand"), Nullable(Of Single))
                                If Not dr.Item("SPL") Is DBNull.Value Then dl.SPL = CType(dr.Item("SPL"), Nullable(Of Single))
                                If Not dr.Item("SPH") Is DBNull.Value Then dl.SPH = CType(dr.Item("SPH"), Nullable(Of Single))
                                moDB.AddDb(dl, msDBName, "DataLog")
                            End If
                        Catch ex As Exception
                            If Not moErrLog Is Nothing Then
                                moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.DataLogThread datalog - " & ex.ToString)
                            End If
                        End Try
                    Next

                    ' With a 60-second interval and the last log at 10:00:00, a pass at 10:01:02
                    ' (s = 62) moves the anchor to 10:01:00, keeping the grid. A pass at 10:03:00
                    ' (s = 180, at least twice the interval) resets it to 10:03:00 instead of
                    ' catching up.
                    If s >= miLogInterval * 2 Then
                        mdLastLogTime = DateTimeAct
                    Else
                        mdLastLogTime = DateAdd(DateInterval.Second, miLogInterval, mdLastLogTime)
                    End If
                End If
                moCSMutex.ReleaseMutex()
            Catch ex As Exception
                moCSMutex.ReleaseMutex()
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.DataLogThread datalog - " & ex.ToString)
                End If
            End Try

            ' refresh opc items 
            Try
                ' Iterates over a copy, so entries can be replaced below while the loop runs.
                For Each kvp As KeyValuePair(Of String, clsOPCClientConn) In New List(Of KeyValuePair(Of String, clsOPCClientConn))(moServers)
                    Dim ctlrName As String = kvp.Key
                    cnx = kvp.Value
                    If cnx.Connected Then
                        cnx.RefreshItems()
                        ' Controller items are refreshed from the database only when moDB is set.
                        If Not moDB Is Nothing Then cnx.RefreshControllerItems(moDB, msDBName)
                    Else
                        ' A disconnected server is disposed, and a new connection is tried with
                        ' its dictionary key. A successful reconnect runs a full Rebuild of
                        ' tables, connections and threads on its own thread, and this thread ends.
                        cnx.Dispose()
                        cnx = NewServerConn(ctlrName, cnx.ServerName)
                        moServers(ctlrName) = cnx
                        ' A replacement that is still disconnected stays in the dictionary and is
                        ' tried again on the next pass, 2 seconds later.
                        If cnx.Connected Then
                            Dim tRebuild As New Threading.Thread(AddressOf Rebuild)
                            tRebuild.Start()
                            ' This thread ends right after starting Rebuild, which lets Rebuild's
                            ' Join on the data-log thread complete before new threads start.
                            Exit Sub
                        End If
                    End If
                Next
            Catch ex As Exception
                If Not moErrLog Is Nothing Then
                    moErrLog.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Critical, NbsEventLogger.NBSEventLogger.LogTargets.LogAndSend, "Error in BatchDataLogger.DataLogThread RefreshOPC - " & ex.ToString)
                End If
            End Try
            Threading.Thread.Sleep(2000)
        Loop
    End Sub
    ''' <summary>
    ''' Public entry for ReleaseOverrides; it runs on the caller's thread and can take about 90
    ''' seconds.
    ''' </summary>
    Public Sub ReleaseSupvControl()
        ReleaseOverrides()
    End Sub
    ''' <summary>
    ''' Hands loops back from program control. It stops the program thread so no further writes go
    ''' out, unlocks every controller, then clears shutdown on loops whose Mode starts with Shut,
    ''' retrying up to 18 times 5 seconds apart, about 90 seconds in all. A progress dialog shows
    ''' while loops remain, and a message box reports any still shut after the last try.
    ''' </summary>
    Private Sub ReleaseOverrides()
        Dim dlg As New frmProgress
        mbRunProgCalc = False
        If Not mtProgramThread Is Nothing Then
            mtProgramThread.Join(5000)
            mtProgramThread = Nothing
        End If
        mtProgramThread = Nothing

        If Not moServers Is Nothing Then
            For Each cnx As clsOPCClientConn In moServers.Values
                cnx.UnlockAllControllers()
            Next
        End If

        Dim trys As Integer = 0
        Dim pass As Boolean = False
        Do While trys < 18 And Not pass
            pass = True
            ' IDs are collected under the mutex, which is released before ChangeShutdown does
            ' database and controller work; that leaves UpdateLoopData free to record the new
            ' modes that the next try checks.
            Dim ToRelease As New List(Of Integer)
            moCSMutex.WaitOne()
            Try
                For Each r As DataRow In moCurrStat.Rows
                    Dim cModeStr As String = r.Item("Mode")
                    Dim LoopID As Integer = r.Item("LoopID")
                    If Left(cModeStr, 4) = "Shut" Then
                        pass = False
                        ToRelease.Add(LoopID)
                    End If
                Next
            Finally
                moCSMutex.ReleaseMutex()
            End Try
            For Each LoopID As Integer In ToRelease
                ChangeShutdown(LoopID, False)
            Next
            If pass = False Then
                dlg.Show()
                dlg.BringToFront()
                dlg.Refresh()
                dlg.Label1.Refresh()
            End If
            trys += 1
            ' The 5-second pause follows every try, including the one that finds no loop left.
            Threading.Thread.Sleep(5000)
        Loop
        dlg.Close()

        If Not pass Then
            MsgBox("A problem occurred releasing some shutdown loops.", MsgBoxStyle.OkOnly, "BioCommand Loops Release")
        End If
    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Stops work in the same order as Rebuild: release thread, program thread, data-log
        ' thread, then connections. The same steps run whether disposing is True or False, and
        ' disposedValue makes later calls do nothing.
        If Not Me.disposedValue Then
            If Not mtReleaseThread Is Nothing Then
                mtReleaseThread.Join(60000)
                mtReleaseThread = Nothing
            End If
            mbRunProgCalc = False
            If Not mtProgramThread Is Nothing Then
                mtProgramThread.Join(5000)
                mtProgramThread = Nothing
            End If
            mbRunDataLog = False
            If Not mtDataLogThread Is Nothing Then
                mtDataLogThread.Join(5000)
                mtDataLogThread = Nothing
            End If
            If Not moServers Is Nothing Then
                For Each cnx As clsOPCClientConn In moServers.Values
                    cnx.Dispose()
                Next
                ' Afterwards moServers and moDB are Nothing; LockController then returns False at
                ' its first check.
                moServers = Nothing
                moDB = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' True when the text parses as a Single in en-US with the Float style. 1.5, -2e3 and
    ''' surrounding spaces pass, while 1,5 and 1,000 fail because thousands separators are not
    ''' allowed.
    ''' </summary>
    Private Function IsNumericUS(ByVal InpStr As String) As Boolean
        Dim ci As New Globalization.CultureInfo("en-us")
        Dim sng As Single
        Return Single.TryParse(InpStr, Globalization.NumberStyles.Float, ci, sng)
    End Function

    Private Function NewServerConn(ByVal OpcServer As String, ByVal EqName As String) As clsOPCClientConn
        ' The connection kind follows the OPCServer string. An "opc.tcp" address passes the
        ' equipment name. Otherwise "host\server" is split at the first backslash, and a string
        ' without a host part connects as LOCAL. For example, "PC1\Srv.1" gives host "PC1" and
        ' server "Srv.1".
        If Left(OpcServer, 7) = "opc.tcp" Then Return New clsOPCClientConn(OpcServer, msDBName, Me, EqName, moDB)
        ' A backslash at the first position does not count as a host separator, so \Srv connects
        ' as LOCAL with the whole string as the server name.
        Dim colpos As Integer = InStr(OpcServer, "\")
        If colpos > 1 Then Return New clsOPCClientConn(Left(OpcServer, colpos - 1), Right(OpcServer, Len(OpcServer) - colpos), msDBName, Me)
        Return New clsOPCClientConn("LOCAL", OpcServer, msDBName, Me)
    End Function

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

End Class
