using Cybevex.QAWizard.Design.Summary;
using System;


namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// A summary question.
    /// </summary>
    [Serializable()]
    public sealed class SummaryQuestion : Question
    {
        #region Constructors
        /// <summary>
        /// Creates a new Summary question.
        /// </summary>
        /// <param name="questionGuid">Object GUID</param>
        public SummaryQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            // Summary questions default to showing no question text, overriding whatever position
            // the base constructor set.
            this.TextPosition = TextPosition.None;
            // Settings has no setter, so this is the only place the instance is created; callers
            // change its properties rather than replace it.
            Settings = new FormSummarySettings();
        }
        #endregion

        #region Member Variables

        /// <summary>
        /// Gets the form summary settings.
        /// </summary>
        public FormSummarySettings Settings { get; }

        /// <summary>
        /// Returns the type for this question.
        /// </summary>
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                // Always Summary, so code switching on the type id can treat this object as a
                // SummaryQuestion.
                return QuestionType.QuestionTypeEnum.Summary;
            }
        }

        #endregion
    }
}
