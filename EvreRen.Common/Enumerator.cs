/*
 * Defines the coded values that tag an event: its sending domain, its level and its event type.
 * Every member has an explicit number, and None and Information are aliases that share a value
 * with another member.
 */
namespace EvreRen.Common
{
    #region enum: Domain definition of sending applikation (domain)

    public enum Domain
    {
        /// <summary>
        /// Zero, so an unset Domain reads as Unknown and also as None.
        /// </summary>
        Unknown = 0,
        Common = 1,
        Core = 2,
        Link = 3,
        Chart = 4,
        Component = 5,
        Log = 6,
        App = 7,
        Device = 8,
        Process = 9,
        Field = 10,
        IO = 11,
        System = 12,
        CyvaVexEvent = 13,
        /// <summary>No origin: the same value as Unknown.</summary>
        None = Unknown,
    }

    #endregion

    #region enum: Level definition of error event classes (level)

    public enum Level
    {
        /// <summary>
        /// Zero, so an unset Level reads as Debug.
        /// </summary>
        Debug = 0,
        Info = 1,
        Warning = 2,
        Error = 3,
        Fatal = 4,
        /// <summary>
        /// Numbered after Fatal, so a numeric comparison ranks SystemInformation and SystemError
        /// above Fatal.
        /// </summary>
        SystemInformation = 5,
        SystemError = 6,
        /// <summary>The same level as Info.</summary>
        Information = Info,
    }

    #endregion

    #region enum: EventType definition of events (eventType)

    public enum EventType
    {
        /// <summary>
        /// Numbering starts at 1, so an unset EventType, 0, matches no named member.
        /// </summary>
        Single = 1,
        Coming = 2,
        Going = 3,
        Cyclic = 4,
        Info = 5,
        Status = 6,
        State = 7,
        Error = 8,
        Execute = 9,
        Generic = 10,
        Broken = 11,
        Diagnositics = 12,
        ProcessAlarm = 13,
        ProcessStatus = 14
    }

    #endregion
}
