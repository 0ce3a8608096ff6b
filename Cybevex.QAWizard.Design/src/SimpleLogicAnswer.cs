/*
 * Logic answer whose Clone forces saving by id, then copies the tag value, hide flag and base
 * state through LogicAnswer.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class SimpleLogicAnswer : LogicAnswer
    {
        public override Answer Clone()
        {
            SimpleLogicAnswer result = new SimpleLogicAnswer();
            result.SaveToAnswerFileBy = SaveAnswerByEnum.SaveById;
            return base.Clone(result);
        }
    }
}
