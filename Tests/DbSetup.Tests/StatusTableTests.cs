/*
 * Builds the in-memory status and alarm tables that DatabaseSetup makes for the logger and
 * TrendView, then writes and reads a row the way those callers do. No database is used:
 * CreateCurrentStatusDT and CreateCurrentAlarmsDT only add columns to the DataTable they are
 * given. Building the columns twice on one table is reported as Others with a message, not thrown.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using DbSetup;
using NbsEventLogger;
using Xunit;

namespace DbSetup.Tests
{
    public class StatusTableTests
    {
        /// <summary>
        /// Each test gets its own setup object; all of them log to the same temporary file.
        /// </summary>
        private static DatabaseSetup NewDb()
        {
            string log = Path.Combine(Path.GetTempPath(), "DbSetup.Tests.log");
            return new DatabaseSetup(new NBSEventLogger(log, "Error", true));
        }

        [Fact]
        public void StatusAndAlarmTablesHoldWhatTheLoggerAndTrendViewReadAndWrite()
        {
            DatabaseSetup db = NewDb();
            DataTable status = new DataTable();
            Assert.Equal(SqlInformation.SqlExceptionType.Success, db.CreateCurrentStatusDT(status).SqlError);

            // As the logger fills a row for a loop and then updates it from an OPC callback.
            DataRow row = status.NewRow();
            row["LoopID"] = 5m;
            row["Quality"] = "Bad";
            row["PV"] = 0.0;
            row["Loop Name"] = "Temp";
            status.Rows.Add(row);
            // The filter compares LoopID with the string '5', and DataTable.Select converts it, so
            // the row stored as 5m is found.
            DataRow[] found = status.Select("LoopID = '5'");
            Assert.Single(found);
            found[0]["PV"] = "37.5";
            found[0]["ControlMode"] = "3";
            found[0]["Time Stamp"] = new DateTime(2024, 1, 2, 3, 4, 5);
            foreach (string c in new[] { "SP", "Output", "Mode", "Units", "Totalizer", "DeadBand", "Proportional", "Integral", "Derivative", "SPL", "SPH" })
                Assert.True(status.Columns.Contains(c), c);

            // As TrendView reads it back.
            Assert.Equal(37.5f, (float)found[0]["PV"]);
            Assert.Equal(5, Convert.ToInt32(found[0]["LoopID"]));
            Assert.IsType<DateTime>(found[0]["Time Stamp"]);

            DataTable alarms = new DataTable();
            Assert.Equal(SqlInformation.SqlExceptionType.Success, db.CreateCurrentAlarmsDT(alarms).SqlError);
            // Pins both the names and the order of the alarm columns.
            Assert.Equal(new[] { "AlarmID", "LoopID", "Loop Name", "Type", "Level", "Value", "TimeStamp", "LoopShutdown" },
                alarms.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        }

        [Fact]
        public void BuildingTheStatusTableTwiceReportsOthers()
        {
            DatabaseSetup db = NewDb();
            DataTable status = new DataTable();
            db.CreateCurrentStatusDT(status);
            // The second call on the same table meets columns that already exist.
            SqlInformation again = db.CreateCurrentStatusDT(status);
            Assert.Equal(SqlInformation.SqlExceptionType.Others, again.SqlError);
            Assert.NotNull(again.ExceptionMessage);
        }
    }
}
