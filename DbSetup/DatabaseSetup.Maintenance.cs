/*
 * Restores, drops and lists SQL Server databases and runs embedded setup scripts in them,
 * reporting results through SqlInformation: a SqlExceptionType, any caught exception message and
 * an affected-row count. Each public method builds its own SqlConnection from dataSource and cs
 * and closes it in catch and finally blocks. DatabaseRestore first calls GetDatabaseInfo; whether
 * the filled table holds the name decides between an in-place restore and one that creates the
 * database. Caught failures go to eventLogger, SQL errors are mapped by number through
 * getExceptiondetails, and database names inside SQL text pass through EscapeIdentifier or
 * EscapeLiteral.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Reflection;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.Win32;
using System.Windows.Forms;

namespace DbSetup
{
    #region DatabaseSetup
   
    /// <summary>
    /// This assembly is used for database restore and database delete actions , also to get the names of the databases
    /// </summary>
    public partial class DatabaseSetup
    {
        #region Database Tables

        /// <summary>
        /// This enumaration defines the different tables  in the database.
        /// </summary>
        public enum DatabaseTables
        {
            /// <summary>
            /// Members take implicit values 0 (Equipment) through 21 (BatchInfo) in declaration
            /// order; inserting or reordering a member changes the number of every later one, which
            /// matters to any code that stores or casts these as integers.
            /// </summary>
            Equipment,
            Loops,
            Trend,
            Alarm,
            Program,
            Synoptic,
            Recipe,
            Batch,
            Security,
            SecurityVariables,
            BatchView,
            AlarmLog,
            DataLog,
            EFT,
            EventLog,
            GlobalVariables,
            StaticVariables,
            RunningBatches,
            UserDefinedEventLog,
            BCVersion,
            UDEvents,
            BatchInfo
        }
        #endregion

        /// <summary>
        /// This function restores the database , this function sets the database to single user mode 
        /// and then restores the database from the backup file
        /// </summary>
        /// <param name="databaseName">This is the name of the database we need to restore</param>
        /// <param name="path">This is the path of the backup file location</param>
        /// <returns>Returns The Sql information Which contain information if there is any error 
        /// and the number of rows effected</returns>
        public SqlInformation DatabaseRestore(string databaseName, string path)
        {
            // Steps run in order: copy the .bak file into the SQL Express backup folder, read the
            // server's database list, restore in place or as a new database, then return the
            // database to multi-user mode. path is joined straight to databaseName + ".bak", so it
            // must end with a separator: path C:\Backups\ with name Batch1 reads
            // C:\Backups\Batch1.bak.
            string strSQL;
            SqlInformation infoSql = new SqlInformation();
            // Connects to master, because a database cannot be restored or altered to single user
            // from a connection that is using that database.
            SqlConnection cmSql = new SqlConnection(dataSource + ";database= master; " + cs);

            try
            {
                DataTable dataTable = new DataTable();
                // SQL2017 picks the instance folder: MSSQL14 when true, MSSQL10 otherwise. The
                // copy overwrites any earlier file of the same name, and the RESTORE statements
                // below read the backup from that folder, not from path.
                if (SQL2017 == false)
                {
                    File.Copy(path + databaseName + ".bak", @"c:\Program Files\Microsoft SQL Server\MSSQL10.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak", true);

                }
                else
                {
                    File.Copy(path + databaseName + ".bak", @"c:\Program Files\Microsoft SQL Server\MSSQL14.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak", true);
                }
                // Fills dataTable from sp_databases; only its rows matter here. The name is then
                // searched with DataTable.Select, whose string literals double quotes like T-SQL,
                // so EscapeLiteral turns a'b into DATABASE_NAME = 'a''b'. If no row matches,
                // including when the list could not be read, the create-style branch is taken.
                GetDatabaseInfo(dataTable);

                // Check if the database instance already exists. If the database exists, set it to 
                // single user and restore it. If it does not exist create the database using the restore command.
                if (dataTable.Select("DATABASE_NAME = '" + EscapeLiteral(databaseName) + "'").Length > 0)
                {
                    // ROLLBACK IMMEDIATE rolls back and disconnects other sessions so the restore
                    // can take the database alone, and WITH REPLACE lets the backup overwrite the
                    // existing database even if the backup came from a different one.
                    if (SQL2017 == false)
                    {
                        strSQL = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET SINGLE_USER With ROLLBACK IMMEDIATE RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM DISK = 'c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + EscapeLiteral(databaseName) + ".bak' WITH REPLACE";
                    }
                    else
                    {
                        strSQL = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET SINGLE_USER With ROLLBACK IMMEDIATE RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM DISK = 'c:\\Program Files\\Microsoft SQL Server\\MSSQL14.SQLEXPRESS\\MSSQL\\backup\\" + EscapeLiteral(databaseName) + ".bak' WITH REPLACE";
                    }
                }
                else
                {
                    // No database of this name yet, so RESTORE creates it. The backup's log file
                    // must have the logical name <name>_Log, or RESTORE fails with a SqlException;
                    // it is moved to C:\BioCommand\Database\<name>_1.ldf, while the data file,
                    // having no MOVE, goes to the path recorded in the backup. STATS = 10 reports
                    // progress every ten percent.
                    if (SQL2017 == false)
                    {
                        strSQL = "RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM  DISK = N'C:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\Backup\\" + EscapeLiteral(databaseName) + ".bak' WITH  FILE = 1,  MOVE N'" + EscapeLiteral(databaseName) + "_Log' TO N'C:\\BioCommand\\Database\\" + EscapeLiteral(databaseName) + "_1.ldf',  NOUNLOAD,  STATS = 10";
                    }
                    else
                    {
                        strSQL = "RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM  DISK = N'C:\\Program Files\\Microsoft SQL Server\\MSSQL14.SQLEXPRESS\\MSSQL\\Backup\\" + EscapeLiteral(databaseName) + ".bak' WITH  FILE = 1,  MOVE N'" + EscapeLiteral(databaseName) + "_Log' TO N'C:\\BioCommand\\Database\\" + EscapeLiteral(databaseName) + "_1.ldf',  NOUNLOAD,  STATS = 10";
                    }
                }
                // CommandTimeout is in seconds, so the restore may run up to 1000 seconds, about
                // 16.7 minutes, before the client gives up.
                SqlCommand sqlCmd = new SqlCommand(strSQL, cmSql)
                {
                    CommandTimeout = 1000
                };
                cmSql.Open();

                // This count is overwritten by the MULTI_USER statement below, so the returned
                // NumberofRowsEffected comes from that second command.
                infoSql.NumberofRowsEffected = sqlCmd.ExecuteNonQuery();

                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Information, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
          " " + sTrace.GetFrame(1).GetMethod() + "  Database :" +
          databaseName + " Restored successfully");
                cmSql.Close();
                // After the restore, a fresh Open of the same connection sends SET MULTI_USER;
                // NO_WAIT makes that ALTER fail at once instead of waiting when it cannot take the
                // database, and such a failure lands in the catches below.
                strSQL = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET MULTI_USER with NO_WAIT";
                SqlCommand sqlCmd1 = new SqlCommand(strSQL, cmSql)
                {
                    CommandTimeout = 1000
                };
                cmSql.Open();
                infoSql.NumberofRowsEffected = sqlCmd1.ExecuteNonQuery();
                cmSql.Close();
                // Success is set only after both the restore and the MULTI_USER statement have run
                // without throwing.
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                File.Delete(@"c:\Program Files\Microsoft SQL Server\MSSQL14.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak");
                return infoSql;

            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup " +
          " Database Name is " + databaseName + " -  Error Number " + ex.Number + " " + ex.ToString());

                // getExceptiondetails maps the SQL error number to a SqlExceptionType, and the raw
                // message is passed back in ExceptionMessage.
                infoSql.SqlError = getExceptiondetails(ex.Number);
                infoSql.ExceptionMessage = ex.Message;
                // A restore that fails after the SINGLE_USER change may leave the database
                // single-user, so while the connection is still open the MULTI_USER statement is
                // sent before returning; if that statement itself throws, the exception leaves
                // this method after finally closes the connection.
                if (cmSql.State == ConnectionState.Open)
                {
                    // Set the database back to multiuser mode
                    strSQL = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET MULTI_USER with NO_WAIT";
                    SqlCommand sqlCmd = new SqlCommand(strSQL, cmSql)
                    {
                        CommandTimeout = 1000
                    };
                    sqlCmd.ExecuteNonQuery();
                    cmSql.Close();
                }

                return infoSql;
            }
            catch (Exception e)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup " +
          " Database Name is " + databaseName + " -  " + e.ToString());
                infoSql.ExceptionMessage = e.Message;
                // Non-SQL failures, such as a missing .bak file at File.Copy, are reported as
                // Others with no MULTI_USER reset.
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            finally
            {
                // Runs on every path, including the returns above and any exception thrown from a
                // catch block, so the connection is not left open.
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }

        /// <summary>
        /// This function deletes the backup history of a database and then drops the database.
        /// </summary>
        /// <param name="databaseName">This is the name of the database we need to delete</param>
        /// <returns>Returns The Sql information Which contain information if there is any error 
        /// and the number of rows effected</returns>
        public SqlInformation DatabaseDelete(string databaseName)
        {
            // Removes the backup and restore history msdb keeps for the database, then drops it,
            // in one batch on master; afterwards <name>log.ldf under C:\BioCommand\Database is
            // deleted if present, so for name Batch1 that is C:\BioCommand\Database\Batch1log.ldf.
            SqlInformation infoSql = new SqlInformation();
            SqlConnection cmSql = new SqlConnection(dataSource + ";database=master; " + cs);
            //Clear all  pools 
            SqlConnection.ClearPool(cmSql);
            try
            {
                // Unlike DatabaseBatchDelete there is no SINGLE_USER step, so DROP DATABASE fails
                // with a SqlException while another session uses the database, and that error is
                // returned through SqlError.
                cmSql.Open();
                SqlCommand sqlCmd = new SqlCommand("USE [master] EXEC msdb.dbo.sp_delete_database_backuphistory @database_name = N'" + EscapeLiteral(databaseName) + "' DROP DATABASE [" + EscapeIdentifier(databaseName) + "]", cmSql);
                sqlCmd.CommandTimeout = 1000;
                infoSql.NumberofRowsEffected = sqlCmd.ExecuteNonQuery();

                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Information, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
                        " " + sTrace.GetFrame(1).GetMethod() + "  Database :" +
                        databaseName + " deleted successfully");
                cmSql.Close();
                // Success is set before the file cleanup; if File.Delete then throws, the general
                // catch replaces it with Others although the database is already dropped.
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;

                if (File.Exists("C:\\BioCommand\\Database\\" + databaseName + "log.ldf"))
                {
                    File.Delete(@"C:\BioCommand\Database\" + databaseName + "log.ldf");
                }
                return infoSql;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseDelete " +
          " Database Name is " + databaseName + " -  Error Number " + ex.Number + " " + ex.ToString());
                infoSql.SqlError = getExceptiondetails(ex.Number);
                infoSql.ExceptionMessage = ex.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            catch (Exception e)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseDelete " +
          " Database Name is " + databaseName + " -  " + e.ToString());
                infoSql.ExceptionMessage = e.Message;
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            finally
            {
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }



        /// <summary>
        /// This function sets a batch database to single user mode and drops it.
        /// </summary>
        /// <param name="databaseName">This is the name of the database we need to delete</param>
        /// <returns>Returns The Sql information Which contain information if there is any error 
        /// and the number of rows effected</returns>
        public SqlInformation DatabaseBatchDelete(string databaseName)
        {
            // Forces the database to SINGLE_USER WITH ROLLBACK IMMEDIATE, which rolls back and
            // disconnects other sessions, then drops it in the same batch, so open connections do
            // not block the drop. Unlike DatabaseDelete it neither clears msdb backup history nor
            // looks for an extra .ldf file.
            SqlInformation infoSql = new SqlInformation();
            SqlConnection cmSql = new SqlConnection(dataSource + ";database=master; " + cs);
            //Clear all  pools 
            SqlConnection.ClearPool(cmSql);
            try
            {
                cmSql.Open();
                SqlCommand sqlCmd = new SqlCommand("Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET SINGLE_USER With ROLLBACK IMMEDIATE DROP DATABASE [" + EscapeIdentifier(databaseName) + "]", cmSql);
                sqlCmd.CommandTimeout = 1000;
                // For this ALTER and DROP batch ExecuteNonQuery reports no affected rows (-1), so
                // SqlError, not this count, tells whether the drop worked.
                infoSql.NumberofRowsEffected = sqlCmd.ExecuteNonQuery();

                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Information, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
                        " " + sTrace.GetFrame(1).GetMethod() + "User deleted Database :" +
                        databaseName);
                cmSql.Close();
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                return infoSql;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseBatchDelete " +
          " Database Name is " + databaseName + " -  Error Number " + ex.Number + " " + ex.ToString());
                infoSql.SqlError = getExceptiondetails(ex.Number);
                infoSql.ExceptionMessage = ex.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            catch (Exception e)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
            " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseBatchDelete " +
          " Database Name is " + databaseName + " -  " + e.ToString());
                infoSql.ExceptionMessage = e.Message;
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            finally
            {
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }
       
        /// <summary>
        /// This function is used to populate a datatable with the database information
        /// </summary>
        /// <param name="dataTable">Table to populate with the database information</param>
        /// <returns>returns the sql information</returns>
        public SqlInformation GetDatabaseInfo(DataTable dataTable)
        {
            // Runs sp_databases, which lists every database on the server with a DATABASE_NAME
            // column, and appends the rows to the caller's table; rows already in dataTable are
            // kept, so reusing a filled table gives duplicates.
            SqlInformation infoSql = new SqlInformation();


            // The connection names RecipeDatabase, so that database must exist and accept the
            // login even though the list covers the whole server.
            SqlConnection cmSql = new SqlConnection(dataSource + ";" + cs + ";database=RecipeDatabase");
            try
            {
                // Fill opens the closed connection itself and closes it again afterwards, so no
                // explicit Open is needed and the Close below finds it already closed after a
                // normal Fill.
                SqlDataAdapter sqlAdpt = new SqlDataAdapter("exec sp_databases", cmSql);
               
                sqlAdpt.SelectCommand.CommandTimeout = 1000;
                // InvariantCulture makes later Select filters and sorts on this table compare
                // names the same way on any machine culture.
                dataTable.Locale = CultureInfo.InvariantCulture;
                infoSql.NumberofRowsEffected = sqlAdpt.Fill(dataTable);
                cmSql.Close();
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                return infoSql;

            }
            catch (SqlException ex)
            {
                // Only this exact English message triggers the retry; any other wording, including
                // a localized one, takes the logging path below.
                if (ex.Message == "A transport-level error has occurred when sending the request to the server. (provider: Shared Memory Provider, error: 0 - No process is on the other end of the pipe.)")
                {
                    // if the error generated is the above error ,it denotes some other database is going through a restore may be
                    // hence we clear the pools and request for the database infomation again
                    SqlConnection.ClearAllPools();
                    // The retry runs once with a fresh adapter after ClearAllPools discards pooled
                    // connections, and it sits outside any try, so a second failure escapes to the
                    // caller once finally has run.
                    SqlDataAdapter sqlAdpt = new SqlDataAdapter("exec sp_databases", cmSql);

                    sqlAdpt.SelectCommand.CommandTimeout = 1000;
                    dataTable.Locale = CultureInfo.InvariantCulture;
                    infoSql.NumberofRowsEffected = sqlAdpt.Fill(dataTable);
                    cmSql.Close();
                    infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                    return infoSql;
                }
                else
                {
                    eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
             " " + sTrace.GetFrame(1).GetMethod() + ex.ToString());
                    infoSql.SqlError = getExceptiondetails(ex.Number);
                    infoSql.ExceptionMessage = ex.Message;
                    if (cmSql.State == ConnectionState.Open)
                    {
                        cmSql.Close();
                    }
                    return infoSql;
                }
            }
            catch (Exception e)
            {
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
 " " + sTrace.GetFrame(1).GetMethod() + e.ToString());
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                infoSql.ExceptionMessage = e.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
            }
            finally
            {
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }


        /// <summary>
        /// This function is used to allow the E-Mail Module functionality for the application.
        /// If the user installed the e-mail module , then this function runs a query file which is a 
        /// e-mail set up file which contains the query to create a table which will be used to send  e-mails 
        /// to the different operators.
        /// </summary>
        /// <param name="databaseName">Database name to insert the table</param>
        /// <param name="type">Type of the database ,is it a batch or recipe database</param>
        /// <returns>Returns the SQL exception</returns>
        public SqlInformation AddEmailTable(string databaseName, string type)
        {
            // Reads an embedded script chosen by type and runs it in databaseName through SMO.
            // Only the exact strings Batch, batch, Recipe and recipe are recognised; for example
            // "BATCH" matches neither branch.
            SqlInformation infoSql = new SqlInformation();

            // The connection string names databaseName itself, so the script runs in that database
            // without needing a USE statement.
            SqlConnection cmSql = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {

                // _assembly, _imageStream and _textStreamReader are members of the class, not
                // locals, so calls on the same DatabaseSetup instance share them.
                _assembly = Assembly.GetExecutingAssembly();
                if (type == "Batch" || type == "batch")
                {
                    // Resource names are the DbSetup namespace plus the file name; if a name
                    // matches no embedded resource, GetManifestResourceStream returns null and the
                    // StreamReader constructor throws, which the general catch reports as Others.
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.AddEmailTabletoBatchDatabase.txt");
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.AddEmailTabletoBatchDatabase.txt"));
                }
                else if (type == "Recipe" || type == "recipe")
                {
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.AddEmailTabletoRecipeDatabase.txt");
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.AddEmailTabletoRecipeDatabase.txt"));
                }


                string script = _textStreamReader.ReadToEnd();
                // SMO's ServerConnection.ExecuteNonQuery accepts script text with GO batch
                // separators, which a plain SqlCommand would reject.
                Server myServer = new Server(new ServerConnection(cmSql));
                myServer.ConnectionContext.ExecuteNonQuery(script);
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Information, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
                " " + sTrace.GetFrame(1).GetMethod() + "  Email Table Created Successfully");
                cmSql.Close();
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                return infoSql;
                
            }
            catch (SqlException ex)
            {
                // The message box blocks this call until the user closes it, before the error is
                // logged and returned.
                MessageBox.Show("Can not make connection to the database, Please restart the application and try again.", "Database Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
 " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddEmailTable " +
" Database Name is " + databaseName + " Type is " + type + " -  " + ex.ToString());
                infoSql.SqlError = getExceptiondetails(ex.Number);
                infoSql.ExceptionMessage = ex.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
                
            }
            catch (Exception e)
            {
                // When the message is exactly this text no event-log entry is written, but
                // SqlError is still set to Others and the message is returned.
                if (e.Message != "An exception occurred while executing a Transact-SQL statement or batch.")
                {
                    eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
" " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddEmailTable " +
" Database Name is " + databaseName + " Type is " + type + " -  " + e.ToString());
                }
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                infoSql.ExceptionMessage = e.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;
                
            }
            finally
            {

                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }
     
        /// <summary>
        /// This method is to add the extra field to the loops table needed for systemlive view
        /// </summary>
        /// <param name="databaseName">Database name to add the columns to</param>
        /// <param name="type">Type of the database ,is it a batch or recipe database</param>
        /// <returns>Returns the SQL exception</returns>
        public SqlInformation AddColumnsToLoopsTable(string databaseName, string type)
        {
            // Works like AddEmailTable but runs DbSetup.AddColumnstoLoops.txt for both recognised
            // types, so the batch and recipe branches differ only in which spellings of type they
            // accept.
            SqlInformation infoSql = new SqlInformation();

            SqlConnection cmSql = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {

                _assembly = Assembly.GetExecutingAssembly();
                if (type == "Batch" || type == "batch")
                {
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.AddColumnstoLoops.txt");
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.AddColumnstoLoops.txt"));
                }
                else if (type == "Recipe" || type == "recipe")
                {
                    _imageStream = _assembly.GetManifestResourceStream("DbSetup.AddColumnstoLoops.txt");
                    _textStreamReader = new StreamReader(_assembly.GetManifestResourceStream("DbSetup.AddColumnstoLoops.txt"));
                }
                string script = _textStreamReader.ReadToEnd();
                Server myServer = new Server(new ServerConnection(cmSql));
                myServer.ConnectionContext.ExecuteNonQuery(script);
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Information, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
                " " + sTrace.GetFrame(1).GetMethod() + "  Email Table Created Successfully");
                cmSql.Close();
                infoSql.SqlError = SqlInformation.SqlExceptionType.Success;
                return infoSql;

            }
            catch (SqlException ex)
            {
                MessageBox.Show("Can not make connection to the database, Please restart the application and try again.", "Database Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
 " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddColumnsToLoopsTable " +
" Database Name is " + databaseName + " Type is " + type + " -  " + ex.ToString());
                infoSql.SqlError = getExceptiondetails(ex.Number);
                infoSql.ExceptionMessage = ex.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;

            }
            catch (Exception e)
            {
                // Same filter as in AddEmailTable: this exact message only suppresses the log
                // entry, and the result is still Others.
                if (e.Message != "An exception occurred while executing a Transact-SQL statement or batch.")
                {
                    eventLogger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Error, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File,
 " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddColumnsToLoopsTable " +
" Database Name is " + databaseName + " Type is " + type + " -  " + e.ToString());
                }
                infoSql.SqlError = SqlInformation.SqlExceptionType.Others;
                infoSql.ExceptionMessage = e.Message;
                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
                return infoSql;

            }
            finally
            {

                if (cmSql.State == ConnectionState.Open)
                {
                    cmSql.Close();
                }
            }
        }

        /// <summary>
        /// Escapes a name for use inside a bracketed SQL identifier
        /// </summary>
        private static string EscapeIdentifier(string name)
        {
            // Doubles each ] so the name can sit inside [ ]: a]b becomes a]]b, and [a]]b] then
            // names a]b. Null comes back as null, which string concatenation treats as empty.
            return name == null ? null : name.Replace("]", "]]");
        }

        /// <summary>
        /// Escapes a value for use inside a quoted string literal
        /// </summary>
        private static string EscapeLiteral(string value)
        {
            // Doubles each single quote for a '...' literal: a'b becomes a''b, so 'a''b' is the
            // string a'b. Null comes back as null.
            return value == null ? null : value.Replace("'", "''");
        }
    }
    #endregion
}
