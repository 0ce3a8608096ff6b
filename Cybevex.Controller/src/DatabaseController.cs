using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System.Data.Common;

namespace Cybevex.Controller
{
    /// <summary>
    /// Database Controller
    /// </summary>
    public class DatabaseController
    {
        /// <summary>
        /// Gets the Answerfile database version
        /// </summary>
        /// <returns>version number</returns>
        public static string GetVersion()
        {
            return DataService.Instance().GetVersion(DbUtils.Conn());
        }

        /// <summary>
        /// Execute the Sql script
        /// </summary>
        /// <param name="script">The script.</param>
        /// <returns>Success if no errors</returns>
        public static string ExecuteSQLScript(string script)
        {
            // The script runs on the dbo connection, which differs from the normal connection used
            // by the other calls here.
            return DataService.Instance().ExecuteSQLScript(DbUtils.DboConn(), script);
        }

        /// <summary>
        /// Cleans up.
        /// </summary>
        public static void CleanUp()
        {
            // One tenant with a transactional licence is enough to switch the cleanup mode for the
            // whole database.
            bool hasTransactional = false;

            foreach(BusinessUnit bu in BusinessUnitController.GetBusinessUnits())
            {
                if (LicenseController.HasTransactionalLicense(bu.BusinessUnitGuid))
                {
                    hasTransactional = true;
                    break;
                }
            }

            DataService.Instance().CleanUp(DbUtils.Conn(), hasTransactional);
        }

        public static bool IsBlankDb()
        {
            return DataService.Instance().IsBlankDb(DbUtils.DboConn());
        }

        public static void ConfirmDboPermissions()
        {
            DataService.Instance().ConfirmDboPermissions(DbUtils.DboConn());
        }

        /// <summary>
        /// Grants the user of the normal connection its rights, through the dbo connection.
        /// </summary>
        public static void AssignExecutorReaderWriter()
        {
            DataService.Instance().AssignExecutorReaderWriter(DbUtils.DboConn(), DbUtils.Conn());
        }
    }
}
