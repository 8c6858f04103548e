/*
 * Writes the property values of one in-memory record object back to its row in a named table of a
 * named SQL Server database, and reports the outcome in a SqlInformation result. UpdateDb reads
 * the whole table through a SqlDataAdapter and picks a branch by exact table name. Each branch
 * finds rows whose first column equals the object's key, copies the object's properties into them
 * by column position, and pushes the changes through the adapter's generated update command. The
 * method uses the dataSource, cs, recipeDatabase, eventLogger and sTrace members of the partial
 * class. Failures are not thrown to the caller: they are logged and turned into an error code and
 * message on the result.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using NbsEventLogger;


namespace DbSetup
{
	public partial class DatabaseSetup
	{
        #region "Database Updates"

		/// <summary>
		/// Updates the row of the given table whose first column matches the key of obj, where obj
		/// must be the record type paired with that table name in the switch below. When
		/// databaseName equals recipeDatabase, most record types also write their RecipeID column,
		/// because tables in that database carry that extra column. The returned SqlInformation is
		/// never null, and NumberofRowsEffected holds the total of all adapter updates made.
		/// </summary>
		public SqlInformation UpdateDb(
													Object obj,
													string databaseName,
													string table)
		{
			// Created before the try so that every exit, including both catch blocks and the
			// default branch, fills in and returns this same object; NumberofRowsEffected starts
			// at its default and is only ever added to.
			SqlInformation sqlInformation = new SqlInformation();
			// The connection string is dataSource, then ";database=" plus databaseName, then the
			// cs suffix; for a databaseName of X the middle reads ";database=X; ". The connection
			// is not opened here, because Fill and Update open and close it themselves when they
			// find it closed.
			SqlConnection conn = new SqlConnection(dataSource + ";database="+ databaseName + "; " + cs);
				

            try
            {
                // QuoteIdentifier wraps the table name in square brackets and doubles any closing
                // bracket inside it, so "Loops" becomes "[Loops]". Every row and column of the
                // table is read into memory, and the matching row is then found by scanning rather
                // than by a WHERE clause.
                SqlDataAdapter dataAdapter = new SqlDataAdapter("Select * from " + new SqlCommandBuilder().QuoteIdentifier(table), conn);
                DataTable dataTable = new DataTable();
                // Building the command builder on the adapter is what supplies the UPDATE command
                // that dataAdapter.Update uses later. It derives that command from the select's
                // result set, so the table needs a primary key or unique column; otherwise Update
                // throws InvalidOperationException, which lands in the general catch as Others.
                SqlCommandBuilder sqlCommandBuilder = new SqlCommandBuilder(dataAdapter);
                // AddWithKey loads the primary key and column constraints into dataTable along
                // with the data, so that modified rows carry key information for the generated
                // update.
                dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey;
                // The timeout is in seconds and is set on the select used by Fill; it allows for
                // large tables, since the whole table is read.
                dataAdapter.SelectCommand.CommandTimeout = 1000;

                // If the table does not exist in the database, this throws a SqlException, so the
                // TableNotFound code in the default branch is reached only for tables that exist
                // but have no case below.
                dataAdapter.Fill(dataTable);

                // Matching is exact and case-sensitive C# string equality. A call with "loops" can
                // still select from the database, which may accept that spelling, but it then
                // falls to default and returns TableNotFound.
                switch (table)
                {
                    case "Loops":
                     // The "as" cast yields null when obj is not a Loops. The first row then
                     // throws NullReferenceException at loop.LoopID, which is reported as Others.
                     // An empty table never reaches that line and returns Success with zero rows.
                     Loops loop = obj as Loops;
                     int ver = 0;
                     foreach (DataRow dr in dataTable.Rows)
                     {
                        // The first column must hold a decimal value for this cast; a different
                        // numeric column type, or DBNull, throws InvalidCastException and ends in
                        // the general catch.
                        if ((decimal)dr[0] == loop.LoopID)
                        {
                            dr[1] = loop.UserName; 
                            dr[2] = loop.LoopName;
                            dr[3] = loop.AliasName;
                            // Boxing a null nullable value gives null, which is replaced by
                            // DBNull.Value so the column is stored as a database NULL. Any value
                            // present is written as it is.
                            dr[4] = (object)loop.InitialSetpoint == null  ? Convert.DBNull : loop.InitialSetpoint;
                            dr[5] = (object)loop.EquipmentID == null ? Convert.DBNull : loop.EquipmentID;                         
                            dr[6] = loop.OPCServerTagSP;                          
                            dr[7] = loop.OPCServerTagPV;
                            dr[8] = loop.OPCServerTagOUT;
                            dr[9] = loop.OPCServerTagMODE;
                            dr[10] = loop.OPCServerTagUNITS;
                            dr[11] = loop.InActive;
                            dr[12] = loop.LoopShutdownable;
                            dr[13] = loop.LoopShutdown;
                             // The offset is reset on each matching row, so it depends only on the
                             // database name and not on an earlier match.
                             ver = 0;                        
                            // Only recipe database tables have RecipeID at position 14, so every
                            // later column sits one position further along there.
                            if (databaseName == recipeDatabase)
                            {
                                 ver = 1;
                                dr[14] = loop.RecipeID;
                            }

                            // Worked offsets: outside the recipe database ver is 0, so
                            // OPCServerTagProp lands in column 14 and Unused5 in 26. In the recipe
                            // database ver is 1, so RecipeID takes 14, OPCServerTagProp moves to
                            // 15 and Unused5 to 27.
                            dr[14 + ver] = loop.OPCServerTagProp;
                            dr[15 + ver] = loop.OPCServerTagIntegral;
							dr[16 + ver] = loop.OpcServerTagDerivative;
							dr[17 + ver] = loop.OPCServerTagDeadBand;
							dr[18 + ver] = loop.OPCServerTagControlMode;
							dr[19 + ver] = loop.OPCServerTagTotalizer;   
							dr[20 + ver] = loop.OPCServerTagSPL;
							dr[21 + ver] = loop.OPCServerTagSPH;					      
							dr[22 + ver] = loop.Unused1; 
							dr[23 + ver] = loop.Unused2; 
							dr[24 + ver] = loop.Unused3; 
							dr[25 + ver] = loop.Unused4; 
							dr[26 + ver] = loop.Unused5;
							
							// Update sends every row the table currently marks as modified and
							// accepts those changes, so a second match later in the scan sends
							// only its own changes. Each matching row adds its count here, and a
							// key that appears twice is updated and counted twice.
							sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
                case "Email":
                    // Like every case below, a mismatched obj type throws on the first row's key
                    // comparison and is reported as Others.
                    Email ema = obj as Email;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == ema.EmailID)
                        {
                            dr[1] = ema.EmailTo;
                            dr[2] = ema.SMTPServer;
                            dr[3] = ema.UserName;
                            dr[4] = ema.Password;
                            dr[5] = ema.EmailFrom;
                            // PortNumber is one of the two Email fields checked for null; the
                            // others are written as they are.
                            dr[6] = (object)ema.PortNumber == null ? Convert.DBNull : ema.PortNumber;
                            dr[7] = ema.Col1; ;
                            dr[8] = ema.Col2;

                            // Outside the recipe database the table has no column 9, so RecipeID
                            // is neither written nor read there.
                            if (databaseName == recipeDatabase)
                            {
                                dr[9] = ema.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
                case "Equipment":
                    Equipment equip = obj as Equipment;                    
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Rows are keyed on EquipmentID, which the Loops branch also writes into
                        // its own column 5.
                        if ((decimal)dr[0] == equip.EquipmentID)
                        {
                            dr[1] = equip.EquipmentName;
                            dr[2] = equip.UserName;
                            dr[3] = equip.Description;
                            dr[4] = (object)equip.ConnectionID == null ? Convert.DBNull : equip.ConnectionID; ;
                            dr[5] = equip.OPCServerName;
                            dr[6] = equip.CtrlVer;
                            dr[7] = equip.Name;
                            dr[8] = equip.Type;
                            dr[9] = equip.Lock;
                            dr[10] = equip.SoftVer;
                            dr[11] = equip.DeviceLockable;
                            dr[12] = equip.Locked;

                            if (databaseName == recipeDatabase)
                            {
                                // RecipeID follows Locked, as the last column of the recipe
                                // database version of the table.
                                dr[13] = equip.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
                case "Trend":
                    Trend trd = obj as Trend;
                    foreach (DataRow dr in dataTable.Rows)
                        {
                            // Trend rows are keyed on RecordID, not TrendID; TrendID is written as
                            // ordinary data in column 1, so several rows can share one trend.
                            if ((decimal)dr[0] == trd.RecordID)
                            {
                                dr[1] = trd.TrendID;
                                dr[2] = trd.TrendPOS;
                                dr[3] = trd.TrendViewName;
                                dr[4] = trd.LoopID;
                                dr[5] = trd.Param;
                                dr[6] = trd.Format;
                                // Only the display limits may be null; TrendPOS, StartTime,
                                // EndTime and the other fields are written as they are.
                                dr[7] = (object)trd.DisplayHigh == null ? Convert.DBNull : trd.DisplayHigh;
                                dr[8] = (object)trd.DisplayLow == null ? Convert.DBNull : trd.DisplayLow;
                                dr[9] = trd.StartTime;
                                dr[10] = trd.EndTime;
                                dr[11] = trd.Color;

                                if (databaseName == recipeDatabase)
                                {
                                    dr[12] = trd.RecipeID;
                                }
                                
                                sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                            }
                    }
                    break;

            case "Alarm":    Alarm alm = obj as Alarm;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Each of the four limit columns can be NULL on its own, so an alarm may
                        // set any subset of the low, low-low, high and high-high limits.
                        if ((decimal)dr[0] == alm.AlarmID)
                        {
                            dr[1] = alm.LoopID;
                            dr[2] = alm.Type;
                            dr[3] = (object)alm.LoLoLim == null ? Convert.DBNull : alm.LoLoLim;
                            dr[4] = (object)alm.LoLim == null ? Convert.DBNull : alm.LoLim;
                            dr[5] = (object)alm.HiHiLim == null ? Convert.DBNull : alm.HiHiLim;
                            dr[6] = (object)alm.HiLim == null ? Convert.DBNull : alm.HiLim;
                            dr[7] = alm.LoShutDownList;
                            dr[8] = alm.HiShutDownList; ;
                            dr[9] = alm.Priority;
                            dr[10] = alm.Enable;
                            dr[11] = alm.Audible;
                            dr[12] = alm.UserName;

                            if (databaseName == recipeDatabase)
                            {
                                dr[13] = alm.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "Security": Security sec = obj as Security;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == sec.SecurityID)
                        {
                            dr[1] = sec.UserName;
                            dr[2] = sec.AccessLevel;

                            if (databaseName == recipeDatabase)
                            {
                                dr[3] = sec.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "Synoptic": Synoptic syn = obj as Synoptic;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Keyed on RecordID like Trend, with SynopticID written as data in column
                        // 1.
                        if ((decimal)dr[0] == syn.RecordID)
                        {
                            dr[1] = syn.SynopticID;
                            dr[2] = syn.SynopticViewName;
                            dr[3] = syn.Element;
                            dr[4] = (object)syn.LoopID == null ? Convert.DBNull : syn.LoopID;
                            dr[5] = syn.Param;
                            dr[6] = syn.Format;
                            dr[7] = syn.X1;
                            dr[8] = syn.Y1;
                            dr[9] = syn.X2;
                            dr[10] = syn.Y2;
                            dr[11] = (object)syn.DisplayHigh == null ? Convert.DBNull : syn.DisplayHigh;
                            dr[12] = (object)syn.DisplayLow == null ? Convert.DBNull : syn.DisplayLow;
                            dr[13] = syn.Color;
                            dr[14] = syn.UserName;

                            if (databaseName == recipeDatabase)
                            {
                                // RecipeID sits at 15, after the fifteen columns 0 to 14 that
                                // every Synoptic table has.
                                dr[15] = syn.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "Program": Program prg = obj as Program;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Program rows are keyed on RecordID, and ProgramID is data in column 1.
                        if ((decimal)dr[0] == prg.RecordID)
                        {
                            dr[1] = prg.ProgramID;
                            dr[2] = prg.ProgramViewName;
                            dr[3] = prg.Element;
                            dr[4] = (object)prg.LoopID1 == null ? Convert.DBNull : prg.LoopID1;
                            dr[5] = (object)prg.LoopID2 == null ? Convert.DBNull : prg.LoopID2;
                            dr[6] = prg.Param1;
                            dr[7] = prg.Param2;
                            dr[8] = prg.X1;
                            dr[9] = prg.Y1;
                            dr[10] = prg.X2;
                            dr[11] = prg.Y2;
                            // The four inputs and Value, like the two loop ids, each become NULL
                            // when unset.
                            dr[12] = (object)prg.Input1 == null ? Convert.DBNull : prg.Input1;
                            dr[13] = (object)prg.Input2 == null ? Convert.DBNull : prg.Input2;
                            dr[14] = (object)prg.Input3 == null ? Convert.DBNull : prg.Input3;
                            dr[15] = (object)prg.Input4 == null ? Convert.DBNull : prg.Input4;
                            dr[16] = prg.Active;
                            dr[17] = (object)prg.Value == null ? Convert.DBNull : prg.Value;
                            dr[18] = prg.ProgramText;
                            dr[19] = prg.Comments;
                            dr[20] = prg.ErrorText;

                            if (databaseName == recipeDatabase)
                            {
                                // RecipeID takes column 21, after ErrorText, only in the recipe
                                // database.
                                dr[21] = prg.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "Folder": Folder fol = obj as Folder;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Folder, BCVersion, Recipe, SecurityVariables, Batch, RunningBatches,
                        // EventLog, UserDefinedEventLog, DataLog, AlarmLog, EFT, StaticVariables
                        // and GlobalVariables have no recipe branch; they are written the same way
                        // in every database.
                        if ((decimal)dr[0] == fol.FolderID)
                        {
                            dr[1] = fol.Name;
                            dr[2] = fol.Description;
                            // ParentFolderID is written as it is, with no null check.
                            dr[3] = fol.ParentFolderID;
                            dr[4] = fol.IsBatch;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "BCVersion": BCVersion bvr = obj as BCVersion;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == bvr.BCVersionID)
                        {
                            dr[1] = bvr.BCVersionName;
                            dr[2] = bvr.TimeRemaining;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;

            case "Recipe": Recipe rcp = obj as Recipe;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // The Recipe table itself is keyed on RecipeID in column 0; FolderID in
                        // column 6 ties the recipe to a Folder row.
                        if ((decimal)dr[0] == rcp.RecipeID)
                        {
                            dr[1] = rcp.RecipeName;
                            dr[2] = rcp.Description;
                            dr[3] = rcp.UsedInBatch;
                            dr[4] = rcp.Owner;
                            dr[5] = rcp.DateTime;
                            dr[6] = rcp.FolderID;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
           
            case "SecurityVariables": SecurityVariables sccr = obj as SecurityVariables;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == sccr.SecurityVariableID)
                        {
                            dr[1] = sccr.LogOffTime;
                            dr[2] = sccr.SecurityEnabled;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;

            case "Batch": 
                    Batch bth = obj as Batch;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Batch writes RecipeID into column 3 in every database, unlike the
                        // recipe-only RecipeID columns of the configuration tables.
                        if ((decimal)dr[0] == bth.BatchID)
                        {
                            dr[1] = bth.BatchName;
                            dr[2] = bth.Description;
                            dr[3] = bth.RecipeID;
                            // DataLogInterval is the only Batch field turned into NULL when unset.
                            dr[4] = (object)bth.DataLogInterval == null ? Convert.DBNull : bth.DataLogInterval;
                            dr[5] = bth.Owner;
                            dr[6] = bth.DateTime;
                            dr[7] = bth.DisplayDecimalHours;
                            dr[8] = bth.FolderID;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "RunningBatches": RunningBatches rb = obj as RunningBatches;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // RunningBatches is keyed on BatchID, the same key as Batch, and carries
                        // only its name and running flag.
                        if ((decimal)dr[0] == rb.BatchID)
                        {
                            dr[1] = rb.BatchName;
                            dr[2] = rb.Running;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "BatchView": BatchView bv = obj as BatchView;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // BatchView rows are keyed on ProgramID; the synoptic, trend and alarm ids
                        // are written as data.
                        if ((decimal)dr[0] == bv.ProgramID)
                        {
                            dr[1]  = bv.SynopticID;
                            dr[2] = bv.TrendID;
                            dr[3] = bv.AlarmID;

                            if (databaseName == recipeDatabase)
                            {
                                // As in the other recipe branches, column 4 is touched only in the
                                // recipe database.
                                dr[4] = bv.RecipeID;
                            }
                            
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "EventLog": EventLog el = obj as EventLog;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == el.EventID)
                        {
                            dr[1] = el.TimeStamp;
                            dr[2] = el.Description;
                            // Value is the only EventLog field that can become NULL; TimeStamp and
                            // the text fields are written as they are.
                            dr[3] = (object)el.Value == null ? Convert.DBNull : el.Value;
                            dr[4] = el.UserName;
                            dr[5] = el.Comments;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "UserDefinedEventLog": UserDefinedEventLog udel = obj as UserDefinedEventLog;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // UserDefinedEventLog shares the EventID key name with EventLog but has no
                        // Description or Value columns.
                        if ((decimal)dr[0] == udel.EventID)
                        {
                            dr[1] = udel.TimeStamp;
                            dr[2] = udel.UserName;
                            dr[3] = udel.Comments;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
                case "DataLog": DataLog dlg = obj as DataLog;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        if ((decimal)dr[0] == dlg.DataLogID)
                        {
                            dr[1] = dlg.LoopID;
                            dr[2] = dlg.Datetime;
                            // Apart from LoopID, Datetime, Mode and Units, every measured or
                            // tuning value in a data log row can be stored as NULL.
                            dr[3] = (object)dlg.SP == null ? Convert.DBNull : dlg.SP;
                            dr[4] = (object)dlg.PV == null ? Convert.DBNull : dlg.PV;
                            dr[5] = (object)dlg.Output == null ? Convert.DBNull : dlg.Output;
                            dr[6] = dlg.Mode;
                            dr[7] = dlg.Units;
                            dr[8] = (object)dlg.Proportional == null ? Convert.DBNull : dlg.Proportional;
                            dr[9] = (object)dlg.Integral == null ? Convert.DBNull : dlg.Integral;
                            dr[10] = (object)dlg.Derivative == null ? Convert.DBNull : dlg.Derivative;
                            dr[11] = (object)dlg.Deadband == null ? Convert.DBNull : dlg.Deadband;
                            dr[12] = (object)dlg.ControlMode == null ? Convert.DBNull : dlg.ControlMode;
                            dr[13] = (object)dlg.Totalizer == null ? Convert.DBNull : dlg.Totalizer;
                            dr[14] = (object)dlg.SPL == null ? Convert.DBNull : dlg.SPL;
                            dr[15] = (object)dlg.SPH == null ? Convert.DBNull : dlg.SPH;
                            // The five Unused columns follow the same null rule as the measured
                            // values.
                            dr[16] = (object)dlg.Unused1 == null ? Convert.DBNull : dlg.Unused1;
                            dr[17] = (object)dlg.Unused2 == null ? Convert.DBNull : dlg.Unused2;
                            dr[18] = (object)dlg.Unused3 == null ? Convert.DBNull : dlg.Unused3;
                            dr[19] = (object)dlg.Unused4 == null ? Convert.DBNull : dlg.Unused4;
                            dr[20] = (object)dlg.Unused5 == null ? Convert.DBNull : dlg.Unused5;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "AlarmLog": AlarmLog al = obj as AlarmLog;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // Every AlarmLog field, including Value, is written as it is, with no null
                        // check.
                        if ((decimal)dr[0] == al.AlarmLogID)
                        {
                            dr[1] = al.AlarmID;
                            dr[2] = al.LoopID;
                            dr[3] = al.Type;
                            dr[4] = al.Activity;
                            dr[5] = al.Datetime;
                            dr[6] = al.Value;
                            dr[7] = al.AcknowledgeBy;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "EFT": EFT eft = obj as EFT;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // EFT rows hold only a start time, an end time and the Assumed flag.
                        if ((decimal)dr[0] == eft.EFTID)
                        {
                            dr[1] = eft.StartTime;                          
                            dr[2] = eft.EndTime;
                            dr[3] = eft.Assumed;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "StaticVariables": StaticVariables sv = obj as StaticVariables;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // ElementID in column 1 is written as it is, while each of the sixteen
                        // static slots after it may be NULL.
                        if ((decimal)dr[0] == sv.RecordID)
                        {
                            dr[1] = sv.ElementID;
                            dr[2] = (object)sv.Static1 == null ? Convert.DBNull : sv.Static1;
                            dr[3] = (object)sv.Static2 == null ? Convert.DBNull : sv.Static2;
                            dr[4] = (object)sv.Static3 == null ? Convert.DBNull : sv.Static3;
                            dr[5] = (object)sv.Static4 == null ? Convert.DBNull : sv.Static4;
                            dr[6] = (object)sv.Static5 == null ? Convert.DBNull : sv.Static5;
                            dr[7] = (object)sv.Static6 == null ? Convert.DBNull : sv.Static6;
                            dr[8] = (object)sv.Static7 == null ? Convert.DBNull : sv.Static7;
                            dr[9] = (object)sv.Static8 == null ? Convert.DBNull : sv.Static8;
                            dr[10] = (object)sv.Static9 == null ? Convert.DBNull : sv.Static9;
                            dr[11] = (object)sv.Static10 == null ? Convert.DBNull : sv.Static10;
                            dr[12] = (object)sv.Static11 == null ? Convert.DBNull : sv.Static11;
                            dr[13] = (object)sv.Static12 == null ? Convert.DBNull : sv.Static12;
                            dr[14] = (object)sv.Static13 == null ? Convert.DBNull : sv.Static13;
                            dr[15] = (object)sv.Static14 == null ? Convert.DBNull : sv.Static14;
                            dr[16] = (object)sv.Static15 == null ? Convert.DBNull : sv.Static15;
                            dr[17] = (object)sv.Static16 == null ? Convert.DBNull : sv.Static16;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }
                    break;
            case "GlobalVariables": GlobalVariables glb = obj as GlobalVariables;
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // GlobalVariables has no non-key data other than the sixteen global slots,
                        // and each may be NULL.
                        if ((decimal)dr[0] == glb.RecordID)
                        {
                            dr[1] = (object)glb.Global1 == null ? Convert.DBNull : glb.Global1;
                            dr[2] = (object)glb.Global2 == null ? Convert.DBNull : glb.Global2;
                            dr[3] = (object)glb.Global3 == null ? Convert.DBNull : glb.Global3;
                            dr[4] = (object)glb.Global4 == null ? Convert.DBNull : glb.Global4;
                            dr[5] = (object)glb.Global5 == null ? Convert.DBNull : glb.Global5;
                            dr[6] = (object)glb.Global6 == null ? Convert.DBNull : glb.Global6;
                            dr[7] = (object)glb.Global7 == null ? Convert.DBNull : glb.Global7;
                            dr[8] = (object)glb.Global8 == null ? Convert.DBNull : glb.Global8;
                            dr[9] = (object)glb.Global9 == null ? Convert.DBNull : glb.Global9;
                            dr[10] = (object)glb.Global10 == null ? Convert.DBNull : glb.Global10;
                            dr[11] = (object)glb.Global11 == null ? Convert.DBNull : glb.Global11;
                            dr[12] = (object)glb.Global12 == null ? Convert.DBNull : glb.Global12;
                            dr[13] = (object)glb.Global13 == null ? Convert.DBNull : glb.Global13;
                            dr[14] = (object)glb.Global14 == null ? Convert.DBNull : glb.Global14;
                            dr[15] = (object)glb.Global15 == null ? Convert.DBNull : glb.Global15;
                            dr[16] = (object)glb.Global16 == null ? Convert.DBNull : glb.Global16;
                            sqlInformation.NumberofRowsEffected += dataAdapter.Update(dataTable);
                        }
                    }

                break;
                default:
                    // Reached only for a table that exists in the database, since Fill has already
                    // run; nothing has been modified, so NumberofRowsEffected is still zero.
                    sqlInformation.SqlError = SqlInformation.SqlExceptionType.TableNotFound;
                    return sqlInformation;
                }
                // Fill and Update leave the connection as they found it, so it is normally closed
                // already here.
                conn.Close();
                // Success is reported even when no row matched the key, so callers must check
                // NumberofRowsEffected to know whether a row was changed.
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException sqlex)
            {
                // The log entry names the method found in frame 1 of sTrace, the database, the
                // table and the full exception text, and goes to both the local log and the event
                // viewer.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.Local | NBSEventLogger.LogTargets.EventViewer, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb  Database Name is " + databaseName + " Table is " + table + " -  " + sqlex.ToString());
                // The SQL Server error number is mapped to an error code by getExceptiondetails,
                // and the message is kept for display.
                sqlInformation.SqlError = getExceptiondetails(sqlex.Number);
                sqlInformation.ExceptionMessage = sqlex.Message;
                // Closed here so that the connection does not stay open on the error path before
                // returning.
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();

                }
                return sqlInformation;
            }
            catch (Exception ex)
            {
                // This handler must come after the SqlException one. It catches the cast, null
                // reference and command builder failures listed above and reports them all as
                // Others.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.Local | NBSEventLogger.LogTargets.EventViewer, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb  Database Name is " + databaseName + " Table is " + table + " -  " + ex.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = ex.Message;
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();

                }
                return sqlInformation;
            }
            finally
            {
                // Runs on every exit, including the early return in default and the returns inside
                // both catch blocks, so the connection is closed in all cases.
                if (conn.State == ConnectionState.Open)
                {
                   conn.Close();
                   
                }

            }
          
        }
        
		#endregion
	}
}
