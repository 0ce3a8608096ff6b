/*
 * Writes audit entries through the data service, but only while the global auditing option is
 * enabled; otherwise it returns an already-completed task, so callers can await either path the
 * same way.
 */
using System;
using System.Threading.Tasks;

namespace Cybevex.Controller
{
    public class AuditController
    {
        /// <summary>
        /// Shared completed task that both overloads return when auditing is off.
        /// </summary>
        private static readonly Task CompletedTask = Task.FromResult<object>(null);

        public static Task LogEvent(Guid userGuid, string message, string extraDetails, string ipAddress)
        {
            if (GlobalOptionsController.GetEnableAuditing(false))
            {
                // Looks up the username through UserController, then delegates to the overload
                // below, which checks the auditing flag again.
                return LogEvent(userGuid, UserController.GetUser(userGuid).Username, message, extraDetails, ipAddress);
            }

            return CompletedTask;
        }

        public static Task LogEvent(Guid userGuid, string userName, string message, string extraDetails, string ipAddress)
        {
            if (GlobalOptionsController.GetEnableAuditing(false))
            {
                // The audit timestamp is taken here as the current UTC time, not supplied by the
                // caller.
                return Dal.DataService.Instance().AuditLogAsync(DbUtils.Conn(), DateTime.UtcNow, ipAddress, message, userGuid, userName, extraDetails);
            }

            return CompletedTask;
        }
    }
}
