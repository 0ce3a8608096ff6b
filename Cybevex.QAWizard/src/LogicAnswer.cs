using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Common base for logic answers; it adds no behaviour of its own.
    /// </summary>
    [Serializable()]
    public abstract class LogicAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="LogicAnswer" /> class.
        /// </summary>
        public LogicAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="LogicAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public LogicAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }
    }
}
