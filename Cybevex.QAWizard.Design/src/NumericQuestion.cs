/*
 * Numeric question with bounds, a step and a width; it accepts any parent. A new question allows 0
 * to 100 in steps of 1, with width 0. Cloning uses a new Guid, runs the base CloneWithoutAnswers,
 * then copies the four numeric settings.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class NumericQuestion : Question
    {
        public NumericQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            MaximumValue = 100;
            Increment = 1;
        }

        public decimal MinimumValue { get; set; }

        public decimal MaximumValue { get; set; }

        public int Increment { get; set; }

        public int Width { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Numeric; }
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            NumericQuestion question = new NumericQuestion(System.Guid.NewGuid());
            // The numeric settings are assigned after the base clone, so the copy ends up with
            // this question's values.
            CloneWithoutAnswers(ref nextQuestionId, question);
            question.MinimumValue = this.MinimumValue;
            question.MaximumValue = this.MaximumValue;
            question.Width = this.Width;
            question.Increment = Increment;
            return question;
        }

        public override bool IsValidParent(Question parent)
        {
            return true;
        }
    }
}
