/*
 * Defines a logic question type that reports itself as SimpleLogic, accepts any parent and adds no
 * settings of its own. Its clone only runs the shared base copy on a new instance.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Simple logic question
    /// </summary>
    [Serializable]
    public sealed class SimpleLogicQuestion : LogicQuestion
    {
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.SimpleLogic; }
        }

        public SimpleLogicQuestion(Guid questionGuid) : base (questionGuid) { }

        /// <summary>
        /// This overrides the base type, which refuses every parent, so this type can be placed
        /// under any question.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            return true;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            SimpleLogicQuestion cloneQuestion = new SimpleLogicQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            return cloneQuestion;
        }
    }
}
