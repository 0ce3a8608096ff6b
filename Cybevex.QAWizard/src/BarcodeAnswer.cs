using System;
using Cybevex.QAWizard.Design;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Answer that outputs the question's raw value, formatted only when a format string is set.
    /// </summary>
    [Serializable()]
    public sealed class BarcodeAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="BarcodeAnswer" /> class.
        /// </summary>
        public BarcodeAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="BarcodeAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public BarcodeAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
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

            // Any exception while reading the question value is swallowed, and the output is then
            // null.
            try
            {
                result = base.Question.Value;
            }
            catch
            { 
            }

            // Formatting is skipped for null or empty values, so blanks never reach FormatData.
            if (formatOutput && !string.IsNullOrEmpty(AnswerModel.FormatString) && !string.IsNullOrEmpty(System.Convert.ToString(result)))
            {
                result = FormatData(result, AnswerModel.FormatString);
            }

            return result;
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            BarcodeAnswer answer = new BarcodeAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }
    }
}
