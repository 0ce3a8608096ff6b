using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// A logic question adds extra functionality to its child questions.
    /// </summary>
    [Serializable]
    public abstract class LogicQuestion : Question
    {
        /// <summary>
        /// Adds no members; it only groups the logic question kinds under one base type.
        /// </summary>
        public LogicQuestion(Guid questionGuid) 
            : base (questionGuid)
        {
        }
    }

}
