/*
 * Maintains the application's SQL Server databases: it deletes rows by key, creates a database and
 * fills it from an embedded table script, repairs a database that cannot be opened, lays out
 * in-memory status tables, maps SQL error numbers to result categories and backs up a database.
 * Each public method returns a SqlInformation whose SqlError holds Success or a failure category,
 * and most failures are caught rather than thrown. Connection strings are built from the shared
 * dataSource and cs fields, with ";database=name" inserted when a specific database is targeted.
 * Error paths log through eventLogger, naming the method in frame 1 of sTrace, and
 * getExceptiondetails turns SqlException numbers into categories. TroubleshootDb probes a database
 * and may call CreateDb, which creates the database and then calls CreateTables.
 */
using System;
using System.IO;
using System.Reflection;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Media;

using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;


using NbsEventLogger;


namespace DbSetup
{
	/// <summary>
	/// Summary description for Databasesetup.
	/// </summary>
	public partial class DatabaseSetup
	{

/// **********************************************************************************************************
/// * The method is used to Delete Data from a Database
/// ***********************************************************************************************************

		public SqlInformation DeleteDb(Object obj,string databaseName,string table)
		{
			// Deletes the single row of a known table that matches the key property of obj, and
			// reports the affected row count in NumberofRowsEffected.
			SqlInformation sqlInformation= new SqlInformation();
			// With a dataSource of "Server=X" and databaseName "Recipes", the connection string
			// becomes "Server=X;database=Recipes; " followed by cs.
			SqlConnection conn = new SqlConnection(dataSource+";database="+databaseName+"; "+cs);

			
			
			
			try{
				SqlCommand cmd = conn.CreateCommand();
				// The timeout is in seconds, so a delete may run for up to 1000 seconds before it
				// fails.
				cmd.CommandTimeout=1000;

                // The connection opens before the table name is checked, so an unreachable
                // database is reported through the SqlException catch even when the table name is
                // unknown.
                conn.Open();
				string sqldelete;
				// The table name picks both the key column and the type obj is cast to; the name
				// is also copied into the SQL text. Matching is case-sensitive, so "loops" falls
				// through to the default case.
				switch(table)
				{
					case "Loops":
						// If obj is not a Loops, the as-cast yields null, reading LoopID throws,
						// and the general catch returns Others. The same holds for every case
						// below.
						Loops lp = obj as Loops;
						// For a Loops object with LoopID 12 this builds "DELETE FROM Loops WHERE
						// LoopID =12".
						sqldelete="DELETE FROM "+table+" WHERE LoopID ="+lp.LoopID;
						cmd.CommandText=sqldelete;
						break;
					case "Email":
						Email email = obj as Email;
						sqldelete = "Delete From " + table + " Where EmailID = " + email.EmailID;
						cmd.CommandText = sqldelete;
						break;

					case"Equipment":
						Equipment eqp = obj as Equipment;
						sqldelete="DELETE FROM "+table+" WHERE EquipmentID ="+eqp.EquipmentID;
						cmd.CommandText=sqldelete;
						break;
					case"Trend":
						Trend trend = obj as Trend;
						// Trend, Synoptic, Program, StaticVariables and GlobalVariables all use a
						// column named RecordID as their key.
						sqldelete="DELETE FROM "+table+" WHERE RecordID ="+trend.RecordID;
						cmd.CommandText=sqldelete;
						break;
					case "Alarm":
						Alarm alarm = obj as Alarm;
						sqldelete="DELETE FROM "+table+" WHERE AlarmID ="+alarm.AlarmID;
						cmd.CommandText=sqldelete;
						break;
					case"Synoptic":
						Synoptic synoptic = obj as Synoptic;
						sqldelete="DELETE FROM "+table+" WHERE RecordID ="+synoptic.RecordID;
						cmd.CommandText=sqldelete;
						break;
					case "Program":
						Program prog = obj as Program;
						sqldelete="DELETE FROM "+table+" WHERE RecordID ="+prog.RecordID;
						cmd.CommandText=sqldelete;
						break;
					case "Recipe":
						Recipe recipe = obj as Recipe;
						sqldelete="DELETE FROM "+table+" WHERE RecipeID ="+recipe.RecipeID;
						cmd.CommandText=sqldelete;
						break;
					case "SecurityVariables":
						SecurityVariables vars = obj as SecurityVariables;
						sqldelete="DELETE FROM "+table+" WHERE SecurityVariableID ="+vars.SecurityVariableID;
						cmd.CommandText = sqldelete;
						break;
					case "Batch":
						Batch batch = obj as Batch;
						sqldelete="DELETE FROM "+table+" WHERE BatchID ="+batch.BatchID;
						cmd.CommandText=sqldelete;
						break;
					case "BCVersion":
						BCVersion version = obj as BCVersion;
						sqldelete="DELETE FROM "+table+" WHERE BCVersionID ="+version.BCVersionID;
						cmd.CommandText=sqldelete;
						break;
					case"RunningBatches":
						RunningBatches run = obj as RunningBatches;
						// RunningBatches rows are keyed by BatchID, the same column name the Batch
						// table uses.
						sqldelete="DELETE FROM "+table+" Where BatchID ="+run.BatchID;
						cmd.CommandText=sqldelete;
						break;
					case "BatchView":
						BatchView batchview = obj as BatchView;
						sqldelete="DELETE FROM "+table+" WHERE BatchViewID ="+batchview.BatchViewID;
						cmd.CommandText=sqldelete;
						break;
					case "EventLog":
						EventLog ev = obj as EventLog;
						sqldelete="DELETE FROM "+table+" WHERE EventID ="+ev.EventID;
						cmd.CommandText=sqldelete;
						break;
					case"UserDefinedEventLog":
						UserDefinedEventLog user = obj as UserDefinedEventLog;
						sqldelete="DELETE FROM "+table+" WHERE EventID ="+user.EventID;
						cmd.CommandText=sqldelete;
						break;
					case"DataLog":
						DataLog data = obj as DataLog;
						sqldelete="DELETE FROM "+table+" WHERE DataLogID ="+data.DataLogID;
						cmd.CommandText=sqldelete;
						break;
					case"AlarmLog":
						AlarmLog al = obj as AlarmLog;
						sqldelete="DELETE FROM "+table+" WHERE AlarmLogID ="+al.AlarmLogID;
						cmd.CommandText=sqldelete;
						break;
					case "EFT":
						EFT eft = obj as EFT;
						sqldelete="DELETE FROM "+table+" WHERE EFTID ="+eft.EFTID;
						cmd.CommandText=sqldelete;
						break;
					case "StaticVariables":
						StaticVariables st = obj as StaticVariables;
						sqldelete="DELETE FROM "+table+" WHERE RecordID ="+st.RecordID;
						cmd.CommandText=sqldelete;
						break;
					case "GlobalVariables":
						GlobalVariables glb = obj as GlobalVariables;
						sqldelete="DELETE FROM "+table+" WHERE RecordID ="+glb.RecordID;
						cmd.CommandText=sqldelete;
						break;

					// An unlisted table name returns TableNotFound without running any command;
					// the finally block still closes the open connection.
					default:
						sqlInformation.SqlError=SqlInformation.SqlExceptionType.TableNotFound;
						return sqlInformation;
				}

                // A key that matches no row gives a count of 0 and is still reported as Success.
                sqlInformation.NumberofRowsEffected=cmd.ExecuteNonQuery();
				sqlInformation.SqlError=SqlInformation.SqlExceptionType.Success;
                    return sqlInformation;
			}
            catch (SqlException sqlEx)
            {
                // The log text names the method in frame 1 of sTrace, followed by the database,
                // the table and the full exception.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DeleteDb  Database Name is " + databaseName +
                    " Table is " + table + " -  " + sqlEx.ToString());

                // getExceptiondetails maps the server error number to a category, and the server's
                // message is kept for the caller.
                sqlInformation.SqlError = getExceptiondetails(sqlEx.Number);
                sqlInformation.ExceptionMessage = sqlEx.Message;
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                return sqlInformation;
            }
            catch(Exception ex)
            {
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DeleteDb  Database Name is " + databaseName +
                    " Table is " + table + " -  " + ex.ToString());

