/*
 * Runs DatabaseSetup's jobs (create, troubleshoot, read, add, update, delete, back up, restore and
 * list databases) against a live SQL Server and checks the SqlInformation each one returns. One
 * static DatabaseSetup serves every test, and the static constructor fixes the working directory
 * before any test runs. Each test builds its batch database through NewBatch, which drops any
 * leftover copy first, so reruns start empty. The recipe database is shared: it is created only
 * when master does not list it, and each test that writes recipe loops first deletes the rows of
 * its own RecipeID (901, 902 or 903).
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using DbSetup;
using NbsEventLogger;
using Xunit;

namespace DbSetup.Tests
{
    /// <summary>
    /// The DbSetup jobs through DatabaseSetup as the program calls it, against the SQL Server stand-in
    /// (stubs/SqlServer, started by .ci/run). Each test makes its own batch database; the recipe database is shared.
    /// </summary>
    public class DatabaseJobTests
    {
        /// <summary>
        /// Shared by all tests; the first test drops and rebuilds it, so the others call
        /// EnsureRecipeDatabase before touching it.
        /// </summary>
        const string Recipe = "RecipeDatabase";
        const SqlInformation.SqlExceptionType Success = SqlInformation.SqlExceptionType.Success;
        /// <summary>
        /// Static, so one logger file and one setup object are reused by every test in the class.
        /// </summary>
        static readonly DatabaseSetup Db = new DatabaseSetup(new NBSEventLogger(Path.Combine(Path.GetTempPath(), "DbSetup.Tests.log"), "Error", true));
        /// <summary>
        /// Anchor for every DataLog timestamp: Sample adds minutes to it, and the trend and report
        /// queries select rows by comparing against it.
        /// </summary>
        static readonly DateTime Start = new DateTime(2024, 3, 4, 13, 0, 0);

        /// <summary>
        /// Runs once, before the first test, and walks up parent folders until one holds
        /// BioCommand.slnx.
        /// </summary>
        static DatabaseJobTests()
        {
            // xunit's console runner moves to the test assembly's folder; DatabaseSetup copies the server's backup
            // files by path, so it shares the stand-in's working directory, the repository root.
            string dir = Path.GetDirectoryName(typeof(DatabaseJobTests).Assembly.Location);
            while (!File.Exists(Path.Combine(dir, "BioCommand.slnx"))) dir = Path.GetDirectoryName(dir);
            // The working directory is process-wide, so every relative path opened later in the
            // run resolves from this folder.
            Directory.SetCurrentDirectory(dir);
        }

        /// <summary>
        /// The delete result is not checked because the database may not exist yet; only the create
        /// must succeed, so a failed create fails the calling test at once.
        /// </summary>
        static string NewBatch(string name)
        {
            Db.DatabaseBatchDelete(name);
            Assert.Equal(Success, Db.CreateDb(name, "Batch").SqlError);
            return name;
        }

        /// <summary>Asks master: a failed open of a missing database would hold its connection pool in error for a while.</summary>
        static bool RecipeDatabaseExists()
        {
            // The query overload of GetDb runs raw SQL, here against master, and fills the table
            // with sp_databases' rows.
            var dbs = new DataTable();
            Db.GetDb("exec sp_databases", dbs, "master");
            // DataTable.Select filter: an exact match on the name column, giving at most one row.
            return dbs.Select("DATABASE_NAME = '" + Recipe + "'").Length > 0;
        }

        static void EnsureRecipeDatabase()
        {
            // Creates only when missing and never drops, so rows left by earlier tests stay;
            // callers clear their own RecipeID first.
            if (!RecipeDatabaseExists()) Assert.Equal(Success, Db.CreateDb(Recipe, "Recipe").SqlError);
        }

        /// <summary>
        /// Asserts success, so a call also proves the table exists and can be read, which is how
        /// the table list in the first test is checked.
        /// </summary>
        static DataTable Read(string db, string table)
        {
            var dt = new DataTable();
            Assert.Equal(Success, Db.GetDb(dt, db, table).SqlError);
            return dt;
        }

        /// <summary>
        /// Default RecipeID 0 suits batch loops; AliasName is derived from the name, so Loop("pH")
        /// gives "pH alias", which the report test reads back.
        /// </summary>
        static Loops Loop(string name, decimal recipe = 0, bool inactive = false)
        {
            return new Loops { LoopName = name, AliasName = name + " alias", RecipeID = recipe, InActive = inactive, InitialSetpoint = 37.5f, EquipmentID = 2 };
        }

        /// <summary>
        /// For example Sample(1, 10, 31) is loop 1 at Start plus ten minutes with PV 31; SP,
        /// Output, Mode and Units never vary.
        /// </summary>
        static DataLog Sample(int loop, int minute, float pv)
        {
            return new DataLog { LoopID = loop, Datetime = Start.AddMinutes(minute), SP = 37, PV = pv, Output = 10, Mode = "Auto", Units = "C" };
        }

        [Fact]
        public void CreatesBatchAndRecipeDatabasesAndRepairsAnOlderRecipeDatabase()
        {
            string batch = NewBatch("JobCreate");
            // A fresh batch Loops table has 27 columns, one fewer than the upgraded recipe table
            // below.
            Assert.Equal(27, Read(batch, "Loops").Columns.Count);
            foreach (string table in new[] { "Equipment", "Email", "Trend", "Alarm", "Program", "DataLog", "AlarmLog", "EFT", "EventLog", "UDEvents", "BatchInfo" })
                Read(batch, table);

            // An older recipe database: no Email table, Loops without the tuning-tag and spare columns.
            if (RecipeDatabaseExists()) Assert.Equal(Success, Db.DatabaseDelete(Recipe).SqlError);
            Assert.Equal(Success, Db.CreateDb(Recipe, "Recipe").SqlError);
            // Raw SQL through the query overload; its result is discarded. It leaves a Loops table
            // of 15 columns holding one row named 'Old' with RecipeID 1.
            Db.GetDb("DROP TABLE Email DROP TABLE Loops CREATE TABLE Loops (LoopID numeric(18, 0) IDENTITY(1,1) PRIMARY KEY, " +
                "UserName nvarchar(100), LoopName nvarchar(100), AliasName nvarchar(100), InitialSetpoint float, EquipmentID numeric(18, 0), " +
                "OPCServerTagIDSP nvarchar(255), OPCServerTagIDPV nvarchar(255), OPCServerTagIDOUT nvarchar(255), OPCServerTagIDMODE nvarchar(255), " +
                "OPCServerTagIDUNITS nvarchar(255), InActive bit NOT NULL, LoopShutdownable bit NOT NULL, LoopShutdown bit NOT NULL, RecipeID numeric(18, 0) NOT NULL) " +
                "INSERT INTO Loops (LoopName, InActive, LoopShutdownable, LoopShutdown, RecipeID) VALUES ('Old', 0, 0, 0, 1)",
                new DataTable(), Recipe);
            Assert.Equal(Success, Db.AddDb(new DbSetup.Recipe { RecipeName = "R", UsedInBatch = true, DateTime = Start }, Recipe, "Recipe").SqlError);

            Assert.Equal(Success, Db.TroubleshootDb(Recipe, "Recipe").SqlError);
            DataTable upgraded = Read(Recipe, "Loops");
            // 15 old columns plus 13 added gives 28, and Skip(15) reads exactly those 13 added
            // values of the 'Old' row.
            Assert.Equal(28, upgraded.Columns.Count);
            // The added columns of an older loop hold what the program writes there: '' (frmAsgnEq reads them as String).
            Assert.Equal(Enumerable.Repeat((object)"", 13), upgraded.Rows[0].ItemArray.Skip(15));
            // The missing Email table is recreated, and recreated empty.
            Assert.Equal(0, Read(Recipe, "Email").Rows.Count);
            Assert.All(Read(Recipe, "Recipe").Rows.Cast<DataRow>(), r => Assert.False((bool)r["UsedInBatch"]));
            // Proves the repaired table accepts a normal insert.
            Assert.Equal(Success, Db.AddDb(Loop("Temp", 1), Recipe, "Loops").SqlError);
        }

        [Fact]
        public void ReadsTablesIntoDataTablesAndRecordLists()
        {
            EnsureRecipeDatabase();
            // Clears this test's recipe rows so the counts below hold on reruns; the result is not
            // checked because there may be none.
            Db.DeleteDb(901m, Recipe, "Loops");
            // The ArrayList overload reports the rows it inserted in total: two loops give 2.
            Assert.Equal(2, Db.AddDb(new ArrayList { Loop("Temp", 901), Loop("pH", 901, true) }, Recipe, "Loops").NumberofRowsEffected);

            var dt = new DataTable();
            // This overload filters by recipe and leaves out the inactive pH loop, so only Temp
            // comes back.
            Db.GetDb(901m, dt, Recipe, "Loops");
            Assert.Equal(new[] { "Temp" }, dt.Rows.Cast<DataRow>().Select(r => (string)r["LoopName"]));
            var al = new ArrayList();
            // The ref ArrayList overload turns each row into a Loops object; the same recipe
            // filter again yields only Temp.
            Assert.Equal(Success, Db.GetDb(ref al, 901m, Recipe, "Loops").SqlError);
            Loops temp = al.Cast<Loops>().Single();
            Assert.Equal(new object[] { "Temp", 37.5f, 2m, 901m, false }, new object[] { temp.LoopName, temp.InitialSetpoint, temp.EquipmentID, temp.RecipeID, temp.InActive });
            Db.GetDb(ref al, true, Recipe, "Loops");
            Assert.Equal(2, al.Cast<Loops>().Count(l => l.RecipeID == 901));
            Db.GetDb(ref al, false, Recipe, "Loops");
            Assert.Equal(1, al.Cast<Loops>().Count(l => l.RecipeID == 901));

            string batch = NewBatch("JobRead");
            Db.AddDb(new ArrayList { Loop("Temp"), Loop("pH", 0, true) }, batch, "Loops");
            // Loop 9 has no Loops row, so it survives the trend query but not the report's join.
            Db.AddDb(new ArrayList { Sample(1, 0, 30), Sample(2, 5, 6.5f), Sample(1, 10, 31), Sample(9, 5, 1), Sample(1, 90, 35) }, batch, "DataLog");
            Db.GetDb(false, dt = new DataTable(), batch, "Loops");
            Assert.Equal(1, dt.Rows.Count);
            Db.GetDb(true, dt = new DataTable(), batch, "Loops");
            Assert.Equal(2, dt.Rows.Count);

            // TrendView's window of DataLog rows for its loops, and the report's comma join with Loops.
            string trend = "Select DataLog.LoopID,DataLog.Datetime,DataLog.Setpoint,DataLog.PV,DataLog.Output from DataLog where DataLog.Datetime >= '"
                + Start + "' and DataLog.Datetime <= '" + Start.AddHours(1) + "' and LoopID  in ('1','9')";
            Assert.Equal(Success, Db.GetDb(trend, dt = new DataTable(), batch).SqlError);
            Assert.Equal(new[] { 1, 1, 9 }, dt.Rows.Cast<DataRow>().Select(r => (int)r["LoopID"]).OrderBy(x => x));
            // Strictly after Start drops the minute-0 sample, and the join drops loop 9, leaving
            // pH 6.5, Temp 31 and Temp 35.
            string report = " Select [Datetime],AliasName,[Setpoint],[PV],[Output],[Mode],[Units] From DataLog, Loops Where DataLog.LoopID = Loops.LoopID and DataLog.Datetime > '" + Start + "'";
            Assert.Equal(Success, Db.GetDb(report, dt = new DataTable(), batch).SqlError);
            Assert.Equal(new[] { "pH alias 6.5", "Temp alias 31", "Temp alias 35" }, dt.Rows.Cast<DataRow>().Select(r => r["AliasName"] + " " + r["PV"]).OrderBy(x => x));
            // With no filter every DataLog row is read, all five including loop 9.
            Assert.Equal(Success, Db.GetDb(ref al, batch, "DataLog").SqlError);
            Assert.Equal(new[] { 1m, 1m, 1m, 2m, 9m }, al.Cast<DataLog>().Select(d => d.LoopID).OrderBy(x => x));
        }

        [Fact]
        public void AddsOneRecordOfEachKindAListAndARecipesRowsToABatch()
        {
            string batch = NewBatch("JobAdd");
            // One record per table name; Hashtable order is unspecified, but each entry is added
            // and checked on its own in an otherwise empty table.
            var records = new Hashtable
            {
                { "Loops", Loop("Temp") }, { "Equipment", new Equipment { EquipmentName = "BF_1", ConnectionID = 3 } },
                { "Email", new Email { EmailTo = "op@example.com", PortNumber = 25 } }, { "Trend", new Trend { TrendViewName = "V", LoopID = 1, DisplayHigh = 50 } },
                { "Alarm", new Alarm { LoopID = 1, HiLim = 40 } }, { "Program", new Program { ProgramViewName = "P", Value = 1.5f } },
                { "Security", new Security { UserName = "op" } }, { "EventLog", new EventLog { TimeStamp = Start, Description = "start" } },
                { "UserDefinedEventLog", new UserDefinedEventLog { TimeStamp = Start, Comments = "fed" } }, { "DataLog", Sample(1, 0, 30) },
                { "AlarmLog", new AlarmLog { AlarmID = 1, LoopID = 1, Datetime = Start, Value = 41 } }, { "EFT", new EFT { StartTime = Start, EndTime = new DateTime(1753, 1, 1) } },
                { "StaticVariables", new StaticVariables { ElementID = 1, Static1 = 2 } }, { "GlobalVariables", new GlobalVariables { Global1 = 3 } },
            };
            foreach (DictionaryEntry e in records)
            {
                SqlInformation added = Db.AddDb(e.Value, batch, (string)e.Key);
                // The message names the table and carries the server's text, so a failing entry
                // can be told apart from the others.
                Assert.True(added.SqlError == Success && added.NumberofRowsEffected == 1, e.Key + ": " + added.ExceptionMessage);
                Assert.Equal(1, Read(batch, (string)e.Key).Rows.Count);
            }
            Assert.Equal(2, Db.AddDb(new ArrayList { Sample(1, 1, 31), Sample(1, 2, 32) }, batch, "DataLog").NumberofRowsEffected);
            // One row from the loop above plus two from the list gives 3.
            Assert.Equal(3, Read(batch, "DataLog").Rows.Count);

            EnsureRecipeDatabase();
            Db.DeleteDb(902m, Recipe, "Loops");
            Db.AddDb(new ArrayList { Loop("Temp", 902), Loop("pH", 902) }, Recipe, "Loops");
            var recipeLoops = new ArrayList();
            Db.GetDb(ref recipeLoops, 902m, Recipe, "Loops");
            string copy = NewBatch("JobAddCopy");
            Assert.Equal(2, Db.AddRecipeToBatchDb(recipeLoops, copy, "Loops").NumberofRowsEffected);
            var copied = new ArrayList();
            Db.GetDb(ref copied, copy, "Loops");
            Assert.Equal(recipeLoops.Cast<Loops>().Select(l => l.LoopID + l.LoopName), copied.Cast<Loops>().Select(l => l.LoopID + l.LoopName));
        }

        [Fact]
        public void UpdatesAndDeletesRecordsRowsAndARecipesRows()
        {
            string batch = NewBatch("JobUpdate");
            Db.AddDb(new ArrayList { Loop("Temp"), Loop("pH"), Loop("DO") }, batch, "Loops");
            var al = new ArrayList();
            Db.GetDb(ref al, batch, "Loops");
            Loops ph = al.Cast<Loops>().Single(l => l.LoopName == "pH");
            ph.AliasName = "Acidity";
            ph.InitialSetpoint = null;
            Assert.Equal(1, Db.UpdateDb(ph, batch, "Loops").NumberofRowsEffected);
            Db.GetDb(ref al, batch, "Loops");
            Assert.Equal(new object[] { "Acidity", null }, al.Cast<Loops>().Where(l => l.LoopID == ph.LoopID).Select(l => new object[] { l.AliasName, l.InitialSetpoint }).Single());

            DataTable dt = Read(batch, "Loops");
            dt.Rows[0]["AliasName"] = "Temperature";
            // Rows come in read order, so Rows[0] is Temp and Rows[2] is DO; DO is marked deleted
            // and the new Agit row is added.
            dt.Rows[2].Delete();
            DataRow added = dt.NewRow();
            added["LoopName"] = "Agit";
            // InActive, LoopShutdownable and LoopShutdown are set because the table declares them
            // NOT NULL.
            added["InActive"] = added["LoopShutdownable"] = added["LoopShutdown"] = false;
            dt.Rows.Add(added);
            Assert.Equal(3, Db.UpdateDb(dt, batch, "Loops").NumberofRowsEffected);
            Assert.Equal(new[] { "", "Acidity", "Temperature" }, Read(batch, "Loops").Rows.Cast<DataRow>().Select(r => r["AliasName"] as string ?? "").OrderBy(x => x));

            // Deletes by the object's key, leaving Temperature and Agit.
            Assert.Equal(1, Db.DeleteDb(ph, batch, "Loops").NumberofRowsEffected);
            Assert.Equal(2, Read(batch, "Loops").Rows.Count);

            EnsureRecipeDatabase();
            Db.DeleteDb(903m, Recipe, "Loops");
            Db.AddDb(new ArrayList { Loop("Temp", 903), Loop("pH", 903) }, Recipe, "Loops");
            var recipeRows = new DataTable();
            Db.GetDb(903m, recipeRows, Recipe, "Loops");
            recipeRows.Rows[1]["InitialSetpoint"] = 7.0;
            Assert.Equal(1, Db.UpdateDb(903m, recipeRows, Recipe, "Loops").NumberofRowsEffected);
            Db.GetDb(ref al, 903m, Recipe, "Loops");
            Assert.Equal(new float?[] { 37.5f, 7f }, al.Cast<Loops>().Select(l => l.InitialSetpoint));
            // Deleting by RecipeID removes every row of that recipe, here 2.
            Assert.Equal(2, Db.DeleteDb(903m, Recipe, "Loops").NumberofRowsEffected);

            var running = new RunningBatches { BatchID = 904m, BatchName = batch };
            // Clears a row left by an earlier run so the add below starts from nothing; its result
            // is not checked.
            Db.DeleteDb(running, Recipe, "RunningBatches");
            Db.AddDb(running, Recipe, "RunningBatches");
            running.Running = true;
            Assert.Equal(1, Db.UpdateDb(running, Recipe, "RunningBatches").NumberofRowsEffected);
            Db.GetDb(ref al, Recipe, "RunningBatches");
            Assert.True(al.Cast<RunningBatches>().Single(r => r.BatchID == 904m).Running);
        }

        [Fact]
        public void BacksUpRestoresDeletesAndListsDatabases()
        {
            EnsureRecipeDatabase();
            string batch = NewBatch("JobBackup");
            string folder = Path.Combine(Path.GetTempPath(), "DbSetupBackup") + "/";
            Directory.CreateDirectory(folder);
            Db.AddDb(Loop("Before"), batch, "Loops");
            Assert.Equal(Success, Db.DatabaseBackup(batch, folder).SqlError);
            Assert.True(File.Exists(folder + batch + ".bak"));

            Db.AddDb(Loop("After"), batch, "Loops");
            // The restore rolls back the insert of "After", leaving only "Before".
            Assert.Equal(Success, Db.DatabaseRestore(batch, folder).SqlError);
            Assert.Equal(new[] { "Before" }, Read(batch, "Loops").Rows.Cast<DataRow>().Select(r => (string)r["LoopName"]));

            var dbs = new DataTable();
            Db.GetDatabaseInfo(dbs);
            // GetDatabaseInfo fills a table with a DATABASE_NAME column, which the existence
            // checks filter on.
            Assert.Single(dbs.Select("DATABASE_NAME = '" + batch + "'"));
            Assert.Equal(Success, Db.DatabaseDelete(batch).SqlError);
            Db.GetDatabaseInfo(dbs = new DataTable());
            Assert.Empty(dbs.Select("DATABASE_NAME = '" + batch + "'"));

            // Restoring a database that no longer exists makes it again from the backup.
            Assert.Equal(Success, Db.DatabaseRestore(batch, folder).SqlError);
            Assert.Single(Read(batch, "Loops").Rows);
            // DatabaseBatchDelete also drops the database, so after it the name is no longer
            // listed.
            Assert.Equal(Success, Db.DatabaseBatchDelete(batch).SqlError);
            Db.GetDatabaseInfo(dbs = new DataTable());
            Assert.Empty(dbs.Select("DATABASE_NAME = '" + batch + "'"));
        }

        [Fact]
        public void HarmlessMistakesAreReportedNotThrown()
        {
            string batch = NewBatch("JobMistakes");
            // A read of an unknown table reports failure carrying the server's message instead of
            // throwing.
            SqlInformation missing = Db.GetDb(new DataTable(), batch, "NoSuchTable");
            Assert.NotEqual(Success, missing.SqlError);
            Assert.StartsWith("Invalid object name 'NoSuchTable'.", missing.ExceptionMessage);
            Assert.Equal(SqlInformation.SqlExceptionType.TableNotFound, Db.AddDb(Loop("Temp"), batch, "NoSuchTable").SqlError);
            Assert.Equal(SqlInformation.SqlExceptionType.CouldNotOpenDB, Db.GetDb(new DataTable(), "NoSuchDatabase", "Loops").SqlError);

            // Copying the same loops into the batch twice: the second copy hits their keys and adds nothing.
            var loops = new ArrayList { new Loops { LoopID = 7, LoopName = "Temp" } };
            Assert.Equal(Success, Db.AddRecipeToBatchDb(loops, batch, "Loops").SqlError);
            SqlInformation again = Db.AddRecipeToBatchDb(loops, batch, "Loops");
            // The repeated LoopID 7 is reported as UniqueConstriantViolation, and the table still
            // holds its single row.
            Assert.Equal(SqlInformation.SqlExceptionType.UniqueConstriantViolation, again.SqlError);
            Assert.Single(Read(batch, "Loops").Rows);
        }
    }
}
