using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Run Action Button question.
    /// </summary>
    [Serializable()]
    public sealed class RunActionButtonQuestion : Question
    {
        /// <summary>
        /// Creates a new Run Action Button question.
        /// </summary>
        /// <param name="questionGuid">Object GUID</param>
        public RunActionButtonQuestion(Guid questionGuid) : base(questionGuid)
        {
            // Starts empty, but the setter allows null to be assigned later.
            Actions = new List<Action>();
        }

        /// <summary>
        /// Gets or sets the list of actions to run.
        /// </summary>
        public List<Action> Actions { get; set; }

        /// <summary>
        /// Returns the type for this question.
        /// </summary>
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            // Always RunActionButton, so code switching on the type id can cast safely.
            get { return QuestionType.QuestionTypeEnum.RunActionButton; }
        }

        /// <summary>
        /// A class to concatenate on the button class.
        /// </summary>
        public string ClassName { get; set; } = "";
    }
}