                sqlInformation.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformation.ExceptionMessage = ex.Message;
                if ( conn.State == ConnectionState.Open )
				{
					conn.Close();
				}
                return sqlInformation;
			}
			finally
			{
				// This close runs on every exit, including the early TableNotFound return and any
				// exception that neither catch handles.
				if(conn.State==ConnectionState.Open)
				{
					conn.Close();
				}
			}
		}

        /// **********************************************************************************************************
        /// * The method is used to Delete Data from a Database
        /// ***********************************************************************************************************

        public SqlInformation DeleteDb(decimal recipeID, string databaseName, string table)
        {
            // Deletes every row of the named table whose RecipeID equals recipeID. Unlike the
            // object overload, the table name is not checked against a list.
            SqlInformation sqlInformation = new SqlInformation();
            SqlConnection conn = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);




            try
            {
                SqlCommand cmd = conn.CreateCommand();
                cmd.CommandTimeout = 1000;

                conn.Open();
                string sqldelete;



                // The decimal is written into the SQL with its default formatting, so recipeID 5
                // on table "Batch" gives "DELETE FROM Batch WHERE RecipeID =5".
                sqldelete = "DELETE FROM " + table + " WHERE RecipeID =" + recipeID;
                cmd.CommandText = sqldelete;


                // A count above 1 means several rows shared the RecipeID; 0 still counts as
                // Success.
                sqlInformation.NumberofRowsEffected = cmd.ExecuteNonQuery();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException sqlEx)
            {
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DeleteDb  Database Name is " + databaseName +
                    " Table is " + table + " -  " + sqlEx.ToString());

                sqlInformation.SqlError = getExceptiondetails(sqlEx.Number);
                sqlInformation.ExceptionMessage = sqlEx.Message;
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                return sqlInformation;
            }
            catch (Exception ex)
            {
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DeleteDb  Database Name is " + databaseName +
                    " Table is " + table + " -  " + ex.ToString());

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
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
            }
        }



        /// ************************************************************************************************************
		/// * The method is used to Create the Database for Recipe and Batches with in a DataSource
		/// ************************************************************************************************************

		public SqlInformation CreateDb(string databaseName, string type)
		{
			// Creates the database files and then runs the table script for the given type. Errors
			// are shown in message boxes as well as returned.
			SqlInformation sqlInfo= new SqlInformation();
			
			// No database is named here, so the connection uses the login's default database,
			// which CREATE DATABASE needs no more than.
			SqlConnection conn = new SqlConnection(dataSource+"; "+cs);


			try
			{
				// The name is escaped twice: closing brackets are doubled for use inside [ ], and
				// quotes are doubled for use inside string literals. A null name becomes empty, so
				// "a]b" becomes "[a]]b]".
				string quotedName = (databaseName ?? "").Replace("]", "]]");
				string literalName = (databaseName ?? "").Replace("'", "''");
				// Both files go to a fixed folder on drive C. For "Recipes" these are Recipes.mdf
				// (4 MB, up to 2 GB, 1024 KB steps) and Recipeslog.ldf (1 MB, up to 1 GB, 10%
				// steps); that folder must already exist for the command to succeed.
				SqlCommand cmd = new SqlCommand("CREATE DATABASE ["+quotedName+"] ON PRIMARY " +
					"(NAME = '"+literalName+"_Data', " + 
					"FILENAME = 'C:\\BioCommand\\Database\\"+literalName+".mdf', " + 
					"SIZE = 4MB, MAXSIZE = 2GB, FILEGROWTH = 1024KB) " + 
					"LOG ON (NAME = '"+literalName+"_Log', " + 
					"FILENAME = 'C:\\BioCommand\\Database\\"+literalName+"log.ldf', " + 
					"SIZE = 1MB, MAXSIZE = 1GB, FILEGROWTH = 10%)",conn);
				
					
				conn.Open();

				sqlInfo.NumberofRowsEffected = cmd.ExecuteNonQuery();
				eventLogger.LogEvent(NBSEventLogger.LogType.Info, NBSEventLogger.LogTargets.LOGFILE," " + sTrace.GetFrame(1).GetMethod() + "  Database created successfully");
				// This connection is closed before CreateTables runs, because CreateTables opens
				// its own connection to the new database.
				conn.Close();

				SqlInformation sqlInformation= new SqlInformation();

				// Table creation is tried at most twice. If both tries fail for any database other
				// than recipeDatabase, the user is told and the application restarts.
				sqlInformation=CreateTables(databaseName,type);
				if(sqlInformation.SqlError!=SqlInformation.SqlExceptionType.Success)
				{
					SqlInformation sqlnf=new SqlInformation();
					sqlnf=CreateTables(databaseName,type);
					if(sqlnf.SqlError!=SqlInformation.SqlExceptionType.Success) 
					{
						if(databaseName!=recipeDatabase)
						{
							MessageBox.Show("Can not make connection to the database, Application will restart for changes to take effect.","Database Error",MessageBoxButtons.OK,MessageBoxIcon.Error);
							
							// Application.Restart starts a new instance and closes this one, so
							// the Success return below may never reach the caller.
							Application.Restart();
						}
					}
				}
				// Success here reflects the CREATE DATABASE step only; the CreateTables results
				// are not copied into sqlInfo.
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Success;
				return sqlInfo;
			}
			catch(SqlException sqln)
			{
				// The "already exists" case is found by comparing the exact message text, so a
				// server that words it differently goes through the generic branch, with a message
				// box, a log entry and a mapped category.
				if(sqln.Message!="Database '"+databaseName+"' already exists. Choose a different database name.")
				{
					MessageBox.Show(sqln.Message.ToString(),"Database Creation",MessageBoxButtons.OK,MessageBoxIcon.Error);
					eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.CreateDb  Database Name is " + databaseName +
						" Type is " +	type	+ " -  Error Number " + sqln.Number.ToString() + " " + sqln.ToString());
					sqlInfo.SqlError = getExceptiondetails(sqln.Number);
					sqlInfo.ExceptionMessage = sqln.Message;
				}
				else if(type=="Recipe")
				{
					DialogResult result = MessageBox.Show("Database file C:\\BioCommand\\Database\\"+databaseName+".mdf file has been deleted. BioCommand will not work with out this database. At this point you can create a new database but all your old data will be lost. If you have a backup of the old database you can restore to it at any point after the new database is created. Do you want to create a new database?","Database Error",MessageBoxButtons.YesNo,MessageBoxIcon.Error);
					if(result==DialogResult.Yes)
					{

						// Once the old database is dropped, DeletedDatabase tells callers such as
						// TroubleshootDb to call CreateDb again.
						DatabaseDelete(databaseName);
						sqlInfo.SqlError =  SqlInformation.SqlExceptionType.DeletedDatabase;
					}
				}
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();
				}
				return sqlInfo;
			}
			catch(Exception ex)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.CreateDb  Database Name is " + databaseName +
					" Type is " +	type	+ " -  " + ex.ToString());

				sqlInfo.ExceptionMessage=ex.Message;
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Others;
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();
				}
				return sqlInfo;
			}
			finally
			{
				if(conn.State==ConnectionState.Open)
				{
					conn.Close();
				}
			}
		}

		/// ************************************************************************************************************
		/// * The method is used to Create the Tables for the Database with in a particular databasename for a particular datasource
		/// ************************************************************************************************************

		private SqlInformation CreateTables(string databaseName,string type)
		{
			// Runs the embedded table script that matches type against databaseName, which must
			// already exist since the connection names it.
			SqlInformation sqlInfo= new SqlInformation();
			SqlConnection conn = new SqlConnection(dataSource+";database="+databaseName+"; "+cs);

			try
			{
				_assembly = Assembly.GetExecutingAssembly();

                // Both "Batch" and "batch" are accepted, as are "Recipe" and "recipe". For any
                // other type, _textStreamReader is not reassigned and keeps whatever an earlier
                // call left in it, or null.
                if (type =="Batch" || type=="batch"  )
				{
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.BatchTablesScript.txt");
                    // The resource names combine the assembly's default namespace with the file
                    // name, so renaming or moving the script files breaks this lookup, and
                    // GetManifestResourceStream returns null.
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.BatchTablesScript.txt"));
				}
				else if (type =="Recipe" || type=="recipe" )
				{
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.RecipeTablesScript.txt");
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.RecipeTablesScript.txt"));
				}
				
				

				string script;
				// The whole script is read into memory and run as one call.
				script = _textStreamReader.ReadToEnd();
				// SMO's ServerConnection wraps the SqlConnection. Its ExecuteNonQuery splits the
				// script on GO separators, which a plain SqlCommand would reject.
				Server myServer=new Server(new ServerConnection(conn));

                myServer.ConnectionContext.ExecuteNonQuery( script);
				eventLogger.LogEvent(NBSEventLogger.LogType.Info, NBSEventLogger.LogTargets.LOGFILE," " + sTrace.GetFrame(1).GetMethod() + "  Tables Created Successfully");
				conn.Close();
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Success;
				return sqlInfo;
			}
			catch (SqlException sqln)
			{
				// Any SqlException here shows a message box before it is logged, so this method
				// may block on user input.
				MessageBox.Show("Can not make connection to the database, Please restart the application and try again.","Database Error",MessageBoxButtons.OK,MessageBoxIcon.Error);
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.CreateTables  Database Name is " + databaseName +
					" Type is " +	type	+ " -  " + sqln.ToString());
				sqlInfo.SqlError=getExceptiondetails(sqln.Number);
				sqlInfo.ExceptionMessage=sqln.Message;
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();
				}
				return sqlInfo;
			}
			catch(Exception ex)
			{
				// Failures carrying this generic message text are not logged, but they still
				// return Others with that message.
				if(ex.Message!="An exception occurred while executing a Transact-SQL statement or batch.")
				{
					eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE," " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.CreateTables  Database Name is " + databaseName +
						" Type is " + type + " -  " + ex.ToString());
				}
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInfo.ExceptionMessage=ex.Message;
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();
				}
				return sqlInfo;
			}
			finally
			{
				if(conn.State==ConnectionState.Open)
				{
					conn.Close();
				}
			}
		}

        /// **********************************************************************************************
        /// To Troubleshooting the existing Database
        /// **********************************************************************************************


        public SqlInformation TroubleshootDb(string databaseName,string type)
		{
			// Checks that a database can be opened and has the expected tables, and repairs what
			// it can. When the open fails, it inspects the data folder and files to choose between
			// recreating the database and deleting it.
			SqlInformation sqlInfo= new SqlInformation();
			SqlConnection sqlcon = new SqlConnection(dataSource+"; "+cs);
			try
			{
				// Opening this connection is the actual test: a SqlException here jumps to the
				// folder and file checks below.
				SqlConnection conn = new SqlConnection(dataSource+";database="+databaseName+"; "+cs);
				conn.Open();
				DataTable dt= new DataTable();
				SqlInformation sqlInformation = new SqlInformation();
				// Reading the Batch table is used as a probe; anything other than Success sends
				// control to CreateTables.
				sqlInformation=GetDb(dt,databaseName,"Batch");
				if(sqlInformation.SqlError==SqlInformation.SqlExceptionType.Success)
				{
					if(databaseName==recipeDatabase)
					{
						DataTable loops= new DataTable();
						sqlInformation=GetDb(loops,recipeDatabase,"Loops");
						// A Loops table with fewer than 16 columns is treated as an older layout
						// and gets its extra columns added.
						if(loops.Columns.Count<16)
						{
							AddColumnsToLoopsTable(databaseName,"Recipe");
						}
					}
					if(databaseName==recipeDatabase)
					{
						// A failed read of Email means the table is absent. In that case the
						// recipe table is updated first, and only then is the Email table added.
						sqlInformation=GetDb(dt,databaseName,"Email");
						if(sqlInformation.SqlError!=SqlInformation.SqlExceptionType.Success)
						{
							DataTable recipetable=new DataTable();
							sqlInformation=GetDb(recipetable,recipeDatabase,"Recipe");
							// Rows are picked by UsedInBatch, but the value is written by
							// position, to column index 3 of each row.
							DataRow[] deleterows=recipetable.Select("UsedInBatch = true");
							foreach(DataRow r in deleterows)
							{
								r[3]=false;
							}
							sqlInformation=UpdateDb(recipetable,recipeDatabase,"Recipe");
							AddEmailTable(databaseName,"Recipe");
							conn.Close();
						}
						else
						{
							conn.Close();
						}
					}
				}
				else
				{
					// This rebuild covers every database, whichever probe failed, and its result
					// is not checked; Success is returned below either way.
					sqlInformation=CreateTables(databaseName,type);
				}
				conn.Close();
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Success;
				return sqlInfo;
			}
			catch (SqlException se)
			{
				// A missing data folder means no database file can exist, so the folder is created
				// and the database is created from scratch.
				if (!Directory.Exists("C:\\BioCommand\\Database\\"))
				{
					Directory.CreateDirectory("C:\\BioCommand\\Database\\");
					eventLogger.LogEvent(NBSEventLogger.LogType.Info, NBSEventLogger.LogTargets.LOGFILE, 
						
						" " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.TroubleshootDb Directory c:\\BioCommand\\Database created Database Name is " + databaseName +
						" Type is " + type + " -  " + se.ToString());

					sqlInfo=CreateDb(databaseName,type);
					// After DatabaseDelete has cleared the stale entry, a second CreateDb is made
					// for non-Batch types. Its result is discarded, so the caller still sees
					// DeletedDatabase.
					if(sqlInfo.SqlError==SqlInformation.SqlExceptionType.DeletedDatabase && type!="Batch")
					{
						CreateDb(databaseName,type);
					}
					return sqlInfo;
				}
				else if (!File.Exists("C:\\BioCommand\\Database\\"+databaseName+".mdf"))
				{

					if(type=="Batch" ||type=="batch")
					{
						DialogResult result=MessageBox.Show("Database file C:\\BioCommand\\Database\\"+databaseName+".mdf file has been deleted. At this point you can delete the Batch '"+databaseName+"' and start a new Batch. Do you want to delete this batch? If you select not to delete this batch unexpected errors may occur.","Database Error",MessageBoxButtons.YesNo,MessageBoxIcon.Error);
						if(result==DialogResult.Yes)
						{
							DatabaseDelete(databaseName);
							DataTable run=new DataTable();
							GetDb(run,recipeDatabase,"RunningBatches");
							// Rows are matched on BatchName, and each match is marked deleted so
							// that UpdateDb removes it from recipeDatabase.
							DataRow[] runbatch=run.Select("BatchName = '" + databaseName + "'");
							foreach (DataRow r in runbatch)
							{
								r.Delete();
							}
							UpdateDb(run,recipeDatabase,"RunningBatches");
							DataTable batch=new DataTable();
							GetDb(batch,recipeDatabase,"Batch");
							// The Batch table is cleaned after RunningBatches, and the same name
							// filter is used for both.
							DataRow[] batchname=batch.Select("BatchName = '" + databaseName + "'");
							foreach (DataRow r in batchname)
							{
								r.Delete();
							}
							UpdateDb(batch,recipeDatabase,"Batch");
							sqlInfo.SqlError=SqlInformation.SqlExceptionType.DeletedDatabase;
						}
					}
					else
					{
						sqlInfo=CreateDb(databaseName,type);
						if(sqlInfo.SqlError==SqlInformation.SqlExceptionType.DeletedDatabase && type != "Batch")
						{
							CreateDb(databaseName,type);
						}
					}
					return sqlInfo;
				}
				else
				{
					MessageBox.Show("Can not make connection to the database. Please try to restart the computer and check if that fixes the problem.","Database Error",MessageBoxButtons.OK,MessageBoxIcon.Error);
					return sqlInfo;
				}

			}
			catch(Exception ex)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.TroubleshootDb  Database Name is " + databaseName +
					" Type is " +	type	+ " -  " + ex.ToString());

				sqlInfo.ExceptionMessage=ex.Message;
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Others;
				// Only sqlcon is checked here; conn is a separate local that is not visible in
				// this block.
				if ( sqlcon.State == ConnectionState.Open )
				{
					sqlcon.Close();

				}
				return sqlInfo;
			}
			finally
			{
				if(sqlcon.State==ConnectionState.Open)
				{
					sqlcon.Close();
				}
			}
		}

