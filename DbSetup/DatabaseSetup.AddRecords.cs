/*
 * AddDb writes a list of record objects into one named table of one SQL Server database. It runs
 * one INSERT ... VALUES statement per object and adds up the rows affected in a SqlInformation
 * result. A fixed set of table names decides how each object's fields are laid out, and any other
 * name returns TableNotFound. Most fields go through TextParameter, which stores the value as text
 * in a shared list and returns an "@textN" name; AddTextParameters later binds that list in the
 * same order and empties it. A few fields are bound with their own type and switched to DBNull
 * when null.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Reflection;
using NbsEventLogger;
using System.Data;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;

namespace DbSetup
{
    public partial class DatabaseSetup
    {
        /// <summary> ---- Function to Add the rows of a table to the Database 
        ///arrayList - Array of classes, databaseName - Name of the database, table- name of the table. </summary>
        public SqlInformation AddDb(ArrayList arrayList, string databaseName, string table)
        {
            // value has no starting value. Every case that builds parameter names from it sets it
            // to 0 before its loop, which meets C#'s definite-assignment rule. Cases that use only
            // text placeholders never read it.
            int value;
            // insertString is built again from the start for every row, so no part of one row's
            // statement carries into the next.
            string insertString;
            // One result object serves the whole call. NumberofRowsEffected grows row by row.
            // SqlError is set once, on whichever of the four return paths is taken: the default
            // case, the normal end, or one of the two catch blocks.
            SqlInformation sqlInformation = new SqlInformation();
            // textValues is the list that TextParameter fills and AddTextParameters drains. Being
            // local, it starts empty on each call of AddDb. It is emptied again after every row,
            // so while a row is being built it holds only that row's text values.
            List<string> textValues = new List<string>();
            // Both dataSource and cs are combined with the database name as plain text. The table
            // name is likewise put straight into every INSERT, so only the fixed names in the
            // switch ever reach the SQL.
            string connectionString = dataSource + @";database=" + databaseName + @"; " + cs;
            // Only exceptions from Open onwards become a SqlInformation result. One thrown by this
            // constructor, such as for a malformed connection string, goes to the caller without
            // being logged.
            SqlConnection myConnection = new SqlConnection(connectionString);
            // Everything from opening the connection to the last INSERT sits inside this try. A
            // failure at any row stops the remaining rows and is turned into an error result
            // rather than thrown.
            try
            {
                // The command is tied to the connection before the connection is opened.
                // SqlCommand needs an open connection only when ExecuteNonQuery runs, so this
                // order works.
                SqlCommand toAdd = new SqlCommand();
                toAdd.Connection = myConnection;
                // The timeout is in seconds, so 1000 lets one INSERT run for about 16 minutes
                // before it fails.
                toAdd.CommandTimeout = 1000;
                // Open is inside the try, so a failed login or a database name the server does not
                // know surfaces as a SqlException. It is then mapped through getExceptiondetails
                // like any INSERT error.
                myConnection.Open();
                // Each case inserts one row per element of arrayList and runs one command per row.
                // The row counts are added up in NumberofRowsEffected, so three rows that each
                // affect one row give 3. An empty list runs no command and still reports Success
                // with a count of 0.
                switch (table)
                {
                    // The recipe branch sends 27 values: 25 text placeholders, @text0 to @text24,
                    // plus @loop0 and @EquipmentID0. RecipeID is the 14th value in the statement
                    // and carries @text11, right after LoopShutdown at @text10. The other branch
                    // sends 26 values.
                    case @"Loops":
                        // Setting value to 0 here means the first element's names are built with
                        // 0, the same as every later element's names after the reset at the end of
                        // each pass.
                        value = 0;
                        // The foreach casts each element to the table's record class. An element
                        // of another type throws InvalidCastException, which is caught below as
                        // Others. Rows already written stay written, because there is no
                        // transaction.
                        foreach (Loops connection in arrayList)
                        {
                            // The recipe database has an extra RecipeID column, which the other
                            // databases lack. The two INSERTs must keep the same column order,
                            // apart from that one column placed where this table defines it.
                            if (databaseName == recipeDatabase)
                            {
                                // INSERT without a column list relies on the column order of the
                                // table. The order of the values here must match the table
                                // exactly, counting Unused1 to Unused5.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.UserName) + @"," + TextParameter(textValues, connection.LoopName) +
                                               @"," + TextParameter(textValues, connection.AliasName) + @",  @loop" + value + @" , @EquipmentID" + value + @" ," +
                                               TextParameter(textValues, connection.OPCServerTagSP) + @"," + TextParameter(textValues, connection.OPCServerTagPV) + @"," +
                                               TextParameter(textValues, connection.OPCServerTagOUT) + @"," + TextParameter(textValues, connection.OPCServerTagMODE) + @"," +
                                               TextParameter(textValues, connection.OPCServerTagUNITS) + @"," + TextParameter(textValues, connection.InActive) +
                                               @"," + TextParameter(textValues, connection.LoopShutdownable) + @"," + TextParameter(textValues, connection.LoopShutdown) + @"," + TextParameter(textValues, connection.RecipeID) + @"," + TextParameter(textValues, connection.OPCServerTagProp) +
                                               @"," + TextParameter(textValues, connection.OPCServerTagIntegral) + @"," + TextParameter(textValues, connection.OpcServerTagDerivative) + @"," + TextParameter(textValues, connection.OPCServerTagDeadBand) + @"," + TextParameter(textValues, connection.OPCServerTagControlMode) +
                                               @"," + TextParameter(textValues, connection.OPCServerTagTotalizer) + @"," + TextParameter(textValues, connection.OPCServerTagSPL) + @"," + TextParameter(textValues, connection.OPCServerTagSPH) + @"," + TextParameter(textValues, connection.Unused1) 
                                               + @"," + TextParameter(textValues, connection.Unused2)
                                               + @"," + TextParameter(textValues, connection.Unused3)
                                               + @"," + TextParameter(textValues, connection.Unused4)
                                               + @"," + TextParameter(textValues, connection.Unused5)
                                               + @") ";
                            }
                            else
                            {
                                // Without RecipeID, the text placeholders run from @text0 to
                                // @text23, and OPCServerTagProp moves up to be the 14th value,
                                // carrying @text11. With @loop0 and @EquipmentID0 that gives 26
                                // values, and SQL Server rejects the statement if they do not fit
                                // the table's columns.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.UserName) + @"," + TextParameter(textValues, connection.LoopName) +
                                               @"," + TextParameter(textValues, connection.AliasName) + @",  @loop" + value + @" , @EquipmentID" + value + @" ," +
                                               TextParameter(textValues, connection.OPCServerTagSP) + @"," + TextParameter(textValues, connection.OPCServerTagPV) + @"," +
                                               TextParameter(textValues, connection.OPCServerTagOUT) + @"," + TextParameter(textValues, connection.OPCServerTagMODE) + @"," +
                                               TextParameter(textValues, connection.OPCServerTagUNITS) + @"," + TextParameter(textValues, connection.InActive) +
                                               @"," + TextParameter(textValues, connection.LoopShutdownable) + @"," + TextParameter(textValues, connection.LoopShutdown) + @"," + TextParameter(textValues, connection.OPCServerTagProp) +
                                               @"," + TextParameter(textValues, connection.OPCServerTagIntegral) + @"," + TextParameter(textValues, connection.OpcServerTagDerivative) + @"," + TextParameter(textValues, connection.OPCServerTagDeadBand) + @"," + TextParameter(textValues, connection.OPCServerTagControlMode) +
                                               @"," + TextParameter(textValues, connection.OPCServerTagTotalizer) + @"," + TextParameter(textValues, connection.OPCServerTagSPL) + @"," + TextParameter(textValues, connection.OPCServerTagSPH) + @"," + TextParameter(textValues, connection.Unused1)
                                               + @"," + TextParameter(textValues, connection.Unused2)
                                               + @"," + TextParameter(textValues, connection.Unused3)
                                               + @"," + TextParameter(textValues, connection.Unused4)
                                               + @"," + TextParameter(textValues, connection.Unused5)
                                               + @") ";
                            }
                            // The same command object is reused for every row. Its text is
                            // replaced here, and its parameters are emptied after each execute.
                            toAdd.CommandText = insertString;
                            // InitialSetpoint and EquipmentID are bound with their own types, not
                            // as text. They are added before the text values, so they sit at
                            // indexes value and value + 1.
                            toAdd.Parameters.Add(new SqlParameter(@"@loop" + value, connection.InitialSetpoint));
                            // The typed parameters must already be in the collection when their
                            // null checks run. Checking first and adding afterwards would index a
                            // parameter that does not exist yet, and the indexer would throw.
                            if (connection.InitialSetpoint == null)
                            {
                                // ADO.NET does not send a null parameter value as SQL NULL, so a
                                // null field is turned into DBNull.Value.
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@EquipmentID" + value, connection.EquipmentID));
                            if (connection.EquipmentID == null)
                            {
                                // The index depends on the add order above. With value 0,
                                // EquipmentID is the second parameter, at index 1.
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            // The named parameters end in the row counter, which is 0 here. Moving
                            // on by 2 keeps the indexes apart if several rows ever share one
                            // command. The reset to 0 below makes every row start at index 0
                            // again.
                            value = value + 2;
                            // The text parameters must come after the typed ones. Adding them
                            // first would move the typed ones, and the index-based DBNull
                            // assignments above would hit the wrong parameters.
                            AddTextParameters(toAdd, textValues);
                            // ExecuteNonQuery returns the rows affected by this single INSERT,
                            // normally 1.
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            // Clearing lets the next row reuse the same names, such as "@loop0",
                            // without a duplicate-name error.
                            toAdd.Parameters.Clear();
                            // Resetting means every row's typed parameters are named with 0 and
                            // indexed from 0.
                            value = 0;
                        }
                        break;

                    // Like Loops, Email builds two statements that differ only in the trailing
                    // RecipeID. A change to the column layout of this table has to be made in both
                    // strings, or the two databases drift apart.
                    case @"Email":

                        value = 0;
                        foreach (Email connection in arrayList)
                        {
                            // RecipeID comes last only in the recipe database's Email table.
                            // Everything else has the same order.
                            if (databaseName == recipeDatabase)
                            {
                                // The nine recipe values are EmailTo through EmailFrom as @text0
                                // to @text4, then @PortNumber0 as the sixth value, then Col1, Col2
                                // and RecipeID as @text5 to @text7.
                                insertString = @"INSERT INTO " + table + @" Values ( " + TextParameter(textValues, connection.EmailTo) +
                                               @"," + TextParameter(textValues, connection.SMTPServer) + @"," + TextParameter(textValues, connection.UserName) + @"," +
                                               TextParameter(textValues, connection.Password) + @"," + TextParameter(textValues, connection.EmailFrom) + @" , @PortNumber" +
                                               value + @" , " + TextParameter(textValues, connection.Col1) + @"," + TextParameter(textValues, connection.Col2) + @"," + TextParameter(textValues, connection.RecipeID) + @") ";
                            }
                            else
                            {
                                // Without RecipeID the last text placeholder is @text6, for Col2,
                                // giving eight values. PortNumber stays sixth, between EmailFrom
                                // and Col1.
                                insertString = @"INSERT INTO " + table + @" Values ( " + TextParameter(textValues, connection.EmailTo) +
                                               @"," + TextParameter(textValues, connection.SMTPServer) + @"," + TextParameter(textValues, connection.UserName) + @"," +
                                               TextParameter(textValues, connection.Password) + @"," + TextParameter(textValues, connection.EmailFrom) + @" , @PortNumber" +
                                               value + @" , " + TextParameter(textValues, connection.Col1) + @"," + TextParameter(textValues, connection.Col2) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            // PortNumber is the only typed column in Email.
                            toAdd.Parameters.Add(new SqlParameter(@"@PortNumber" + value, connection.PortNumber));
                            if (connection.PortNumber == null)
                            {
                                // Index 0 is used directly. This matches value, which is always 0
                                // at this point, because PortNumber is the first parameter added.
                                toAdd.Parameters[0].Value = Convert.DBNull;
                            }
                            value = value + 1;
                            AddTextParameters(toAdd, textValues);
                            // The running total takes whatever ExecuteNonQuery returns. If the
                            // server reports -1, as it does under SET NOCOUNT ON, that -1 is added
                            // unchanged.
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    // Equipment keeps only ConnectionID typed. Every other field, the lock flags
                    // included, is sent as text produced by Convert.ToString, so a null lock field
                    // becomes an empty string.
                    case @"Equipment":

                        value = 0;
                        foreach (Equipment connection in arrayList)
                        {
                            // The test uses C#'s ordinal, case-sensitive string equality. A
                            // databaseName that differs from recipeDatabase only in letter case
                            // therefore takes the non-recipe branch and leaves RecipeID out.
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has 13 values: EquipmentName, UserName and
                                // Description as @text0 to @text2, @ConnectionID0 fourth,
                                // OPCServerName through Locked as @text3 to @text10, and RecipeID
                                // as @text11.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.EquipmentName) + @" , " + TextParameter(textValues, connection.UserName) +
                                               @" , " + TextParameter(textValues, connection.Description) + @" , @ConnectionID" + value + @" , " +
                                               TextParameter(textValues, connection.OPCServerName) + @" , " + TextParameter(textValues, connection.CtrlVer) + @" , " +
                                               TextParameter(textValues, connection.Name) + @" , " + TextParameter(textValues, connection.Type) + @" , " +
                                               TextParameter(textValues, connection.Lock) +
                                               @" , " + TextParameter(textValues, connection.SoftVer) + @" , " + TextParameter(textValues, connection.DeviceLockable) + @" , " + TextParameter(textValues, connection.Locked) +
                                               @" , " +
                                               TextParameter(textValues, connection.RecipeID) + @") ";
                            }
                            else
                            {
                                // This branch ends at Locked, @text10, giving 12 values. The
                                // spacing around @ConnectionID0 differs from the recipe branch,
                                // but SQL ignores that whitespace, so the two statements match
                                // apart from RecipeID.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.EquipmentName) + @" , " + TextParameter(textValues, connection.UserName) +
                                               @" , " + TextParameter(textValues, connection.Description) + @", @ConnectionID" +
                                               value + @"  , " + TextParameter(textValues, connection.OPCServerName) + @" , " + TextParameter(textValues, connection.CtrlVer) + @" , " +
                                               TextParameter(textValues, connection.Name) + @" , " + TextParameter(textValues, connection.Type) + @" , " +
                                               TextParameter(textValues, connection.Lock) +
                                               @" , " + TextParameter(textValues, connection.SoftVer) + @" , " + TextParameter(textValues, connection.DeviceLockable) + @" , " + TextParameter(textValues, connection.Locked) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            // ConnectionID is the only typed column in Equipment, at index value.
                            toAdd.Parameters.Add(new SqlParameter(@"@ConnectionID" + value, connection.ConnectionID));
                            // With value 0, the test targets Parameters[0], which is
                            // @ConnectionID0. The text parameters are only added afterwards by
                            // AddTextParameters, so nothing else can sit at that index yet.
                            if (connection.ConnectionID == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            AddTextParameters(toAdd, textValues);
                            // The execute here comes before the value update. Since value is set
                            // back to 0 straight after, the order does not change the names.
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            value = value + 1;
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    // Trend's LoopID goes in as text, unlike Synoptic's loop ID. So a null LoopID
                    // here is sent as an empty string instead of NULL.
                    case @"Trend":

                        value = 0;
                        foreach (Trend connection in arrayList)
                        {
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has 12 values: TrendID to Format as @text0
                                // to @text5, @DisplayHigh0 and @DisplayLow0 as the seventh and
                                // eighth, then StartTime, EndTime, Color and RecipeID as @text6 to
                                // @text9.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.TrendID) + @" , " + TextParameter(textValues, connection.TrendPOS) + @" , " +
                                               TextParameter(textValues, connection.TrendViewName) + @" , " + TextParameter(textValues, connection.LoopID) + @" , " +
                                               TextParameter(textValues, connection.Param) +
                                               @" , " + TextParameter(textValues, connection.Format) + @" , @DisplayHigh" + value + @" ,@DisplayLow" + value + @" ," +
                                               TextParameter(textValues, connection.StartTime) + @" , " + TextParameter(textValues, connection.EndTime) +
                                               @" , " + TextParameter(textValues, connection.Color) + @" , " + TextParameter(textValues, connection.RecipeID) + @") ";
                            }
                            else
                            {
                                // Without RecipeID the statement has 11 values, and the text
                                // placeholders stop at @text8, for Color.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.TrendID) + @" , " + TextParameter(textValues, connection.TrendPOS) + @" , " +
                                               TextParameter(textValues, connection.TrendViewName) + @" , " + TextParameter(textValues, connection.LoopID) + @" , " +
                                               TextParameter(textValues, connection.Param) +
                                               @" , " + TextParameter(textValues, connection.Format) + @" , @DisplayHigh" + value + @" ,@DisplayLow" + value + @" ," +
                                               TextParameter(textValues, connection.StartTime) + @" , " + TextParameter(textValues, connection.EndTime) +
                                               @" , " + TextParameter(textValues, connection.Color) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            // DisplayHigh and DisplayLow keep their own types, at indexes value
                            // and value + 1.
                            toAdd.Parameters.Add(new SqlParameter(@"@DisplayHigh" + value, connection.DisplayHigh));
                            if (connection.DisplayHigh == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            // DisplayLow is added only after DisplayHigh's null check, so at value
                            // + 1 it is always the second parameter. Swapping the two Add calls
                            // would also mean swapping the two indexes.
                            toAdd.Parameters.Add(new SqlParameter(@"@DisplayLow" + value, connection.DisplayLow));
                            if (connection.DisplayLow == null)
                            {
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            value = value + 2;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    // In Alarm, LoopID, Type, both shut-down lists, Priority, Enable, Audible and
                    // UserName are all text. Only the four limits are typed, so only they can be
                    // stored as NULL.
                    case @"Alarm":

                        value = 0;
                        foreach (Alarm connection in arrayList)
                        {
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has 13 values: LoopID and Type as @text0
                                // and @text1, the four limits third to sixth, LoShutDownList
                                // through UserName as @text2 to @text7, and RecipeID as @text8.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " + TextParameter(textValues, connection.LoopID) +
                                               @" , " + TextParameter(textValues, connection.Type) + @" , @LoLoLim" + value + @" , @LoLim" + value +
                                               @" ,@HiHiLim" + value + @", @HiLim" + value + @" , " + TextParameter(textValues, connection.LoShutDownList) + @" , " + TextParameter(textValues, connection.HiShutDownList) +
                                               @" , " + TextParameter(textValues, connection.Priority) + @" , " + TextParameter(textValues, connection.Enable) +
                                               @" , " + TextParameter(textValues, connection.Audible) + @" , " + TextParameter(textValues, connection.UserName) + @"," + TextParameter(textValues, connection.RecipeID) + @") ";
                            }
                            else
                            {
                                // Without RecipeID there are 12 values. In the SQL the limits keep
                                // the order LoLo, Lo, HiHi, Hi, which is also the order in which
                                // they are added below.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " + TextParameter(textValues, connection.LoopID) +
                                               @" , " + TextParameter(textValues, connection.Type) + @" , @LoLoLim" + value + @" , @LoLim" + value +
                                               @" ,@HiHiLim" + value + @" , @HiLim" + value + @" , " + TextParameter(textValues, connection.LoShutDownList) + @" , " + TextParameter(textValues, connection.HiShutDownList) +
                                               @" , " + TextParameter(textValues, connection.Priority) + @" , " + TextParameter(textValues, connection.Enable) +
                                               @" , " + TextParameter(textValues, connection.Audible) + @" , " + TextParameter(textValues, connection.UserName) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            // All four limits are added before any null check. The checks only
                            // rely on the order: LoLo, Lo, HiHi, Hi at value to value + 3.
                            toAdd.Parameters.Add(new SqlParameter(@"@LoLoLim" + value, connection.LoLoLim));
                            toAdd.Parameters.Add(new SqlParameter(@"@LoLim" + value, connection.LoLim));
                            toAdd.Parameters.Add(new SqlParameter(@"@HiHiLim" + value, connection.HiHiLim));
                            toAdd.Parameters.Add(new SqlParameter(@"@HiLim" + value, connection.HiLim));
                            // Each limit that is null becomes a SQL NULL on its own. A row may
                            // have any mix of set and unset limits.
                            if (connection.LoLoLim == null)
                            {
                                // Example: a row with only LoLim null changes Parameters[1], which
                                // is @LoLim0, and leaves the other three limits with their own
                                // values.
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            if (connection.LoLim == null)
                            {
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            if (connection.HiHiLim == null)
                            {
                                toAdd.Parameters[value + 2].Value = Convert.DBNull;
                            }
                            if (connection.HiLim == null)
                            {
                                toAdd.Parameters[value + 3].Value = Convert.DBNull;
                            }

                            // Four typed parameters were used, so the step is 4.
                            value = value + 4;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"Synoptic":

                        value = 0;
                        foreach (Synoptic connection in arrayList)
                        {
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has 15 values: SynopticID, SynopticViewName
                                // and Element as @text0 to @text2, @loopID0 fourth, Param through
                                // Y2 as @text3 to @text8, @DisplayHigh0 and @DisplayLow0, then
                                // Color, UserName and RecipeID as @text9 to @text11.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " + TextParameter(textValues, connection.SynopticID) +
                                               @" , " + TextParameter(textValues, connection.SynopticViewName) + @" , " +
                                               TextParameter(textValues, connection.Element) + @" , @loopID" + value + @"," + TextParameter(textValues, connection.Param) + @" , " +
                                               TextParameter(textValues, connection.Format) + @" , " + TextParameter(textValues, connection.X1) + @" , " + TextParameter(textValues, connection.Y1) +
                                               @" , " + TextParameter(textValues, connection.X2) + @" , " + TextParameter(textValues, connection.Y2) + @" , @DisplayHigh" + value + @" ,@DisplayLow" + value + @" ," +
                                               TextParameter(textValues, connection.Color) + @" , " + TextParameter(textValues, connection.UserName) + @"," +
                                               TextParameter(textValues, connection.RecipeID) + @") ";
                            }

                            else
                            {
                                // Without RecipeID there are 14 values, ending with UserName as
                                // @text10.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " + TextParameter(textValues, connection.SynopticID) +
                                               @" , " + TextParameter(textValues, connection.SynopticViewName) + @" , " +
                                               TextParameter(textValues, connection.Element) + @" , @loopID" + value + @"," + TextParameter(textValues, connection.Param) + @" , " +
                                               TextParameter(textValues, connection.Format) + @" , " + TextParameter(textValues, connection.X1) + @" , " + TextParameter(textValues, connection.Y1) +
                                               @" , " + TextParameter(textValues, connection.X2) + @" , " + TextParameter(textValues, connection.Y2) + @" , @DisplayHigh" + value + @" ,@DisplayLow" + value + @" ," +
                                               TextParameter(textValues, connection.Color) + @" , " + TextParameter(textValues, connection.UserName) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            // The Synoptic loop ID is typed, not text, so a missing loop is stored
                            // as NULL rather than ''.
                            toAdd.Parameters.Add(new SqlParameter(@"@loopID" + value, connection.LoopID));
                            if (connection.LoopID == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            // The indexes follow the add order loopID, DisplayHigh, DisplayLow, at
                            // value to value + 2.
                            toAdd.Parameters.Add(new SqlParameter(@"@DisplayHigh" + value, connection.DisplayHigh));
                            if (connection.DisplayHigh == null)
                            {
                                // The offset is 1 here because @loopID0 was added first. In Trend,
                                // which has no typed loop ID, DisplayHigh sits at offset 0
                                // instead.
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@DisplayLow" + value, connection.DisplayLow));
                            if (connection.DisplayLow == null)
                            {
                                toAdd.Parameters[value + 2].Value = Convert.DBNull;
                            }
                            value = value + 3;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"Security":

                        // Security has no typed columns, so no counter is used. Every value goes
                        // through the text parameters.
                        foreach (Security connection in arrayList)
                        {
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has three text values, @text0 to @text2,
                                // and the other branch has two. AccessLevel is sent as a string,
                                // so the server converts it to whatever type its column has.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.UserName) + @" , " + TextParameter(textValues, connection.AccessLevel) + @" , " + TextParameter(textValues, connection.RecipeID) +
                                               @") ";
                            }
                            else
                            {
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.UserName) + @" , " + TextParameter(textValues, connection.AccessLevel) + @") ";
                            }
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    case @"Program":

                        value = 0;
                        foreach (Program connection in arrayList)
                        {
                            if (databaseName == recipeDatabase)
                            {
                                // The recipe statement has 21 values: ProgramID, ProgramViewName
                                // and Element as @text0 to @text2, the two loop IDs, Param1
                                // through Y2 as @text3 to @text8, Input1 to Input4, Active as
                                // @text9, @Value0, then ProgramText, Comments, ErrorText and
                                // RecipeID as @text10 to @text13.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.ProgramID) +
                                               @" , " + TextParameter(textValues, connection.ProgramViewName) + @" , " +
                                               TextParameter(textValues, connection.Element) + @" ,@LoopID1" + value + @",@LoopID2" + value + @", " +
                                               TextParameter(textValues, connection.Param1) + @" , " + TextParameter(textValues, connection.Param2) +
                                               @" , " + TextParameter(textValues, connection.X1) + @" , " + TextParameter(textValues, connection.Y1) + @" , " + TextParameter(textValues, connection.X2) +
                                               @" , " + TextParameter(textValues, connection.Y2) + @" ,@Input1" + value + @",@Input2" + value + @",@Input3" +
                                               value + @",@Input4" + value + @", " + TextParameter(textValues, connection.Active) + @" ,@Value" + value + @", " +
                                               TextParameter(textValues, connection.ProgramText) + @" , " + TextParameter(textValues, connection.Comments) + @" , " + TextParameter(textValues, connection.ErrorText) +
                                               @" , " + TextParameter(textValues, connection.RecipeID) + @") ";
                            }
                            else
                            {
                                // Without RecipeID there are 20 values, ending with ErrorText as
                                // @text12.
                                insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                               TextParameter(textValues, connection.ProgramID) +
                                               @" , " + TextParameter(textValues, connection.ProgramViewName) + @" , " +
                                               TextParameter(textValues, connection.Element) + @" ,@LoopID1" + value + @",@LoopID2" + value + @", " +
                                               TextParameter(textValues, connection.Param1) + @" , " + TextParameter(textValues, connection.Param2) +
                                               @" , " + TextParameter(textValues, connection.X1) + @" , " + TextParameter(textValues, connection.Y1) + @" , " + TextParameter(textValues, connection.X2) +
                                               @" , " + TextParameter(textValues, connection.Y2) + @" ,@Input1" + value + @",@Input2" + value + @",@Input3" +
                                               value + @",@Input4" + value + @", " + TextParameter(textValues, connection.Active) + @" ,@Value" + value + @", " +
                                               TextParameter(textValues, connection.ProgramText) + @" , " + TextParameter(textValues, connection.Comments) + @" , " + TextParameter(textValues, connection.ErrorText) +
                                               @") ";
                            }
                            // With value 0 the names become @LoopID10, @LoopID20, @Input10 to
                            // @Input40 and @Value0, the counter digit following the field's own
                            // number. Each name is built both in the SQL above and in its
                            // Parameters.Add below. The two must use the same prefix, or the
                            // server reports an undeclared variable.
                            toAdd.CommandText = insertString;
                            // Program has seven typed parameters, added in the order LoopID1,
                            // LoopID2, Input1 to Input4 and Value. Each null check uses that
                            // order's offset, from 0 to 6.
                            toAdd.Parameters.Add(new SqlParameter(@"@LoopID1" + value, connection.LoopID1));
                            if (connection.LoopID1 == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@LoopID2" + value, connection.LoopID2));
                            if (connection.LoopID2 == null)
                            {
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Input1" + value, connection.Input1));
                            if (connection.Input1 == null)
                            {
                                toAdd.Parameters[value + 2].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Input2" + value, connection.Input2));
                            if (connection.Input2 == null)
                            {
                                toAdd.Parameters[value + 3].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Input3" + value, connection.Input3));
                            if (connection.Input3 == null)
                            {
                                toAdd.Parameters[value + 4].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Input4" + value, connection.Input4));
                            if (connection.Input4 == null)
                            {
                                toAdd.Parameters[value + 5].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Value" + value, connection.Value));
                            if (connection.Value == null)
                            {
                                // Value is the seventh typed parameter, so a null Value lands on
                                // Parameters[6], @Value0. The text parameters begin right after
                                // it, at index 7.
                                toAdd.Parameters[value + 6].Value = Convert.DBNull;
                            }

                            // Seven typed parameters were used, so the step is 7.
                            value = value + 7;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"Folder":

                        // Folder's four values are all text, @text0 to @text3, so every null field
                        // is sent as an empty string rather than NULL.
                        foreach (Folder connection in arrayList)
                        {
                            // Folder has the same columns in every database, so there is no recipe
                            // branch.
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.Name) +
                                           @" , " + TextParameter(textValues, connection.Description) + @" , " +
                                           TextParameter(textValues, connection.ParentFolderID) + @" , " + TextParameter(textValues, connection.IsBatch) + @") ";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;
                    case @"BCVersion":

                        // BCVersion sends two text values, @text0 and @text1. It has no recipe
                        // branch, so the same statement is used whatever the database is.
                        foreach (BCVersion connection in arrayList)
                        {
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.BCVersionName) +
                                           @" , " + TextParameter(textValues, connection.TimeRemaining) + @") ";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                            // Recipe sends six text values, @text0 to @text5, and uses one
                            // statement for every database, with no test against recipeDatabase.
                            case"Recipe":

                        foreach (Recipe connection in arrayList)
                        {
                            // DateTime and FolderID go in as text. The server converts them to the
                            // column types, using its own date format settings for the date.
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.RecipeName) +
                                           @" , " + TextParameter(textValues, connection.Description) + @" , " +
                                           TextParameter(textValues, connection.UsedInBatch) + @" , " + TextParameter(textValues, connection.Owner) + @" , " + TextParameter(textValues, connection.DateTime) +
                                           @" , " + TextParameter(textValues, connection.FolderID) + @") ";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    case @"SecurityVariables":

                        // SecurityVariables sends LogOffTime and SecurityEnabled as @text0 and
                        // @text1. It runs one INSERT per element, so a list of two elements adds
                        // two rows.
                        foreach (SecurityVariables connection in arrayList)
                        {
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.LogOffTime) +
                                           @" , " + TextParameter(textValues, connection.SecurityEnabled) +
                                           @") ";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    // Batch always includes RecipeID, as its third value, whichever database is
                    // targeted. In the tables above, RecipeID is added only for the recipe
                    // database.
                    case @"Batch":
                        value = 0;
                        foreach (Batch connection in arrayList)
                        {
                            // Batch has the same columns in every database, so there is no recipe
                            // branch.
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.BatchName) +
                                           @" , " + TextParameter(textValues, connection.Description) + @" , " +
                                           TextParameter(textValues, connection.RecipeID) + @", @DataLogInterval" + value + @" ," +
                                           TextParameter(textValues, connection.Owner) + @" , " + TextParameter(textValues, connection.DateTime) + @" , " + TextParameter(textValues, connection.DisplayDecimalHours) +
                                           @" , " + TextParameter(textValues, connection.FolderID) + @") ";
                            // Batch has eight values: BatchName, Description and RecipeID as
                            // @text0 to @text2, @DataLogInterval0 fourth, then Owner, DateTime,
                            // DisplayDecimalHours and FolderID as @text3 to @text6.
                            toAdd.CommandText = insertString;
                            // DataLogInterval is the only typed column here, at index value.
                            toAdd.Parameters.Add(new SqlParameter(@"@DataLogInterval" + value, connection.DataLogInterval));
                            if (connection.DataLogInterval == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            value = value + 1;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"BatchView":

                        foreach (BatchView connection in arrayList)
                        {
                            // ProgramID, SynopticID, TrendID and AlarmID take @text0 to @text3,
                            // and in the recipe database RecipeID takes @text4. All are text, so a
                            // null ID becomes an empty string.
                            if (databaseName == recipeDatabase)
                            {
                                insertString = @"INSERT INTO " + table + @" VALUES (" +
                                               TextParameter(textValues, connection.ProgramID) + @" , " +
                                               TextParameter(textValues, connection.SynopticID) + @" , " +
                                               TextParameter(textValues, connection.TrendID) + @" , " +
                                               TextParameter(textValues, connection.AlarmID) + @" , " + TextParameter(textValues, connection.RecipeID) + @")";
                            }
                            else
                            {
                                insertString = @"INSERT INTO " + table + @" VALUES (" +
                                               TextParameter(textValues, connection.ProgramID) + @" , " +
                                               TextParameter(textValues, connection.SynopticID) + @" , " +
                                               TextParameter(textValues, connection.TrendID) + @" , " +
                                               TextParameter(textValues, connection.AlarmID) + @")";
                            }
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    case @"EventLog":
                        value = 0;
                        foreach (EventLog connection in arrayList)
                        {
                            // The event Value is typed so that a missing value is stored as NULL.
                            // The other fields go in as text.
                            insertString = @"INSERT INTO " + table + @" VALUES (" +
                                           TextParameter(textValues, connection.TimeStamp) +
                                           @" , " + TextParameter(textValues, connection.Description) +
                                           @" , @Value" + value + @" , " + TextParameter(textValues, connection.UserName) +
                                           @" , " + TextParameter(textValues, connection.Comments) + @")";
                            // EventLog has five values: TimeStamp and Description as @text0 and
                            // @text1, @Value0 third, then UserName and Comments as @text2 and
                            // @text3.
                            toAdd.CommandText = insertString;
                            toAdd.Parameters.Add(new SqlParameter(@"@Value" + value, connection.Value));
                            if (connection.Value == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            value = value + 1;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"UserDefinedEventLog":

                        // UserDefinedEventLog sends three text values, @text0 to @text2. Unlike
                        // EventLog it has no Description and no typed Value, so nothing in it can
                        // be stored as NULL.
                        foreach (UserDefinedEventLog connection in arrayList)
                        {
                            insertString = @"INSERT INTO " + table + @" VALUES (" +
                                           TextParameter(textValues, connection.TimeStamp) +
                                           @" , " + TextParameter(textValues, connection.UserName) + @" , " + TextParameter(textValues, connection.Comments) + @")";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;


                    case @"DataLog":

                        value = 0;
                        foreach (DataLog connection in arrayList)
                        {
                            // Every numeric DataLog field from SP to Unused5 is typed. Only
                            // LoopID, Datetime, Mode and Units are text.
                            insertString = @"INSERT INTO " + table + @" VALUES (" +
                                           TextParameter(textValues, connection.LoopID) +
                                           @" , " + TextParameter(textValues, connection.Datetime) + @" , @SP" + value + @" , @PV" + value + @" , @Output" + value + @" , " +
                                           TextParameter(textValues, connection.Mode) + @" , " + TextParameter(textValues, connection.Units) + @" , @Proportional" + value + @" , @Integral" + value +
                                           @" , @Derivative" + value + @" , @DeadBand" + value + @" , @ControlMode" + value + @" , @Totalizer" + value +
                                           @" , @SPL" + value + @" , @SPH" + value + @" , @Unused1" + value +
                                           @" , @Unused2" + value + @" , @Unused3" + value + @" , @Unused4" + value + @" , @Unused5" + value + @")";
                            // DataLog has 20 values: LoopID and Datetime as @text0 and @text1, SP,
                            // PV and Output third to fifth, Mode and Units as @text2 and @text3,
                            // then Proportional through Unused5. The text parameters are added
                            // after all 16 typed ones, so @text0 ends up at Parameters[16].
                            toAdd.CommandText = insertString;
                            // The 16 typed parameters are added in the order SP, PV, Output,
                            // Proportional, Integral, Derivative, DeadBand, ControlMode,
                            // Totalizer, SPL, SPH and Unused1 to Unused5. The null checks use
                            // offsets 0 to 15 in that same order.
                            toAdd.Parameters.Add(new SqlParameter(@"@SP" + value, connection.SP));
                            if (connection.SP == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@PV" + value, connection.PV));
                            if (connection.PV == null)
                            {
                                toAdd.Parameters[value + 1].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Output" + value, connection.Output));
                            if (connection.Output == null)
                            {
                                toAdd.Parameters[value + 2].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Proportional" + value, connection.Proportional));
                            if (connection.Proportional == null)
                            {
                                toAdd.Parameters[value + 3].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Integral" + value, connection.Integral));
                            if (connection.Integral == null)
                            {
                                toAdd.Parameters[value + 4].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Derivative" + value, connection.Derivative));
                            if (connection.Derivative == null)
                            {
                                toAdd.Parameters[value + 5].Value = Convert.DBNull;
                            }
                            // The parameter name is DeadBand, but the field read is Deadband. The
                            // offset 6 is what ties it to the null check.
                            toAdd.Parameters.Add(new SqlParameter(@"@DeadBand" + value, connection.Deadband));
                            if (connection.Deadband == null)
                            {
                                toAdd.Parameters[value + 6].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@ControlMode" + value, connection.ControlMode));
                            if (connection.ControlMode == null)
                            {
                                toAdd.Parameters[value + 7].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Totalizer" + value, connection.Totalizer));
                            if (connection.Totalizer == null)
                            {
                                // Example: a null Totalizer sets Parameters[8], which is
                                // @Totalizer0, because it was the ninth parameter added, after SP
                                // through ControlMode.
                                toAdd.Parameters[value + 8].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@SPL" + value, connection.SPL));
                            if (connection.SPL == null)
                            {
                                toAdd.Parameters[value + 9].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@SPH" + value, connection.SPH));
                            if (connection.SPH == null)
                            {
                                toAdd.Parameters[value + 10].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Unused1" + value, connection.Unused1));
                            if (connection.Unused1 == null)
                            {
                                toAdd.Parameters[value + 11].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Unused2" + value, connection.Unused2));
                            if (connection.Unused2 == null)
                            {
                                toAdd.Parameters[value + 12].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Unused3" + value, connection.Unused3));
                            if (connection.Unused3 == null)
                            {
                                toAdd.Parameters[value + 13].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Unused4" + value, connection.Unused4));
                            if (connection.Unused4 == null)
                            {
                                toAdd.Parameters[value + 14].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Unused5" + value, connection.Unused5));
                            if (connection.Unused5 == null)
                            {
                                toAdd.Parameters[value + 15].Value = Convert.DBNull;
                            }
                            // Sixteen typed parameters were used, so the step is 16.
                            value = value + 16;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"AlarmLog":

                        foreach (AlarmLog connection in arrayList)
                        {
                            // AlarmLog's Value goes through the text parameters. So a null Value
                            // is stored as '', not NULL, unlike EventLog's Value.
                            insertString = @"INSERT INTO " + table + @" VALUES (" +
                                           TextParameter(textValues, connection.AlarmID) +
                                           @" , " + TextParameter(textValues, connection.LoopID) +
                                           @" , " + TextParameter(textValues, connection.Type) +
                                           @" , " + TextParameter(textValues, connection.Activity) + @" , " + TextParameter(textValues, connection.Datetime) +
                                           @" , " + TextParameter(textValues, connection.Value) + @" , " + TextParameter(textValues, connection.AcknowledgeBy) + @")";
                            // AlarmLog has seven text values, @text0 to @text6, from AlarmID to
                            // AcknowledgeBy, and no typed parameters.
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    case @"EFT":

                        foreach (EFT connection in arrayList)
                        {
                            // EFT sends StartTime, EndTime and Assumed as @text0 to @text2, all as
                            // text.
                            insertString = @"INSERT INTO " + table + @" VALUES (" +
                                           TextParameter(textValues, connection.StartTime) +
                                           @" , " + TextParameter(textValues, connection.EndTime) + @" , " + TextParameter(textValues, connection.Assumed) + @")";
                            toAdd.CommandText = insertString;
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                        }
                        break;

                    case @"StaticVariables":
                        value = 0;
                        foreach (StaticVariables connection in arrayList)
                        {
                            // ElementID is text. Static1 to Static16 are typed, at indexes value
                            // to value + 15, in number order.
                            insertString = @"INSERT INTO " + table + @" VALUES ( " +
                                           TextParameter(textValues, connection.ElementID) + @",@static1" + value +
                                           @",@static2" + value + @",@static3" + value + @",@static4" + value +
                                           @",@static5" + value + @",@static6" + value + @",@static7" + value +
                                           @",@static8" + value + @",@static9" + value + @",@static10" + value +
                                           @",@static11" + value + @",@static12" + value + @",@static13" + value +
                                           @",@static14" + value + @",@static15" + value + @",@static16" + value + @")";

                            // With value 0, @static1 becomes "@static10" and @static10 becomes
                            // "@static100", up to "@static160". The counter digit keeps them
                            // apart, and each Add below must build the same name as the SQL.
                            toAdd.CommandText = insertString;
                            toAdd.Parameters.Add(new SqlParameter(@"@static1" + value, connection.Static1));
                            if (connection.Static1 == null)
                            {
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static2" + value, connection.Static2));
                            if (connection.Static2 == null)
                            {
                                // The offset is written first here (1 + value), but it gives the
                                // same index as value + 1.
                                toAdd.Parameters[1 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static3" + value, connection.Static3));
                            if (connection.Static3 == null)
                            {
                                toAdd.Parameters[2 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static4" + value, connection.Static4));
                            if (connection.Static4 == null)
                            {
                                toAdd.Parameters[3 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static5" + value, connection.Static5));
                            if (connection.Static5 == null)
                            {
                                toAdd.Parameters[4 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static6" + value, connection.Static6));
                            if (connection.Static6 == null)
                            {
                                toAdd.Parameters[5 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static7" + value, connection.Static7));
                            if (connection.Static7 == null)
                            {
                                toAdd.Parameters[6 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static8" + value, connection.Static8));
                            if (connection.Static8 == null)
                            {
                                toAdd.Parameters[7 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static9" + value, connection.Static9));
                            if (connection.Static9 == null)
                            {
                                toAdd.Parameters[8 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static10" + value, connection.Static10));
                            if (connection.Static10 == null)
                            {
                                toAdd.Parameters[9 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static11" + value, connection.Static11));
                            if (connection.Static11 == null)
                            {
                                toAdd.Parameters[10 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static12" + value, connection.Static12));
                            if (connection.Static12 == null)
                            {
                                toAdd.Parameters[11 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static13" + value, connection.Static13));
                            if (connection.Static13 == null)
                            {
                                toAdd.Parameters[12 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static14" + value, connection.Static14));
                            if (connection.Static14 == null)
                            {
                                toAdd.Parameters[13 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static15" + value, connection.Static15));
                            if (connection.Static15 == null)
                            {
                                toAdd.Parameters[14 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@static16" + value, connection.Static16));
                            if (connection.Static16 == null)
                            {
                                toAdd.Parameters[15 + value].Value = Convert.DBNull;
                            }
                            // Sixteen typed parameters were used, so the step is 16.
                            value = value + 16;
                            // ElementID is the only text value, so AddTextParameters adds just
                            // @text0, at Parameters[16].
                            AddTextParameters(toAdd, textValues);
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;
                        }
                        break;

                    case @"GlobalVariables":
                        value = 0;
                        foreach (GlobalVariables connection in arrayList)
                        {
                            // GlobalVariables has only typed parameters. Because the statement
                            // uses no "@text" names, it needs no AddTextParameters call.
                            insertString = @"INSERT INTO " + table + @" VALUES ( @Global1" +
                                           value + @",@Global2" + value + @",@Global3" + value + @",@Global4" + value +
                                           @",@Global5" + value + @",@Global6" + value + @",@Global7" + value +
                                           @",@Global8" + value + @",@Global9" + value + @",@Global10" + value +
                                           @",@Global11" + value + @",@Global12" + value + @",@Global13" + value +
                                           @",@Global14" + value + @",@Global15" + value + @",@Global16" + value + @")";

                            // Global1 to Global16 bind at Parameters[0] to Parameters[15], named
                            // @Global10 through @Global160 with value 0.
                            toAdd.CommandText = insertString;
                            toAdd.Parameters.Add(new SqlParameter(@"@Global1" + value, connection.Global1));
                            if (connection.Global1 == null)
                            {
                                // Example: a row where only Global1 and Global16 are null changes
                                // Parameters[0] and Parameters[15], and the other 14 keep their
                                // values.
                                toAdd.Parameters[value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global2" + value, connection.Global2));
                            if (connection.Global2 == null)
                            {
                                toAdd.Parameters[1 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global3" + value, connection.Global3));
                            if (connection.Global3 == null)
                            {
                                toAdd.Parameters[2 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global4" + value, connection.Global4));
                            if (connection.Global4 == null)
                            {
                                toAdd.Parameters[3 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global5" + value, connection.Global5));
                            if (connection.Global5 == null)
                            {
                                toAdd.Parameters[4 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global6" + value, connection.Global6));
                            if (connection.Global6 == null)
                            {
                                toAdd.Parameters[5 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global7" + value, connection.Global7));
                            if (connection.Global7 == null)
                            {
                                toAdd.Parameters[6 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global8" + value, connection.Global8));
                            if (connection.Global8 == null)
                            {
                                toAdd.Parameters[7 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global9" + value, connection.Global9));
                            if (connection.Global9 == null)
                            {
                                toAdd.Parameters[8 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global10" + value, connection.Global10));
                            if (connection.Global10 == null)
                            {
                                toAdd.Parameters[9 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global11" + value, connection.Global11));
                            if (connection.Global11 == null)
                            {
                                toAdd.Parameters[10 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global12" + value, connection.Global12));
                            if (connection.Global12 == null)
                            {
                                toAdd.Parameters[11 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global13" + value, connection.Global13));
                            if (connection.Global13 == null)
                            {
                                toAdd.Parameters[12 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global14" + value, connection.Global14));
                            if (connection.Global14 == null)
                            {
                                toAdd.Parameters[13 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global15" + value, connection.Global15));
                            if (connection.Global15 == null)
                            {
                                toAdd.Parameters[14 + value].Value = Convert.DBNull;
                            }
                            toAdd.Parameters.Add(new SqlParameter(@"@Global16" + value, connection.Global16));
                            if (connection.Global16 == null)
                            {
                                toAdd.Parameters[15 + value].Value = Convert.DBNull;
                            }
                            // Sixteen typed parameters were used, so the step is 16.
                            value = value + 16;
                            sqlInformation.NumberofRowsEffected = sqlInformation.NumberofRowsEffected
                                                                  + toAdd.ExecuteNonQuery();
                            toAdd.Parameters.Clear();
                            value = 0;

                        }
                        break;

                    // An unknown table name returns TableNotFound before any INSERT runs. The
                    // finally block still closes the connection that was opened.
                    default:
                        // TableNotFound comes purely from the switch, without asking the server.
                        // The match is case-sensitive, so "loops" lands here even if such a table
                        // exists. ExceptionMessage is left unset on this path.
                        sqlInformation.SqlError = SqlInformation.SqlExceptionType.TableNotFound;
                        // No command has run on this path, so NumberofRowsEffected still holds the
                        // value it started with.
                        return sqlInformation;
                }
                // Closing here, and again in the finally block, is harmless, because the state
                // check there stops a second close.
                myConnection.Close();
                // Success is set after Close. A failure while closing therefore goes to the catch
                // blocks and is reported as an error, not as Success.
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Success;
                return sqlInformation;
            }
            catch (SqlException sqlEx)
            {
                // The caller's method is found from sTrace.GetFrame(1). The message holds the
                // database and table names with the full exception text.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddDb  Database Name is " + databaseName + ", Table name is " + table + " -  " + sqlEx.ToString());
                // The SQL Server error number is mapped to a SqlExceptionType, and the message is
                // kept for the caller. Rows written before the failure are not rolled back, so
                // NumberofRowsEffected counts only the rows that succeeded.
                sqlInformation.SqlError = getExceptiondetails(sqlEx.Number);
                // Only sqlEx.Message is kept for the caller. The full exception text from
                // ToString, with its stack trace, goes only to the log entry above.
                sqlInformation.ExceptionMessage = sqlEx.Message;
                // After this close, the finally block's state check finds the connection closed
                // and does nothing more.
                if (myConnection.State == ConnectionState.Open) myConnection.Close();
                return sqlInformation;
            }
            catch (Exception ex)
            {
                // Any other error, such as an invalid cast of a list element, is reported as
                // Others with its message.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddDb  Database Name is " + databaseName + ", Table name is " + table + " -  " + ex.ToString());
                // Others is used whatever the exception type. A null arrayList throws
                // NullReferenceException when the foreach asks it for an enumerator, and a null
                // element throws at its first field read; both end here.
                sqlInformation.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInformation.ExceptionMessage = ex.Message;
                if (myConnection.State == ConnectionState.Open)
                    myConnection.Close();
                return sqlInformation;
            }
            finally
            {
                // This runs on every path, including the early default return and both catch
                // blocks. So the connection is never left open when the method returns.
                if (myConnection.State == ConnectionState.Open)
                {
                    myConnection.Close();
                }
            }
        }

        /// <summary> Remembers a field value as text and returns the name of the parameter that carries it. </summary>
        private static string TextParameter(List<string> textValues, object fieldValue)
        {
            // The placeholder number is the value's position in the list, so names and values stay
            // paired. For example, the third call after a clear adds a third entry and returns
            // "@text2".
            textValues.Add(Convert.ToString(fieldValue));
            // The name is worked out after the Add, so the count is already one higher. A list of
            // one entry gives "@text0".
            return @"@text" + (textValues.Count - 1);
        }

        /// <summary> Adds the remembered text values to the command and forgets them. </summary>
        private static void AddTextParameters(SqlCommand command, List<string> textValues)
        {
            // Every name handed out by TextParameter since the last clear gets its own parameter
            // here, in the same order. If a statement used a placeholder that is not in the list,
            // SQL Server would report a missing parameter.
            for (int index = 0; index < textValues.Count; index++)
            {
                // The index counts within textValues only. In the command these parameters follow
                // any typed ones, so for a Loops row @text0 sits at Parameters[2]. The strings
                // come from Convert.ToString, which formats numbers and dates with the current
                // culture. The text the server has to parse therefore depends on the machine's
                // culture settings.
                command.Parameters.Add(new SqlParameter(@"@text" + index, textValues[index]));
            }
            // Clearing here starts numbering again at "@text0" for the next row. Without it, each
            // row would carry all earlier rows' values, and the placeholders would no longer match
            // the values.
            textValues.Clear();
        }
    }
}
