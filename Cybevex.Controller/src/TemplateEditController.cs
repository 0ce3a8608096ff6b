/*
 * Reads and writes template edit records through the DataService singleton, passing DbUtils.Conn()
 * on each call. Metadata reads map one row into a TemplateEdit and mark its stored dates as UTC.
 * The binary content is fetched separately through a sequential reader, either whole as a byte
 * array or copied into a caller's stream. Metadata and binary content are updated by separate
 * calls, and PrepareForEdit stamps the current UTC time.
 */
using System;
using System.Threading.Tasks;
using System.Data.Common;
using System.IO;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class TemplateEditController
    {
        public static TemplateEdit GetTemplateEdit(Guid id)
        {
            // Stays null when no row matches the id, so callers must check for null.
            TemplateEdit tInfo = null;
            using (var dr = DataService.Instance().GetTemplateEdit(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    tInfo = new TemplateEdit();
                    tInfo.Id = (Guid)dr["Id"];
                    tInfo.UserGuid = (Guid)dr["UserGuid"];
                    // SpecifyKind only marks the stored value as UTC without shifting it, so a
                    // stored 10:00 stays 10:00 UTC.
                    tInfo.DateModified = DateTime.SpecifyKind((DateTime)dr["DateModified"], DateTimeKind.Utc);
                    tInfo.DateCreated = DateTime.SpecifyKind((DateTime)dr["DateCreated"], DateTimeKind.Utc);
                    tInfo.TemplateFormatType = (TemplateFormatType)dr["TemplateFormatType"];
                }
            }
            return tInfo;
        }

        public static async Task<byte[]> GetBinaryAsync(Guid id)
        {
            using (var dr = await DataService.Instance().GetTemplateEditSequentialAsync(DbUtils.Conn(), id))
            {
                if (await dr.ReadAsync())
                {
                    // Column 0 holds the binary content, and the whole value is loaded into
                    // memory, unlike in the stream overload.
                    return (byte[])dr[0];
                }
            }
            return null;
        }

        public static async Task GetBinaryAsync(Guid id, Stream outputStream)
        {
            using (var dr = await DataService.Instance().GetTemplateEditSequentialAsync(DbUtils.Conn(), id))
            {
                if (await dr.ReadAsync())
                {
                    // Copies column 0 into outputStream; if no row matches, nothing is written and
                    // no error is raised.
                    DbUtils.ReadStream(dr, 0, outputStream);
                }
            }
        }

        public static void Delete(Guid id)
        {
            DataService.Instance().DeleteTemplateEdit(DbUtils.Conn(), id);
        }

        public static void Update(TemplateEdit templateEditInfo)
        {
            // The enum is cast to int for storage, the same form as the formatType that
            // PrepareForEdit takes.
            DataService.Instance().UpdateTemplateEdit(DbUtils.Conn(), templateEditInfo.Id, templateEditInfo.UserGuid, templateEditInfo.DateModified, templateEditInfo.DateCreated, (int)templateEditInfo.TemplateFormatType);
        }

        public static void UpdateBinary(Guid id, byte[] bytes)
        {
            DataService.Instance().UpdateTemplateEditBinary(DbUtils.Conn(), id, bytes);
        }

        public static void PrepareForEdit(Guid projectGuid, Guid fileGuid, Guid templateEditGuid, Guid userGuid, int formatType)
        {
            DataService.Instance().PrepareTemplateForEdit(DbUtils.Conn(), projectGuid, fileGuid, templateEditGuid, userGuid, DateTime.UtcNow, formatType);
        }

        public static void GetModifiedDates(Guid templateEditGuid, out DateTime createdDate, out DateTime modifiedDate)
        {
            using (var dr = DataService.Instance().GetTemplateEditModifiedDates(DbUtils.Conn(), templateEditGuid))
            {
                if (dr.Read())
                {
                    modifiedDate = DateTime.SpecifyKind((DateTime)dr["DateModified"], DateTimeKind.Utc);
                    createdDate = DateTime.SpecifyKind((DateTime)dr["DateCreated"], DateTimeKind.Utc);
                    return;
                }
            }
            // Out parameters must be set on every path, so DateTime.MinValue signals that no row
            // was found.
            createdDate = DateTime.MinValue;
            modifiedDate = DateTime.MinValue;
        }
    }
}
