/*
 * Loads, updates and deletes the output settings for each group through the DataService singleton
 * on DbUtils.Conn(). Each row pairs a FormatTypeId, read as an OutputType, with its lock,
 * font-embedding and outline flags. The Delete overloads differ only in the format type id they
 * pass down.
 */
using System;
using Cybevex.Model;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using System.Data.Common;
using Cybevex.Common;

namespace Cybevex.Controller
{
    public class GroupOutputController
    {
        public static GroupOutputCollection GetGroupOutput(Guid groupGuid)
        {
            var result = new GroupOutputCollection();

            using (var rdr = DataService.Instance().GetGroupOutputs(DbUtils.Conn(), groupGuid))
            {
                while (rdr.Read())
                {
                    // GroupGuid is cast directly, so the column must hold a Guid. FormatTypeId is
                    // converted to int and then cast to OutputType, which keeps any number even
                    // when no enum member matches.
                    result.Add(new GroupOutput()
                    {
                        GroupGuid = (Guid)rdr["GroupGuid"],
                        OutputType = (OutputType)Convert.ToInt32(rdr["FormatTypeId"]),
                        Lock = Convert.ToBoolean(rdr["LockOutput"]),
                        EmbedFullFonts = Convert.ToBoolean(rdr["EmbedFullFonts"]),
                        CreateOutline = Convert.ToBoolean(rdr["CreateOutline"])
                    });
                }
            }

            return result;
        }

        public static void Update(GroupOutput groupOutputInfo)
        {
            // The enum is sent as its integer, which matches how GetGroupOutput reads it back.
            DataService.Instance().UpdateGroupOutput(DbUtils.Conn(), groupOutputInfo.GroupGuid, (int)groupOutputInfo.OutputType, groupOutputInfo.Lock, groupOutputInfo.EmbedFullFonts, groupOutputInfo.CreateOutline);
        }

        public static void Delete(Guid groupGuid)
        {
            // Passes zero as the format type id, whereas the overload below forwards the caller's
            // value.
            DataService.Instance().DeleteGroupOutput(DbUtils.Conn(), groupGuid, 0);
        }

        public static void Delete(Guid groupGuid, int formatTypeId)
        {
            DataService.Instance().DeleteGroupOutput(DbUtils.Conn(), groupGuid, formatTypeId);
        }
    }
}
