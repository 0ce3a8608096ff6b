/*
 * Defines a display-only question type that reports itself as Label and sets its text position to
 * None when it is built. It accepts any parent, and its clone gets a new GUID and the next
 * question ID through the shared base copy.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// This is a display only question
    /// </summary>
    [Serializable]
    public sealed class LabelQuestion : Question
    {
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Label; }
        }

        public LabelQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        private void Init()
        {
            // Runs after the base constructor's InitBase, so this value holds for every newly
            // built label, including clones before the base copy overwrites it with the source's
            // own setting.
            TextPosition = TextPosition.None;
        }

        public override bool IsValidParent(Question parent)
        {
            return true;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            LabelQuestion cloneQuestion = new LabelQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            return cloneQuestion;
        }
    }

}
