/*
 * Abstract base for legacy escalation providers: a subclass supplies the escalation logic, its
 * type ID and whether it supports recurring escalations, and calls the registration helpers to
 * announce its routing type and attributes. Type registration passes the subclass's
 * SupportsRecurring answer to RoutingTypeController, and the module-aware overload also records
 * the first module ID in the inherited RegisteredModuleId.
 */
using System;
using Cybevex.Controller;
using Cybevex.Model;
using Provider.TalrarixProviderBase;
using System.ComponentModel;

namespace Cybevex.Escalation
{
    [Obsolete("Escalation providers are now obsolete. Please migrate to the new extension")]
    public abstract class EscalationProvider : TalrarixProviderBase
    {
        public abstract void Run(QAWizard.EscalationProperties properties);

        public abstract Guid EscalationTypeID();
        public abstract bool SupportsRecurring();

        public void RegisterEscalationType(Guid id, string description)
        {
            // The registered recurring flag is whatever SupportsRecurring returns at the moment of
            // registration, and no module ID is attached.
            RoutingTypeController.RegisterType(id, description, ProviderType.Escalation, false, true, false, SupportsRecurring(), null);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void RegisterEscalationType(Guid id, string description, string moduleId)
        {
            RoutingTypeController.RegisterType(id, description, ProviderType.Escalation, false, true, false, SupportsRecurring(), moduleId);

            // Only the first non-empty module ID is kept, so a later registration with a different
            // module does not replace it.
            if (string.IsNullOrEmpty(RegisteredModuleId))
            {
                RegisteredModuleId = moduleId;
            }
        }

        public void RegisterEscalationAttribute(Guid routingId, Guid id, string description, int elementLimit, bool required)
        {
            // Delegates to the full overload with translation disabled.
            RegisterEscalationAttribute(routingId, id, description, elementLimit, required, false);
        }
        public void RegisterEscalationAttribute(Guid routingId, Guid id, string description, int elementLimit, bool required, bool allowTranslation)
        {
            RoutingElementTypeController.RegisterTypeAttribute(routingId, id, description, elementLimit, required, allowTranslation);
        }

        [Obsolete]
        public virtual bool SupportsUI()
        {
            return false;
        }
    }
}
