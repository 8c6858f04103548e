/*
 * Inserts one object as a row into a named SQL Server table and reports the outcome through a
 * SqlInformation. AddDb builds a connection to the requested database, then switches on the table
 * name to choose the object's type and build a positional INSERT ... VALUES statement. Text fields
 * become quoted literals passed through EscapeSqlValue, while numeric-style fields that may be
 * null become named SqlParameters whose null values are swapped for DBNull. When the target
 * database equals the recipeDatabase field, most tables take an extra RecipeID value. Exceptions
 * raised while building or running the statement are logged through eventLogger and returned as a
 * SqlExceptionType with a message, not rethrown.
 */
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using NbsEventLogger;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;

namespace DbSetup
{
    public partial class DatabaseSetup
    {
        ///<Summary>
        ///This methode is used to add a record to the database
        ///</Summary>
        public SqlInformation AddDb(object obj, string databaseName, string table)
        {
            // Holds the INSERT text that each case builds. Every case that reaches the execute
            // step assigns it, and the default case returns before it is read.
            string insertstr;
            // The one result object for the call. Each exit path sets SqlError on it. The success
            // path also sets NumberofRowsEffected, and the catch paths also set ExceptionMessage
            // before returning it.
            SqlInformation sqlinfo = new SqlInformation();
            // The connection string is the dataSource field's text, then a database clause naming
            // databaseName, then the cs field's text, so the same two fields serve any database
            // name passed in. Creating the connection does not open it. It is opened only after a
            // statement has been built, so the default case returns without ever connecting.
            SqlConnection connection = new SqlConnection(this.dataSource + ";database=" + databaseName + "; " + this.cs);
            // Command set-up and execution both sit in this try, so a failure anywhere ends in one
            // of the catch blocks below. That includes a null reference when obj is not of the
            // type the table name expects.
            try
            {
                // One command serves the whole call. Each case adds only its own parameters, so
                // parameter indexes inside a case always start at 0, whatever the other cases do.
                SqlCommand command = new SqlCommand();
                command.Connection = connection;
                // CommandTimeout is in seconds, so 1000 lets a single insert run for about 16
                // minutes 40 seconds. After that SqlClient cancels it and throws a SqlException,
                // which the first catch handles.
                command.CommandTimeout = 1000;
                // The table name chooses both the cast applied to obj and the layout of the
                // values. Matching is exact and case-sensitive, so "loops" falls to the default
                // case and yields TableNotFound. Only the names listed here ever reach the SQL
                // text.
                switch (table)
                {
                    case "Loops":
                        {
                            // When obj is some other type, the as cast yields null instead of
                            // throwing. The first property read then throws a
                            // NullReferenceException, which the general catch reports as
                            // SqlExceptionType.Others. The same holds in every case below.
                            Loops loop = obj as Loops;
                            // For the recipe database the row carries RecipeID right after
                            // LoopShutdown, and the other branch builds the same statement without
                            // it. Because the INSERT names no columns, the count and order of
                            // values must match the target table's columns exactly.
                            if (databaseName == recipeDatabase)
                            {
                                // Text fields are escaped and wrapped in single quotes. The three
                                // booleans are written as the quoted text True or False, which the
                                // server has to convert to the column type. InitialSetpoint and
                                // EquipmentID stay as the @loop and @EquipmentID placeholders so
                                // they can be sent as typed values or as NULL.
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(loop.UserName),
                            "','",
                            EscapeSqlValue(loop.LoopName),
                            "','",
                            EscapeSqlValue(loop.AliasName),
                            "',  @loop , @EquipmentID ,'",
                            EscapeSqlValue(loop.OPCServerTagSP),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagPV),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagOUT),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagMODE),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagUNITS),
                            "','",
                            loop.InActive.ToString(),
                            "','",
                            loop.LoopShutdownable.ToString(),
                            "','",
                            loop.LoopShutdown.ToString(),
                            "','",
                            EscapeSqlValue(loop.RecipeID),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagProp),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagIntegral),
                            "','",
                            EscapeSqlValue(loop.OpcServerTagDerivative),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagDeadBand),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagControlMode),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagTotalizer),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagSPL),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagSPH),
                            "','",
                            EscapeSqlValue(loop.Unused1),
                            "','",
                            EscapeSqlValue(loop.Unused2),
                            "','",
                            EscapeSqlValue(loop.Unused3),
                            "','",
                            EscapeSqlValue(loop.Unused4),
                            "','",
                            EscapeSqlValue(loop.Unused5),
                            "') "
                                });
                            }
                            else
                            {
                                // Same layout as the recipe branch minus RecipeID, so
                                // OPCServerTagProp moves up into the position RecipeID held there.
                                // A change to the column list has to be made in both branches.
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(loop.UserName),
                            "','",
                            EscapeSqlValue(loop.LoopName),
                            "','",
                            EscapeSqlValue(loop.AliasName),
                            "',  @loop , @EquipmentID ,'",
                            EscapeSqlValue(loop.OPCServerTagSP),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagPV),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagOUT),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagMODE),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagUNITS),
                            "','",
                            loop.InActive.ToString(),
                            "','",
                            loop.LoopShutdownable.ToString(),
                            "','",
                            loop.LoopShutdown.ToString(),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagProp),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagIntegral),
                            "','",
                            EscapeSqlValue(loop.OpcServerTagDerivative),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagDeadBand),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagControlMode),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagTotalizer),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagSPL),
                            "','",
                            EscapeSqlValue(loop.OPCServerTagSPH),
                            "','",
                            EscapeSqlValue(loop.Unused1),
                            "','",
                            EscapeSqlValue(loop.Unused2),
                            "','",
                            EscapeSqlValue(loop.Unused3),
                            "','",
                            EscapeSqlValue(loop.Unused4),
                            "','",
                            EscapeSqlValue(loop.Unused5),
                            "') "
                                });
                            }
                            // The placeholders in insertstr are bound by name. The add order below
                            // matters only for the index used to reach each parameter.
                            command.CommandText = insertstr;
                            // This parameter lands at index 0. A SqlParameter whose Value is null
                            // is not sent to the server, and the statement then fails because a
                            // declared parameter is missing. Replacing null with Convert.DBNull
                            // sends SQL NULL instead.
                            command.Parameters.Add(new SqlParameter("@loop", loop.InitialSetpoint));
                            if (loop.InitialSetpoint == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            // @EquipmentID lands at index 1. When EquipmentID has a value the case
                            // breaks at once. Only a null value falls through to the DBNull swap,
                            // which has the same effect as the plain null check used for @loop.
                            command.Parameters.Add(new SqlParameter("@EquipmentID", loop.EquipmentID));
                            if (loop.EquipmentID != null)
                            {
                                break;
                            }
                            // Reached only for a null EquipmentID. Index 1 is correct only because
                            // @loop was added first.
                            command.Parameters[1].Value = Convert.DBNull;
                            break;
                        }
                    case "Email":
                        {
                            Email email = obj as Email;
                            // Email rows quote every text field, and only PortNumber is a
                            // parameter. The recipe database appends RecipeID after Col2.
                            if (databaseName == recipeDatabase)
                            {
                                // Password and the other strings are stored as escaped literals. A
                                // null property becomes the empty string '' rather than SQL NULL,
                                // because EscapeSqlValue maps null to string.Empty.
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " Values ( '",
                            EscapeSqlValue(email.EmailTo),
                            "','",
                            EscapeSqlValue(email.SMTPServer),
                            "','",
                            EscapeSqlValue(email.UserName),
                            "','",
                            EscapeSqlValue(email.Password),
                            "','",
                            EscapeSqlValue(email.EmailFrom),
                            "' , @PortNumber , '",
                            EscapeSqlValue(email.Col1),
                            "','",
                            EscapeSqlValue(email.Col2),
                            "','",
                            EscapeSqlValue(email.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " Values ( '",
                            EscapeSqlValue(email.EmailTo),
                            "','",
                            EscapeSqlValue(email.SMTPServer),
                            "','",
                            EscapeSqlValue(email.UserName),
                            "','",
                            EscapeSqlValue(email.Password),
                            "','",
                            EscapeSqlValue(email.EmailFrom),
                            "' , @PortNumber , '",
                            EscapeSqlValue(email.Col1),
                            "','",
                            EscapeSqlValue(email.Col2),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            // @PortNumber is the only parameter in this case, so it sits at index
                            // 0. A non-null port breaks out as given, and a null one falls through
                            // to DBNull.
                            command.Parameters.Add(new SqlParameter("@PortNumber", email.PortNumber));
                            if (email.PortNumber != null)
                            {
                                break;
                            }
                            command.Parameters[0].Value = Convert.DBNull;
                            break;
                        }
                    case "Equipment":
                        {
                            Equipment equipment = obj as Equipment;
                            // ConnectionID is the one placeholder, sitting between Description and
                            // OPCServerName. DeviceLockable and Locked are written as quoted True
                            // or False text. The recipe database appends RecipeID after Locked.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(equipment.EquipmentName),
                            "' , '",
                            EscapeSqlValue(equipment.UserName),
                            "' , '",
                            EscapeSqlValue(equipment.Description),
                            "' , @ConnectionID  , '",
                            EscapeSqlValue(equipment.OPCServerName),
                            "' , '",
                            EscapeSqlValue(equipment.CtrlVer),
                            "' , '",
                            EscapeSqlValue(equipment.Name),
                            "' , '",
                            EscapeSqlValue(equipment.Type),
                            "' , '",
                            EscapeSqlValue(equipment.Lock),
                            "' , '",
                            EscapeSqlValue(equipment.SoftVer),
                            "' , '",
                            equipment.DeviceLockable.ToString(),
                            "' , '",
                            equipment.Locked.ToString(),
                            "' , '",
                            EscapeSqlValue(equipment.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                // Identical to the recipe branch apart from the missing RecipeID.
                                // The slightly different spacing around @ConnectionID does not
                                // change the statement the server parses.
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(equipment.EquipmentName),
                            "' , '",
                            EscapeSqlValue(equipment.UserName),
                            "' , '",
                            EscapeSqlValue(equipment.Description),
                            "', @ConnectionID  , '",
                            EscapeSqlValue(equipment.OPCServerName),
                            "' , '",
                            EscapeSqlValue(equipment.CtrlVer),
                            "' , '",
                            EscapeSqlValue(equipment.Name),
                            "' , '",
                            EscapeSqlValue(equipment.Type),
                            "' , '",
                            EscapeSqlValue(equipment.Lock),
                            "' , '",
                            EscapeSqlValue(equipment.SoftVer),
                            "' , '",
                            equipment.DeviceLockable.ToString(),
                            "' , '",
                            equipment.Locked.ToString(),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            // @ConnectionID is at index 0. A non-null ConnectionID leaves the case
                            // with its value as given, and a null one is replaced by DBNull so the
                            // column receives SQL NULL.
                            command.Parameters.Add(new SqlParameter("@ConnectionID", equipment.ConnectionID));
                            if (equipment.ConnectionID != null)
                            {
                                break;
                            }
                            command.Parameters[0].Value = Convert.DBNull;
                            break;
                        }
                    case "Trend":
                        {
                            Trend trend = obj as Trend;
                            // DisplayHigh and DisplayLow are the only placeholders, between Format
                            // and StartTime. StartTime and EndTime go in as escaped quoted text,
                            // so the server converts them to the column type. The recipe branch
                            // appends RecipeID after Color.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(trend.TrendID),
                            "' , '",
                            EscapeSqlValue(trend.TrendPOS),
                            "' , '",
                            EscapeSqlValue(trend.TrendViewName),
                            "' , '",
                            EscapeSqlValue(trend.LoopID),
                            "' , '",
                            EscapeSqlValue(trend.Param),
                            "' , '",
                            EscapeSqlValue(trend.Format),
                            "' , @DisplayHigh ,@DisplayLow ,'",
                            EscapeSqlValue(trend.StartTime),
                            "' , '",
                            EscapeSqlValue(trend.EndTime),
                            "' , '",
                            EscapeSqlValue(trend.Color),
                            "' , '",
                            EscapeSqlValue(trend.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(trend.TrendID),
                            "' , '",
                            EscapeSqlValue(trend.TrendPOS),
                            "' , '",
                            EscapeSqlValue(trend.TrendViewName),
                            "' , '",
                            EscapeSqlValue(trend.LoopID),
                            "' , '",
                            EscapeSqlValue(trend.Param),
                            "' , '",
                            EscapeSqlValue(trend.Format),
                            "' , @DisplayHigh ,@DisplayLow ,'",
                            EscapeSqlValue(trend.StartTime),
                            "' , '",
                            EscapeSqlValue(trend.EndTime),
                            "' , '",
                            EscapeSqlValue(trend.Color),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            // Parameters are added as @DisplayHigh and then @DisplayLow, so
                            // indexes 0 and 1 follow that order.
                            command.Parameters.Add(new SqlParameter("@DisplayHigh", trend.DisplayHigh));
                            if (trend.DisplayHigh == null)
                            {
                                // Index 0 is @DisplayHigh, the first parameter added in this case.
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@DisplayLow", trend.DisplayLow));
                            // The early break keeps a non-null DisplayLow. Only a null one reaches
                            // the DBNull swap at index 1.
                            if (trend.DisplayLow != null)
                            {
                                break;
                            }
                            command.Parameters[1].Value = Convert.DBNull;
                            break;
                        }
                    case "Alarm":
                        {
                            Alarm alarm = obj as Alarm;
                            // Four limit placeholders follow Type. The shutdown lists, Priority
                            // and UserName are quoted literals, and Enable and Audible are True or
                            // False text. The recipe branch appends RecipeID after UserName.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(alarm.LoopID),
                            "' , '",
                            EscapeSqlValue(alarm.Type),
                            "' , @LoLoLim , @LoLim ,@HiHiLim , @HiLim , '",
                            EscapeSqlValue(alarm.LoShutDownList),
                            "' , '",
                            EscapeSqlValue(alarm.HiShutDownList),
                            "' , '",
                            EscapeSqlValue(alarm.Priority),
                            "' , '",
                            alarm.Enable.ToString(),
                            "' , '",
                            alarm.Audible.ToString(),
                            "' , '",
                            EscapeSqlValue(alarm.UserName),
                            "','",
                            EscapeSqlValue(alarm.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                // Same statement as the recipe branch without RecipeID, with the
                                // limits still carried as the same four named placeholders.
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(alarm.LoopID),
                            "' , '",
                            EscapeSqlValue(alarm.Type),
                            "' , @LoLoLim , @LoLim ,@HiHiLim , @HiLim , '",
                            EscapeSqlValue(alarm.LoShutDownList),
                            "' , '",
                            EscapeSqlValue(alarm.HiShutDownList),
                            "' , '",
                            EscapeSqlValue(alarm.Priority),
                            "' , '",
                            alarm.Enable.ToString(),
                            "' , '",
                            alarm.Audible.ToString(),
                            "' , '",
                            EscapeSqlValue(alarm.UserName),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            // The SQL text lists the limits in the table's column order LoLo, Lo,
                            // HiHi, Hi, as the list insert and the reader do. SqlClient binds
                            // parameters by name. The indexes below follow this add order: 2 is
                            // @HiHiLim and 3 is @HiLim.
                            command.Parameters.Add(new SqlParameter("@LoLoLim", alarm.LoLoLim));
                            command.Parameters.Add(new SqlParameter("@LoLim", alarm.LoLim));
                            command.Parameters.Add(new SqlParameter("@HiHiLim", alarm.HiHiLim));
                            command.Parameters.Add(new SqlParameter("@HiLim", alarm.HiLim));
                            // Each limit is checked on its own, so any mix of set and null limits
                            // works. For example, with LoLoLim null and the other three set, only
                            // index 0 becomes DBNull and the other three keep their values.
                            if (alarm.LoLoLim == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            if (alarm.LoLim == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            if (alarm.HiHiLim == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            // HiLim is the last limit added. It uses the early-break form, so only
                            // a null HiLim reaches the swap below.
                            if (alarm.HiLim != null)
                            {
                                break;
                            }
                            command.Parameters[3].Value = Convert.DBNull;
                            break;
                        }
                    case "Synoptic":
                        {
                            Synoptic synoptic = obj as Synoptic;
                            // LoopID is a placeholder between Element and Param, and DisplayHigh
                            // and DisplayLow sit between Y2 and Color. X1 through Y2 are quoted
                            // text. The recipe branch appends RecipeID after UserName.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(synoptic.SynopticID),
                            "' , '",
                            EscapeSqlValue(synoptic.SynopticViewName),
                            "' , '",
                            EscapeSqlValue(synoptic.Element),
                            "' , @loopID , '",
                            EscapeSqlValue(synoptic.Param),
                            "' , '",
                            EscapeSqlValue(synoptic.Format),
                            "' , '",
                            EscapeSqlValue(synoptic.X1),
                            "' , '",
                            EscapeSqlValue(synoptic.Y1),
                            "' , '",
                            EscapeSqlValue(synoptic.X2),
                            "' , '",
                            EscapeSqlValue(synoptic.Y2),
                            "' , @DisplayHigh ,@DisplayLow ,'",
                            EscapeSqlValue(synoptic.Color),
                            "' , '",
                            EscapeSqlValue(synoptic.UserName),
                            "','",
                            EscapeSqlValue(synoptic.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(synoptic.SynopticID),
                            "' , '",
                            EscapeSqlValue(synoptic.SynopticViewName),
                            "' , '",
                            EscapeSqlValue(synoptic.Element),
                            "' , @loopID , '",
                            EscapeSqlValue(synoptic.Param),
                            "' , '",
                            EscapeSqlValue(synoptic.Format),
                            "' , '",
                            EscapeSqlValue(synoptic.X1),
                            "' , '",
                            EscapeSqlValue(synoptic.Y1),
                            "' , '",
                            EscapeSqlValue(synoptic.X2),
                            "' , '",
                            EscapeSqlValue(synoptic.Y2),
                            "' , @DisplayHigh ,@DisplayLow ,'",
                            EscapeSqlValue(synoptic.Color),
                            "' , '",
                            EscapeSqlValue(synoptic.UserName),
                            "') "
                                });
                            }
                            // This case adds its parameters before setting CommandText. The
                            // command reads both only when ExecuteNonQuery runs, so the order does
                            // not matter. The indexes are 0 for @loopID, 1 for @DisplayHigh and 2
                            // for @DisplayLow.
                            command.Parameters.Add(new SqlParameter("@loopID", synoptic.LoopID));
                            if (synoptic.LoopID == null)
                            {
                                // A null LoopID is sent as SQL NULL. Each of the three checks here
                                // is a plain null test with no early break, so all three always
                                // run.
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@DisplayHigh", synoptic.DisplayHigh));
                            if (synoptic.DisplayHigh == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@DisplayLow", synoptic.DisplayLow));
                            if (synoptic.DisplayLow == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            // Setting the text last still leaves all three parameters attached,
                            // because CommandText and Parameters are separate properties of the
                            // same command.
                            command.CommandText = insertstr;
                            break;
                        }
                    case "Program":
                        {
                            Program program = obj as Program;
                            // Program rows mix literals and placeholders. LoopID1 and LoopID2
                            // follow Element, Input1 to Input4 follow Y2, and Value follows the
                            // Active True or False text. The recipe branch appends RecipeID after
                            // ErrorText.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(program.ProgramID),
                            "' , '",
                            EscapeSqlValue(program.ProgramViewName),
                            "' , '",
                            EscapeSqlValue(program.Element),
                            "' ,@LoopID1,@LoopID2, '",
                            EscapeSqlValue(program.Param1),
                            "' , '",
                            EscapeSqlValue(program.Param2),
                            "' , '",
                            EscapeSqlValue(program.X1),
                            "' , '",
                            EscapeSqlValue(program.Y1),
                            "' , '",
                            EscapeSqlValue(program.X2),
                            "' , '",
                            EscapeSqlValue(program.Y2),
                            "' ,@Input1,@Input2,@Input3,@Input4, '",
                            program.Active.ToString(),
                            "' ,@Value, '",
                            EscapeSqlValue(program.ProgramText),
                            "' , '",
                            EscapeSqlValue(program.Comments),
                            "' , '",
                            EscapeSqlValue(program.ErrorText),
                            "' , '",
                            EscapeSqlValue(program.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new object[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(program.ProgramID),
                            "' , '",
                            EscapeSqlValue(program.ProgramViewName),
                            "' , '",
                            EscapeSqlValue(program.Element),
                            "' ,@LoopID1,@LoopID2, '",
                            EscapeSqlValue(program.Param1),
                            "' , '",
                            EscapeSqlValue(program.Param2),
                            "' , '",
                            EscapeSqlValue(program.X1),
                            "' , '",
                            EscapeSqlValue(program.Y1),
                            "' , '",
                            EscapeSqlValue(program.X2),
                            "' , '",
                            EscapeSqlValue(program.Y2),
                            "' ,@Input1,@Input2,@Input3,@Input4, '",
                            program.Active.ToString(),
                            "' ,@Value, '",
                            EscapeSqlValue(program.ProgramText),
                            "' , '",
                            EscapeSqlValue(program.Comments),
                            "' , '",
                            EscapeSqlValue(program.ErrorText),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            // Seven parameters are added in the order they appear in the SQL:
                            // index 0 is @LoopID1, 1 is @LoopID2, 2 to 5 are @Input1 to @Input4,
                            // and 6 is @Value. Each null check must use the index of the parameter
                            // just added, so inserting a parameter in the middle shifts every
                            // later index.
                            command.Parameters.Add(new SqlParameter("@LoopID1", program.LoopID1));
                            if (program.LoopID1 == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@LoopID2", program.LoopID2));
                            if (program.LoopID2 == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Input1", program.Input1));
                            if (program.Input1 == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Input2", program.Input2));
                            if (program.Input2 == null)
                            {
                                command.Parameters[3].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Input3", program.Input3));
                            if (program.Input3 == null)
                            {
                                command.Parameters[4].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Input4", program.Input4));
                            if (program.Input4 == null)
                            {
                                command.Parameters[5].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Value", program.Value));
                            // Value, last at index 6, uses the early-break form. A non-null Value
                            // leaves the case directly, and a null one gets DBNull.
                            if (program.Value != null)
                            {
                                break;
                            }
                            command.Parameters[6].Value = Convert.DBNull;
                            break;
                        }
                    case "Security":
                        {
                            Security security = obj as Security;
                            // Security rows hold only UserName and AccessLevel, plus RecipeID in
                            // the recipe database, all as quoted literals. The command therefore
                            // carries no parameters.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(security.UserName),
                            "' , '",
                            EscapeSqlValue(security.AccessLevel),
                            "' , '",
                            EscapeSqlValue(security.RecipeID),
                            "') "
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(security.UserName),
                            "' , '",
                            EscapeSqlValue(security.AccessLevel),
                            "') "
                                });
                            }
                            command.CommandText = insertstr;
                            break;
                        }
                    case "Folder":
                        {
                            Folder folder = obj as Folder;
                            // Folder has no recipe-specific variant, so the same four values go to
                            // any database. ParentFolderID reaches the server as escaped quoted
                            // text whatever its type, and IsBatch as True or False text.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(folder.Name),
                            "' , '",
                            EscapeSqlValue(folder.Description),
                            "' , '",
                            EscapeSqlValue(folder.ParentFolderID),
                            "' , '",
                            folder.IsBatch.ToString(),
                            "') "
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "BCVersion":
                        {
                            BCVersion version = obj as BCVersion;
                            // Two quoted values with no database-specific variant and no
                            // parameters. TimeRemaining is sent as the text its ToString produces.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(version.BCVersionName),
                            "' , '",
                            EscapeSqlValue(version.TimeRemaining),
                            "') "
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "Recipe":
                        {
                            Recipe recipe = obj as Recipe;
                            // Recipe rows have the same shape in every database. Whatever its
                            // type, the DateTime property reaches the server as the text its
                            // ToString produces inside quotes, and the server must be able to
                            // parse that text for the column.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(recipe.RecipeName),
                            "' , '",
                            EscapeSqlValue(recipe.Description),
                            "' , '",
                            recipe.UsedInBatch.ToString(),
                            "' , '",
                            EscapeSqlValue(recipe.Owner),
                            "' , '",
                            EscapeSqlValue(recipe.DateTime),
                            "' , '",
                            EscapeSqlValue(recipe.FolderID),
                            "') "
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "Batch":
                        {
                            Batch batch = obj as Batch;
                            // Batch has one layout for all databases. RecipeID here is an ordinary
                            // column value, not the recipe-database extra, and it sits between
                            // Description and the @DataLogInterval placeholder.
                            insertstr = string.Concat(new object[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(batch.BatchName),
                            "' , '",
                            EscapeSqlValue(batch.Description),
                            "' , '",
                            EscapeSqlValue(batch.RecipeID),
                            "', @DataLogInterval ,'",
                            EscapeSqlValue(batch.Owner),
                            "' , '",
                            EscapeSqlValue(batch.DateTime),
                            "' , '",
                            batch.DisplayDecimalHours.ToString(),
                            "' , '",
                            EscapeSqlValue(batch.FolderID),
                            "') "
                            });
                            command.CommandText = insertstr;
                            // DataLogInterval is the only parameter, so it is at index 0. A
                            // non-null interval breaks out, and a null one falls through to
                            // DBNull.
                            command.Parameters.Add(new SqlParameter("@DataLogInterval", batch.DataLogInterval));
                            if (batch.DataLogInterval != null)
                            {
                                break;
                            }
                            command.Parameters[0].Value = Convert.DBNull;
                            break;
                        }
                    case "RunningBatches":
                        {
                            RunningBatches batches = obj as RunningBatches;
                            // Three values with no parameters: two escaped IDs or names, and
                            // Running as True or False text.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(batches.BatchID),
                            "' , '",
                            EscapeSqlValue(batches.BatchName),
                            "' , '",
                            batches.Running.ToString(),
                            "') "
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "BatchView":
                        {
                            BatchView view = obj as BatchView;
                            // Four view IDs go in as quoted text, plus RecipeID in the recipe
                            // database. A null ID becomes '' rather than NULL, so the column must
                            // accept an empty string.
                            if (databaseName == recipeDatabase)
                            {
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(view.ProgramID),
                            "' , '",
                            EscapeSqlValue(view.SynopticID),
                            "' , '",
                            EscapeSqlValue(view.TrendID),
                            "' , '",
                            EscapeSqlValue(view.AlarmID),
                            "' , '",
                            EscapeSqlValue(view.RecipeID),
                            "')"
                                });
                            }
                            else
                            {
                                insertstr = string.Concat(new string[]
                                {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(view.ProgramID),
                            "' , '",
                            EscapeSqlValue(view.SynopticID),
                            "' , '",
                            EscapeSqlValue(view.TrendID),
                            "' , '",
                            EscapeSqlValue(view.AlarmID),
                            "')"
                                });
                            }
                            command.CommandText = insertstr;
                            break;
                        }
                    case "EventLog":
                        {
                            EventLog log = obj as EventLog;
                            // Value is the only parameter, at index 0, between Description and
                            // UserName. TimeStamp, Description, UserName and Comments are quoted
                            // text.
                            insertstr = string.Concat(new object[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(log.TimeStamp),
                            "' , '",
                            EscapeSqlValue(log.Description),
                            "' , @Value , '",
                            EscapeSqlValue(log.UserName),
                            "' , '",
                            EscapeSqlValue(log.Comments),
                            "')"
                            });
                            command.CommandText = insertstr;
                            // A null Value falls through to the DBNull swap, and any other value
                            // is sent as given.
                            command.Parameters.Add(new SqlParameter("@Value", log.Value));
                            if (log.Value != null)
                            {
                                break;
                            }
                            command.Parameters[0].Value = Convert.DBNull;
                            break;
                        }
                    case "UserDefinedEventLog":
                        {
                            UserDefinedEventLog userEventLog = obj as UserDefinedEventLog;
                            // Three quoted literals and no parameters, the same in every database.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(userEventLog.TimeStamp),
                            "' , '",
                            EscapeSqlValue(userEventLog.UserName),
                            "' , '",
                            EscapeSqlValue(userEventLog.Comments),
                            "')"
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "DataLog":
                        {
                            DataLog dataLog = obj as DataLog;
                            // LoopID, Datetime, Mode and Units are quoted text. Every measured
                            // value from SP through Unused5 is a placeholder, sixteen in all, so a
                            // missing reading can be stored as NULL instead of as an empty string.
                            insertstr = string.Concat(new object[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(dataLog.LoopID),
                            "' , '",
                            EscapeSqlValue(dataLog.Datetime),
                            "' , @SP , @PV , @Output , '",
                            EscapeSqlValue(dataLog.Mode),
                            "' , '",
                            EscapeSqlValue(dataLog.Units),
                            "' , @Proportional , @Integral , @Derivative , @DeadBand , @ControlMode , @Totalizer , @SPL , @SPH , @Unused1 , @Unused2 , @Unused3 , @Unused4 , @Unused5)"
                            });
                            command.CommandText = insertstr;
                            // Parameters are added in SQL order, so index n holds placeholder n+1.
                            // For example, 0 is @SP, 2 is @Output, 6 is @DeadBand (filled from the
                            // Deadband property), 10 is @SPH and 15 is @Unused5. Adding or
                            // removing one in the middle shifts every later index used in the null
                            // checks.
                            command.Parameters.Add(new SqlParameter("@SP", dataLog.SP));
                            if (dataLog.SP == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@PV", dataLog.PV));
                            if (dataLog.PV == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Output", dataLog.Output));
                            if (dataLog.Output == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Proportional", dataLog.Proportional));
                            if (dataLog.Proportional == null)
                            {
                                command.Parameters[3].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Integral", dataLog.Integral));
                            if (dataLog.Integral == null)
                            {
                                command.Parameters[4].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Derivative", dataLog.Derivative));
                            if (dataLog.Derivative == null)
                            {
                                command.Parameters[5].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@DeadBand", dataLog.Deadband));
                            if (dataLog.Deadband == null)
                            {
                                command.Parameters[6].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@ControlMode", dataLog.ControlMode));
                            if (dataLog.ControlMode == null)
                            {
                                command.Parameters[7].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Totalizer", dataLog.Totalizer));
                            if (dataLog.Totalizer == null)
                            {
                                command.Parameters[8].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@SPL", dataLog.SPL));
                            if (dataLog.SPL == null)
                            {
                                command.Parameters[9].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@SPH", dataLog.SPH));
                            if (dataLog.SPH == null)
                            {
                                command.Parameters[10].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Unused1", dataLog.Unused1));
                            if (dataLog.Unused1 == null)
                            {
                                command.Parameters[11].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Unused2", dataLog.Unused2));
                            if (dataLog.Unused2 == null)
                            {
                                command.Parameters[12].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Unused3", dataLog.Unused3));
                            if (dataLog.Unused3 == null)
                            {
                                command.Parameters[13].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Unused4", dataLog.Unused4));
                            if (dataLog.Unused4 == null)
                            {
                                command.Parameters[14].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@Unused5", dataLog.Unused5));
                            // Unused5, at index 15, closes the case with the early-break form.
                            if (dataLog.Unused5 != null)
                            {
                                break;
                            }
                            command.Parameters[15].Value = Convert.DBNull;
                            break;
                        }
                    case "AlarmLog":
                        {
                            AlarmLog alarm2 = obj as AlarmLog;
                            // Seven quoted literals and no parameters. Value here is escaped text,
                            // unlike the parameterised Value in the EventLog and Program cases.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ('",
                            EscapeSqlValue(alarm2.AlarmID),
                            "' , '",
                            EscapeSqlValue(alarm2.LoopID),
                            "' , '",
                            EscapeSqlValue(alarm2.Type),
                            "' , '",
                            EscapeSqlValue(alarm2.Activity),
                            "' , '",
                            EscapeSqlValue(alarm2.Datetime),
                            "' , '",
                            EscapeSqlValue(alarm2.Value),
                            "' , '",
                            EscapeSqlValue(alarm2.AcknowledgeBy),
                            "')"
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "EFT":
                        {
                            EFT eft = obj as EFT;
                            // Assumed is the only literal, written as True or False text after the
                            // two time placeholders.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES (@StartTime , @EndTime , '",
                            eft.Assumed.ToString(),
                            "')"
                            });
                            command.CommandText = insertstr;
                            // EFT is the only case that gives its parameters an explicit
                            // SqlDbType, DateTime, and sets Value afterwards. The server therefore
                            // receives typed date-time values rather than text. There is no DBNull
                            // step here, so StartTime and EndTime are sent exactly as the object
                            // holds them.
                            SqlParameter parameter = new SqlParameter("@StartTime", SqlDbType.DateTime);
                            parameter.Value = eft.StartTime;
                            command.Parameters.Add(parameter);
                            SqlParameter parameter2 = new SqlParameter("@EndTime", SqlDbType.DateTime);
                            parameter2.Value = eft.EndTime;
                            command.Parameters.Add(parameter2);
                            break;
                        }
                    case "SecurityVariables":
                        {
                            SecurityVariables variables = obj as SecurityVariables;
                            // LogOffTime goes through EscapeSqlValue as quoted text and
                            // SecurityEnabled as True or False text. There are no parameters.
                            insertstr = string.Concat(new string[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(variables.LogOffTime),
                            "' , '",
                            variables.SecurityEnabled.ToString(),
                            "')"
                            });
                            command.CommandText = insertstr;
                            break;
                        }
                    case "StaticVariables":
                        {
                            StaticVariables variables2 = obj as StaticVariables;
                            // ElementID is the one literal. Static1 to Static16 go to the
                            // placeholders @static1 to @static16 and are added in turn at indexes
                            // 0 to 15.
                            insertstr = string.Concat(new object[]
                            {
                            "INSERT INTO ",
                            table,
                            " VALUES ( '",
                            EscapeSqlValue(variables2.ElementID),
                            "',@static1,@static2,@static3,@static4,@static5,@static6,@static7,@static8,@static9,@static10,@static11,@static12,@static13,@static14,@static15,@static16 )"
                            });
                            command.CommandText = insertstr;
                            // Each check uses the index of the parameter added just before it:
                            // Static1 at 0, Static8 at 7, Static15 at 14. A null field is swapped
                            // for DBNull so its column gets SQL NULL.
                            command.Parameters.Add(new SqlParameter("@static1", variables2.Static1));
                            if (variables2.Static1 == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static2", variables2.Static2));
                            if (variables2.Static2 == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static3", variables2.Static3));
                            if (variables2.Static3 == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static4", variables2.Static4));
                            if (variables2.Static4 == null)
                            {
                                command.Parameters[3].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static5", variables2.Static5));
                            if (variables2.Static5 == null)
                            {
                                command.Parameters[4].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static6", variables2.Static6));
                            if (variables2.Static6 == null)
                            {
                                command.Parameters[5].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static7", variables2.Static7));
                            if (variables2.Static7 == null)
                            {
                                command.Parameters[6].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static8", variables2.Static8));
                            if (variables2.Static8 == null)
                            {
                                command.Parameters[7].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static9", variables2.Static9));
                            if (variables2.Static9 == null)
                            {
                                command.Parameters[8].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static10", variables2.Static10));
                            if (variables2.Static10 == null)
                            {
                                command.Parameters[9].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static11", variables2.Static11));
                            if (variables2.Static11 == null)
                            {
                                command.Parameters[10].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static12", variables2.Static12));
                            if (variables2.Static12 == null)
                            {
                                command.Parameters[11].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static13", variables2.Static13));
                            if (variables2.Static13 == null)
                            {
                                command.Parameters[12].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static14", variables2.Static14));
                            if (variables2.Static14 == null)
                            {
                                command.Parameters[13].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static15", variables2.Static15));
                            if (variables2.Static15 == null)
                            {
                                command.Parameters[14].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@static16", variables2.Static16));
                            // Static16, at index 15, uses the early-break form. Only a null value
                            // reaches the swap.
                            if (variables2.Static16 != null)
                            {
                                break;
                            }
                            command.Parameters[15].Value = Convert.DBNull;
                            break;
                        }
                    case "GlobalVariables":
                        {
                            GlobalVariables variables3 = obj as GlobalVariables;
                            // This is the only case with no quoted value at all: all sixteen
                            // values are placeholders, and only the table name is concatenated.
                            insertstr = "INSERT INTO " + table + " VALUES ( @global1,@global2,@global3,@global4,@global5,@global6,@global7,@global8,@global9,@global10,@global11,@global12,@global13,@global14,@global15,@global16 )";
                            command.CommandText = insertstr;
                            // Global1 to Global16 land at indexes 0 to 15 in add order, so
                            // Global10 is at index 9. Each null value is swapped for DBNull.
                            command.Parameters.Add(new SqlParameter("@global1", variables3.Global1));
                            if (variables3.Global1 == null)
                            {
                                command.Parameters[0].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global2", variables3.Global2));
                            if (variables3.Global2 == null)
                            {
                                command.Parameters[1].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global3", variables3.Global3));
                            if (variables3.Global3 == null)
                            {
                                command.Parameters[2].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global4", variables3.Global4));
                            if (variables3.Global4 == null)
                            {
                                command.Parameters[3].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global5", variables3.Global5));
                            if (variables3.Global5 == null)
                            {
                                command.Parameters[4].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global6", variables3.Global6));
                            if (variables3.Global6 == null)
                            {
                                command.Parameters[5].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global7", variables3.Global7));
                            if (variables3.Global7 == null)
                            {
                                command.Parameters[6].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global8", variables3.Global8));
                            if (variables3.Global8 == null)
                            {
                                command.Parameters[7].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global9", variables3.Global9));
                            if (variables3.Global9 == null)
                            {
                                command.Parameters[8].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global10", variables3.Global10));
                            if (variables3.Global10 == null)
                            {
                                command.Parameters[9].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global11", variables3.Global11));
                            if (variables3.Global11 == null)
                            {
                                command.Parameters[10].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global12", variables3.Global12));
                            if (variables3.Global12 == null)
                            {
                                command.Parameters[11].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global13", variables3.Global13));
                            if (variables3.Global13 == null)
                            {
                                command.Parameters[12].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global14", variables3.Global14));
                            if (variables3.Global14 == null)
                            {
                                command.Parameters[13].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global15", variables3.Global15));
                            if (variables3.Global15 == null)
                            {
                                command.Parameters[14].Value = Convert.DBNull;
                            }
                            command.Parameters.Add(new SqlParameter("@global16", variables3.Global16));
                            // Global16, at index 15, leaves by the early break when it has a
                            // value.
                            if (variables3.Global16 != null)
                            {
                                break;
                            }
                            command.Parameters[15].Value = Convert.DBNull;
                            break;
                        }
                    default:
                        {
                            // Any table name not listed above returns TableNotFound at once. The
                            // connection was never opened, the finally block finds it closed, and
                            // NumberofRowsEffected is not assigned on this path.
                            sqlinfo.SqlError = SqlInformation.SqlExceptionType.TableNotFound;
                            return sqlinfo;
                        }
                }
                // The connection opens only here, after the statement is fully built. A failure
                // while building therefore never leaves a connection open.
                connection.Open();
                // ExecuteNonQuery returns the row count reported by the server, which is 1 for a
                // single INSERT ... VALUES row unless something on the server changes the count.
                sqlinfo.NumberofRowsEffected = command.ExecuteNonQuery();
                // Closing before Success is set means the finally block usually has nothing to do.
                // If Close itself throws, Success is never set and a catch block handles it.
                connection.Close();
                sqlinfo.SqlError = SqlInformation.SqlExceptionType.Success;
                // The finally block still runs after this return, before the caller receives
                // sqlinfo.
                return sqlinfo;
            }
            catch (SqlException dbException)
            {
                // Logs the method from frame 1 of sTrace, the database and table names, and the
                // full exception text, so a failed insert can be traced afterwards.
                this.eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.EventLog, 
                    " " + this.sTrace.GetFrame(1).GetMethod() + " Databasesetup.AddDb  " +
                    "Database Name is " + databaseName + ", Table name is " + table + " -  " + dbException.ToString());
                // getExceptiondetails turns the server's error number into a SqlExceptionType. The
                // server's own message is kept alongside it for the caller.
                sqlinfo.SqlError = this.getExceptiondetails(dbException.Number);
                sqlinfo.ExceptionMessage = dbException.Message;
                // The connection may be in either state here. An error from Open leaves it closed,
                // while an error from ExecuteNonQuery leaves it open. The finally block repeats
                // this check and skips the close once the state is Closed.
                if (connection.State == ConnectionState.Open)
                {
                    connection.Close();
                }
                return sqlinfo;
            }
            catch (Exception exception)
            {
                // Failures that are not SQL errors are logged the same way. These include a null
                // reference from a wrong obj type and a timeout-free failure in building the
                // command.
                this.eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.EventLog, 
                    " " + this.sTrace.GetFrame(1).GetMethod() +
                    " Databasesetup.AddDb  " +
                    "Database Name is " + databaseName + ", Table name is " + table + " -  " + exception.ToString());
                // Every non-SQL failure maps to Others, with the exception's message kept for the
                // caller.
                sqlinfo.SqlError = SqlInformation.SqlExceptionType.Others;
                sqlinfo.ExceptionMessage = exception.Message;
                if (connection.State == ConnectionState.Open)
                {
                    connection.Close();
                }
                return sqlinfo;
            }
            finally
            {
                // Runs on every path above, including TableNotFound and success. It closes the
                // connection only if some path left it open.
                if (connection.State == ConnectionState.Open)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Turns any value into text for a single-quoted SQL literal. Null becomes an empty string.
        /// Any other value has ToString called and each single quote doubled, so it's becomes
        /// it''s, which the server reads back as it's inside the quotes. A null property therefore
        /// stores '' rather than SQL NULL.
        /// </summary>
        private static string EscapeSqlValue(object value)
        {
            return value == null ? string.Empty : value.ToString().Replace("'", "''");
        }
    }
}
