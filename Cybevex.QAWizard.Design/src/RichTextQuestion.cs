/*
 * Defines a multi-line text question with a row count and a set of editor feature switches. It
 * reports itself as RichText, starts with 20 text rows and accepts no parent. Its clone gets the
 * base copy and then all of its own settings.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Mutli line question that can optionally be configured as a rich text box
    /// </summary>
    [Serializable]
    public sealed class RichTextQuestion : Question
    {
        public int TextRows { get; set; }
        public bool ShowBullets { get; set; }
        public bool ShowCopyAndPaste { get; set; }
        public bool ShowHyperlink { get; set; }
        public bool ShowSpellCheck { get; set; }
        public bool ShowStyles { get; set; }
        public bool ShowTables { get; set; }
        public bool ShowProtectedFields { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.RichText; }
        }
        
        public RichTextQuestion(Guid questionGuid) : base (questionGuid)
        {
            Init();
        }

        private void Init()
        {
            // Every new instance starts at 20 rows, and a clone's rows are then replaced with the
            // source's count.
            TextRows = 20;
        }

        /// <summary>
        /// The base copy runs first and takes the next question ID. Only then are this type's own
        /// fields copied onto the clone.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            RichTextQuestion cloneQuestion = new RichTextQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            cloneQuestion.TextRows = TextRows;
            cloneQuestion.ShowBullets = ShowBullets;
            cloneQuestion.ShowCopyAndPaste = ShowCopyAndPaste;
            cloneQuestion.ShowHyperlink = ShowHyperlink;
            cloneQuestion.ShowSpellCheck = ShowSpellCheck;
            cloneQuestion.ShowStyles = ShowStyles;
            cloneQuestion.ShowTables = ShowTables;
            cloneQuestion.ShowProtectedFields = ShowProtectedFields;
            return cloneQuestion;
        }

        /// <summary>
        /// This gives the same answer as the base type for every parent, so a rich text question is
        /// never accepted as a child.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            return false;
        }
    }

}