/// **********************************************************************************************************
/// * The method is used to create table for  CurrentStatus 
/// ***********************************************************************************************************

		public SqlInformation CreateCurrentStatusDT(System.Data.DataTable dt)
		{
			// Adds 18 typed columns to the caller's DataTable, in a fixed order that later code
			// may rely on by position. No rows are added.
			SqlInformation sqlInformation= new SqlInformation();
			try
			{

#region Columns
				CurrentStatusRow dtrow = new CurrentStatusRow();
				// System.Type.GetType with a full name such as "System.Decimal" resolves to the
				// matching core type. A column whose name already exists in dt throws, the method
				// returns Others, and the columns added before it stay in the table.
				dt.Columns.Add("LoopID",System.Type.GetType("System.Decimal"));
				dt.Columns.Add("Loop Name",System.Type.GetType("System.String"));
				dt.Columns.Add("SP", System.Type.GetType("System.Single"));
				dt.Columns.Add("PV", System.Type.GetType("System.Single"));
				dt.Columns.Add("Output", System.Type.GetType("System.Single"));
				dt.Columns.Add("Mode", System.Type.GetType("System.String"));
				dt.Columns.Add("Units", System.Type.GetType("System.String"));
				dt.Columns.Add("Quality", System.Type.GetType("System.String"));
				dt.Columns.Add("Time Stamp", System.Type.GetType("System.DateTime"));
                dt.Columns.Add("ControlMode", System.Type.GetType("System.Single"));
                dt.Columns.Add("Totalizer", System.Type.GetType("System.Single"));
                dt.Columns.Add("DeadBand", System.Type.GetType("System.Single"));
                dt.Columns.Add("Proportional", System.Type.GetType("System.Single"));
                dt.Columns.Add("Integral", System.Type.GetType("System.Single"));
                dt.Columns.Add("Derivative", System.Type.GetType("System.Single"));
                dt.Columns.Add("SPL", System.Type.GetType("System.Single"));
                dt.Columns.Add("SPH", System.Type.GetType("System.Single"));
                dt.Columns.Add("Unused1", System.Type.GetType("System.Single"));
#endregion
				sqlInformation.SqlError=SqlInformation.SqlExceptionType.Success;
				return sqlInformation;
			}
			catch(Exception e)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + "Databasesetup.CreateCurrentStatusDT   -  " + e.ToString());

				sqlInformation.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformation.ExceptionMessage=e.Message;
				return sqlInformation;
			}
		}

