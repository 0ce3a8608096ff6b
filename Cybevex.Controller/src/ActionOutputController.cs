/*
 * Registers action outputs for an action type and reads them back as ActionOutput items, each call
 * handing DbUtils.Conn() to the shared DataService instance.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace Cybevex.Controller
{
    public class ActionOutputController
    {
        public static void RegisterActionOutput(Guid actionTypeID, Guid id, string description)
        {
            Cybevex.Dal.DataService.Instance().RegisterActionOutput(
                DbUtils.Conn(), 
                actionTypeID, 
                id, 
                description);
        }

        public static List<ActionOutput> GetActionOutputs(Guid actionTypeID)
        {
            // Stays empty, not null, when the action type has no outputs.
            List<ActionOutput> result = new List<ActionOutput>();

            using (DbDataReader dr = Dal.DataService.Instance().GetActionOutputs(
                                DbUtils.Conn(),
                                actionTypeID))
            {
                while (dr.Read())
                {
                    ActionOutput item = new ActionOutput();
                    // This is a direct cast, so a row whose ActionOutputId is DBNull or not a Guid
                    // throws InvalidCastException and the whole read fails.
                    item.ID = (Guid)dr["ActionOutputId"];
                    item.Name = dr["Name"].ToString();
                    result.Add(item);
                }
            }


            return result;
        }
    }
}
