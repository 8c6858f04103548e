''' <summary>
''' The program's start: creates the project's classes for one command and its arguments, hands them
''' what they need and shows or prints their result.
''' </summary>
Public Module Start

    Public ReadOnly Usage As String = String.Join(vbCrLf, New String() {
        "usage: Start COMMAND [ARGUMENTS]",
        "  createdb NAME            create a database and its tables (RecipeDatabase, or a batch database)",
        "  listdb                   list the databases",
        "  backup NAME FOLDER       back up a database into FOLDER",
        "  restore NAME FOLDER      restore a database from FOLDER",
        "  deletedb NAME            delete a database",
        "  deletebatch NAME         delete a batch database",
        "  repair NAME              troubleshoot and upgrade a database",
        "  trend NAME Batch|Recipe [TRENDID]  open the trend of a batch database or recipe: view TRENDID, or a new view",
        "  loops NAME Batch|Recipe  configure the loops of a batch database or recipe (Assign Equipment: recipes)",
        "  servers                  keep the OPC UA server list",
        "  run BATCH                log the running batch BATCH and show its live trend (commands on standard input)"})

    Public ErrLog As New NbsEventLogger.NBSEventLogger("C:\BioCommand\errorLogStart.txt", "Error", True)

    Public Function Main(ByVal args() As String) As Integer
        Return Run(args, Console.Out)
    End Function

    ''' <summary>Runs one command; returns the process exit code (0 done, 1 error, 2 usage).</summary>
    Public Function Run(ByVal args() As String, ByVal out As IO.TextWriter) As Integer
        Dim cmd As String = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        Dim db As New DbSetup.DatabaseSetup(ErrLog)
        Select Case cmd & "/" & CStr(args.Length)
            Case "createdb/2"
                Return Report(db.CreateDb(args(1), DbType(args(1))), out)
            Case "listdb/1"
                Dim dt As New DataTable
                Dim info As DbSetup.SqlInformation = db.GetDatabaseInfo(dt)
                For Each dr As DataRow In dt.Rows
                    out.WriteLine(dr("DATABASE_NAME"))
                Next
                Return Report(info, out)
            Case "backup/3"
                Return Report(db.DatabaseBackup(args(1), args(2)), out)
            Case "restore/3"
                Return Report(db.DatabaseRestore(args(1), args(2)), out)
            Case "deletedb/2"
                Return Report(db.DatabaseDelete(args(1)), out)
            Case "deletebatch/2"
                Return Report(db.DatabaseBatchDelete(args(1)), out)
            Case "repair/2"
                Return Report(db.TroubleshootDb(args(1), DbType(args(1))), out)
            Case "trend/3", "trend/4"
                ' frmTrend as the main window on the saved view TRENDID, or on a new view (the next free
                ' TrendID) that asks for its name on close. No logger runs here, so its current-status table stays empty.
                Dim trendLog As New QuavovexEventLogger.QUAVOVEXEventLogger("C:\BioCommand\errorLogTrend.txt", "Error", True)
                Dim stat As New DataTable
                db.CreateCurrentStatusDT(stat)
                If args.Length = 4 Then
                    Application.Run(New TrendView.frmTrend(args(1), args(2), CInt(args(3)), stat, trendLog))
                Else
                    Dim trends As New DataTable
                    db.GetDb(trends, If(args(2) = "Recipe", "RecipeDatabase", args(1)), "Trend")
                    Dim maxID As Object = trends.Compute("Max(TrendID)", "")
                    Dim newID As Integer = If(IsDBNull(maxID), 1, CInt(maxID) + 1)
                    Application.Run(New TrendView.frmTrend(args(1), args(2), newID, stat, trendLog, "Trend View " & newID))
                End If
                Return 0
            Case "loops/3"
                ' frmSelLoops as the main window; its Assign Equipment button opens frmAsgnEq.
                Application.Run(New SelLoops.frmSelLoops(args(1), args(2), ErrLog))
                Return 0
            Case "servers/1"
                Application.Run(New SelLoops.frmSvrMgr())
                Return 0
            Case "run/2"
                Return RunBatch.Run(args(1), out)
        End Select
        out.WriteLine(Usage)
        Return 2
    End Function

    ''' <summary>The database type DbSetup expects for a name: the recipe database, or a batch database.</summary>
    Private Function DbType(ByVal name As String) As String
        Return If(String.Compare(name, "RecipeDatabase", True) = 0, "Recipe", "Batch")
    End Function

    ''' <summary>Prints what SqlInformation says; 1 on an error.</summary>
    Private Function Report(ByVal info As DbSetup.SqlInformation, ByVal out As IO.TextWriter) As Integer
        If info.SqlError = DbSetup.SqlInformation.SqlExceptionType.Success Then
            out.WriteLine(info.SqlError.ToString() & ", rows affected: " & info.NumberofRowsEffected)
            Return 0
        End If
        out.WriteLine(info.SqlError.ToString() & ": " & info.ExceptionMessage)
        Return 1
    End Function

End Module
