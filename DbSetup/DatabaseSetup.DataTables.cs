/*
 * Reads rows from a named SQL Server database into a caller-supplied DataTable and writes a
 * DataTable's pending changes back, wrapping every outcome in a SqlInformation result instead of
 * letting exceptions escape. Each method opens its own SqlConnection per call, built from the
 * dataSource field and the requested database name, and shares only fields of the partial class
 * (recipeDatabase, eventLogger, sTrace) with the rest of DatabaseSetup. The GetDb overloads differ
 * only in how the SELECT text is formed; UpdateDb relies on a SqlCommandBuilder to generate
 * insert, update and delete statements. Failures are logged to file and turned into an error code
 * plus the exception message.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Windows.Forms;
using NbsEventLogger;
using LogTarget = NbsEventLogger.NBSEventLogger.LogTargets;
using Level = NbsEventLogger.NBSEventLogger.LogType;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace DbSetup
{
    public partial class DatabaseSetup
    {
        #region Public Functions

        public SqlInformation GetDb(decimal recipeID, DataTable dataTable, string databaseName, string table)
        {
            SqlInformation sqlInformation = new SqlInformation();
            SqlDataAdapter dataAdapter;
            // A new connection is created on every call and is only opened by Fill, so nothing is
            // held open between calls.
            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {
                // The comparison with recipeDatabase is an exact, case-sensitive string match; any
                // other spelling of the same name falls through to the unfiltered-by-recipe
                // branch.
                if(databaseName == recipeDatabase)
                {
                    if (table == "Loops")
                    {
                        dataAdapter = new SqlDataAdapter("SELECT * FROM " + table + " WHERE RecipeID = @RecipeID AND InActive = 'False'", connection);
                        dataAdapter.SelectCommand.Parameters.AddWithValue("@RecipeID", recipeID);
                    }
                    else
                    {
                        dataAdapter = new SqlDataAdapter("SELECT * FROM " + table + " WHERE RecipeID = @RecipeID", connection);
                        dataAdapter.SelectCommand.Parameters.AddWithValue("@RecipeID", recipeID);
                    }
                }
                else
                {
                    // Outside the recipe database the filters are inverted: Loops returns every
                    // row, while any other table returns only rows whose InActive column is
                    // 'False'. The recipeID argument is ignored here.
                    if(table == "Loops")
                        dataAdapter = new SqlDataAdapter("SELECT * FROM " + table, connection);
                    else
                        dataAdapter = new SqlDataAdapter("SELECT * FROM " + table + " WHERE InActive = 'False'", connection);
                }
                // Locale governs how the DataTable compares strings in sorting, filters and
                // expressions, so the invariant culture keeps those results independent of the
                // machine's regional settings.
                dataTable.Locale = CultureInfo.InvariantCulture;
                // CommandTimeout is in seconds, so a query may run for up to 1000 seconds before
                // SqlException is raised.
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                // Fill appends to whatever rows dataTable already holds; if the table has a
                // primary key, incoming rows with a matching key refresh the existing ones
                // instead. The returned count is the number of rows added or refreshed.
                sqlInformation.NumberofRowsEffected = dataAdapter.Fill(dataTable);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException exception)
            {
                // Logged at Information level to the file target, with the method from frame 1 of
                // sTrace, the database and table names, and the full exception text.
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + ", Table name is " + table + " -  " + exception.ToString());
                // The SQL Server error number is passed to getExceptiondetails, and the SqlError
                // it returns is what callers see.
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + ", Table name is " + table + " -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                // The finally block runs after every return above, so the connection is also
                // closed if logging or the result assignments inside a catch block throw.
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }

        /// <summary>
        /// Same flow as the recipe overload, but always selects every row of the table with no
        /// filter on RecipeID or InActive.
        /// </summary>
        public SqlInformation GetDb(DataTable dataTable, string databaseName, string table)
        {
            SqlInformation sqlInformation = new SqlInformation();

            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {
                // The table name is joined directly into the SQL text, so it must be a valid table
                // identifier in the target database or Fill raises SqlException.
                SqlDataAdapter dataAdapter = new SqlDataAdapter("SELECT * FROM " + table , connection);
                dataTable.Locale = CultureInfo.InvariantCulture;
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                sqlInformation.NumberofRowsEffected = dataAdapter.Fill(dataTable);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException exception)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + ", Table name is " + table + " -  " + exception.ToString());
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + ", Table name is " + table + " -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }

        /// <summary>
        /// Runs caller-supplied SQL text unchanged, with no parameters added, and fills dataTable
        /// with its result set; errors are logged with the full command text.
        /// </summary>
        public SqlInformation GetDb(string command, DataTable dataTable, string databaseName)
        {
            SqlInformation sqlInformation = new SqlInformation();

            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {
                // Unlike the other overloads, the timeout is set before Locale; the order has no
                // effect because both are set before Fill runs.
                SqlDataAdapter dataAdapter = new SqlDataAdapter(command, connection);
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                dataTable.Locale = CultureInfo.InvariantCulture;
                sqlInformation.NumberofRowsEffected = dataAdapter.Fill(dataTable);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException exception)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + " Command is " + command + " -  " + exception.ToString());
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + " Command is " + command + " -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }

        /// <summary>
        /// Selects either every row or only active Loops rows, depending on the InActive flag. For
        /// example, InActive false with table "Loops" adds the InActive = 'False' filter, while
        /// InActive true, or any table other than Loops, returns all rows.
        /// </summary>
        public SqlInformation GetDb(bool InActive, DataTable dataTable, string databaseName, string table)
        {
            SqlInformation sqlInformation = new SqlInformation();
            SqlDataAdapter dataAdapter;
            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {

                // Loops table is filtered to active rows unless inactive rows are requested
                if (!InActive && table=="Loops")
                    dataAdapter = new SqlDataAdapter("SELECT * FROM " + table + " WHERE InActive = 'False'", connection);
                else
                    dataAdapter = new SqlDataAdapter("SELECT * FROM " + table, connection);

                dataTable.Locale = CultureInfo.InvariantCulture;
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                sqlInformation.NumberofRowsEffected = dataAdapter.Fill(dataTable);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException exception)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + " Table is " + table + " -  " + exception.ToString());
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.GetDb " + " Database Name is " + databaseName + " Table is " + table + " -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }


        /// <summary>
        /// Saves the pending changes held in dt to the named table and returns the number of rows
        /// the adapter wrote. Only rows whose RowState is Added, Modified or Deleted produce SQL;
        /// Unchanged rows are skipped.
        /// </summary>
        public SqlInformation UpdateDb(decimal recipeID, DataTable dt, string databaseName, string table)
        {
            SqlInformation sqlInformation = new SqlInformation();

            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);

            try
            {
                SqlDataAdapter dataAdapter;
                // In the recipe database the adapter's SELECT is limited to the given RecipeID; in
                // any other database it covers the whole table.
                if(databaseName == recipeDatabase)
                {
                    dataAdapter = new SqlDataAdapter("SELECT * FROM " + table + " WHERE RecipeID = @RecipeID", connection);
                    dataAdapter.SelectCommand.Parameters.AddWithValue("@RecipeID", recipeID);
                }
                else
                {
                    dataAdapter = new SqlDataAdapter("Select * from " + table, connection);
                }
                // This local table only receives the Fill result; the rows written to the database
                // come from dt.
                DataTable dataTable = new DataTable();

                // The builder derives INSERT, UPDATE and DELETE commands from the adapter's
                // SELECT, which needs the selected table to expose a primary key or unique column;
                // without one, Update raises an exception for modified or deleted rows and the
                // call reports Others.
                SqlCommandBuilder dataCommandBuilder = new SqlCommandBuilder(dataAdapter);
                // AddWithKey makes the following Fill bring in primary-key and column constraints
                // along with the rows.
                dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey;
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                dataAdapter.Fill(dataTable);
                // Update returns the count of rows it changed; on a concurrency conflict or other
                // failure an exception is raised and the catch blocks report the error instead of
                // a count.
                sqlInformation.NumberofRowsEffected = dataAdapter.Update(dt);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;

            }
            catch (SqlException exception)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb " + " Database Name is " + databaseName + " Table is " + table + " -   -  " + exception.ToString());
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb " + " Database Name is " + databaseName + " Table is " + table + " -   -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }


        /// <summary>
        /// Same save path as the recipe overload but always builds its commands from an unfiltered
        /// SELECT of the whole table, whatever database is named.
        /// </summary>
        public SqlInformation UpdateDb(DataTable dt, string databaseName, string table)
        {
            SqlInformation sqlInformation = new SqlInformation();

            SqlConnection connection = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            
            try
            {
                SqlDataAdapter dataAdapter;
                    // The builder depends on this SELECT naming a single table, since generated
                    // commands cannot target joins or computed result sets.
                    dataAdapter = new SqlDataAdapter("Select * from " + table, connection);
                DataTable dataTable = new DataTable();

                SqlCommandBuilder dataCommandBuilder = new SqlCommandBuilder(dataAdapter);
                dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey;
                dataAdapter.SelectCommand.CommandTimeout = 1000;
                dataAdapter.Fill(dataTable);
                // dt must have columns matching the table's, because the generated commands bind
                // their parameters by column name from each changed row.
                sqlInformation.NumberofRowsEffected = dataAdapter.Update(dt);
                connection.Close();
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;

            }
            catch (SqlException exception)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb " + " Database Name is " + databaseName + " Table is " + table + " -  " + exception.ToString());
                sqlInformation.SqlError = getExceptiondetails(exception.Number);
                sqlInformation.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            catch (Exception exceptionValue)
            {
                eventLogger.LogEvent(Level.Information, LogTarget.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.UpdateDb " + " Database Name is " + databaseName + " Table is " + table + " -  " + exceptionValue.ToString());
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = exceptionValue.Message;
                if (connection.State == ConnectionState.Open)
                    connection.Close();
                return sqlInformation;
            }
            finally
            {
                // Closing here covers every path out of the try, including exceptions raised while
                // a catch block is running.
                if (connection.State == ConnectionState.Open)
                    connection.Close();
            }
        }


        #endregion
    }
}
