/*
 * Loads and saves a pending workflow transition: its task list state, target state, business unit
 * and commenting flag, plus the answer reference and value pairs it should apply.
 */
using System;
using System.Collections.Generic;
using Cybevex.Common;
using System.Data.Common;
using Cybevex.Model;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using System.Security.Cryptography;

namespace Cybevex.Controller
{
    public class PendingWorkflowController
    {
        public static PendingWorkflow GetPendingWorkflowById(Guid pendingWorkflowTransitionId)
        {
            PendingWorkflow pendingWorkflowItem = new PendingWorkflow();
            pendingWorkflowItem.PendingWorkflowTransitionId = pendingWorkflowTransitionId;

            bool found = false;

            // The query yields one row per answer pair. The transition fields are reassigned from
            // every row, so the last row's values remain, and each row adds one pair; no rows
            // gives null.
            using (DbDataReader dr = DataService.Instance().GetPendingWorkflowById(DbUtils.Conn(), pendingWorkflowTransitionId))
            {
                while (dr.Read())
                {
                    found = true;
                    // These direct casts throw if any of the columns is DBNull.
                    pendingWorkflowItem.TaskListStateId = (Guid)dr["ActionListStateId"];
                    pendingWorkflowItem.StateId = (Guid)dr["StateId"];
                    pendingWorkflowItem.BusinessUnitGuid = (Guid)dr["BusinessUnitGuid"];
                    pendingWorkflowItem.AllowCommenting = (bool)dr["AllowCommenting"];
                    pendingWorkflowItem.AnswersToUpdate.Add(new KeyValuePair<string, string>(dr["AnswerReference"].ToString(), dr["AnswerValue"].ToString()));
                }
            }

            if (found)
            {
                return pendingWorkflowItem;
            }

            return null;
        }

        public static void DeleteByActionListStateId(Guid actionListStateId)
        {
            DataService.Instance().DeletePendingWorkflow(DbUtils.Conn(), actionListStateId);
        }

        public static void Update(PendingWorkflow model)
        {
            // The transition is written first, then one data-layer call per answer pair. UserGuid
            // is saved here but GetPendingWorkflowById does not read it back.
            DataService.Instance().UpdatePendingWorkflow(DbUtils.Conn(), model.PendingWorkflowTransitionId, model.TaskListStateId, model.BusinessUnitGuid, model.StateId, model.AllowCommenting, model.UserGuid);

            foreach (var item in model.AnswersToUpdate)
            {
                DataService.Instance().UpdatePendingWorkflowAnswersToUpdate(DbUtils.Conn(), model.PendingWorkflowTransitionId, item.Key, item.Value);
            }
        }
    }
}
