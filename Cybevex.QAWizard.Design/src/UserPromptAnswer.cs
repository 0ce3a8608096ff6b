/*
 * Answer of a user prompt question. Clone forces saving by id before the base Clone, and
 * UserPromptQuestion reads and writes the base Question typed as a user prompt question.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class UserPromptAnswer : Answer
    {
        public override Answer Clone()
        {
            UserPromptAnswer result = new UserPromptAnswer();
            result.SaveToAnswerFileBy = SaveAnswerByEnum.SaveById;
            return base.Clone(result);
        }

        public UserPromptQuestion UserPromptQuestion
        {
            get
            {
                return (UserPromptQuestion)Question;
            }

            set
            {
                Question = value;
            }
        }
    }
}
