using System;
using Cybevex.QAWizard.Design;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Answer that outputs the question's value, formatted when a format string is set.
    /// </summary>
    [Serializable()]
    public sealed class LabelAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="LabelAnswer" /> class.
        /// </summary>
        public LabelAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="LabelAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public LabelAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            object result = null;

            // Read failures are swallowed and give a null output.
            try
            {
                result = this.Question.Value;
            }
            catch
            { 
            }

            // Null or empty values are returned without formatting.
            if (formatOutput && !string.IsNullOrEmpty(AnswerModel.FormatString) && !string.IsNullOrEmpty(System.Convert.ToString(result)))
            {
                result = FormatData(result, AnswerModel.FormatString);
            }

            return result;
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            LabelAnswer answer = new LabelAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }
    }
}
