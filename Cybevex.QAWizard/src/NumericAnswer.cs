using System;
using Cybevex.QAWizard.Design;
using Cybevex.Common.Extensions;
using System.Globalization;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Answer for numeric questions; the numeric question handles saving to text.
    /// </summary>
    [Serializable()]
    public sealed class NumericAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="NumericAnswer" /> class.
        /// </summary>
        public NumericAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="NumericAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public NumericAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets the numeric question.
        /// </summary>
        public NumericQuestion NumericQuestion
        {
            get
            {
                return (NumericQuestion)base.Question;
            }
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            object result;

            // Read failures are swallowed and give a null output.
            try
            {
                result = this.Question.Value;
            }
            catch
            {
                result = null;
            }

            if (formatOutput && result != null && !string.IsNullOrEmpty(AnswerModel.FormatString))
            {
                // The empty string that stands for "no number" is returned without formatting.
                if (!(result is string) || (string)result != string.Empty)
                {
                    result = FormatData(result, AnswerModel.FormatString);
                }
            }

            return result;
        }

        internal override string GetValueAsString(bool includeDefaults)
        {
            return NumericQuestion.GetValueAsString(includeDefaults);
        }

        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
            object text = this.Question.Value;

            // An empty saved value clears the question by setting it to the empty string.
            if (string.IsNullOrEmpty(value))
            {
                this.Question.Value = string.Empty;
            }
            else
            {
                // Parsed with the invariant culture to match how the value was saved. Text that is
                // not a number throws.
                this.Question.Value = decimal.Parse(value, CultureInfo.InvariantCulture.NumberFormat);
            }
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            NumericAnswer answer = new NumericAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }

    }
}
