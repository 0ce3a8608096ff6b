/*
 * Defines a question type that reports itself as Variable and is flagged as a non-display type. It
 * accepts any parent, and its clone only runs the shared base copy.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// This is a bound variable question that is not displayed to the user.
    /// </summary>
    [Serializable]
    public sealed class VariableQuestion : Question
    {
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Variable; }
        }

        public VariableQuestion(Guid questionGuid) : base(questionGuid) { }

        public override bool IsValidParent(Question parent)
        {
            return true;
        }

        /// <summary>
        /// This is the only override of this flag shown, and it turns off the base type's default
        /// of true.
        /// </summary>
        public override bool IsDisplayQuestionType
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// The clone has no settings of its own to copy, so after the base copy it differs from the
        /// source only by its new GUID and ID.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            VariableQuestion cloneQuestion = new VariableQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            return cloneQuestion;
        }
    }

}
