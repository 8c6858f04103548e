/*
 * Copies lists of in-memory records into named tables of a chosen SQL Server database, with one
 * parameterised INSERT per record. AddRecipeToBatchDb opens a connection to the given database and
 * picks a table-specific branch from the table name. For each record it builds the INSERT text,
 * fills the command's parameters, runs it and clears the parameters before the next record. Fields
 * that may be missing are bound so that a missing value is stored as NULL, while every other field
 * goes through AddTextParameter as text. The outcome, either a row count or an error kind with its
 * message, is returned in a SqlInformation rather than thrown.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.IO;
using NbsEventLogger;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;

namespace DbSetup
{
    public partial class DatabaseSetup
    {
        /// <summary>
        /// Inserts every record of arrayList into table and returns a SqlInformation. Its SqlError
        /// is Success with NumberofRowsEffected set, TableNotFound for an unknown table name, or an
        /// error kind after a failure. The table string must match a case label exactly, including
        /// letter case, and the list's elements must be of the matching class, such as Loops for
        /// "Loops" and Email for "Email". An empty list gives Success with zero rows; a null list
        /// or an element of another class throws inside the try and comes back as Others.
        /// </summary>
        public SqlInformation AddRecipeToBatchDb(ArrayList arrayList, string databaseName, string table)
        {
           
            // The connection string joins the dataSource field, the database name and the cs
            // field; for a databaseName of Recipe1 the middle part reads ";database=Recipe1; ".
            // The connection is only opened inside the try, so a failed open is caught and
            // reported like any other failure.
            SqlConnection cnn = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            // Only the success path sets NumberofRowsEffected; the error paths set SqlError and
            // ExceptionMessage instead.
            SqlInformation sqlInfo = new SqlInformation();
            try
            {
                // Running total of the row counts reported by ExecuteNonQuery; an INSERT of one
                // row reports 1, so three records that all insert give 3.
                int TableRowAffected = 0;
                // Suffix for the names of the parameters that may carry NULL, and also the index
                // of the first of them in cmd.Parameters. It is 0 whenever a query is built,
                // because each branch sets it back to 0 at the end of every record, so the names
                // come out as @loop0, @EquipmentID0, @PortNumber0 and so on.
                int column_value_position = 0;
                string strQuery;
                // One command object is reused for every record of the chosen table; only its text
                // and parameters change between records.
                SqlCommand cmd = new SqlCommand();
                cmd.Connection = cnn;
                // CommandTimeout is in seconds, so each INSERT may run for up to 1000 seconds
                // before it fails with a timeout error.
                cmd.CommandTimeout = 1000;
                // All INSERTs run on this one connection with no transaction around them, so each
                // is committed as it runs and rows written before a failure stay in the table.
                cnn.Open();

                // Each case casts the list elements to its own record class and writes into the
                // table of the same name.
                switch (table)
                {
                    // Each Loops record fills 27 columns: InitialSetpoint and EquipmentID are
                    // bound as nullable parameters at positions 0 and 1, and the other 25 go
                    // through AddTextParameter.
                    case "Loops":
                        foreach (Loops lp in arrayList)
                        {
                            // SET IDENTITY_INSERT in the same batch lets the INSERT supply
                            // explicit values for the table's identity column, so ids such as
                            // LoopID are kept as given. SQL Server allows this setting for one
                            // table per session at a time, and a call here writes into one table
                            // only.
                            strQuery = "SET IDENTITY_INSERT Loops ON INSERT INTO Loops(" +
                                "[LoopID],[UserName],[LoopName],[AliasName],[InitialSetpoint],[EquipmentID],[OPCServerTagIDSP],[OPCServerTagIDPV],[OPCServerTagIDOUT],[OPCServerTagIDMODE],[OPCServerTagIDUNITS],[InActive],[LoopShutdownable],[LoopShutdown],[OPCServerTagIDP],[OPCServerTagIDI],[OPCServerTagIDD],[OPCServerTagIDDB],[OPCServerTagIDCM],[OPCServerTagIDTotal],[OPCServerTagIDSPL],[OPCServerTagIDSPH],[Unused1],[Unused2],[Unused3],[Unused4],[Unused5]) VALUES ( " +
                                "@LoopID, @UserName, @LoopName, @AliasName, @loop" + column_value_position + " , " +
                                "@EquipmentID" + column_value_position + " " +
                                " , @OPCServerTagIDSP, @OPCServerTagIDPV, @OPCServerTagIDOUT, @OPCServerTagIDMODE, @OPCServerTagIDUNITS, " +
                                "@InActive, @LoopShutdownable, @LoopShutdown, " +
                                "@OPCServerTagIDP, @OPCServerTagIDI, @OPCServerTagIDD, @OPCServerTagIDDB, @OPCServerTagIDCM, " +
                                "@OPCServerTagIDTotal, @OPCServerTagIDSPL, @OPCServerTagIDSPH, @Unused1, @Unused2, " +
                                "@Unused3, @Unused4, @Unused5) ";
                            cmd.CommandText = strQuery;
                            // Nullable parameters are added before any text parameter, and the
                            // collection was cleared after the previous record, so this one sits
                            // at index column_value_position and the next at column_value_position
                            // + 1; the index-based null checks depend on this order.
                            cmd.Parameters.Add(new SqlParameter("@loop" + column_value_position, lp.InitialSetpoint));
                            // A parameter whose Value is null is not sent to the server at all, so
                            // the statement would fail for an unsupplied parameter; DBNull.Value
                            // sends SQL NULL instead.
                            if (lp.InitialSetpoint == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            // Second nullable parameter, at index column_value_position + 1; a
                            // missing EquipmentID is written as NULL, not as text.
                            cmd.Parameters.Add(new SqlParameter("@EquipmentID" + column_value_position, lp.EquipmentID));
                            if (lp.EquipmentID == null)
                                cmd.Parameters[column_value_position + 1].Value = DBNull.Value;

                            // From here on values go in as text: a null field becomes an empty
                            // string rather than NULL, and the server converts the text to each
                            // column's type, so text that does not convert makes the INSERT fail
                            // with a SqlException.
                            AddTextParameter(cmd, "@LoopID", lp.LoopID);
                            AddTextParameter(cmd, "@UserName", lp.UserName);
                            AddTextParameter(cmd, "@LoopName", lp.LoopName);
                            AddTextParameter(cmd, "@AliasName", lp.AliasName);
                            AddTextParameter(cmd, "@OPCServerTagIDSP", lp.OPCServerTagSP);
                            AddTextParameter(cmd, "@OPCServerTagIDPV", lp.OPCServerTagPV);
                            AddTextParameter(cmd, "@OPCServerTagIDOUT", lp.OPCServerTagOUT);
                            AddTextParameter(cmd, "@OPCServerTagIDMODE", lp.OPCServerTagMODE);
                            AddTextParameter(cmd, "@OPCServerTagIDUNITS", lp.OPCServerTagUNITS);
                            AddTextParameter(cmd, "@InActive", lp.InActive);
                            AddTextParameter(cmd, "@LoopShutdownable", lp.LoopShutdownable);
                            AddTextParameter(cmd, "@LoopShutdown", lp.LoopShutdown);
                            AddTextParameter(cmd, "@OPCServerTagIDP", lp.OPCServerTagProp);
                            AddTextParameter(cmd, "@OPCServerTagIDI", lp.OPCServerTagIntegral);
                            AddTextParameter(cmd, "@OPCServerTagIDD", lp.OpcServerTagDerivative);
                            AddTextParameter(cmd, "@OPCServerTagIDDB", lp.OPCServerTagDeadBand);
                            AddTextParameter(cmd, "@OPCServerTagIDCM", lp.OPCServerTagControlMode);
                            AddTextParameter(cmd, "@OPCServerTagIDTotal", lp.OPCServerTagTotalizer);
                            AddTextParameter(cmd, "@OPCServerTagIDSPL", lp.OPCServerTagSPL);
                            AddTextParameter(cmd, "@OPCServerTagIDSPH", lp.OPCServerTagSPH);
                            AddTextParameter(cmd, "@Unused1", lp.Unused1);
                            AddTextParameter(cmd, "@Unused2", lp.Unused2);
                            AddTextParameter(cmd, "@Unused3", lp.Unused3);
                            AddTextParameter(cmd, "@Unused4", lp.Unused4);
                            AddTextParameter(cmd, "@Unused5", lp.Unused5);

                            // Moves past the two nullable parameters just used, but the value is
                            // set back to 0 at the end of this same pass, so the next record again
                            // starts at 0.
                            column_value_position = column_value_position + 2;
                            // Runs the SET and the INSERT as one batch and adds the INSERT's row
                            // count; a failure here leaves earlier records inserted and skips the
                            // rest of the list.
                            TableRowAffected += cmd.ExecuteNonQuery();
                            // Clearing lets the next record reuse the same parameter names and
                            // start its nullable parameters at index 0 again; otherwise the
                            // earlier record's parameters would stay on the command and the
                            // indexes would point at the wrong entries.
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                       
                        break;
                    // Email has one nullable parameter, @PortNumber0 at index 0; the password and
                    // all other fields are written as text.
                    case "Email":
                        column_value_position = 0;
                        foreach (Email ema in arrayList)
                        {
                            // The column list and the VALUES list must stay in the same order,
                            // nine entries each; parameters are matched by name, so the order of
                            // the Add calls below matters only for the indexed null check.
                            strQuery = "SET IDENTITY_INSERT Email ON INSERT INTO Email([EmailID],[EmailTo],[SMTPServer],[UserName],[Password],[EmailFrom],[PortNumber],[Col1],[Col2])Values (" +
                                "@EmailID, @EmailTo, @SMTPServer, " +
                                "@UserName, @Password, @EmailFrom , @PortNumber" + column_value_position + " , @Col1, @Col2) ";
                            cmd.CommandText = strQuery;
                            cmd.Parameters.Add(new SqlParameter("@PortNumber" + column_value_position, ema.PortNumber));
                            if (ema.PortNumber == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            AddTextParameter(cmd, "@EmailID", ema.EmailID);
                            AddTextParameter(cmd, "@EmailTo", ema.EmailTo);
                            AddTextParameter(cmd, "@SMTPServer", ema.SMTPServer);
                            AddTextParameter(cmd, "@UserName", ema.UserName);
                            AddTextParameter(cmd, "@Password", ema.Password);
                            AddTextParameter(cmd, "@EmailFrom", ema.EmailFrom);
                            AddTextParameter(cmd, "@Col1", ema.Col1);
                            AddTextParameter(cmd, "@Col2", ema.Col2);

                            column_value_position = column_value_position + 1;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                       
                        break;
                    // Equipment binds only ConnectionID as nullable, at index 0; the OPCServer
                    // column takes the record's OPCServerName.
                    case "Equipment":
                        column_value_position = 0;
                        foreach (Equipment eq in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Equipment ON " +
                                " INSERT INTO Equipment([EquipmentID],[EquipmentName],[UserName],[Description],[ConnectionID],[OPCServer],[CtrlVer],[Name],[Type],[Lock],[SoftVer],[DeviceLockable],[Locked]) VALUES ( " +
                                "@EquipmentID, @EquipmentName , @UserName" +
                                " , @Description , @ConnectionID" + column_value_position + " , " +
                                "@OPCServer , @CtrlVer , @Name , " +
                                "@Type , @Lock , @SoftVer , @DeviceLockable" +
                                " , @Locked) ";
                            cmd.CommandText = strQuery;
                            cmd.Parameters.Add(new SqlParameter("@ConnectionID" + column_value_position, eq.ConnectionID));
                            if (eq.ConnectionID == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            AddTextParameter(cmd, "@EquipmentID", eq.EquipmentID);
                            AddTextParameter(cmd, "@EquipmentName", eq.EquipmentName);
                            AddTextParameter(cmd, "@UserName", eq.UserName);
                            AddTextParameter(cmd, "@Description", eq.Description);
                            AddTextParameter(cmd, "@OPCServer", eq.OPCServerName);
                            AddTextParameter(cmd, "@CtrlVer", eq.CtrlVer);
                            AddTextParameter(cmd, "@Name", eq.Name);
                            AddTextParameter(cmd, "@Type", eq.Type);
                            AddTextParameter(cmd, "@Lock", eq.Lock);
                            AddTextParameter(cmd, "@SoftVer", eq.SoftVer);
                            AddTextParameter(cmd, "@DeviceLockable", eq.DeviceLockable);
                            AddTextParameter(cmd, "@Locked", eq.Locked);

                            // Here the count is added before the suffix is advanced, unlike the
                            // other branches; since the suffix is reset to 0 right after, the
                            // order of these two lines does not change the result.
                            TableRowAffected += cmd.ExecuteNonQuery();
                            column_value_position = column_value_position + 1;
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Trend binds DisplayHigh at index 0 and DisplayLow at index 1, both nullable;
                    // RecordID, StartTime, EndTime and the rest are sent as text.
                    case "Trend":
                        column_value_position = 0;
                        foreach (Trend tr in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Trend ON " +
                             " INSERT INTO Trend([RecordID],[TrendID],[TrendPos],[TrendViewName],[LoopID],[Param],[Format],[DisplayHigh],[DisplayLow],[StartTime],[EndTime],[Color])VALUES ( " +
                             "@RecordID , @TrendID , @TrendPos , @TrendViewName , @LoopID" +
                             " , @Param , @Format , @DisplayHigh" + column_value_position + " ,@DisplayLow" + column_value_position 
                             + " ,@StartTime , @EndTime , @Color) ";

                            cmd.CommandText = strQuery;
                            // DisplayHigh is the first parameter added for this record, so a
                            // missing value is cleared through index column_value_position.
                            cmd.Parameters.Add(new SqlParameter("@DisplayHigh" + column_value_position, tr.DisplayHigh));
                            if (tr.DisplayHigh == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;
                            // Added right after DisplayHigh so its index is column_value_position
                            // + 1; swapping the two Add calls would make each null check act on
                            // the other field.
                            cmd.Parameters.Add(new SqlParameter("@DisplayLow" + column_value_position, tr.DisplayLow));
                            if (tr.DisplayLow == null)
                                cmd.Parameters[column_value_position + 1].Value = DBNull.Value;

                            AddTextParameter(cmd, "@RecordID", tr.RecordID);
                            AddTextParameter(cmd, "@TrendID", tr.TrendID);
                            AddTextParameter(cmd, "@TrendPos", tr.TrendPOS);
                            AddTextParameter(cmd, "@TrendViewName", tr.TrendViewName);
                            AddTextParameter(cmd, "@LoopID", tr.LoopID);
                            AddTextParameter(cmd, "@Param", tr.Param);
                            AddTextParameter(cmd, "@Format", tr.Format);
                            AddTextParameter(cmd, "@StartTime", tr.StartTime);
                            AddTextParameter(cmd, "@EndTime", tr.EndTime);
                            AddTextParameter(cmd, "@Color", tr.Color);

                            column_value_position = column_value_position + 2;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Alarm has four nullable limits, added as LoLoLim, LoLim, HiHiLim, HiLim,
                    // which is not their column order, so HiHiLim sits at index 2 and HiLim at 3.
                    case "Alarm":
                        column_value_position = 0;
                        foreach (Alarm al in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Alarm ON INSERT INTO Alarm([AlarmID],[LoopID],[Type],[LoLoLim],[LoLim],[HiLim],[HiHiLim],[LoShutdownlist],[HiShutdownlist],[Priority],[Enable],[Audible],[UserName]) VALUES ( "
                                + "@AlarmID, @LoopID , @Type , @LoLoLim" + column_value_position + " , @LoLim" + column_value_position + " ,@HiLim" 
                                + column_value_position + " , @HiHiLim" + column_value_position + " , "
                                + "@LoShutdownlist , @HiShutdownlist , @Priority , @Enable"
                                + " , @Audible , @UserName) ";

                            cmd.CommandText = strQuery;
                            cmd.Parameters.Add(new SqlParameter("@LoLoLim" + column_value_position, al.LoLoLim));
                            cmd.Parameters.Add(new SqlParameter("@LoLim" + column_value_position, al.LoLim));
                            cmd.Parameters.Add(new SqlParameter("@HiHiLim" + column_value_position, al.HiHiLim));
                            cmd.Parameters.Add(new SqlParameter("@HiLim" + column_value_position, al.HiLim));
                            // The four checks follow the Add order above, not the SQL column
                            // order; for a record with only HiLim missing, only index 3, the
                            // @HiLim0 parameter, is set to NULL.
                            if (al.LoLoLim == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;
                            if (al.LoLim == null)
                                cmd.Parameters[column_value_position + 1].Value = DBNull.Value;
                            if (al.HiHiLim == null)
                                cmd.Parameters[column_value_position + 2].Value = DBNull.Value;
                            if (al.HiLim == null)
                                cmd.Parameters[column_value_position + 3].Value = DBNull.Value;

                            // AlarmID, Priority, Enable and the remaining fields are text, so a
                            // null Priority is sent as an empty string, not NULL.
                            AddTextParameter(cmd, "@AlarmID", al.AlarmID);
                            AddTextParameter(cmd, "@LoopID", al.LoopID);
                            AddTextParameter(cmd, "@Type", al.Type);
                            AddTextParameter(cmd, "@LoShutdownlist", al.LoShutDownList);
                            AddTextParameter(cmd, "@HiShutdownlist", al.HiShutDownList);
                            AddTextParameter(cmd, "@Priority", al.Priority);
                            AddTextParameter(cmd, "@Enable", al.Enable);
                            AddTextParameter(cmd, "@Audible", al.Audible);
                            AddTextParameter(cmd, "@UserName", al.UserName);

                            column_value_position = column_value_position + 4;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Synoptic binds LoopID at index 0, DisplayHigh at 1 and DisplayLow at 2, all
                    // nullable.
                    case "Synoptic":
                        column_value_position = 0;
                        foreach (Synoptic sy in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Synoptic ON INSERT INTO Synoptic([RecordID],[SynopticID],[SynopticViewName],[Element],[LoopID],[Param],[Format],[X1],[Y1],[X2],[Y2],[DisplayHigh],[DisplayLow],[Color],[UserName]) VALUES ( "
                                + "@RecordID , @SynopticID , @SynopticViewName , @Element , @loopID" + column_value_position +
                                ",@Param , @Format , @X1 , @Y1 , @X2 , @Y2 , @DisplayHigh" + column_value_position 
                                + " ,@DisplayLow" + column_value_position + " ,@Color , @UserName) ";

                            cmd.CommandText = strQuery;
                            // A null LoopID becomes NULL here, whereas the same field in the Trend
                            // branch goes through AddTextParameter and becomes an empty string.
                            cmd.Parameters.Add(new SqlParameter("@loopID" + column_value_position, sy.LoopID));
                            if (sy.LoopID == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            // Both display limits are added before either null check, so the
                            // checks reach them at +1 and +2 after the LoopID parameter at +0.
                            cmd.Parameters.Add(new SqlParameter("@DisplayHigh" + column_value_position, sy.DisplayHigh));
                            cmd.Parameters.Add(new SqlParameter("@DisplayLow" + column_value_position, sy.DisplayLow));
                            if (sy.DisplayHigh == null)
                                cmd.Parameters[column_value_position+1].Value = DBNull.Value;
                            if (sy.DisplayLow == null)
                                cmd.Parameters[column_value_position + 2].Value = DBNull.Value;

                            AddTextParameter(cmd, "@RecordID", sy.RecordID);
                            AddTextParameter(cmd, "@SynopticID", sy.SynopticID);
                            AddTextParameter(cmd, "@SynopticViewName", sy.SynopticViewName);
                            AddTextParameter(cmd, "@Element", sy.Element);
                            AddTextParameter(cmd, "@Param", sy.Param);
                            AddTextParameter(cmd, "@Format", sy.Format);
                            AddTextParameter(cmd, "@X1", sy.X1);
                            AddTextParameter(cmd, "@Y1", sy.Y1);
                            AddTextParameter(cmd, "@X2", sy.X2);
                            AddTextParameter(cmd, "@Y2", sy.Y2);
                            AddTextParameter(cmd, "@Color", sy.Color);
                            AddTextParameter(cmd, "@UserName", sy.UserName);

                            column_value_position = column_value_position + 3;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Program binds seven nullable values in this order: LoopID1, LoopID2, Input1
                    // to Input4 and Value, at indexes 0 through 6; each null check uses the index
                    // given by that order.
                    case "Program":
                        column_value_position = 0;
                        foreach (Program pro in arrayList)
                        {
                            // Of the 21 columns, the seven suffixed names are the nullable ones;
                            // X1, Y1, X2, Y2, Param1, Param2 and the text columns go through
                            // AddTextParameter.
                            strQuery = "SET IDENTITY_INSERT Program ON INSERT INTO Program([RecordID],[ProgramID],[ProgramViewName],[Element],[LoopID1],[LoopID2],[Param1],[Param2],[X1],[Y1],[X2],[Y2],[Input1],[Input2],[Input3],[Input4],[Active],[Value],[ProgramText],[Comments],[ErrorText]) VALUES ( " +
                                "@RecordID, @ProgramID , @ProgramViewName" +
                                " , @Element ,@LoopID1" + column_value_position + ",@LoopID2" 
                                + column_value_position + ", @Param1 , @Param2 , @X1 , @Y1 , @X2 , "
                                + "@Y2 ,@Input1" + column_value_position + ",@Input2" + column_value_position + ",@Input3"
                                + column_value_position + ",@Input4" + column_value_position + ", @Active ,@Value" + column_value_position
                                + ", @ProgramText"  
                                + " , @Comments , @ErrorText) ";
                            cmd.CommandText = strQuery;
                            cmd.Parameters.Add(new SqlParameter("@LoopID1" + column_value_position, pro.LoopID1));
                            if (pro.LoopID1 == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            cmd.Parameters.Add(new SqlParameter("@LoopID2" + column_value_position, pro.LoopID2));
                            if (pro.LoopID2 == null)
                                cmd.Parameters[column_value_position + 1].Value = DBNull.Value;

                            cmd.Parameters.Add(new SqlParameter("@Input1" + column_value_position, pro.Input1));
                            if (pro.Input1 == null)
                                cmd.Parameters[column_value_position + 2].Value = DBNull.Value;

                            cmd.Parameters.Add(new SqlParameter("@Input2" + column_value_position, pro.Input2));
                            if (pro.Input2 == null)
                                cmd.Parameters[column_value_position + 3].Value = DBNull.Value;

                            cmd.Parameters.Add(new SqlParameter("@Input3" + column_value_position, pro.Input3));
                            if (pro.Input3 == null)
                                cmd.Parameters[column_value_position + 4].Value = DBNull.Value;
                            cmd.Parameters.Add(new SqlParameter("@Input4" + column_value_position, pro.Input4));
                            if (pro.Input4 == null)
                                cmd.Parameters[column_value_position + 5].Value = DBNull.Value;
                            // Value is the last nullable parameter, at index 6; for a record whose
                            // Input3 and Value are missing, indexes 4 and 6 are set to NULL and
                            // the others keep their values.
                            cmd.Parameters.Add(new SqlParameter("@Value" + column_value_position, pro.Value));
                            if (pro.Value == null)
                                cmd.Parameters[column_value_position + 6].Value = DBNull.Value;

                            AddTextParameter(cmd, "@RecordID", pro.RecordID);
                            AddTextParameter(cmd, "@ProgramID", pro.ProgramID);
                            AddTextParameter(cmd, "@ProgramViewName", pro.ProgramViewName);
                            AddTextParameter(cmd, "@Element", pro.Element);
                            AddTextParameter(cmd, "@Param1", pro.Param1);
                            AddTextParameter(cmd, "@Param2", pro.Param2);
                            AddTextParameter(cmd, "@X1", pro.X1);
                            AddTextParameter(cmd, "@Y1", pro.Y1);
                            AddTextParameter(cmd, "@X2", pro.X2);
                            AddTextParameter(cmd, "@Y2", pro.Y2);
                            AddTextParameter(cmd, "@Active", pro.Active);
                            AddTextParameter(cmd, "@ProgramText", pro.ProgramText);
                            AddTextParameter(cmd, "@Comments", pro.Comments);
                            AddTextParameter(cmd, "@ErrorText", pro.ErrorText);

                            column_value_position = column_value_position + 7;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Batch binds only DataLogInterval as nullable; DateTime and the other fields
                    // go in through AddTextParameter as text.
                    case "Batch":
                        column_value_position = 0;
                        foreach (Batch bt in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Batch ON INSERT INTO Batch([BatchID],[BatchName],[Description],[RecipeID],[DataLogInterval],[Owner],[DateTime],[DisplayDecimalHours]) VALUES ( " +
                                "@BatchID, @BatchName , @Description , @RecipeID, @DataLogInterval" + column_value_position + " ,@Owner" +
                                " , @DateTime , @DisplayDecimalHours) ";

                            cmd.CommandText = strQuery;
                            // A missing DataLogInterval is written as NULL through index 0.
                            cmd.Parameters.Add(new SqlParameter("@DataLogInterval" + column_value_position, bt.DataLogInterval));
                            if (bt.DataLogInterval == null)
                                cmd.Parameters[column_value_position].Value = DBNull.Value;

                            AddTextParameter(cmd, "@BatchID", bt.BatchID);
                            AddTextParameter(cmd, "@BatchName", bt.BatchName);
                            AddTextParameter(cmd, "@Description", bt.Description);
                            AddTextParameter(cmd, "@RecipeID", bt.RecipeID);
                            AddTextParameter(cmd, "@Owner", bt.Owner);
                            AddTextParameter(cmd, "@DateTime", bt.DateTime);
                            AddTextParameter(cmd, "@DisplayDecimalHours", bt.DisplayDecimalHours);

                            column_value_position = column_value_position + 1;
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // Security and BatchView have no nullable parameters and no suffixed names, so
                    // any missing field is written as an empty string.
                    case "Security":
                        column_value_position = 0;
                        foreach (Security sty in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT Security ON INSERT INTO Security([SecurityID],[UserName],[AccessLevel]) VALUES ( @SecurityID" +
                                ", @UserName , @AccessLevel) ";

                            cmd.CommandText = strQuery;
                            AddTextParameter(cmd, "@SecurityID", sty.SecurityID);
                            AddTextParameter(cmd, "@UserName", sty.UserName);
                            AddTextParameter(cmd, "@AccessLevel", sty.AccessLevel);
                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    case "BatchView":
                        column_value_position = 0;
                        foreach (BatchView bv in arrayList)
                        {
                            strQuery = "SET IDENTITY_INSERT BatchView ON INSERT INTO BatchView([BatchViewID],[ProgramID],[SynopticID],[TrendID],[AlarmID]) VALUES ( " +
                                "@BatchViewID, @ProgramID, @SynopticID , @TrendID"
                            + " ,@AlarmID) ";

                            cmd.CommandText = strQuery;
                            // All five ids are sent as text; a null id becomes an empty string.
                            AddTextParameter(cmd, "@BatchViewID", bv.BatchViewID);
                            AddTextParameter(cmd, "@ProgramID", bv.ProgramID);
                            AddTextParameter(cmd, "@SynopticID", bv.SynopticID);
                            AddTextParameter(cmd, "@TrendID", bv.TrendID);
                            AddTextParameter(cmd, "@AlarmID", bv.AlarmID);

                            TableRowAffected += cmd.ExecuteNonQuery();
                            cmd.Parameters.Clear();
                            column_value_position = 0;
                        }
                        break;
                    // An unknown table name returns before any statement runs; the finally block
                    // still closes the connection opened above.
                    default:
                        sqlInfo.SqlError = SqlInformation.SqlExceptionType.TableNotFound;
                        return sqlInfo;
                }
                // Closed before the result is filled; the finally block checks the state again, so
                // it skips a second close.
                cnn.Close();
                // Success means every record was inserted without an exception; the count is the
                // sum of the rows the server reported.
                sqlInfo.SqlError = SqlInformation.SqlExceptionType.Success;
                sqlInfo.NumberofRowsEffected = TableRowAffected;
                return sqlInfo;
            }
            catch (SqlException sex) //Exception at database level
            {
                // Logs to a file the database and table names together with the full exception
                // text, which includes its stack trace, before mapping the error.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddRecipeToBatchDb  Database Name is "
                   + databaseName + ", Table name is " + table + " -  " + sex.ToString());
                // getExceptiondetails picks the SqlExceptionType from the server's error number;
                // NumberofRowsEffected stays unset even when some records were already inserted.
                sqlInfo.SqlError = getExceptiondetails(sex.Number);
                sqlInfo.ExceptionMessage = sex.Message;
                // Close is skipped unless the connection is still open, here and in the finally
                // block alike.
                if (cnn.State == ConnectionState.Open)
                {
                    cnn.Close();
                }
                return sqlInfo;
            }
            catch (Exception ex)//Exception other than database.
            {
                // Any other failure, such as a list element of the wrong class or a null list, is
                // logged the same way and reported as Others with its message.
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddRecipeToBatchDb  Database Name is "
                + databaseName + ", Table name is " + table + " -  " + ex.ToString());
                sqlInfo.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlInfo.ExceptionMessage = ex.Message;
                if (cnn.State == ConnectionState.Open)
                {
                    cnn.Close();
                }
                return sqlInfo;
            }
            finally
            {
                // Runs after every return above, including the early TableNotFound return, so an
                // open connection gets closed on each way out of the try.
                if (cnn.State == ConnectionState.Open)
                {
                    cnn.Close();
                }
            }
        }

        /// <summary>
        /// Binds a value as text: null becomes an empty string and anything else its ToString
        /// result, so the parameter takes a string type. Numbers, flags and dates therefore reach
        /// the server as text and rely on its conversion to the column type.
        /// </summary>
        private static void AddTextParameter(SqlCommand cmd, string name, object value)
        {
            cmd.Parameters.Add(new SqlParameter(name, value == null ? string.Empty : value.ToString()));
        }
 
    }
}