/// **********************************************************************************************************
/// * The method is used to create table for CurrentAlarms
/// ***********************************************************************************************************

		public SqlInformation CreateCurrentAlarmsDT(System.Data.DataTable dt)
		{
			// Adds 8 typed columns to the caller's DataTable. Calling this twice on one table
			// fails on the duplicate AlarmID column and returns Others.
			SqlInformation sqlInformation= new SqlInformation();
			try
			{
#region Columns
				CurrentAlarmRow dtrow = new CurrentAlarmRow();
				dt.Columns.Add("AlarmID",System.Type.GetType("System.Decimal"));
				dt.Columns.Add("LoopID",System.Type.GetType("System.Decimal"));
				dt.Columns.Add("Loop Name",System.Type.GetType("System.String"));
				dt.Columns.Add("Type",System.Type.GetType("System.String"));
				dt.Columns.Add("Level",System.Type.GetType("System.String"));
				dt.Columns.Add("Value",System.Type.GetType("System.Single"));
				// This column is named "TimeStamp" without a space, unlike "Time Stamp" in the
				// current-status table.
				dt.Columns.Add("TimeStamp",System.Type.GetType("System.DateTime"));
				dt.Columns.Add("LoopShutdown",System.Type.GetType("System.String")); 
#endregion
				sqlInformation.SqlError=SqlInformation.SqlExceptionType.Success;
				return sqlInformation;
			}
			catch(Exception e)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + "Databasesetup.CreateCurrentAlarmsDT   -  " + e.ToString());

				sqlInformation.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformation.ExceptionMessage=e.Message;
				return sqlInformation;
			}
		}

		/*********************************************************************
		The function getExceptiondetails will return the exception type of the
		sql exception with error number passed to it
		**********************************************************************/
		private SqlInformation.SqlExceptionType getExceptiondetails(int number)
		{
			// Sorts a SqlException number into a result category. The checks run in order and the
			// ranges are inclusive, so 4062 gives CouldNotOpenDB, 18456 gives LoginFailed and any
			// unlisted number gives Others.
			SqlInformation.SqlExceptionType exceptionType;
			try
			{
				// 547 is the only number mapped to ForeignKeyViolation.
				if(number==547)
				{
					exceptionType=SqlInformation.SqlExceptionType.ForeignKeyViolation;
				}
				else if(number>=4060 && number<=4064)
				{
					exceptionType=SqlInformation.SqlExceptionType.CouldNotOpenDB;
				}
				else if(number>=18450 && number<=18461)
				{
					exceptionType=SqlInformation.SqlExceptionType.LoginFailed;
				}
				else if(number==18482 || number==18483 || number==18485)
				{
					exceptionType=SqlInformation.SqlExceptionType.CouldNotConnectToServer;
				}
				else if(number==2601)
				{
					exceptionType=SqlInformation.SqlExceptionType.PrimaryKeyViolation;
				}
				else if(number==2627)
				{
					exceptionType=SqlInformation.SqlExceptionType.UniqueConstriantViolation;
				}
				else if(number==1801)
				{
					exceptionType=SqlInformation.SqlExceptionType.DatabaseAlreadyExists;
				}
				else if(number>=2520 && number<=2525)
				{
					exceptionType=SqlInformation.SqlExceptionType.CouldNotFindDB;
				}
				else
				{
					exceptionType=SqlInformation.SqlExceptionType.Others;
				}
				return exceptionType;
			}
			catch (Exception e)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + "Databasesetup.GetExceptiondetails  - " +e.ToString());

				exceptionType=SqlInformation.SqlExceptionType.Others;
				return exceptionType;
			}	
		}

		/********************************************************************************
		BackUp the database in a sepcific location on the computer to create a new one 
		and restore it to a new database
		*********************************************************************************/

		public SqlInformation DatabaseBackup(string databaseName,string path)
		{
			// Backs up the database to the server's backup folder, copies the .bak file to path
			// and then deletes the server copy.
			string sqlBackup;
			SqlInformation sqlInfo= new SqlInformation();
			SqlConnection conn = new SqlConnection(dataSource+"; "+cs);
			try
			{
				string quotedName = (databaseName ?? "").Replace("]", "]]");
				string literalName = (databaseName ?? "").Replace("'", "''");
				// The SQL2017 flag picks one of two fixed backup folder paths. The same choice
				// must be made again for the file copy below, or the copy looks in the wrong
				// place.
				if(!(SQL2017))
				{
					// NOINIT appends to an existing .bak file rather than overwriting it, SKIP
					// bypasses the media checks, and STATS = 10 reports progress every 10 percent.
					sqlBackup="BACKUP DATABASE [" + quotedName + 
						"] TO  DISK = N'c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + literalName + ".bak' WITH NOFORMAT, NOINIT,  " +
						"NAME = N'" + literalName + "-Full Database Backup', SKIP, NOREWIND, NOUNLOAD,  STATS = 10";
				}
				else
				{
					sqlBackup="BACKUP DATABASE [" + quotedName + 
						"] TO  DISK = N'c:\\Program Files\\Microsoft SQL Server\\MSSQL14.SQLEXPRESS\\MSSQL\\backup\\" + literalName + ".bak' WITH NOFORMAT, NOINIT,  " +
						"NAME = N'" + literalName + "-Full Database Backup', SKIP, NOREWIND, NOUNLOAD,  STATS = 10";
				}
				SqlCommand cmd = new SqlCommand(sqlBackup, conn);
				// Large backups can take minutes, so the command is allowed 1000 seconds.
				cmd.CommandTimeout=1000;
				conn.Open();
				sqlInfo.NumberofRowsEffected = cmd.ExecuteNonQuery();
				eventLogger.LogEvent(NBSEventLogger.LogType.Info, NBSEventLogger.LogTargets.LOGFILE," " + sTrace.GetFrame(1).GetMethod() + "  Database :"+databaseName+" Backedup successfully");
				conn.Close();
				// Success is set before the file copy, but a copy or delete failure reaches the
				// general catch and changes it to Others.
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Success;

				if(!(SQL2017))
				{
					// path is joined to the file name directly, so it needs a trailing separator:
					// "D:\\Backups\\" with "Recipes" gives "D:\\Backups\\Recipes.bak". The copy
					// overwrites an existing file. The server's backup folder must be reachable
					// from this process, because File.Copy runs locally.
					File.Copy("c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + databaseName + ".bak", path + databaseName + ".bak", true);
					// Deleting the server copy after each run means NOINIT finds no earlier file,
					// so every copied file holds a single backup set.
					File.Delete("c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + databaseName + ".bak");
				}
				else
				{
					File.Copy("c:\\Program Files\\Microsoft SQL Server\\MSSQL14.SQLEXPRESS\\MSSQL\\backup\\" + databaseName + ".bak", path + databaseName + ".bak", true);
					File.Delete("c:\\Program Files\\Microsoft SQL Server\\MSSQL14.SQLEXPRESS\\MSSQL\\backup\\" + databaseName + ".bak");
				}

				return sqlInfo;
			}
			catch (SqlException se)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName +
					" -  Error Number " + se.Number.ToString() + " " + se.ToString());

				// Failures from the BACKUP command itself are mapped by error number, while file
				// errors fall to the general catch below.
				sqlInfo.SqlError=getExceptiondetails(se.Number);

				sqlInfo.ExceptionMessage=se.Message;
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();

				}
				return sqlInfo;
			}
			catch (Exception e)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.LOGFILE, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName +
					" -  " + e.ToString());

				sqlInfo.ExceptionMessage=e.Message;
				sqlInfo.SqlError=SqlInformation.SqlExceptionType.Others;
				if ( conn.State == ConnectionState.Open )
				{
					conn.Close();

				}
				return sqlInfo;
			}
			finally
			{
				if(conn.State==ConnectionState.Open)
				{
					conn.Close();
				}
			}
		}
	}
}
