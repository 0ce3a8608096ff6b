/*
 * Writes event messages to the data service with a UTC timestamp and the level's integer value.
 * Exceptions are first flattened into one message logged as Errored.
 */
using System;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class EventLogController
    {
        public static void Log(string message, EventLevel level)
        {
            DataService.Instance().LogEvent(DbUtils.Conn(), DateTime.UtcNow, message, (int)level);
        }

        /// <summary>
        /// Joins the description, the exception message, the full inner-exception text and the
        /// stack trace, each followed by a newline and skipped when empty. exception must not be
        /// null.
        /// </summary>
        public static void LogException(string description, Exception exception)
        {
            string sMessage = string.Empty;
            if (!string.IsNullOrEmpty(description))
            {
                sMessage += description + Environment.NewLine;
            }
            if (!string.IsNullOrEmpty(exception.Message))
            {
                sMessage += exception.Message + Environment.NewLine;
            }
            if (exception.InnerException != null && !String.IsNullOrEmpty(exception.InnerException.ToString()))
            {
                sMessage += exception.InnerException + Environment.NewLine;
            }
            if (!string.IsNullOrEmpty(exception.StackTrace))
            {
                sMessage += exception.StackTrace;
            }
            EventLogController.Log(sMessage, EventLevel.Errored);
        }

    }
}
