namespace DbSetup
{
    /// <summary>
    /// The outcome of a DatabaseSetup call: a result category, the exception text when it failed and the
    /// number of rows the call touched.
    /// </summary>
    public class SqlInformation
    {
        public enum SqlExceptionType
        {
            Success, Others, ForeignKeyViolation, CouldNotOpenDB, LoginFailed, CouldNotConnectToServer,
            PrimaryKeyViolation, UniqueConstriantViolation, DatabaseAlreadyExists, CouldNotFindDB, TableNotFound,
            DeletedDatabase
        }

        public SqlExceptionType SqlError { get; set; }
        public string ExceptionMessage { get; set; }
        public int NumberofRowsEffected { get; set; }
    }
}
