/*
 * Holds the chart settings for a chart question, which is not a display question type, and clones
 * them along with the base question data when the question is copied.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Creates a chart based on data provided
    /// </summary>
    [Serializable]
    public sealed class ChartQuestion : Question
    {
        public ChartProperties Chart { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.Chart;
            }
        }

        public ChartQuestion(Guid questionGuid)
            : base(questionGuid)
        {
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            ChartQuestion result = new ChartQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, result);

            // A null Chart stays null on the copy; otherwise the copy is given the result of
            // Chart.Clone() rather than this question's reference.
            if (Chart != null)
            {
                result.Chart = Chart.Clone();
            }

            return result;
        }

        public override bool IsDisplayQuestionType
        {
            get
            {
                return (false);
            }
        }
    }
}
