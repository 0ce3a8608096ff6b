/*
 * A question with no state of its own that is never shown as optional. Clone builds a fresh
 * SummaryQuestion and lets the base class copy the rest.
 */
using System;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class SummaryQuestion : Question
    {
        public SummaryQuestion()
            : base()
        { }

        public SummaryQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }

        /// <summary>
        /// All arguments pass straight through to the base Clone overload, which fills in the new
        /// instance.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            var cloned = new SummaryQuestion();
            Clone(cloned, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return cloned;
        }

        public override bool IsOptionalShowing
        {
            get { return false; }
        }
    }
}
