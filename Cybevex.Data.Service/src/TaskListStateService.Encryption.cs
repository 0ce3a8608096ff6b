using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using Security = Talrarix.Encryption.Security;

namespace Cybevex.Data.Service
{
    public partial class TaskListStateService
    {
        /// <summary>
        /// After data encryption is switched on: every task state's plain answer file is stored
        /// encrypted with its business unit's tenant key, as AnswerFileController.EncryptAnswerFiles
        /// does for answer files.
        /// </summary>
        public void EncryptTasks()
        {
            foreach (BusinessUnitListItem businessUnit in BusinessUnitController.GetBusinessUnitsList())
            {
                foreach (TaskListState state in StatesOf(businessUnit.BusinessUnitGuid).Where(s => s.AnswerFileXml != null).ToList())
                {
                    state.EncryptedAnswerFileXml = Security.Encrypt(state.AnswerFileXml, Security.AppDecrypt(businessUnit.TenantKey));
                    state.AnswerFileXml = null;
                }
            }

            Save();
        }

        /// <summary>
        /// After data encryption is switched off: every encrypted task state's answer file is stored
        /// plain again. aes256 tells which cipher the stored values were written with.
        /// </summary>
        public void DecryptTasks(bool aes256)
        {
            foreach (BusinessUnitListItem businessUnit in BusinessUnitController.GetBusinessUnitsList())
            {
                foreach (TaskListState state in StatesOf(businessUnit.BusinessUnitGuid).Where(s => s.EncryptedAnswerFileXml != null).ToList())
                {
                    state.AnswerFileXml = Security.Decrypt(state.EncryptedAnswerFileXml, Security.AppDecrypt(businessUnit.TenantKey, aes256), aes256);
                    state.EncryptedAnswerFileXml = null;
                }
            }

            Save();
        }

        /// <summary>The task states of the business unit's published projects.</summary>
        private IQueryable<TaskListState> StatesOf(Guid businessUnitGuid)
        {
            return from s in db.TaskListStates
                   join tl in db.TaskLists on s.TaskListId equals tl.TaskListId
                   join pg in db.ProjectGroups on tl.ProjectGroupGuid equals pg.ProjectGroupGuid
                   join p in db.Projects on pg.ContentGuid equals p.ProjectGuid
                   where p.BusinessUnitGuid == businessUnitGuid
                   select s;
        }
    }
}
