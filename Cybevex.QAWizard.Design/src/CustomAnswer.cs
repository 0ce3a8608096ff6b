/*
 * Answer for a custom question that records an output type id. Clone copies OutputTypeId, forces
 * saving by id, then hands the new object to the base Clone.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class CustomAnswer : Answer
    {
        public Guid OutputTypeId { get; set; }

        public override Answer Clone()
        {
            CustomAnswer result = new CustomAnswer();
            result.SaveToAnswerFileBy = SaveAnswerByEnum.SaveById;
            result.OutputTypeId = OutputTypeId;
            return base.Clone(result);
        }

        public CustomQuestion CustomQuestion
        {
            get
            {
                // The cast throws InvalidCastException if Question holds another question type;
                // null passes through as null.
                return (CustomQuestion)Question;
            }

            set
            {
                Question = value;
            }
        }
    }
}
