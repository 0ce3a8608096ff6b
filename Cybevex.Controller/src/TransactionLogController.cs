using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Data.Common;

namespace Cybevex.Controller
{
    /// <summary>
    /// TransactionLogController Class.
    /// </summary>
    public class TransactionLogController
    {
        /// <summary>
        /// Inserts the action log.
        /// </summary>
        /// <param name="actionTypeId">The action type id.</param>
        /// <param name="logGuid">The log GUID.</param>
        /// <param name="userGuid">The user GUID.</param>
        /// <param name="timeTaken">The time taken.</param>
        /// <param name="actionResult">The action result.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        public static void InsertActionLog(Guid actionTypeId, Guid logGuid, Guid userGuid, double timeTaken, int actionResult, Guid businessUnitGuid)
        {
            byte[] cryptKey = BusinessUnitController.GetTenantKey(businessUnitGuid);
            // Each record holds the same key fields encrypted under the tenant key. The key is
            // stored encrypted and opened with AppDecrypt for each call.
            byte[] encryptedInfo = Talrarix.Encryption.Security.Encrypt(
                actionTypeId.ToString() + "|" +
                logGuid.ToString() + "|" +
                businessUnitGuid.ToString(),
                Talrarix.Encryption.Security.AppDecrypt(cryptKey));

            // The plain columns and the encrypted copy are written together.
            DataService.Instance().InsertActionLog(DbUtils.Conn(), actionTypeId, logGuid, userGuid, timeTaken, actionResult, encryptedInfo, businessUnitGuid);
        }

        /// <summary>
        /// Gets the transaction log by business unit.
        /// </summary>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Transaction log</returns>
        public static byte[] GetTransactionLog(Guid businessUnitGuid)
        {
            // The log is returned as raw bytes, and SaveTransactionLog writes it back in the same
            // form.
            return DbUtils.ToBytes(DataService.Instance().GetTransactionLog(DbUtils.Conn(), businessUnitGuid));
        }


        /// <summary>
        /// Gets the action log.
        /// </summary>
        /// <param name="startDateUTC">The start date UTC.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Action Log</returns>
        public static DbDataReader GetActionLog(DateTime startDateUTC, Guid businessUnitGuid)
        {
            // The caller must dispose the returned reader.
            return DataService.Instance().GetActionLog(DbUtils.Conn(), startDateUTC, businessUnitGuid);
        }

        /// <summary>
        /// Saves the transaction log.
        /// </summary>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <param name="transactionLog">The transaction log.</param>
        public static void SaveTransactionLog(Guid businessUnitGuid, byte[] transactionLog)
        {
            DataService.Instance().SaveTransactionLog(DbUtils.Conn(), businessUnitGuid, transactionLog);
        }


        /// <summary>
        /// Gets the submission log.
        /// </summary>
        /// <param name="startDateUTC">The start date UTC.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Submission Log</returns>
        public static DbDataReader GetSubmissionLog(DateTime startDateUTC, Guid businessUnitGuid)
        {
            return DataService.Instance().GetSubmissionLog(DbUtils.Conn(), startDateUTC, businessUnitGuid);
        }

        /// <summary>
        /// Gets the document log.
        /// </summary>
        /// <param name="startDateUTC">The start date UTC.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Document Log</returns>
        public static DbDataReader GetDocumentLog(DateTime startDateUTC, Guid businessUnitGuid)
        {
            return DataService.Instance().GetDocumentLog(DbUtils.Conn(), startDateUTC, businessUnitGuid);
        }

     
        /// <summary>
        /// Inserts the escalation log.
        /// </summary>
        /// <param name="escalationTypeID">The escalation type ID.</param>
        /// <param name="currentStateGuid">The current state GUID.</param>
        /// <param name="timeTaken">The time taken.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <param name="projectGuid">The project GUID.</param>
        public static void InsertEscalationLog(Guid escalationTypeID, Guid currentStateGuid, double timeTaken, Guid businessUnitGuid, Guid projectGuid)
        {
            byte[] cryptKey = BusinessUnitController.GetTenantKey(businessUnitGuid);
            byte[] encryptedInfo = Talrarix.Encryption.Security.Encrypt(
                escalationTypeID.ToString() + "|" +
                currentStateGuid.ToString() + "|" +
                businessUnitGuid.ToString(),
                Talrarix.Encryption.Security.AppDecrypt(cryptKey));

            DataService.Instance().InsertEscalationLog(DbUtils.Conn(), escalationTypeID, currentStateGuid, timeTaken, encryptedInfo, businessUnitGuid, projectGuid);
        }

        /// <summary>
        /// Gets the escalation log.
        /// </summary>
        /// <param name="startDateUTC">The start date UTC.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Escalation log</returns>
        public static DbDataReader GetEscalationLog(DateTime startDateUTC, Guid businessUnitGuid)
        {
            return DataService.Instance().GetEscalationLog(DbUtils.Conn(), startDateUTC, businessUnitGuid);
        }

        /// <summary>
        /// Inserts the email log.
        /// </summary>
        /// <param name="emailType">Type of the email.</param>
        /// <param name="id">The email ID.</param>
        /// <param name="numAddressees">The num addressees.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <param name="projectGuid">The project GUID.</param>
        public static void InsertEmailLog(string emailType, Guid id, int numAddressees, Guid businessUnitGuid, Guid projectGuid)
        {
            byte[] cryptKey = BusinessUnitController.GetTenantKey(businessUnitGuid);
            // The email record also includes the addressee count in its encrypted text.
            byte[] encryptedInfo = Talrarix.Encryption.Security.Encrypt(
                emailType + "|" + 
                id.ToString() + "|" +
                numAddressees.ToString() + "|" +
                businessUnitGuid.ToString(),
                Talrarix.Encryption.Security.AppDecrypt(cryptKey));

            DataService.Instance().InsertEmailLog(DbUtils.Conn(), emailType, id, numAddressees, encryptedInfo, businessUnitGuid, projectGuid);
        }

        /// <summary>
        /// Gets the email log.
        /// </summary>
        /// <param name="startDateUTC">The start date UTC.</param>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <returns>Email Log</returns>
        public static DbDataReader GetEmailLog(DateTime startDateUTC, Guid businessUnitGuid)
        {
            return DataService.Instance().GetEmailLog(DbUtils.Conn(), startDateUTC, businessUnitGuid);
        }
    }
}
