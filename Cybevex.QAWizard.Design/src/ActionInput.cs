using Cybevex.Model;
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ActionInput : RoutingOption
    {
        /// <summary>
        /// Inputs nested under this one, as the action declares them.
        /// </summary>
        public RoutingOptionCollection ChildInputs { get; set; }

        /// <summary>
        /// Returns an ActionInput rather than a base RoutingOption, so cloned actions keep the
        /// input type.
        /// </summary>
        public override Cybevex.Model.RoutingOption Clone()
        {
            ActionInput clone = new ActionInput();
            CloneInternal(clone);
            return clone;
        }
    }
}
