/*
 * Label answer whose Clone leaves the save mode as a new instance has it.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class LabelAnswer : Answer
    {
        public override Answer Clone()
        {
            LabelAnswer result = new LabelAnswer();
            return base.Clone(result);
        }
    }
}
