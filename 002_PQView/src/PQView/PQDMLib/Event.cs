using System;
using System.Collections.Generic;

namespace PQView.PQDMLib
{
    /// <summary>
    /// One event as the data manager saves it (Site.AddEvent, Database.SaveEvent): its record,
    /// trends and properties, with the update flags that say which parts to write.
    /// </summary>
    public class Event
    {
        public EventUpdateFlags m_updateFlags;
        public int id;
        /// <summary>
        /// Start of the event, UTC.
        /// </summary>
        public DateTime dtStart;
        public double dBaseV;
        public int iCycleNumber;
        public double dFundFreq;
        public List<EventTrend> trends = new List<EventTrend>();
        public EventPropertyList properties;

        public Event()
        {
            properties = new EventPropertyList(this);
        }
    }

    /// <summary>
    /// The library's log lines go to LogDelegate, which the host sets; without it they are
    /// dropped.
    /// </summary>
    public static class PQDMLog
    {
        public static PQDMLogDelegate LogDelegate;

        public static void WriteLog(LogLevel level, string context, string message)
        {
            PQDMLogDelegate log = LogDelegate;
            if (log != null)
                log(level, context, message);
        }
    }
}
