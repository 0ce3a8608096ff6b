/*
 * Validator question holding a validation rule; it accepts no parent. Each new one gets a fresh
 * rule and no text position. Cloning runs the base CloneWithoutAnswers, then replaces the copy's
 * fresh rule with a clone of this question's rule.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class ValidationQuestion : Question
    {
        public ValidationQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        private void Init()
        {
            this.ValidationRule = new ValidationRule();
            this.TextPosition = TextPosition.None;
        }

        public ValidationRule ValidationRule { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Validator; }
        }

        public override bool IsValidParent(Question parent)
        {
            return false;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            ValidationQuestion question = new ValidationQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, question);
            // ValidationRule must be non-null here; a null rule throws NullReferenceException.
            question.ValidationRule = (ValidationRule)this.ValidationRule.Clone();
            return question;
        }
    }
}
