''' <summary>
''' The databases the tests work on, through DbSetup and the SQL Server stand-in (started beforehand): a fresh
''' recipe in RecipeDatabase, or a fresh running batch database.
''' </summary>
Friend Module Db
    Friend ReadOnly Log As New NbsEventLogger.NBSEventLogger(Path.Combine(Path.GetTempPath(), "SelLoops.Tests.log"), "Error", True)
    Friend ReadOnly Setup As New DbSetup.DatabaseSetup(Log)

    Private Function Unique(ByVal prefix As String) As String
        Return prefix & Date.Now.ToString("HHmmssfff")
    End Function

    ''' <summary>The databases there are; fails when the server does not answer (DbSetup's own message box would wait).</summary>
    Private Function Databases() As DataTable
        Dim dbs As New DataTable
        Dim info As DbSetup.SqlInformation = Setup.GetDatabaseInfo(dbs)
        ' GetDatabaseInfo connects to RecipeDatabase: a fresh server has none, so it is made first.
        If info.SqlError = DbSetup.SqlInformation.SqlExceptionType.CouldNotOpenDB Then
            Setup.CreateDb("RecipeDatabase", "Recipe")
            ' The pool keeps the failed open's error for a while: connections to RecipeDatabase start afresh.
            SqlClient.SqlConnection.ClearAllPools()
            dbs = New DataTable
            info = Setup.GetDatabaseInfo(dbs)
        End If
        If info.SqlError <> DbSetup.SqlInformation.SqlExceptionType.Success Then Throw New InvalidOperationException("no SQL server: " & info.ExceptionMessage)
        Return dbs
    End Function

    ''' <summary>A new recipe (RecipeDatabase is created when missing); returns its name.</summary>
    Function NewRecipe() As String
        Dim dbs As DataTable = Databases()
        If Not dbs.Rows.Cast(Of DataRow)().Any(Function(r) CStr(r("DATABASE_NAME")) = "RecipeDatabase") Then
            Setup.CreateDb("RecipeDatabase", "Recipe")
        End If
        Dim name As String = Unique("Recipe")
        Setup.AddDb(New DbSetup.Recipe With {.RecipeName = name, .Description = "", .Owner = "test", .DateTime = Date.Now}, "RecipeDatabase", "Recipe")
        Return name
    End Function

    ''' <summary>A new batch database whose batch is running (one EFT period, not ended); returns its name.</summary>
    Function NewBatch() As String
        Dim name As String = Unique("Batch")
        Databases()
        Setup.CreateDb(name, "Batch")
        Setup.AddDb(New DbSetup.EFT With {.StartTime = Date.Now, .EndTime = #1/1/1800#}, name, "EFT")
        Return name
    End Function

    Function RecipeID(ByVal name As String) As Decimal
        Dim dt As New DataTable
        Setup.GetDb(dt, "RecipeDatabase", "Recipe")
        Return CDec(dt.Select("RecipeName = '" & name & "'")(0)("RecipeID"))
    End Function

    ''' <summary>The equipment row of that ID: the forms look equipment up across all recipes.</summary>
    Function Equipment(ByVal dbName As String, ByVal id As Object) As DataRow
        Return Rows(dbName, "Equipment").Single(Function(r) r("EquipmentID").Equals(id))
    End Function

    ''' <summary>A table of a batch database, or of a recipe in RecipeDatabase when recipe is given.</summary>
    Function Rows(ByVal dbName As String, ByVal table As String, Optional ByVal recipe As String = Nothing) As DataRow()
        Dim dt As New DataTable
        If recipe Is Nothing Then Setup.GetDb(dt, dbName, table) Else Setup.GetDb(RecipeID(recipe), dt, dbName, table)
        Return dt.Select()
    End Function
End Module
