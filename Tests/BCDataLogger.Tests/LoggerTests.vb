Imports SimulatedPlant

''' <summary>
''' The logger's jobs on a running batch (Batch.vb), through clsBatchDataLogger as the program's start runs it, with
''' the simulated DA and UA servers and the SQL Server stand-in.
''' </summary>
Public Class LoggerTests

    ''' <summary>
    ''' Loop IDs follow the order Batch adds loops: 1 and 2 on BF_1, 3 on BF_2, 4 on BF_9, 5 to 7
    ''' calculated, 8 on BF320.
    ''' </summary>
    <Fact>
    Public Sub LogsEachLoopFromItsServerAtTheBatchInterval()
        Using b As New Batch()
            ' Written before Start, so the first DataLog rows of loop 8 already carry this gain
            ' and dead band, which the DataLog check below looks for.
            Plant.Write("BF320.Loop1.PGain", 1.5)
            Plant.Write("BF320.Loop1.DeadBand", 0.25)
            ' Loop 2's units item is left empty, yet the test still expects loop 2 rows in
            ' DataLog.
            Batch.Item("BF_1.pH.Units").ItemValue = Nothing
            b.Start()
            ' Until counts an exception as not yet, so calls made before Start has filled Status
            ' with a row for each loop are simply retried.
            Batch.Until(Function() b.Value(1, "Quality") = "Good" And b.Value(3, "Quality") = "Good" And b.Value(8, "Quality") = "Good")
            ' DA loop (14 items), UA loop (5 items) and the UA controller's loop (14 items) each get their own server values.
            For Each lp As Integer In {1, 3, 8}
                ' The Batch constructor wrote 30.5 to every SP and PV item, and the ! suffix makes
                ' the expected value a Single.
                Assert.Equal(30.5!, b.Value(lp, "PV"))
                Assert.Equal(30.5!, b.Value(lp, "SP"))
                Assert.Equal("Auto", b.Value(lp, "Mode"))
                Assert.Equal("degC", b.Value(lp, "Units"))
            Next
            ' Loop 4 is BF_9, whose UA url has no server behind it, so its quality never becomes
            ' Good.
            Assert.Equal("Bad", b.Value(4, "Quality"))

            ' The batch's DataLogInterval is 4, so four rows of loop 1 take roughly 12 s or more.
            Batch.Until(Function() b.Rows("DataLog").Count(Function(r) r("LoopID") = 1) >= 4)
            Dim times As Date() = b.Rows("DataLog").Where(Function(r) r("LoopID") = 1).Select(Function(r) CDate(r("Datetime"))).OrderBy(Function(t) t).ToArray()
            ' The first sample is left out of the average: rows at 0, 4, 8 and 12 s give (12 - 4)
            ' / 2 = 4 s. At least three rows are needed, which the wait above ensures.
            Dim gap As Double = (times.Last() - times(1)).TotalSeconds / (times.Length - 2)
            Assert.InRange(gap, 3.0, 5.5)
            Assert.Contains(b.Rows("DataLog"), Function(r) r("LoopID") = 2)
            Assert.Contains(b.Rows("DataLog"), Function(r) r("LoopID") = 3 AndAlso r("PV") = 30.5)
            Assert.Contains(b.Rows("DataLog"), Function(r) r("LoopID") = 8 AndAlso r("PV") = 30.5 AndAlso r("Mode") = "Auto" AndAlso r("ControlMode") = 1 AndAlso
                                                           r("Proportional") = 1.5 AndAlso r("DeadBand") = 0.25 AndAlso r("SPH") = 100)
            ' A loop whose server never answers gets no DataLog rows at all.
            Assert.DoesNotContain(b.Rows("DataLog"), Function(r) r("LoopID") = 4)
        End Using
    End Sub

    <Fact>
    Public Sub SupervisoryWritesReachTheServersAndComeBack()
        Using b As New Batch()
            b.Start()
            ' Only loop 1 has an initial setpoint (37), and it replaces the 30.5 written by the
            ' Batch constructor.
            b.Logger.SendInitialSetpoints()
            Assert.Equal(37.0, Batch.Item("BF_1.Temp.SP").ItemValue)

            ' The UA connections, where loop 1 has no shutdown item, take no request and report no failure.
            Assert.True(b.Logger.ChangeShutdown(1, True))
            Assert.True(CBool(Batch.Item("BF_1.Temp.Shutdown").ItemValue))
            ' The shutdown flag is stored in the loop's row of the batch's Loops table as well as
            ' on the item.
            Assert.True(b.Rows("Loops").Single(Function(r) r("LoopID") = 1)("LoopShutdown"))
            ' The UA connection must still write setpoints after it.
            Assert.True(b.Logger.ChangeSetpoint(3, 25))
            Assert.Equal(25.0, Batch.Item("BF_2.Temp.SP").ItemValue)
            ' Loop 1 is on the DA server, so these writes go through that connection.
            b.Logger.ChangePGain(1, 2.5)
            b.Logger.ChangeCntrlMode(1, 0)
            b.Logger.ChangeDirection(1, 1)
            Assert.Equal(2.5, Batch.Item("BF_1.Temp.PGain").ItemValue)
            ' The control mode item reads back as a Short, hence 0S.
            Assert.Equal(0S, Batch.Item("BF_1.Temp.CtrlMode").ItemValue)
            ' ChangeDirection writes the item that AddLoop stored in Unused1 (Primary for BF_1).
            Assert.True(CBool(Batch.Item("BF_1.Temp.Primary").ItemValue))

            ' The Status table follows the servers, with the direction showing up in its Unused1
            ' column.
            Batch.Until(Function() b.Value(1, "SP") = 37 And b.Value(3, "SP") = 25 And b.Value(1, "Proportional") = 2.5 And
                                  b.Value(1, "ControlMode") = 0 And b.Value(1, "Unused1") = 1)

            ' The UA controller's loop: each write reaches its item.
            b.Logger.ChangeSetpoint(8, 28)
            b.Logger.ChangePGain(8, 3.5)
            b.Logger.ChangeDBGain(8, 0.5)
            b.Logger.ChangeCntrlMode(8, 0)
            b.Logger.ChangeDirection(8, 1)
            ' BF320 uses the item names given to AddLoop (ControlModeEnum, Primary1), so these
            ' values prove the logger takes item names from the Loops row.
            Assert.Equal({28.0, 3.5, 0.5, 0S, True}, {Batch.Item("BF320.Loop1.SP").ItemValue, Batch.Item("BF320.Loop1.PGain").ItemValue,
                         Batch.Item("BF320.Loop1.DeadBand").ItemValue, Batch.Item("BF320.Loop1.ControlModeEnum").ItemValue, Batch.Item("BF320.Loop1.Primary1").ItemValue})
        End Using
    End Sub

    <Fact>
    Public Sub RunsTheBatchProgramEachCycle()
        ' 1 PV of loop 1; 2 constant 2; 3 = 1 * 2; 4 limit 3 to [0, 50]; 5 UserLp Calc1 = 4; 6 totaliser of 2 at rate 3
        ' (adds 1 a cycle); 7 UserLp Calc2 = 6; 8 script: Input1 + count of runs; 9 SetPt of loop 2 = 8;
        ' 10 script that does not compile; 11 UserLp Calc3 = 10; 12 PWM with a period of 0, whose Mod divides by zero;
        ' 13 PGain of loop 3 = 12.
        Using b As New Batch({P("Input", 1, "PV", "", 0, 0), P("Input", Nothing, "2", "", 0, 0), P("Mult", Nothing, "", "", 1, 2), P("Limit", Nothing, "50", "0", 3, 0),
                              P("UserLp", 5, "", "", 4, 0), P("Total", Nothing, "3", "", 2, 0), P("UserLp", 6, "", "", 6, 0),
                              P("VB", Nothing, "", "", 2, 0, "Statics(0) += 1 : Return Inputs(0) + Statics(0)"), P("SetPt", 2, "", "", 8, 0),
                              P("VB", Nothing, "", "", 0, 0, "Return Inputs(0) +"), P("UserLp", 7, "", "", 10, 0), P("PWM", Nothing, "0", "0", 0, 0),
                              P("PGain", 3, "", "", 12, 0)})
            b.Start()
            ' Calc1 is loop 5: PV 30.5 × 2 = 61, which the limit element clips to 50.
            Batch.Until(Function() b.Value(5, "PV") = 50 And b.Value(6, "PV") >= 2)
            Assert.Equal("Calc", b.Value(5, "Mode"))
            Assert.Equal("Good", b.Value(5, "Quality"))
            Dim total As Single = b.Value(6, "PV")
            ' Each cycle the totaliser adds one, so the value read here must grow by exactly one.
            Batch.Until(Function() b.Value(6, "PV") = total + 1, 20)
            ' The script returns constant 2 plus its run count, and SetPt writes that to loop 2,
            ' which is BF_1.pH.
            Batch.Until(Function() Batch.Item("BF_1.pH.SP").ItemValue = total + 3, 20)
            ' Calc3 is fed by the script that does not compile, so it stays in Calc mode with Bad
            ' quality.
            Assert.Equal({"Calc", "Bad"}, {b.Value(7, "Mode"), b.Value(7, "Quality")})
            Assert.Contains("Script does not compile", File.ReadAllText(b.Log))
            Assert.Contains("Error in BatchDataLogger.EvalProgElement - System.DivideByZeroException", File.ReadAllText(b.Log))
        End Using
    End Sub

    <Fact>
    Public Sub AScriptThatThrowsAnswersScriptErrorWithItsMessage()
        ' CInt(Inputs(1)) is 0, so the integer division throws inside the compiled script.
        Dim eng As New VBScriptEngine.clsScriptEng With {.ScriptCode = "Return Inputs(0) \ CInt(Inputs(1))"}
        Dim r() As Object = eng.ExecuteAssembly(eng.CompileToAssembly(), {New Single() {1, 0, 0, 0, 0}, New String() {}, New Single() {},
                                                New Single() {}, New Single() {}, New Single(15) {}, New Single(15) {}, "DB"})
        ' The result array holds no value, the error label, and the exception message, in that
        ' order.
        Assert.Null(r(0))
        Assert.Equal("Script Error", r(1))
        Assert.Contains("divide by zero", CStr(r(2)))
    End Sub

    ''' <summary>A Program element; an input of 0 is unconnected.</summary>
    Private Shared Function P(el As String, lp As Decimal?, p1 As String, p2 As String, in1 As Integer, in2 As Integer, Optional text As String = "") As DbSetup.Program
        ' Input numbers point to elements by their 1-based place in the list passed to Batch.
        ' Input3 and Input4 stay unconnected.
        Return New DbSetup.Program With {.ProgramViewName = "Main", .Element = el, .LoopID1 = lp, .Param1 = p1, .Param2 = p2, .Input1 = in1, .Input2 = in2,
                                         .Input3 = 0, .Input4 = 0, .Active = True, .ProgramText = text, .Comments = "", .ErrorText = ""}
    End Function

    <Fact>
    Public Sub LocksReleasesAndReadsTheControllers()
        Using b As New Batch()
            b.Start()
            Assert.True(b.Logger.LockController(1, True))
            Assert.True(CBool(Batch.Item("BF_1.Lock").ItemValue))
            ' The argument is an equipment ID, not a loop ID: 4 is BF320, the ID AddLoop gave loop
            ' 8.
            Assert.True(b.Logger.LockController(4, True))
            Assert.True(CBool(Batch.Item("BF320.OITLocked").ItemValue))
            ' Each connection writes its own controllers' rows: BF_1 (DA), BF_2 and BF320 (UA) in their own refreshes.
            Batch.Until(Function() b.Rows("Equipment")(0)("Locked") = True AndAlso b.Rows("Equipment")(1)("Name").ToString() <> "" AndAlso b.Rows("Equipment")(3)("Locked") = True)
            ' Equipment rows follow the order Batch added them: BF_1, BF_2, BF_9, BF320. BF_9 is
            ' skipped because nothing answers there.
            Dim eq As DataRow() = b.Rows("Equipment")
            For Each i As Integer In {0, 3}
                Assert.Equal({"True", eq(i)("EquipmentName"), "1.0", "1.0", "Simulated"}, {eq(i)("DeviceLockable").ToString(), eq(i)("Name"), eq(i)("SoftVer"), eq(i)("CtrlVer"), eq(i)("Type")})
            Next
            Assert.Equal({"BF_2", "1.0"}, {eq(1)("Name"), eq(1)("SoftVer")})

            ' This clears the locks on both the DA and the UA controllers.
            b.Logger.LockAllControllers(False)
            Assert.False(CBool(Batch.Item("BF_1.Lock").ItemValue))
            Assert.False(CBool(Batch.Item("BF320.OITLocked").ItemValue))
            b.Logger.LockController(1, True)
            ' Releasing supervisory control also drops the lock that was just set on BF_1.
            b.Logger.ReleaseSupvControl()
            Assert.False(CBool(Batch.Item("BF_1.Lock").ItemValue))
        End Using
    End Sub

End Class
