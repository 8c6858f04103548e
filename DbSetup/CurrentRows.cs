namespace DbSetup
{
    /// <summary>
    /// A row of the current-status table (CreateCurrentStatusDT builds its columns).
    /// </summary>
    public class CurrentStatusRow
    {
    }

    /// <summary>
    /// A row of the current-alarms table (CreateCurrentAlarmsDT builds its columns).
    /// </summary>
    public class CurrentAlarmRow
    {
    }
}
