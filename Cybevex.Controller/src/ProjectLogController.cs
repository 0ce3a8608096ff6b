/*
 * Reads, writes and re-encodes project run logs. The answer file is stored either as plain XML in
 * Answer_File or as ciphertext in EncryptedAnswerFile, which is decrypted with a key that
 * Security.AppDecrypt derives from the tenant key. Reads prefer the plain column and fall back to
 * decrypting. Writes go through the private UpdateAsync, which chooses the column from the global
 * encrypt-data option. EncryptProjectLogAsync and DecryptProjectLogAsync walk every tenant's logs,
 * read each one through FillProjectLogMinimal and write it back, so the stored form follows the
 * current option. The remaining methods pass analytics events, completion messages and
 * unfinished-run lookups to the data service.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using Talrarix.Encryption;
using Cybevex.Common;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class ProjectLogController
    {
        /// <summary>
        /// Returns null when no log row exists for logGuid.
        /// </summary>
        public static ProjectLog GetProjectLog(Guid logGuid, byte[] tenantKey)
        {
            ProjectLog logInfo = null;            
            
            using (var dr = DataService.Instance().GetProjectLog(DbUtils.Conn(), logGuid))
            {
                if (dr.Read())
                {
                    logInfo = new ProjectLog();
                    FillProjectLog(logInfo, dr, tenantKey);
                }
            }   

            return logInfo;
        }

        /// <summary>
        /// Rows where both answer columns are DBNull are skipped. The rest are filled minimally, so
        /// user, times, messages and completion state keep their defaults.
        /// </summary>
        public static List<ProjectLog> GetProjectLogs(Guid runId, byte[] tenantKey)
        {
            List<ProjectLog> logInfo = new List<ProjectLog>();

            using (var dr = DataService.Instance().GetProjectLogs(DbUtils.Conn(), runId))
            {
                while (dr.Read())
                {
                    ProjectLog log = new ProjectLog();
                    if (!(dr["Answer_File"] == DBNull.Value && dr["EncryptedAnswerFile"] == DBNull.Value))
                    {
                        FillProjectLogMinimal(log, dr, tenantKey, true);
                        logInfo.Add(log);
                    }
                }
            }

            return logInfo;

        }

        /// <summary>
        /// Full mapping used for single-log reads. It always passes true for both key unwrapping
        /// and decryption, whereas FillProjectLogMinimal lets the caller choose. A DBNull User_Guid
        /// leaves UserGuid at its default.
        /// </summary>
        private static void FillProjectLog(ProjectLog log, System.Data.Common.DbDataReader dr, byte[] tenantKey)
        {
            log.LogGuid = DbUtils.ToGuid(dr["Log_Guid"]);
            if (dr["User_Guid"] != DBNull.Value)
            {
                log.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
            }
            log.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
            log.StartTimeUtc = DbUtils.ToUtcDate(dr["DateTime_Start"]);
            log.FinishTimeUtc = DbUtils.ToUtcDate(dr["DateTime_Finish"]);

            // When both columns are set, the plain Answer_File wins and the encrypted value is
            // ignored. When neither is set, the answer file becomes "".
            if (dr["Answer_File"] == DBNull.Value)
            {
                if (dr["EncryptedAnswerFile"] == DBNull.Value)
                {
                    log.AnswerFile = "";
                }
                else
                {
                    log.AnswerFile = Security.Decrypt(
                        DbUtils.ToBytes(dr["EncryptedAnswerFile"]),
                        Security.AppDecrypt(tenantKey, true),
                        true);   
                }
            }
            else
            {
                log.AnswerFile = dr["Answer_File"].ToString();
            }

            log.LastPageGuid = DbUtils.ToGuid(dr["Last_Bookmark_Group_Guid"]);
            log.Messages = dr["Messages"].ToString();
            log.ActionListStateId = DbUtils.ToGuid(dr["ActionListStateId"]);
            // The column is unboxed as a byte before the enum cast, so it must hold exactly a byte
            // value.
            log.CompletionState = (CompletionState)(byte)(dr["CompletionState"]);
        }

        /// <summary>
        /// aes256 controls both how the tenant key is unwrapped and how the answer file is
        /// decrypted, so one flag governs both steps. Only the guid, answer file, last page and
        /// action-list state are filled.
        /// </summary>
        private static void FillProjectLogMinimal(ProjectLog log, System.Data.Common.DbDataReader dr, byte[] tenantKey, bool aes256 = true)
        {
            log.LogGuid = DbUtils.ToGuid(dr["Log_Guid"]);

            if (dr["Answer_File"] == DBNull.Value)
            {
                if (dr["EncryptedAnswerFile"] == DBNull.Value)
                {
                    log.AnswerFile = "";
                }
                else
                {
                    log.AnswerFile = Security.Decrypt(
                        DbUtils.ToBytes(dr["EncryptedAnswerFile"]),
                        Security.AppDecrypt(tenantKey, aes256),
                        aes256);
                }
            }
            else
            {
                log.AnswerFile = dr["Answer_File"].ToString();
            }
            log.LastPageGuid = DbUtils.ToGuid(dr["Last_Bookmark_Group_Guid"]);
            log.ActionListStateId = DbUtils.ToGuid(dr["ActionListStateId"]);
        }

        /// <summary>
        /// CompletionState is sent as its int value.
        /// </summary>
        public static async Task InsertAsync(ProjectLog logInfo, bool updateRecent)
        {
            await DataService.Instance().InsertProjectLogAsync(DbUtils.Conn(), logInfo.LogGuid, logInfo.ProjectGroupGuid,
                logInfo.StartTimeUtc, logInfo.UserGuid, logInfo.AnswerFile, updateRecent, logInfo.ActionListStateId,
                logInfo.RunID, logInfo.LoginTimeUtc, logInfo.Latitude, logInfo.Longitude, (int)logInfo.CompletionState);
        }

        /// <summary>
        /// The page title serves as both control id and page title, and focus and blur get the same
        /// instant.
        /// </summary>
        public static void InsertInteractionPageFocus(Guid logGuid, string pageTitle, DateTime dateTimeUTC)
        {
            DataService.Instance().InsertAnalyticsInteractionLog(DbUtils.Conn(), logGuid, pageTitle, "pageOpen", dateTimeUTC, dateTimeUTC, pageTitle);
        }

        /// <summary>
        /// Save, submit and begin events use fixed control ids in parentheses. Only save also
        /// records a page title.
        /// </summary>
        public static void InsertInteractionSave(Guid logGuid, string pageTitle, DateTime dateTimeUTC)
        {
            DataService.Instance().InsertAnalyticsInteractionLog(DbUtils.Conn(), logGuid, "(Save)", "save", dateTimeUTC, dateTimeUTC, pageTitle);
        }

        public static void InsertInteractionSubmit(Guid logGuid, DateTime dateTimeUTC)
        {
            DataService.Instance().InsertAnalyticsInteractionLog(DbUtils.Conn(), logGuid, "(Submit)", "submit", dateTimeUTC, dateTimeUTC, null);
        }

        public static void InsertInteractionBegin(Guid logGuid, string beginType, DateTime dateTimeUTC)
        {
            DataService.Instance().InsertAnalyticsInteractionLog(DbUtils.Conn(), logGuid, "(Begin)", beginType, dateTimeUTC, dateTimeUTC, null);
        }

        public static async Task UpdateAsync(Guid logGuid, XDocument answerFile, Guid lastPageGuid, Guid actionListStateId, byte[] tenantKey, decimal? latitude, decimal? longitude)
        {
            await UpdateAsync(logGuid, answerFile, lastPageGuid, actionListStateId, tenantKey, true, latitude, longitude);
        }

        /// <summary>
        /// With encryption on, only the encrypted stream is sent and the XML reader stays null.
        /// With it off, only the reader is sent, and both are null if answerFile is null. Both are
        /// disposed only after the awaited update returns.
        /// </summary>
        private static async Task UpdateAsync(Guid logGuid, XDocument answerFile, Guid lastPageGuid, Guid actionListStateId, byte[] tenantKey, bool aes256, decimal? latitude, decimal? longitude)
        {
            Stream encryptedAnswerFile = null;
            XmlReader unencryptedAnswerFile = null;
            if (GlobalOptionsController.GetEncryptData(false))
            {
                encryptedAnswerFile = new SlicedMemoryStream();
                Security.EncryptToStream(encryptedAnswerFile, answerFile, Security.AppDecrypt(tenantKey, aes256));
                // Rewinds after EncryptToStream so the data service reads the ciphertext from the
                // start.
                encryptedAnswerFile.Position = 0;
            }
            else if (answerFile != null)
            {
                unencryptedAnswerFile = answerFile.CreateReader();
            }

            await DataService.Instance().UpdateProjectLogAsync(DbUtils.Conn(), logGuid, unencryptedAnswerFile, lastPageGuid, 
                actionListStateId, encryptedAnswerFile, latitude, longitude);

            if (encryptedAnswerFile != null)
            {
                encryptedAnswerFile.Dispose();
            }

            if (unencryptedAnswerFile != null)
            {
                unencryptedAnswerFile.Dispose();
            }
        }

        /// <summary>
        /// A null or empty list stores null instead of an empty Messages element.
        /// XDocument.ToString() leaves out the declaration, so the stored text begins at
        /// &lt;Messages&gt; with one Message element per entry carrying Description and Level
        /// attributes.
        /// </summary>
        public static void Complete(Guid logGuid, List<Message> messages, bool updateRecent, bool isWorkflowState, decimal? latitude = null, decimal? longitude = null, Guid? runId = null)
        {
            string messageText = null;
            if (messages != null && messages.Count > 0)
            {
                messageText = new XDocument(
                    new XDeclaration("1.0", "utf-8", "true"),
                    new XElement("Messages",
                        from msg in messages.Cast<Message>()
                        select new XElement("Message",
                                new XAttribute("Description", XmlHelper.GetString(msg.Description)),
                                new XAttribute("Level", msg.Severity)))).ToString();
            }

            DataService.Instance().CompleteProjectLog(DbUtils.Conn(), logGuid, messageText, updateRecent, isWorkflowState, runId, latitude, longitude);
        }

        /// <summary>
        /// Converts the data service's raw result with DbUtils.ToGuid.
        /// </summary>
        public static Guid GetLastUnfinished(Guid userGuid)
        {
            return DbUtils.ToGuid(DataService.Instance().GetLastUnfinishedProjectLog(DbUtils.Conn(), userGuid));
        }

        public static void ClearUnfinished(Guid userGuid)
        {
            DataService.Instance().ClearUnfinishedProjectLog(DbUtils.Conn(), userGuid);
        }

        /// <summary>
        /// Walks every tenant's logs and rewrites those that still hold a plain answer file, so the
        /// current encryption setting applies to them. Failures on a single log are swallowed;
        /// a failure of the whole pass is passed on to the caller.
        /// </summary>
        public static async Task EncryptProjectLogAsync(decimal? latitude, decimal? longitude)
        {
            try
            {
                foreach (BusinessUnitListItem tenant in BusinessUnitController.GetBusinessUnitsList())
                {
                    using (var dr = DataService.Instance().GetAllProjectLogs(DbUtils.Conn(), tenant.BusinessUnitGuid))
                    {
                        while (dr.Read())
                        {
                            // A log that cannot be read, decrypted, parsed or written is skipped
                            // and the walk moves to the next log.
                            try
                            {
                                // Opens a second reader per log to get the full row while the
                                // outer list reader is still open.
                                using (var projectLogReader = DataService.Instance().GetProjectLog(DbUtils.Conn(), (Guid)dr["Log_Guid"]))
                                {
                                    if (projectLogReader.Read())
                                    {
                                        // Only logs that still have a plain Answer_File are
                                        // rewritten; logs holding only ciphertext are left alone.
                                        // FillProjectLogMinimal and the public UpdateAsync both
                                        // use the aes256 default of true.
                                        if (projectLogReader["Answer_File"] != System.DBNull.Value)
                                        {
                                            ProjectLog log = new ProjectLog();
                                            FillProjectLogMinimal(log, projectLogReader, tenant.TenantKey);
                                            // Empty answer files are skipped because
                                            // XDocument.Parse throws on an empty string.
                                            if (!string.IsNullOrEmpty(log.AnswerFile))
                                            {
                                                await UpdateAsync(log.LogGuid, XDocument.Parse(log.AnswerFile), log.LastPageGuid, log.ActionListStateId, tenant.TenantKey, latitude, longitude);
                                            }
                                        }
                                    }
                                }
                            }
                            catch
                            { }
                        }
                    }
                }
            }
            catch { throw; }
        }

        /// <summary>
        /// Mirrors the encrypt pass for logs whose EncryptedAnswerFile is set. The same aes256 flag
        /// is used both to decrypt and to write back. Whether the rewritten answer ends up plain
        /// depends on the global encrypt-data option at that moment. There is no per-log catch, so
        /// the first failing log stops the whole pass and the exception reaches the caller.
        /// </summary>
        public static async Task DecryptProjectLogAsync(decimal? latitude, decimal? longitude, bool aes256 = true)
        {
            foreach (BusinessUnitListItem tenant in BusinessUnitController.GetBusinessUnitsList())
            {
                using (var dr = DataService.Instance().GetAllProjectLogs(DbUtils.Conn(), tenant.BusinessUnitGuid))
                {
                    while (dr.Read())
                    {
                        using (var projectLogReader = DataService.Instance().GetProjectLog(DbUtils.Conn(), (Guid)dr["Log_Guid"]))
                        {
                            if (projectLogReader.Read())
                            {
                                if (projectLogReader["EncryptedAnswerFile"] != System.DBNull.Value)
                                {
                                    ProjectLog log = new ProjectLog();
                                    FillProjectLogMinimal(log, projectLogReader, tenant.TenantKey, aes256);
                                    if (!string.IsNullOrEmpty(log.AnswerFile))
                                    {
                                        await UpdateAsync(log.LogGuid, XDocument.Parse(log.AnswerFile), log.LastPageGuid, log.ActionListStateId, tenant.TenantKey, aes256, latitude, longitude);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        public static bool HasTaskCompleted(Guid actionListStateId)
        {
            return DataService.Instance().HasTaskCompleted(DbUtils.Conn(), actionListStateId);
        }

        /// <summary>
        /// Copies each field of the model into the single-row insert; unlike the helpers above, it
        /// uses the caller's control id and event type.
        /// </summary>
        public static void InsertAnalyticsInteractionLog(AnalyticsInteractionLog log)
        {
            DataService.Instance().InsertAnalyticsInteractionLog(DbUtils.Conn(), log.LogGuid, log.ControlID,
                                        log.EventType, log.FocusTimeUtc, log.BlurTimeUtc, log.PageTitle);
        }

        /// <summary>
        /// The table goes to the data service unchanged, so its columns must match what the bulk
        /// insert expects.
        /// </summary>
        public static void InsertBulkAnalyticsInteractionLog(System.Data.DataTable table)
        {
            DataService.Instance().InsertBulkAnalyticsInteractionLog(DbUtils.Conn(), table);
        }
    }
}
