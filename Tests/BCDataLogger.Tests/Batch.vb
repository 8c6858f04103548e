Imports SimulatedPlant

''' <summary>
''' A running batch made for a test, through DbSetup and the SQL Server stand-in (started beforehand), on the simulated
''' plant: equipment BF_1 on the DA server (NBS.R320TCP.1), BF_2 on the UA server, BF_9 on a UA url no server
''' answers, BF320 a controller that is its own UA server; loops 1 BF_1.Temp (initial setpoint 37), 2 BF_1.pH,
''' 3 BF_2.Temp, 4 BF_9.Temp, 5 to 7 calculated loops, 8 BF320.Loop1 (its Temp).
''' Start() runs the logger on it as the program's start does.
''' </summary>
Friend Class Batch
    Implements IDisposable

    Public Shared ReadOnly Setup As New DbSetup.DatabaseSetup(New NbsEventLogger.NBSEventLogger("C:/BioCommand/LoggerTests.log", "Error", True))
    Public ReadOnly Name As String = "Logger" & Date.Now.ToString("HHmmssfff")
    Public ReadOnly Status As New DataTable
    Public ReadOnly Log As String = Path.GetFullPath("C:/BioCommand/" & Name & ".log")
    Public Logger As clsBatchDataLogger
    Private ReadOnly msList As String = Path.Combine(Application.StartupPath, "NBSServerList.txt")
    Private ReadOnly mbPlaced As Boolean

    Public Sub New(Optional ByVal program() As DbSetup.Program = Nothing)
        ' BCDataLogger reads NBSServerList.txt beside the program, here the test runner: it is put there for the run.
        mbPlaced = Not File.Exists(msList)
        If mbPlaced Then File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Batch).Assembly.Location), "NBSServerList.txt"), msList)
        Dim list As New SelLoops.UASvrList("C:\BioCommand\OPCUASvrList.xml")
        list.AddSvr(New SelLoops.UASettingsParameters With {.EqpName = "BF_2", .EndPointUrl = "opc.tcp://localhost:4840", .SecurityPolicy = "None", .MsgSecurityMode = "None", .AuthAnonymous = True})
        list.AddSvr(New SelLoops.UASettingsParameters With {.EqpName = "BF_9", .EndPointUrl = "opc.tcp://localhost:4999", .SecurityPolicy = "None", .MsgSecurityMode = "None", .AuthAnonymous = True})

        Plant.Reload()
        Item("BF_1.Temp.Units").ItemValue = "degC"
        Item("BF_2.Temp.Units").ItemValue = "degC"
        Item("BF320.Loop1.Units").ItemValue = "degC"
        For Each pv As String In {"BF_1.Temp", "BF_1.pH", "BF_2.Temp", "BF320.Loop1"}
            Plant.Write(pv & ".SP", 30.5)
            Item(pv & ".PV").ItemValue = 30.5
        Next

        Setup.CreateDb(Name, "Batch")
        Setup.AddDb(New DbSetup.Batch With {.BatchName = Name, .Description = "", .Owner = "test", .DataLogInterval = 4, .DateTime = Date.Now}, Name, "Batch")
        Setup.AddDb(New DbSetup.EFT With {.StartTime = Date.Now.AddHours(-1), .EndTime = #1/1/1800#}, Name, "EFT")
        For Each eq As String() In {({"BF_1", "NBS.R320TCP.1"}), ({"BF_2", "opc.tcp://localhost:4840"}), ({"BF_9", "opc.tcp://localhost:4999"}), ({"BF320", "opc.tcp://127.0.0.1:4840/"})}
            Setup.AddDb(New DbSetup.Equipment With {.EquipmentName = eq(0), .OPCServerName = eq(1), .Description = "", .UserName = "test"}, Name, "Equipment")
        Next
        AddLoop("BF_1", "Temp", 1, 37)
        AddLoop("BF_1", "pH", 1, Nothing)
        AddLoop("BF_2", "Temp", 2, Nothing)
        AddLoop("BF_9", "Temp", 3, Nothing)
        For Each calc As String In {"Calc1", "Calc2", "Calc3"}
            Setup.AddDb(New DbSetup.Loops With {.LoopName = calc, .AliasName = calc, .UserName = "test"}, Name, "Loops")
        Next
        AddLoop("BF320", "Loop1", 4, Nothing, "ControlMode", "ControlModeEnum", "Primary1")
        If program IsNot Nothing Then
            For Each p As DbSetup.Program In program
                Setup.AddDb(p, Name, "Program")
            Next
        End If
    End Sub

    ''' <summary>A loop with the items frmSelLoops gives a controller loop (mode, control mode and direction as it names them).</summary>
    Private Sub AddLoop(ByVal eq As String, ByVal lp As String, ByVal eqID As Decimal, ByVal initial As Single?,
                        Optional ByVal mode As String = "Mode", Optional ByVal cm As String = "CtrlMode", Optional ByVal primary As String = "Primary")
        Dim t As String = eq & "." & lp & "."
        Setup.AddDb(New DbSetup.Loops With {.LoopName = lp, .AliasName = eq & " " & lp, .UserName = "test", .EquipmentID = eqID, .InitialSetpoint = initial,
            .OPCServerTagPV = t & "PV", .OPCServerTagSP = t & "SP", .OPCServerTagOUT = t & "OU", .OPCServerTagMODE = t & mode, .OPCServerTagUNITS = t & "Units",
            .OPCServerTagProp = t & "PGain", .OPCServerTagIntegral = t & "IGain", .OpcServerTagDerivative = t & "DGain", .OPCServerTagDeadBand = t & "DeadBand",
            .OPCServerTagTotalizer = t & "Total", .OPCServerTagControlMode = t & cm, .OPCServerTagSPL = t & "SPLowLim", .OPCServerTagSPH = t & "SPHighLim",
            .Unused1 = t & primary}, Name, "Loops")
    End Sub

    ''' <summary>Starts logging the batch as the program's start does (`run`).</summary>
    Public Sub Start()
        Setup.CreateCurrentStatusDT(Status)
        Logger = New clsBatchDataLogger(Name, Status, New NbsEventLogger.NBSEventLogger(Log, "Error", True), New GlobalVariables.GlobalVar)
    End Sub

    Public Shared Function Item(ByVal id As String) As TCPModbus.clsNBSOPCItem
        Return Plant.Find(id)
    End Function

    ''' <summary>A copy of the loop's current-status row.</summary>
    Public Function Row(ByVal loopID As Integer) As Object()
        SyncLock Status
            Return Status.Select("LoopID = " & loopID)(0).ItemArray
        End SyncLock
    End Function

    Public Function Value(ByVal loopID As Integer, ByVal column As String) As Object
        Return Row(loopID)(Status.Columns(column).Ordinal)
    End Function

    Public Function Rows(ByVal table As String) As DataRow()
        Dim dt As New DataTable
        Setup.GetDb(dt, Name, table)
        Return dt.Select()
    End Function

    ''' <summary>Waits until the condition holds (an exception counts as not yet); fails after the time.</summary>
    Public Shared Sub Until(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 40)
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do
            Try
                If cond() Then Return
            Catch
            End Try
            If Date.Now > limit Then Throw New TimeoutException("not reached in " & seconds & " s")
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Logger IsNot Nothing Then Logger.Dispose()
        If mbPlaced Then File.Delete(msList)
    End Sub
End Class
