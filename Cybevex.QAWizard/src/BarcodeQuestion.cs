/*
 * A Question subtype that adds no data; Clone builds a fresh BarcodeQuestion and passes it to the
 * inherited Clone helper, so copies made for repeats or fragments stay BarcodeQuestion instances.
 */
using System;

using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class BarcodeQuestion : Question
    {
        public BarcodeQuestion()
        {
        }

        public BarcodeQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            BarcodeQuestion newQuestion = new BarcodeQuestion();

            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            
            return newQuestion;
        }
    }
}
