/*
 * Reads, updates, deletes and ends user sessions through the DataService singleton. GetUserSession
 * maps a row with FillUserSession. Logout and SessionLoggedOut cut long session ids and cookie
 * values to their first 200 characters before handing them to the data layer.
 */
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Data.Common;

namespace Cybevex.Controller
{
    public class UserSessionController
    {
        public static UserSession GetUserSession(Guid userSessionGuid)
        {
            // The session object is created before the query, so an unknown session guid returns
            // an empty UserSession with default fields rather than null.
            UserSession userSessionInfo = new UserSession();

            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetUserSession(DbUtils.Conn(), userSessionGuid))
            {
                if (dr.Read())
                {
                    FillUserSession(userSessionInfo, dr);
                }
            }

            return userSessionInfo;
        }

        private static void FillUserSession(UserSession userSessionInfo, DbDataReader dr)
        {
            userSessionInfo.AnswerFileId = DbUtils.ToInt(dr["AnswerFile_ID"]);
            userSessionInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            // Modified_Date goes through ToUtcDate, unlike the plain ToDate used for user rows.
            userSessionInfo.ModifiedDateUtc = DbUtils.ToUtcDate(dr["Modified_Date"]);
            userSessionInfo.SessionGuid = DbUtils.ToGuid(dr["Session_Guid"]);
            userSessionInfo.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
            userSessionInfo.UserId = DbUtils.ToInt(dr["User_Id"]);
            userSessionInfo.LogGuid = DbUtils.ToGuid(dr["Log_Guid"]);
        }

        public static void Update(UserSession userSessionInfo)
        {
            DataService.Instance().UpdateUserSession(DbUtils.Conn(),
                userSessionInfo.AnswerFileId,
                userSessionInfo.LogGuid,
                userSessionInfo.ModifiedDateUtc,
                userSessionInfo.SessionGuid,
                userSessionInfo.UserGuid);
        }

        public static void Delete(Guid id)
        {
            DataService.Instance().DeleteUserSession(DbUtils.Conn(), id);
        }

        public static void Logout(string sessionId)
        {
            // Null ids, and ids beginning with "chunks:" (compared ordinally and
            // case-sensitively), return without touching the database. An id of 250 characters is
            // sent as its first 200.
            if (sessionId == null || sessionId.StartsWith("chunks:", StringComparison.Ordinal)) { return; }
            if (sessionId.Length > 200)
            {
                sessionId = sessionId.Substring(0, 200);
            }

            DataService.Instance().Logout(DbUtils.Conn(), sessionId);
        }

        public static bool SessionLoggedOut(string authCookieValue)
        {
            // A missing cookie value is reported as not logged out.
            if (authCookieValue == null)
            {
                return false;
            }
            // Truncated the same way as in Logout, so both calls see the same 200-character key
            // for a long value.
            if (authCookieValue.Length > 200)
            {
                authCookieValue = authCookieValue.Substring(0, 200);
            }

            return DataService.Instance().SessionLoggedOut(DbUtils.Conn(), authCookieValue);
        }
    }
}
