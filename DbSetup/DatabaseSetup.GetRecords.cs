using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using NbsEventLogger;
namespace DbSetup
{
	/// <summary>
	/// This class has to be used for Getting, Inserting, Updating or Deleting, Database all ways
	/// -All ways available the method name starts with Get then it would be get database
	///-All ways available the method name starts with Insert then it would be insert into database
	///-All ways available the method name starts with Update then it would be update in database
	///-All ways available the method name starts with Delete then it would be delete from database
	/// </summary>
	public partial class DatabaseSetup
	{
		/// <summary>
		/// This method is used to return  the dataset mentioned using the passed in parameters
		/// </summary>
		/// <param name="al">the arraylist to be filled in</param>
		/// <param name="databaseName">the database to be used for fetching the data</param>
		/// <param name="table">the table name to be used for fetching the data</param>
		/// <returns>returns the dataset mentioned in the table parameter </returns>
		public SqlInformation GetDb(ref ArrayList al,string databaseName,string table) 
		{
			// Failures return this object with SqlError and ExceptionMessage set instead of
			// throwing, so callers must check it rather than catch exceptions.
			SqlInformation sqlInformationClass=new SqlInformation();
			// The database name sits between the server part and the remaining settings in cs. A
			// database of Recipes gives dataSource + ";database=Recipes; " + cs.
			string connectString=dataSource+";database="+databaseName+"; "+cs;
			SqlConnection mySqlConnection=new SqlConnection(connectString);
			SqlCommand mySqlCommand;
			SqlDataReader mySqlDataReader;
			string commandString;

			try
			{
				mySqlCommand = mySqlConnection.CreateCommand();
				// 1000 seconds is about 16.7 minutes, far above the 30-second default.
				mySqlCommand.CommandTimeout=1000;
				mySqlConnection.Open();
				commandString="SELECT * FROM "+table;
				mySqlCommand.CommandText=commandString;
				mySqlDataReader = mySqlCommand.ExecuteReader();
				// Because al is passed by ref, the caller's variable now points at this new list.
				// Any rows added before a later failure stay visible to the caller. A failure
				// before this line leaves the caller's original list untouched.
				al= new ArrayList();
				sqlInformationClass=getArrayFromReader(al,mySqlDataReader,databaseName,table);
				mySqlDataReader.Close();
				mySqlConnection.Close();
				return sqlInformationClass;
			}
			catch(System.Data.SqlClient.SqlException Se)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+Se.ToString());
				// SQL errors are sorted into categories by their server error number. Any other
				// exception falls into Others below.
				sqlInformationClass.SqlError=getExceptiondetails(Se.Number);
				sqlInformationClass.ExceptionMessage=Se.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			catch(System.Exception excep)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+excep.ToString());
				sqlInformationClass.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformationClass.ExceptionMessage=excep.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			finally
			{
				// The finally block runs after every return above, so the connection is closed on
				// every path. Closing one that a catch block already closed has no effect.
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
			}
		}
		/// <summary>
		/// This method is used to return  the dataset mentioned using the passed in parameters
		/// </summary>
		/// <param name="al">the arraylist to be filled in</param>
		/// <param name="InActive">whether inactive loops should be fetched as well</param>
		/// <param name="databaseName">the database to be used for fetching the data</param>
		/// <param name="table">the table name to be used for fetching the data</param>
		/// <returns>returns the dataset mentioned in the table parameter </returns>
		public SqlInformation GetDb(ref ArrayList al,Boolean InActive,string databaseName,string table)
		{
			// This works like the first overload, except that the caller can ask for only active
			// loops.
			SqlInformation sqlInformationClass=new SqlInformation();
			//create the connect string passed to he sql connection open method
			string connectString=dataSource+";database="+databaseName+"; "+cs;
			SqlConnection mySqlConnection=new SqlConnection(connectString);
			SqlCommand mySqlCommand;
			SqlDataReader mySqlDataReader;
			string commandString;
			//execute the query
			try
			{
				//create a sql command object
				mySqlCommand = mySqlConnection.CreateCommand();
				//sets the time to out to 1000 seconds for executing the command
				mySqlCommand.CommandTimeout=1000;
				//open the connection for executing the command
				mySqlConnection.Open();
				//set the command to be executed, we will be inputting a table name which would fetch all the records
				if(!InActive && table=="Loops")
				{
					// Only the exact, case-sensitive table name "Loops" gets this filter. For any
					// other table the InActive flag is ignored and every row is read.
					commandString="SELECT * FROM "+table+" WHERE InActive = 'False'";
				}
				else
				{
					commandString="SELECT * FROM "+table;
				}
				mySqlCommand.CommandText=commandString;
				//execute reader returns the sql data reader
				mySqlDataReader = mySqlCommand.ExecuteReader();
				//fill in the arraylist
				al= new ArrayList();
				sqlInformationClass=getArrayFromReader(al,mySqlDataReader,databaseName,table);
				mySqlDataReader.Close();
				mySqlConnection.Close();
				return sqlInformationClass;
			}
			catch(System.Data.SqlClient.SqlException Se)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+Se.ToString());
				sqlInformationClass.SqlError=getExceptiondetails(Se.Number);
				sqlInformationClass.ExceptionMessage=Se.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			catch(System.Exception excep)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+excep.ToString());
				sqlInformationClass.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformationClass.ExceptionMessage=excep.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			finally
			{
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
			}
		}

		/// <summary>
		/// This method is used to return  the dataset mentioned using the passed in parameters
		/// </summary>
		/// <param name="al">the arraylist to be filled in</param>
		/// <param name="recipeID">the recipe id for which we should fetch the data</param>
		/// <param name="databaseName">the database to be used for fetching the data</param>
		/// <param name="table">the table name to be used for fetching the data</param>
		/// <returns>returns the dataset mentioned in the table parameter </returns>
		public SqlInformation GetDb(ref ArrayList al,decimal recipeID,string databaseName,string table)
		{
			SqlInformation sqlInformationClass=new SqlInformation();
			//create the connect string passed to he sql connection open method
			string connectString=dataSource+";database="+databaseName+"; "+cs;
			SqlConnection mySqlConnection=new SqlConnection(connectString);
			SqlCommand mySqlCommand;
			SqlDataReader mySqlDataReader;
			string commandString;
			//execute the query
			try
			{
				//create a sql command object
				mySqlCommand = mySqlConnection.CreateCommand();
				//sets the time to out to 1000 seconds for executing the command
				mySqlCommand.CommandTimeout=1000;
				//open the connection for executing the command
				mySqlConnection.Open();
				//set the command to be executed, we will be inputting a table name which would fetch all the records
				if(databaseName==recipeDatabase)
				{
					//pass the recipe id as a parameter
					mySqlCommand.Parameters.AddWithValue("@RecipeID",recipeID);
					//if the table name is loops we must consider only the loops that are not inactive
					if(table=="Loops")
					{
						// The recipe filter applies only when reading from recipeDatabase. The
						// parameter is added only in this branch, where the query uses it.
						commandString="SELECT * FROM "+table+" WHERE RecipeID = @RecipeID AND InActive = 'False'";
					}
					else
					{
						commandString="SELECT * FROM "+table+" WHERE RecipeID = @RecipeID";
					}
				}
				else
				{
					// For any other database recipeID is ignored and the whole table is read,
					// though Loops is still limited to active rows.
					if(table=="Loops")
					{
						// Unlike the Boolean overload, this one never returns inactive loops.
						commandString="SELECT * FROM "+table+" WHERE InActive = 'False'";
					}
					else
					{
						commandString="SELECT * FROM "+table;
					}	
				}

				mySqlCommand.CommandText=commandString;
				// This replaces the 1000-second timeout set above, so this query has no time
				// limit.
				mySqlCommand.CommandTimeout=0; // --infinity (to wait untill the query finishes, default is 30 seconds)
				//execute reader returns the sql data reader
				mySqlDataReader = mySqlCommand.ExecuteReader();
				//fill in the arraylist
				al= new ArrayList();
				sqlInformationClass=getArrayFromReader(al,mySqlDataReader,databaseName,table);
				mySqlDataReader.Close();
				mySqlConnection.Close();
				return sqlInformationClass;
			}
			catch(System.Data.SqlClient.SqlException Se)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+Se.ToString());
				sqlInformationClass.SqlError=getExceptiondetails(Se.Number);
				sqlInformationClass.ExceptionMessage=Se.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			catch(System.Exception excep)
			{
				eventLogger.LogEvent(NBSEventLogger.LogType.Error,NBSEventLogger.LogTargets.LogToTraceListner ," "+sTrace.GetFrame(1).GetMethod()+" Databasesetup.GetDb  Database Name is "+databaseName+", Table name is "+table+" -  "+excep.ToString());
				sqlInformationClass.SqlError=SqlInformation.SqlExceptionType.Others;
				sqlInformationClass.ExceptionMessage=excep.Message;
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
				return sqlInformationClass;
			}
			finally
			{
				if(mySqlConnection.State==ConnectionState.Open)
				{
					mySqlConnection.Close();
				}
			}
		}
	}
}
