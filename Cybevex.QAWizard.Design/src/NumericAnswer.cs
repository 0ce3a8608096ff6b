/*
 * Answer of a numeric question. Clone forces saving by id before the base Clone, and
 * NumericQuestion casts the stored Question to the numeric type.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class NumericAnswer : Answer
    {
        public override Answer Clone()
        {
            NumericAnswer result = new NumericAnswer();
            result.SaveToAnswerFileBy = SaveAnswerByEnum.SaveById;
            return base.Clone(result);
        }

        public NumericQuestion NumericQuestion
        {
            get
            {
                return (NumericQuestion)Question;
            }

            set
            {
                Question = value;
            }
        }
    }
}
