/*
 * Settings for a temporary save. They cover how an access code is generated, an optional question
 * and answer reference, and help, email, resume, reassign and recipient texts. IsEnabled decides
 * from the generation mode whether the feature is on.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class TemporarysUserSave
    {
        public AccessCodeGeneration AccessCodeGeneration { get; set; }

        private Guid m_AccessCodeGenerationQuestion = Guid.Empty;
        public Guid AccessCodeGenerationQuestion
        {
            get { return m_AccessCodeGenerationQuestion; }
            set { m_AccessCodeGenerationQuestion = value; }
        }

        private Guid m_AccessCodeGenerationAnswer = Guid.Empty;
        public Guid AccessCodeGenerationAnswer 
        { 
            get { return m_AccessCodeGenerationAnswer; }
            set { m_AccessCodeGenerationAnswer = value; }
        }
        public string HelpText { get; set; }

        public string EmailTo { get; set; }

        public string EmailSubject { get; set; }

        public string EmailBody { get; set; }

        public string ResumeText { get; set; }

        public string ReassignText { get; set; }

        public string RecipientName { get; set; }


        /// <summary>
        /// Auto is always on and None is always off. QuestionReference is on only once a question
        /// Guid other than Guid.Empty is set. Any other mode returns false, and the answer
        /// reference plays no part.
        /// </summary>
        public bool IsEnabled()
        {
            if (this.AccessCodeGeneration == AccessCodeGeneration.None)
            {
                return false;
            }
            if (this.AccessCodeGeneration == AccessCodeGeneration.QuestionReference)
            {
                if (this.AccessCodeGenerationQuestion != Guid.Empty) {
                    return true;
                }
            }
            else if (this.AccessCodeGeneration == AccessCodeGeneration.Auto)
            {
                return true;
            }
            return false;
        }
    }
}
