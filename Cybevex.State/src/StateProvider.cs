/*
 * Abstract base for the older state providers that LegacyState wraps: subclasses implement the
 * hooks it calls for answer file saving, page changes, save handling and custom UI. The two helper
 * methods register routing types and their attributes with the controllers under the State
 * provider type.
 */
using System;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Provider.TalrarixProviderBase;

namespace Cybevex.State
{
    [Obsolete("State providers are now obsolete. Please migrate to the new extension")]
    public abstract class StateProvider : TalrarixProviderBase
    {

        public abstract void AnswerFileSaving(Guid userGuid, string answerFile, WizardSession wizard);
        /// <summary>
        /// Defaults to false, in which case LegacyState passes a null answer file to ChangingPage.
        /// </summary>
        public virtual bool RequiresAnswerFile
        {
            get { return false; }
        }
        public abstract bool UseStandardSave(WizardSession wizard);
        public abstract void ChangingPage(Guid userGuid, string answerFile, WizardSession wizard, PageChangeArguments direction);
        /// <summary>
        /// The returned control is rendered by LegacyState.WriteHtml.
        /// </summary>
        public abstract System.Web.UI.WebControls.WebControl CustomUI(Guid userGuid, WizardSession wizard); 

        public void RegisterRoutingType(Guid id, string description)
        {
            RoutingTypeController.RegisterType(id, description, ProviderType.State);
        }

        public void RegisterRoutingTypeAttribute(Guid routingTypeId, Guid id, string description, int elementLimit, bool required)
        {
            // Registers an attribute under an existing routing type, passing its element limit and
            // required flag through unchanged.
            RoutingElementTypeController.RegisterTypeAttribute(routingTypeId, id, description, elementLimit, required, false);
        }
    }
}
