/*
 * Turns the rows of an open SqlDataReader into typed record objects for one named table and
 * appends them to an ArrayList supplied by the caller. The one method switches on the table name.
 * Each branch walks every result set and row, copies columns by fixed position into a new object,
 * and checks nullable columns against DBNull. Nine of the twenty-two table branches read one extra
 * RecipeID column when the database name equals the recipeDatabase member. The outcome, either
 * success or a mapped error type, comes back in a SqlInformation value whose row count is the
 * list's final size, and failures are also written through eventLogger.
 */
namespace DbSetup
{
    using System;
    using System.Collections;
    using System.Data.SqlClient;
    using System.Diagnostics;
    using System.Windows.Forms;
    using NbsEventLogger;

    public partial class DatabaseSetup
    {
        /// <summary>
        /// Fills al from myReader according to table and reports how it went. The reader's columns
        /// must arrive in the exact order each branch expects, because only positions are used and
        /// no column names are checked. al is appended to, not cleared, so entries already in it
        /// stay and count toward NumberofRowsEffected: with 3 entries beforehand and 5 rows read,
        /// the reported count is 8. The reader is left open, and closing it is up to the caller.
        /// </summary>
        private SqlInformation getArrayFromReader(ArrayList al, SqlDataReader myReader, String databaseName, String table)
        {
            // Created before the try so that the default branch and both catch blocks can fill and
            // return the same object; each caught error is returned through it instead of being
            // rethrown.
            SqlInformation sqlInformation = new SqlInformation();
            // Every call on the reader sits inside this try, so a cast, index or null error in any
            // branch ends the whole read early; rows added to al before the error stay in it.
            try
            {
                // A string switch matches exact, case-sensitive text, so "loops" or "Loops " falls
                // through to default and no row is read.
                switch (table)
                {
                    // Loops rows have a shifting layout: a fixed part up to column 13, then an
                    // optional RecipeID, then the remaining tag and extra string columns, all
                    // offset by that optional column.
                    case "Loops":
                        // The do/while runs the inner loop for the first result set and then again
                        // for each further set that NextResult reaches. Every set is read with
                        // this same column layout, so a set of a different shape would raise cast
                        // or index errors partway through.
                        do
                        {
                            // Read returns false once the current result set is exhausted, and at
                            // once for a set with no rows, in which case nothing is added and
                            // al.Count is unchanged.
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Loops myLoop = new Loops();
                                // The key column has no DBNull check. A null here makes GetDecimal
                                // throw SqlNullValueException, which is not a SqlException and so
                                // is reported through the general catch as Others. GetDecimal also
                                // needs a decimal or numeric column; an int column throws
                                // InvalidCastException.
                                myLoop.LoopID = myReader.GetDecimal(0);
                                // Each guarded column is first fetched as an object and compared
                                // with DBNull. When it is null the assignment is skipped, leaving
                                // the property at whatever value a new Loops object starts with.
                                if (!(myReader.GetValue(1) is DBNull))
                                    myLoop.UserName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myLoop.LoopName = myReader.GetString(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myLoop.AliasName = myReader.GetString(3);
                                // GetDouble returns a double, which is narrowed to float and keeps
                                // about seven significant digits: a stored 123456789.0 comes back
                                // as 123456792. The column has to be a SQL float, because
                                // GetDouble does not convert other numeric types.
                                if (!(myReader.GetValue(4) is DBNull))
                                    myLoop.InitialSetpoint = (float)myReader.GetDouble(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myLoop.EquipmentID = myReader.GetDecimal(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myLoop.OPCServerTagSP = myReader.GetString(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myLoop.OPCServerTagPV = myReader.GetString(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myLoop.OPCServerTagOUT = myReader.GetString(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myLoop.OPCServerTagMODE = myReader.GetString(9);
                                if (!(myReader.GetValue(10) is DBNull))
                                    myLoop.OPCServerTagUNITS = myReader.GetString(10);
                                // These three bit columns have no guard, so each must be non-null;
                                // GetBoolean on a null throws and stops the read.
                                myLoop.InActive = myReader.GetBoolean(11);
                                myLoop.LoopShutdownable = myReader.GetBoolean(12);
                                myLoop.LoopShutdown = myReader.GetBoolean(13);
                                // count is the offset added to every column position from 14 on: 0
                                // in the ordinary database, and 1 when the recipe database places
                                // its RecipeID at position 14.
                                int count = 0;
                                // == on strings is ordinal and case-sensitive, so a database name
                                // that differs from recipeDatabase only in case is read with the
                                // shorter layout.
                                if (databaseName == recipeDatabase)
                                {
                                    count = 1;
                                    myLoop.RecipeID = myReader.GetDecimal(14);
                                }
                                // Worked through: outside the recipe database, OPCServerTagProp
                                // comes from column 14 and Unused5 from 26. Inside it, RecipeID
                                // takes 14, OPCServerTagProp moves to 15 and Unused5 to 27. A
                                // reader with fewer columns than this throws
                                // IndexOutOfRangeException from GetValue.
                                if (!(myReader.GetValue(14 + count) is DBNull))
                                    myLoop.OPCServerTagProp = myReader.GetString(14 + count);
                                if (!(myReader.GetValue(15 + count) is DBNull))
                                    myLoop.OPCServerTagIntegral = myReader.GetString(15 + count);
                                if (!(myReader.GetValue(16 + count) is DBNull))
                                    myLoop.OpcServerTagDerivative = myReader.GetString(16 + count);
                                if (!(myReader.GetValue(17 + count) is DBNull))
                                    myLoop.OPCServerTagDeadBand = myReader.GetString(17 + count);
                                if (!(myReader.GetValue(18 + count) is DBNull))
                                    myLoop.OPCServerTagControlMode = myReader.GetString(18 + count);
                                if (!(myReader.GetValue(19 + count) is DBNull))
                                    myLoop.OPCServerTagTotalizer = myReader.GetString(19 + count);
                                if (!(myReader.GetValue(20 + count) is DBNull))
                                    myLoop.OPCServerTagSPL = myReader.GetString(20 + count);
                                if (!(myReader.GetValue(21 + count) is DBNull))
                                    myLoop.OPCServerTagSPH = myReader.GetString(21 + count);

                                // Unused1 to Unused5 are read as strings like the tag columns
                                // before them and use the same offset.
                                if (!(myReader.GetValue(22 + count) is DBNull))
                                    myLoop.Unused1 = myReader.GetString(22 + count);
                                if (!(myReader.GetValue(23 + count) is DBNull))
                                    myLoop.Unused2 = myReader.GetString(23 + count);
                                if (!(myReader.GetValue(24 + count) is DBNull))
                                    myLoop.Unused3 = myReader.GetString(24 + count);
                                if (!(myReader.GetValue(25 + count) is DBNull))
                                    myLoop.Unused4 = myReader.GetString(25 + count);
                                if (!(myReader.GetValue(26 + count) is DBNull))
                                    myLoop.Unused5 = myReader.GetString(26 + count);
                                // Each row gets its own new object, so the list never holds one
                                // instance twice, and entries follow the reader's row order across
                                // all result sets.
                                al.Add(myLoop);
                            }
                        } while (myReader.NextResult());
                        // break leads to the shared exit after the switch, which sets the count
                        // and Success for every named table.
                        break;
                    // Email rows put RecipeID last, at position 9, so the columns before it need
                    // no offset.
                    case "Email":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Email myEmail = new Email();
                                // EmailID is required; every other Email column from 1 to 8 is
                                // guarded.
                                myEmail.EmailID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myEmail.EmailTo = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myEmail.SMTPServer = myReader.GetString(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myEmail.UserName = myReader.GetString(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myEmail.Password = myReader.GetString(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myEmail.EmailFrom = myReader.GetString(5);
                                // PortNumber uses GetInt32, so the column must be a SQL int; a
                                // smallint or bigint column throws InvalidCastException.
                                if (!(myReader.GetValue(6) is DBNull))
                                    myEmail.PortNumber = myReader.GetInt32(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myEmail.Col1 = myReader.GetString(7);

                                if (!(myReader.GetValue(8) is DBNull))
                                    myEmail.Col2 = myReader.GetString(8);
                                // Position 9 is read only in the recipe database. Elsewhere any
                                // tenth column is ignored, and RecipeID keeps the new object's
                                // starting value.
                                if (databaseName == recipeDatabase)
                                {
                                    myEmail.RecipeID = myReader.GetDecimal(9);
                                }
                                al.Add(myEmail);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Equipment layout: the ID at 0, ten guarded descriptive columns at 1 to 10,
                    // two required bit flags at 11 and 12, and RecipeID at 13 in the recipe
                    // database.
                    case "Equipment":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Equipment myEquipment = new Equipment();
                                myEquipment.EquipmentID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myEquipment.EquipmentName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myEquipment.UserName = myReader.GetString(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myEquipment.Description = myReader.GetString(3);
                                // ConnectionID is read as a 32-bit int, unlike the decimal ID
                                // columns, and needs an int column.
                                if (!(myReader.GetValue(4) is DBNull))
                                    myEquipment.ConnectionID = myReader.GetInt32(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myEquipment.OPCServerName = myReader.GetString(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myEquipment.CtrlVer = myReader.GetString(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myEquipment.Name = myReader.GetString(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myEquipment.Type = myReader.GetString(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myEquipment.Lock = myReader.GetString(9);
                                if (!(myReader.GetValue(10) is DBNull))
                                    myEquipment.SoftVer = myReader.GetString(10);
                                // DeviceLockable and Locked have no DBNull guard and must hold a
                                // value in every row.
                                myEquipment.DeviceLockable = myReader.GetBoolean(11);
                                myEquipment.Locked = myReader.GetBoolean(12);
                                if (databaseName == recipeDatabase)
                                {
                                    myEquipment.RecipeID = myReader.GetDecimal(13);
                                }
                                al.Add(myEquipment);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Trend rows carry their own RecordID plus a TrendID, so several rows can
                    // share one TrendID. TrendPOS, LoopID, StartTime and EndTime are required.
                    case "Trend":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Trend myTrend = new Trend();
                                // RecordID, TrendID and TrendPOS at positions 0 to 2 are all
                                // unguarded, so a null in any of them ends the read through the
                                // general catch.
                                myTrend.RecordID = myReader.GetDecimal(0);
                                myTrend.TrendID = myReader.GetDecimal(1);
                                myTrend.TrendPOS = myReader.GetInt32(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myTrend.TrendViewName = myReader.GetString(3);  // ****Be Careful if you may have DBNull values***
                                myTrend.LoopID = myReader.GetDecimal(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myTrend.Param = myReader.GetString(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myTrend.Format = myReader.GetString(6);
                                // DisplayHigh and DisplayLow are narrowed from double to float, as
                                // in the other tables.
                                if (!(myReader.GetValue(7) is DBNull))
                                    myTrend.DisplayHigh = (float)myReader.GetDouble(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myTrend.DisplayLow = (float)myReader.GetDouble(8);
                                // StartTime and EndTime are read as int columns, not as date/time
                                // columns, and must be non-null.
                                myTrend.StartTime = myReader.GetInt32(9);
                                myTrend.EndTime = myReader.GetInt32(10);
                                if (!(myReader.GetValue(11) is DBNull))
                                    myTrend.Color = myReader.GetString(11);
                                // Here RecipeID sits at position 12, right after Color.
                                if (databaseName == recipeDatabase)
                                {
                                    myTrend.RecipeID = myReader.GetDecimal(12);
                                }
                                al.Add(myTrend);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Alarm layout: AlarmID and LoopID required at 0 and 1; Type and four limits
                    // guarded at 2 to 6; shutdown lists and priority as strings; Enable and
                    // Audible as required bits at 10 and 11; UserName at 12; and RecipeID at 13 in
                    // the recipe database.
                    case "Alarm":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Alarm myAlarm = new Alarm();
                                myAlarm.AlarmID = myReader.GetDecimal(0);
                                myAlarm.LoopID = myReader.GetDecimal(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    myAlarm.Type = myReader.GetString(2);  // ****Be Careful if you may have DBNull values***
                                // Each limit is optional on its own. A null limit skips the
                                // assignment, so that limit stays at the new object's starting
                                // value.
                                if (!(myReader.GetValue(3) is DBNull))
                                    myAlarm.LoLoLim = (float)myReader.GetDouble(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myAlarm.LoLim = (float)myReader.GetDouble(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myAlarm.HiHiLim = (float)myReader.GetDouble(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myAlarm.HiLim = (float)myReader.GetDouble(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myAlarm.LoShutDownList = myReader.GetString(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myAlarm.HiShutDownList = myReader.GetString(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myAlarm.Priority = myReader.GetString(9);
                                // Enable and Audible are required bits placed between the guarded
                                // limits and UserName.
                                myAlarm.Enable = myReader.GetBoolean(10);
                                myAlarm.Audible = myReader.GetBoolean(11);
                                if (!(myReader.GetValue(12) is DBNull))
                                    myAlarm.UserName = myReader.GetString(12);
                                if (databaseName == recipeDatabase)
                                {
                                    myAlarm.RecipeID = myReader.GetDecimal(13);
                                }
                                al.Add(myAlarm);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Security rows hold an ID, a user name and an access level, with RecipeID at
                    // position 3 in the recipe database.
                    case "Security":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Security mySecurity = new Security();
                                mySecurity.SecurityID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    mySecurity.UserName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    mySecurity.AccessLevel = myReader.GetString(2);
                                // RecipeID at position 3 directly follows AccessLevel.
                                if (databaseName == recipeDatabase)
                                {
                                    mySecurity.RecipeID = myReader.GetDecimal(3);
                                }
                                al.Add(mySecurity);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Like Trend, Synoptic keeps a RecordID and a possibly shared SynopticID. The
                    // integers X1, Y1, X2 and Y2 sit at 7 to 10, and RecipeID is at 15 in the
                    // recipe database.
                    case "Synoptic":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Synoptic mySynoptic = new Synoptic();
                                mySynoptic.RecordID = myReader.GetDecimal(0);
                                mySynoptic.SynopticID = myReader.GetDecimal(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    mySynoptic.SynopticViewName = myReader.GetString(2);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(3) is DBNull))
                                    mySynoptic.Element = myReader.GetString(3);
                                // LoopID is guarded here, unlike in Trend and Alarm, so a Synoptic
                                // row may have a null LoopID.
                                if (!(myReader.GetValue(4) is DBNull))
                                    mySynoptic.LoopID = myReader.GetDecimal(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    mySynoptic.Param = myReader.GetString(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    mySynoptic.Format = myReader.GetString(6);
                                // The four coordinates are required int columns, and a null in any
                                // of them throws.
                                mySynoptic.X1 = myReader.GetInt32(7);
                                mySynoptic.Y1 = myReader.GetInt32(8);
                                mySynoptic.X2 = myReader.GetInt32(9);
                                mySynoptic.Y2 = myReader.GetInt32(10);
                                if (!(myReader.GetValue(11) is DBNull))
                                    mySynoptic.DisplayHigh = (float)myReader.GetDouble(11);
                                if (!(myReader.GetValue(12) is DBNull))
                                    mySynoptic.DisplayLow = (float)myReader.GetDouble(12);
                                if (!(myReader.GetValue(13) is DBNull))
                                    mySynoptic.Color = myReader.GetString(13);
                                if (!(myReader.GetValue(14) is DBNull))
                                    mySynoptic.UserName = myReader.GetString(14);
                                // RecipeID is read from position 15, after UserName.
                                if (databaseName == recipeDatabase)
                                {
                                    mySynoptic.RecipeID = myReader.GetDecimal(15);
                                }
                                al.Add(mySynoptic);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Program layout: RecordID and ProgramID required; two optional loop IDs and
                    // params; required X1 to Y2 at 8 to 11; four optional int inputs at 12 to 15;
                    // a required Active bit at 16; then Value and three text columns; and RecipeID
                    // at 21 in the recipe database.
                    case "Program":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Program myProgram = new Program();
                                myProgram.RecordID = myReader.GetDecimal(0);
                                myProgram.ProgramID = myReader.GetDecimal(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    myProgram.ProgramViewName = myReader.GetString(2);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(3) is DBNull))
                                    myProgram.Element = myReader.GetString(3);
                                // LoopID1 and LoopID2 are guarded independently, so either one may
                                // be null without affecting the other.
                                if (!(myReader.GetValue(4) is DBNull))
                                    myProgram.LoopID1 = myReader.GetDecimal(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myProgram.LoopID2 = myReader.GetDecimal(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myProgram.Param1 = myReader.GetString(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myProgram.Param2 = myReader.GetString(7);
                                myProgram.X1 = myReader.GetInt32(8);
                                myProgram.Y1 = myReader.GetInt32(9);
                                myProgram.X2 = myReader.GetInt32(10);
                                myProgram.Y2 = myReader.GetInt32(11);
                                // Input1 to Input4 are optional int columns, and each null one is
                                // skipped on its own.
                                if (!(myReader.GetValue(12) is DBNull))
                                    myProgram.Input1 = myReader.GetInt32(12);
                                if (!(myReader.GetValue(13) is DBNull))
                                    myProgram.Input2 = myReader.GetInt32(13);
                                if (!(myReader.GetValue(14) is DBNull))
                                    myProgram.Input3 = myReader.GetInt32(14);
                                if (!(myReader.GetValue(15) is DBNull))
                                    myProgram.Input4 = myReader.GetInt32(15);
                                // Active is the only required column after position 11 and sits
                                // between the optional inputs and Value.
                                myProgram.Active = myReader.GetBoolean(16);
                                if (!(myReader.GetValue(17) is DBNull))
                                    myProgram.Value = (float)myReader.GetDouble(17);
                                if (!(myReader.GetValue(18) is DBNull))
                                    myProgram.ProgramText = myReader.GetString(18);
                                if (!(myReader.GetValue(19) is DBNull))
                                    myProgram.Comments = myReader.GetString(19);
                                if (!(myReader.GetValue(20) is DBNull))
                                    myProgram.ErrorText = myReader.GetString(20);
                                // RecipeID at position 21 comes after ErrorText.
                                if (databaseName == recipeDatabase)
                                {
                                    myProgram.RecipeID = myReader.GetDecimal(21);
                                }
                                al.Add(myProgram);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Folder rows are read with the same layout in every database and have no
                    // RecipeID column.
                    case "Folder":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Folder myFolder = new Folder();
                                myFolder.FolderID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myFolder.Name = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myFolder.Description = myReader.GetString(2);
                                // ParentFolderID and IsBatch have no guard and must be non-null in
                                // every row.
                                myFolder.ParentFolderID = myReader.GetDecimal(3);
                                myFolder.IsBatch = myReader.GetBoolean(4);
                                al.Add(myFolder);
                            }
                        } while (myReader.NextResult());
                        break;
                    // BCVersion rows hold an ID, an optional name and a TimeRemaining int, with no
                    // recipe variant.
                    case "BCVersion":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                BCVersion myBCVersion = new BCVersion();
                                myBCVersion.BCVersionID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myBCVersion.BCVersionName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                // TimeRemaining is a required int; a null in it throws.
                                myBCVersion.TimeRemaining = myReader.GetInt32(2);
                                al.Add(myBCVersion);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Recipe rows use one layout in both databases; here RecipeID at position 0 is
                    // the row's own key, not an extra column.
                    case "Recipe":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Recipe myRecipe = new Recipe();
                                myRecipe.RecipeID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myRecipe.RecipeName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myRecipe.Description = myReader.GetString(2);
                                myRecipe.UsedInBatch = myReader.GetBoolean(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myRecipe.Owner = myReader.GetString(4);
                                // DateTime is required and read with GetDateTime, so the column
                                // must be a SQL date/time type; a null or a string column throws.
                                myRecipe.DateTime = myReader.GetDateTime(5);
                                myRecipe.FolderID = myReader.GetDecimal(6);
                                al.Add(myRecipe);
                            }
                        } while (myReader.NextResult());
                        break;
                    // SecurityVariables rows: an ID, an optional LogOffTime read as a string, and
                    // a required SecurityEnabled bit.
                    case "SecurityVariables":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                SecurityVariables mySecurityVariable = new SecurityVariables();
                                mySecurityVariable.SecurityVariableID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    mySecurityVariable.LogOffTime = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                mySecurityVariable.SecurityEnabled = myReader.GetBoolean(2);
                                al.Add(mySecurityVariable);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Batch rows always carry RecipeID at position 3, in any database, and it is
                    // required.
                    case "Batch":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                Batch myBatch = new Batch();
                                myBatch.BatchID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myBatch.BatchName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myBatch.Description = myReader.GetString(2);
                                myBatch.RecipeID = myReader.GetDecimal(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myBatch.DataLogInterval = myReader.GetInt32(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myBatch.Owner = myReader.GetString(5);
                                // DateTime, DisplayDecimalHours and FolderID at 6 to 8 have no
                                // guard and must be non-null.
                                myBatch.DateTime = myReader.GetDateTime(6);
                                myBatch.DisplayDecimalHours = myReader.GetBoolean(7);
                                myBatch.FolderID = myReader.GetDecimal(8);
                                al.Add(myBatch);
                            }
                        } while (myReader.NextResult());
                        break;
                    // RunningBatches rows: BatchID, an optional BatchName and a required Running
                    // bit.
                    case "RunningBatches":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                RunningBatches myRunningBatches = new RunningBatches();
                                myRunningBatches.BatchID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myRunningBatches.BatchName = myReader.GetString(1);  // ****Be Careful if you may have DBNull values***
                                myRunningBatches.Running = myReader.GetBoolean(2);
                                al.Add(myRunningBatches);
                            }
                        } while (myReader.NextResult());
                        break;
                    // BatchView rows are four required IDs, followed by RecipeID at position 4 in
                    // the recipe database only.
                    case "BatchView":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                BatchView myBatchView = new BatchView();
                                // ProgramID, SynopticID, TrendID and AlarmID are all unguarded
                                // decimals.
                                myBatchView.ProgramID = myReader.GetDecimal(0);
                                myBatchView.SynopticID = myReader.GetDecimal(1);
                                myBatchView.TrendID = myReader.GetDecimal(2);
                                myBatchView.AlarmID = myReader.GetDecimal(3);
                                if (databaseName == recipeDatabase)
                                {
                                    myBatchView.RecipeID = myReader.GetDecimal(4);
                                }
                                al.Add(myBatchView);
                            }
                        } while (myReader.NextResult());
                        break;
                    // EventLog rows have a required ID and TimeStamp, then an optional
                    // description, value, user and comments, and no recipe column.
                    case "EventLog":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                EventLog myEventLog = new EventLog();
                                myEventLog.EventID = myReader.GetDecimal(0);
                                // TimeStamp must be a non-null date/time column.
                                myEventLog.TimeStamp = myReader.GetDateTime(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    myEventLog.Description = myReader.GetString(2);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(3) is DBNull))
                                    myEventLog.Value = (float)myReader.GetDouble(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myEventLog.UserName = myReader.GetString(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myEventLog.Comments = myReader.GetString(5);
                                al.Add(myEventLog);
                            }
                        } while (myReader.NextResult());
                        break;
                    // UserDefinedEventLog starts with the same ID and TimeStamp as EventLog but
                    // has only UserName and Comments after them.
                    case "UserDefinedEventLog":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                UserDefinedEventLog myUserDefinedEventLog = new UserDefinedEventLog();
                                myUserDefinedEventLog.EventID = myReader.GetDecimal(0);
                                myUserDefinedEventLog.TimeStamp = myReader.GetDateTime(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    myUserDefinedEventLog.UserName = myReader.GetString(2);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(3) is DBNull))
                                    myUserDefinedEventLog.Comments = myReader.GetString(3);
                                al.Add(myUserDefinedEventLog);
                            }
                        } while (myReader.NextResult());
                        break;

                    // DataLog rows: the ID at 0, the loop at 1, a required timestamp at 2, then
                    // eighteen optional columns at 3 to 20. All of these are read as doubles and
                    // narrowed to float, except Mode and Units at 6 and 7, which are strings.
                    case "DataLog":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                DataLog myDataLog = new DataLog();
                                myDataLog.DataLogID = myReader.GetDecimal(0);
                                // LoopID alone goes through Convert.ToDecimal on the boxed value,
                                // so any numeric SQL type converts, and an int 7 becomes 7m. A
                                // null here throws InvalidCastException, because DBNull cannot be
                                // converted to decimal.
                                myDataLog.LoopID = Convert.ToDecimal(myReader.GetValue(1));
                                myDataLog.Datetime = myReader.GetDateTime(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myDataLog.SP = (float)myReader.GetDouble(3);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(4) is DBNull))
                                    myDataLog.PV = (float)myReader.GetDouble(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myDataLog.Output = (float)myReader.GetDouble(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myDataLog.Mode = myReader.GetString(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myDataLog.Units = myReader.GetString(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myDataLog.Proportional = (float)myReader.GetDouble(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myDataLog.Integral = (float)myReader.GetDouble(9);
                                if (!(myReader.GetValue(10) is DBNull))
                                    myDataLog.Derivative = (float)myReader.GetDouble(10);
                                if (!(myReader.GetValue(11) is DBNull))
                                    myDataLog.Deadband = (float)myReader.GetDouble(11);
                                // ControlMode is numeric here, read as a double and narrowed to
                                // float.
                                if (!(myReader.GetValue(12) is DBNull))
                                    myDataLog.ControlMode = (float)myReader.GetDouble(12);
                                if (!(myReader.GetValue(13) is DBNull))
                                    myDataLog.Totalizer = (float)myReader.GetDouble(13);
                                if (!(myReader.GetValue(14) is DBNull))
                                    myDataLog.SPL = (float)myReader.GetDouble(14);
                                if (!(myReader.GetValue(15) is DBNull))
                                    myDataLog.SPH = (float)myReader.GetDouble(15);
                                if (!(myReader.GetValue(16) is DBNull))
                                    myDataLog.Unused1 = (float)myReader.GetDouble(16);
                                if (!(myReader.GetValue(17) is DBNull))
                                    myDataLog.Unused2 = (float)myReader.GetDouble(17);
                                if (!(myReader.GetValue(18) is DBNull))
                                    myDataLog.Unused3 = (float)myReader.GetDouble(18);
                                if (!(myReader.GetValue(19) is DBNull))
                                    myDataLog.Unused4 = (float)myReader.GetDouble(19);
                                if (!(myReader.GetValue(20) is DBNull))
                                    myDataLog.Unused5 = (float)myReader.GetDouble(20);
                                al.Add(myDataLog);
                            }
                        } while (myReader.NextResult());
                        break;
                    // AlarmLog rows: three required IDs, optional Type and Activity, a required
                    // Datetime and Value, and an optional AcknowledgeBy.
                    case "AlarmLog":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                AlarmLog myAlarmLog = new AlarmLog();
                                myAlarmLog.AlarmLogID = myReader.GetDecimal(0);
                                myAlarmLog.AlarmID = myReader.GetDecimal(1);
                                myAlarmLog.LoopID = myReader.GetDecimal(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myAlarmLog.Type = myReader.GetString(3);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(4) is DBNull))
                                    myAlarmLog.Activity = myReader.GetString(4);
                                myAlarmLog.Datetime = myReader.GetDateTime(5);
                                // Value has no guard here, so every alarm log row needs a non-null
                                // float column at position 6.
                                myAlarmLog.Value = (float)myReader.GetDouble(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myAlarmLog.AcknowledgeBy = myReader.GetString(7);
                                al.Add(myAlarmLog);
                            }
                        } while (myReader.NextResult());
                        break;
                    // Every EFT column is required: an ID, start and end date/times, and the
                    // Assumed bit; any null throws.
                    case "EFT":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                EFT myEFT = new EFT();
                                myEFT.EFTID = myReader.GetDecimal(0);
                                myEFT.StartTime = myReader.GetDateTime(1);
                                myEFT.EndTime = myReader.GetDateTime(2);
                                myEFT.Assumed = myReader.GetBoolean(3);
                                al.Add(myEFT);
                            }
                        } while (myReader.NextResult());
                        break;

                    // StaticVariables rows: RecordID and ElementID, then Static1 to Static16 at
                    // positions 2 to 17, each optional and narrowed to float, so Static n is
                    // column n + 1.
                    case "StaticVariables":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                StaticVariables myStaticVariable = new StaticVariables();
                                myStaticVariable.RecordID = myReader.GetDecimal(0);
                                myStaticVariable.ElementID = myReader.GetDecimal(1);
                                if (!(myReader.GetValue(2) is DBNull))
                                    myStaticVariable.Static1 = (float)myReader.GetDouble(2);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(3) is DBNull))
                                    myStaticVariable.Static2 = (float)myReader.GetDouble(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myStaticVariable.Static3 = (float)myReader.GetDouble(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myStaticVariable.Static4 = (float)myReader.GetDouble(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myStaticVariable.Static5 = (float)myReader.GetDouble(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myStaticVariable.Static6 = (float)myReader.GetDouble(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myStaticVariable.Static7 = (float)myReader.GetDouble(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myStaticVariable.Static8 = (float)myReader.GetDouble(9);
                                if (!(myReader.GetValue(10) is DBNull))
                                    myStaticVariable.Static9 = (float)myReader.GetDouble(10);
                                if (!(myReader.GetValue(11) is DBNull))
                                    myStaticVariable.Static10 = (float)myReader.GetDouble(11);
                                if (!(myReader.GetValue(12) is DBNull))
                                    myStaticVariable.Static11 = (float)myReader.GetDouble(12);
                                if (!(myReader.GetValue(13) is DBNull))
                                    myStaticVariable.Static12 = (float)myReader.GetDouble(13);
                                if (!(myReader.GetValue(14) is DBNull))
                                    myStaticVariable.Static13 = (float)myReader.GetDouble(14);
                                if (!(myReader.GetValue(15) is DBNull))
                                    myStaticVariable.Static14 = (float)myReader.GetDouble(15);
                                if (!(myReader.GetValue(16) is DBNull))
                                    myStaticVariable.Static15 = (float)myReader.GetDouble(16);
                                if (!(myReader.GetValue(17) is DBNull))
                                    myStaticVariable.Static16 = (float)myReader.GetDouble(17);
                                al.Add(myStaticVariable);
                            }
                        } while (myReader.NextResult());
                        break;
                    // GlobalVariables rows: RecordID, then Global1 to Global16 at positions 1 to
                    // 16, each optional and narrowed to float, so Global n is column n.
                    case "GlobalVariables":
                        do
                        {
                            while (myReader.Read())
                            {
                                // Here I read the present row and access it by Column index
                                GlobalVariables myGlobalVariable = new GlobalVariables();
                                myGlobalVariable.RecordID = myReader.GetDecimal(0);
                                if (!(myReader.GetValue(1) is DBNull))
                                    myGlobalVariable.Global1 = (float)myReader.GetDouble(1);  // ****Be Careful if you may have DBNull values***
                                if (!(myReader.GetValue(2) is DBNull))
                                    myGlobalVariable.Global2 = (float)myReader.GetDouble(2);
                                if (!(myReader.GetValue(3) is DBNull))
                                    myGlobalVariable.Global3 = (float)myReader.GetDouble(3);
                                if (!(myReader.GetValue(4) is DBNull))
                                    myGlobalVariable.Global4 = (float)myReader.GetDouble(4);
                                if (!(myReader.GetValue(5) is DBNull))
                                    myGlobalVariable.Global5 = (float)myReader.GetDouble(5);
                                if (!(myReader.GetValue(6) is DBNull))
                                    myGlobalVariable.Global6 = (float)myReader.GetDouble(6);
                                if (!(myReader.GetValue(7) is DBNull))
                                    myGlobalVariable.Global7 = (float)myReader.GetDouble(7);
                                if (!(myReader.GetValue(8) is DBNull))
                                    myGlobalVariable.Global8 = (float)myReader.GetDouble(8);
                                if (!(myReader.GetValue(9) is DBNull))
                                    myGlobalVariable.Global9 = (float)myReader.GetDouble(9);
                                if (!(myReader.GetValue(10) is DBNull))
                                    myGlobalVariable.Global10 = (float)myReader.GetDouble(10);
                                if (!(myReader.GetValue(11) is DBNull))
                                    myGlobalVariable.Global11 = (float)myReader.GetDouble(11);
                                if (!(myReader.GetValue(12) is DBNull))
                                    myGlobalVariable.Global12 = (float)myReader.GetDouble(12);
                                if (!(myReader.GetValue(13) is DBNull))
                                    myGlobalVariable.Global13 = (float)myReader.GetDouble(13);
                                if (!(myReader.GetValue(14) is DBNull))
                                    myGlobalVariable.Global14 = (float)myReader.GetDouble(14);
                                if (!(myReader.GetValue(15) is DBNull))
                                    myGlobalVariable.Global15 = (float)myReader.GetDouble(15);
                                if (!(myReader.GetValue(16) is DBNull))
                                    myGlobalVariable.Global16 = (float)myReader.GetDouble(16);
                                al.Add(myGlobalVariable);
                            }
                        } while (myReader.NextResult());
                        break;
                    // An unrecognised table name returns at once without calling Read, so the
                    // reader is left where the caller handed it over.
                    default:
                        /* TableNotFound */
                        sqlInformation.SqlError = SqlInformation.SqlExceptionType.TableNotFound;
                        // Here al.Count is just the number of entries the caller already had in
                        // the list, since nothing was added.
                        sqlInformation.NumberofRowsEffected = al.Count;
                        return sqlInformation;
                }
                // Be Careful here, RecordsAffected 
                // RecordsAffected is similar to NumberOfRowsEffected except that if a transaction rollback occurs when the SqlDataReader 
                // is opened with CommandBehavior.CloseConnection, the value changes to -1, which is the recommended default value
                // so always use NumberOfRowsEffected to get the count 
                sqlInformation.NumberofRowsEffected = al.Count;
                // Reached after any named branch has consumed every result set; a reader with no
                // rows still reports Success, with a count equal to the list's prior size.
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException err)
            {
                // This handler must stay before the general Exception handler, because C# rejects
                // a catch for a derived type placed after one for its base. sTrace is not built in
                // this method, so GetFrame(1) names a frame of the trace it already holds. The
                // full exception text goes to the log.
                eventLogger.LogEvent(NBSEventLogger.LogType.FileAndEvent, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.getArrayFromReader  Database Name is " + databaseName + ", Table name is " + table + " -  " + err.ToString());
                // err.Number, the SQL Server error number, is turned into the SqlInformation error
                // type by getExceptiondetails, while only the short message goes back to the
                // caller.
                sqlInformation.SqlError = getExceptiondetails(err.Number);
                sqlInformation.ExceptionMessage = err.Message;
                // Rows added before the failure stay in al, so the count reports the partial list:
                // 4 if the error hit on the fifth row of a list that started empty.
                sqlInformation.NumberofRowsEffected = al.Count;
                return sqlInformation;
            }
            catch (Exception err)
            {
                // Catches every other error raised while reading, such as SqlNullValueException
                // from an unguarded null, InvalidCastException from a column of an unexpected
                // type, and IndexOutOfRangeException from a position past the last column; the log
                // text matches the SqlException handler.
                eventLogger.LogEvent(NBSEventLogger.LogType.FileAndEvent, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.getArrayFromReader  Database Name is " + databaseName + ", Table name is " + table + " -  " + err.ToString());
                // All non-SQL errors map to Others, so the caller can tell them apart only by
                // ExceptionMessage.
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.NumberofRowsEffected = al.Count;
                // ExceptionMessage is set after the count here, the reverse of the SqlException
                // handler. The order does not matter, since nothing reads either value before the
                // return.
                sqlInformation.ExceptionMessage = err.Message;
                return sqlInformation;
            }
        }
    }
}
