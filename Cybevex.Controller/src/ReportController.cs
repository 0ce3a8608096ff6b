/*
 * Passes report queries straight to the DataService singleton on a connection from DbUtils.Conn
 * and returns the DataTable the data layer builds, with no filtering, shaping or caching here. The
 * three usage reports are scoped by a business unit guid and a start and finish date, while
 * responses and results are scoped by an integer project id, with includeText passed on for
 * responses only.
 */
using System;
using System.Data;
using Cybevex.Dal;

namespace Cybevex.Controller
{
    public class ReportController
    {
        /// <summary>
        /// Dates are passed as given, with no conversion to UTC and no check that startDate comes
        /// before finishDate.
        /// </summary>
        public static DataTable GetUsageDataMostRunTemplates(
            DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return Cybevex.Dal.DataService.Instance().GetUsageDataMostRunTemplates(DbUtils.Conn(),
                startDate, finishDate, businessUnitGuid);
        }

        public static DataTable GetUsageDataTimeTaken(
            DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return Cybevex.Dal.DataService.Instance().GetUsageDataTimeTaken(DbUtils.Conn(),
                startDate, finishDate, businessUnitGuid);
        }

        public static DataTable GetUsageDataTopUsers(
            DateTime startDate, DateTime finishDate, Guid businessUnitGuid)
        {
            return Cybevex.Dal.DataService.Instance().GetUsageDataTopUsers(DbUtils.Conn(),
                startDate, finishDate, businessUnitGuid);
        }

        public static DataTable GetResponses(DateTime startDate, DateTime finishDate,
            int projectId, bool includeText)
        {
            return Cybevex.Dal.DataService.Instance().GetResponses(DbUtils.Conn(),
                startDate, finishDate, projectId, includeText);
        }

        public static DataTable GetResults(DateTime startDate, DateTime finishDate,
            int projectId)
        {
            return Cybevex.Dal.DataService.Instance().GetResults(DbUtils.Conn(),
                startDate, finishDate, projectId);
        }
    }
}
