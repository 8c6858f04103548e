/*
 * Declares the contracts for raising events and for reading a track's recorded values, and the
 * Guids struct that carries four identifiers with each event.
 */
using System;
using System.Collections.Generic;

namespace EvreRen.Common
{
    public struct Guids
    {
        public Guid Logical;
        public Guid Physical;
        public Guid Unit;
        public Guid User;
    }

    public interface IEventHandling
    {
        /// <summary>
        /// Every parameter after guids is optional; timestamp defaults to DateTime.MinValue, and
        /// domain defaults to Process rather than Unknown.
        /// </summary>
        void RaiseEvent(string message, object[] arguments, Level level, Guids guids, string logicalPath = "", string physicalPath = "", Domain domain = Domain.Process, EventType eventType = EventType.Single, DateTime timestamp = new DateTime());
        void Term();
    }

    public interface IHistoryDataHandling
    {
        List<TimeValuePair> HistoryData(Guid trackID, bool thinOut, bool includeEmptyTimestamps, DateTime? timeStampStart, DateTime? timeStampEnd);
        Guid GetTrackId(Guid setupGuid, string relativeUrl);
    }
}
