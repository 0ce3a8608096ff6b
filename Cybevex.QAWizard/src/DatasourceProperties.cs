/*
 * Context objects handed to datasource, custom-question and escalation code. DatasourceProperties
 * packs the business unit, user and task-list state into a DatasourceContext alongside a schema
 * name. It inherits typed global-setting lookup from GlobalSettingPropertiesBase.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Cybevex.QAWizard
{
    public class DatasourceContext
    {
        public Guid UserGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public Guid TaskListStateGuid { get; set; }
    }

    [Serializable]
    public class CustomQuestionContext
    {
        /// <summary>
        /// Internal setters mean only code in this assembly can fill in the context.
        /// </summary>
        public Guid BusinessUnitGuid { get; internal set; }
        public Guid UserGuid { get; internal set; }
    }

    public class EscalationContext
    {
        public Guid BusinessUnitGuid { get; set; }
        public Guid CurrentStateGuid { get; set; }
        public Guid ProjectGuid { get; set; }
        public Guid EscalationId { get; set; }

        /// <summary>
        /// Writes an escalation extension's error to the event log.
        /// </summary>
        public void LogExtensionError(string message)
        {
            // Messages are written at the Errored level of the event log.
            Cybevex.Controller.EventLogController.Log(message, Cybevex.Model.EventLevel.Errored);
        }
    }

    public class DatasourceProperties : GlobalSettingPropertiesBase
    {
        public DatasourceContext Context { get; private set; }
        public string Schema { get; set; }

        /// <summary>
        /// Hidden from editor browsing, and the constructor does not set it, so it stays null until
        /// assigned.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public List<string> ExcludedFields { get; set; }

        public DatasourceProperties(Guid businessUnitGuid, Guid userGuid, Guid taskListStateGuid, string schema)
        {
            Context = new DatasourceContext();
            Context.BusinessUnitGuid = businessUnitGuid;
            Context.UserGuid = userGuid;
            Context.TaskListStateGuid = taskListStateGuid;
            Schema = schema;
        }
    }
}
