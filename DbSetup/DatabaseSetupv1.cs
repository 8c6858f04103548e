/*
 * Sets up the SQL Server connection settings when constructed. A server instance name read from
 * the registry replaces the default local instance, and the presence of a version marker file
 * picks the credential string and the SQL2017 flag. Any failure in either step is logged to file
 * and the default stays in place.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using NbsEventLogger;

namespace DbSetup
{
	public partial class DatabaseSetup
	{		
		Assembly _assembly;
		StreamReader _textStreamReader;
		Stream _imageStream;
		NBSEventLogger eventLogger;
		
		private const string recipeDatabase = "RecipeDatabase";

		/// <summary>
		/// Default local instance, used when the registry key or value is absent.
		/// </summary>
		string dataSource = @"Data Source=.\SQLExpress";
		string cs = "uid = 'app_user'; pwd = '<SQL2017_PASSWORD>';";
		bool SQL2017 = true;
		System.Diagnostics.StackTrace sTrace = new System.Diagnostics.StackTrace();
		
		public DatabaseSetup(NBSEventLogger eventlogger)
		{

			try
			{
				Microsoft.Win32.RegistryKey localMachine = Microsoft.Win32.Registry.LocalMachine;
				eventLogger = eventlogger;
				Microsoft.Win32.RegistryKey rk = localMachine.OpenSubKey("Software\\New Brunswick Scientific\\BioCommand\\Database");
				if (rk != null)
				{
					string dbServer;
					dbServer = (string)rk.GetValue("DatabaseServer");
					if (dbServer != null)
					{
						// For example, a stored value "SQL2019" gives "Data Source=.\SQL2019"; a
						// non-string value makes the cast throw, leaving the default.
						dataSource = @"Data Source=.\" + dbServer;
					}
				}
			}
			catch (Exception ex)
			{
                eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " Databasesetup.DatabaseSetup " + ex.ToString());
			}
			//Check SQL version
			try
            {
				// Only existence matters; the relative path resolves against the current working
				// directory.
				if(File.Exists(@"SqlVersion.txt"))
				{
					cs = "uid = 'app_user'; pwd = '<SQL2017_PASSWORD>';";
					SQL2017 = true;
				}
				else
				{
					cs = "uid = 'app_user'; pwd = '<SQL_PASSWORD>';";
					SQL2017 = false;
				}
            }
			catch(Exception ex)
            {
				eventLogger.LogEvent(NBSEventLogger.LogType.Error, NBSEventLogger.LogTargets.File, " Databasesetup.DatabaseSetup.Sqlcheck " + ex.ToString());
			}

		}
	}
}
