/*
 * A LogicQuestion subtype with no state of its own; Clone creates a fresh AutoLogicQuestion and
 * hands it to the inherited Clone helper, so the copy keeps this concrete type instead of becoming
 * a plain LogicQuestion.
 */
using System;

using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class AutoLogicQuestion : LogicQuestion
    {
        public AutoLogicQuestion()
        {
        }

        public AutoLogicQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            AutoLogicQuestion newQuestion = new AutoLogicQuestion();

            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            
            return newQuestion;
        }        
    }
}
