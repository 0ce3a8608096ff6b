using System;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Logic answer whose saved string is stored on the question as a boolean.
    /// </summary>
    [Serializable()]
    public sealed class SimpleLogicAnswer : LogicAnswer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="SimpleLogicAnswer" /> class.
        /// </summary>
        public SimpleLogicAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="SimpleLogicAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public SimpleLogicAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
            // A null or empty saved value restores as false rather than being parsed.
            if (string.IsNullOrEmpty(value))
            {
                Question.Value = false;
            }
            else
            {
                Question.Value = GeneralFunctions.ToBool(value);
            }
        }

        /// <summary>
        /// Creates a deep copy of the current object.
        /// </summary> 
        /// <param name="layoutRepeatParent">Parent layout row to Clone</param>
        /// <param name="parentQuestion">New Parent Question</param>
        /// <returns>Clone of the answer.</returns>
        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            SimpleLogicAnswer answer = new SimpleLogicAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }
    }
}
