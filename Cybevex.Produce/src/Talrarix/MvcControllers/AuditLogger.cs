using System;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Controller;
using Cybevex.Model;

namespace Talrarix.MvcControllers
{
    /// <summary>
    /// Writes audit events of the web program (AuditController) for the current user and client address.
    /// </summary>
    public static class AuditLogger
    {
        /// <summary>The program's name, e.g. "Produce"; login events carry it.</summary>
        public static string AppName { get; set; }

        /// <summary>
        /// Audit writes are not awaited by the pages, so a failed write is logged to the event log
        /// instead of being lost.
        /// </summary>
        public static void SetupLogger()
        {
            TaskScheduler.UnobservedTaskException += (sender, e) =>
            {
                EventLogController.Log(AppName + " audit log error: " + e.Exception.GetBaseException().Message, EventLevel.Errored);
                e.SetObserved();
            };
        }

        /// <summary>Records that the current user was refused a page.</summary>
        public static void LogAccessDeniedEvent()
        {
            LogEvent("Access Denied - " + AppName, HttpContext.Current?.Request.RawUrl);
        }

        /// <summary>Records an event for the given user and address (e.g. the lines a project import hands back).</summary>
        public static void LogAdhocEvent(string ipAddress, Guid userGuid, string userName, string message, string extraDetails)
        {
            AuditController.LogEvent(userGuid, userName, message, extraDetails, ipAddress);
        }

        public static Task LogEvent(string message, string extraDetails)
        {
            return LogEvent(UserSettings.UserGuid, message, extraDetails);
        }

        public static Task LogEvent(Guid userGuid, string message, string extraDetails)
        {
            return AuditController.LogEvent(userGuid, message, extraDetails, HttpContext.Current?.Request.UserHostAddress);
        }
    }
}
