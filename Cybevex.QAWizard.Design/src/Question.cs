/*
 * Holds the design-time model of a basic question together with the base behaviour that the
 * specialised question types override. It keeps the layout, display and answer-file settings, the
 * rule conditions, the answer list and a validation list that is created on first use. Cloning
 * runs in two stages: the virtual CloneWithoutAnswers builds the right subclass and passes it to
 * the internal copy routine, which copies the shared settings and takes the next question ID.
 * Clone then copies the answers with new answer IDs and, if asked, adds the clone to a page. Two
 * helpers convert row and file-name keywords in the question text to and from their localised
 * forms.
 */
using System;
using System.Linq;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design.Resources;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Basic text prompt question.
    /// </summary>
    [Serializable]
    public class Question : ILayoutNode
    {
        /// <summary>
        /// Stays null until Validations is first read, so that questions without rules carry no
        /// list.
        /// </summary>
        private Validations m_Validations;

        public int ID { get; set; }
        public Guid QuestionGuid { get; set; }
        public string Text { get; set; }

        /// <summary>
        /// Per-question summary settings; null keeps the form-level settings.
        /// </summary>
        public Summary.QuestionSummarySettings Summary { get; set; }
        /// <summary>
        /// Created in InitBase with this question set as its parent, and has a private setter, so
        /// callers only change its contents.
        /// </summary>
        public Answers Answers { get; private set; }
        public MandatoryType Mandatory { get; set; }
        public string HelpText { get; set; }
        public bool AllowComments { get; set; }
        public QuestionDisplayType DisplayType { get; set; }
        public Page Page { get; set; }
        public Cybevex.Model.SelectionType SelectionType { get; set; }
        public TextPosition TextPosition { get; set; }
        public string CssStyle { get; set; }
        public WidthType WidthType { get; set; }
        public int LeftQuestionWidth { get; set; }
        public bool Visibility { get; set; }
        public virtual QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.None;
            }
        }
        public bool SaveToAnswerFile { get; set; }
        public string SaveToAnswerFileLabel { get; set; }
        public string Watermark { get; set; }
        public Guid RepeatParent { get; set; }

        /// <summary>
        /// Gets or sets the default value.
        /// </summary>
        /// <value> 
        /// The default value.
        /// </value>
        public virtual string DefaultValue { get; set; }

        public Condition ActiveConditions { get; set; }
        public Condition VisibleConditions { get; set; }
        public Condition EditableConditions { get; set; }
        public Condition MandatoryConditions { get; set; }

        /// <summary>
        /// The question ID is taken before any answer ID. With nextQuestionId 10, nextAnswerId 5
        /// and two answers, the clone gets ID 10, its answers get 5 and 6, and the counters end at
        /// 11 and 7.
        /// </summary>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            Question cloneQuestion = CloneWithoutAnswers(ref nextQuestionId);
            
            foreach (Answer answer in Answers)
            {
                Answer copyAnswer = answer.Clone();
                copyAnswer.ID = nextAnswerId;
                nextAnswerId++;
                cloneQuestion.Answers.Add(copyAnswer);
                // Guid.ToString() gives the lowercase hyphenated form, so this only matches when
                // DefaultValue is stored in that exact form.
                if (answer.AnswerGuid.ToString() == DefaultValue)
                {
                    // Points the clone's default at the copied answer's GUID rather than the
                    // source answer's GUID.
                    cloneQuestion.DefaultValue = copyAnswer.AnswerGuid.ToString();
                }
            }
            
            // Without a page the clone is only returned, and its Page is left as the new instance
            // has it.
            if (addQuestionsToPage != null)
            {
                addQuestionsToPage.Questions.Add(cloneQuestion);
            }

            return cloneQuestion;
        }

        /// <summary>
        /// Subclasses override this to build their own type and then copy their extra settings. All
        /// of them call the internal overload below for the shared fields.
        /// </summary>
        public virtual Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            Question cloneQuestion = new Question(System.Guid.NewGuid());
            return CloneWithoutAnswers(ref nextQuestionId, cloneQuestion);
        }

        /// <summary>
        /// Copies the settings shared by all question types into result. It leaves result's own
        /// QuestionGuid, Page and Answers alone, gives result the next question ID and advances the
        /// counter by one.
        /// </summary>
        internal Question CloneWithoutAnswers(ref int nextQuestionId, Question result)
        {
            result.Text = Text;
            result.Mandatory = Mandatory;
            result.HelpText = HelpText;
            result.AllowComments = AllowComments;
            result.DisplayType = DisplayType;
            result.TextPosition = TextPosition;
            result.CssStyle = CssStyle;
            result.WidthType = WidthType;
            result.LeftQuestionWidth = LeftQuestionWidth;
            // Goes through the virtual setter, so a subclass that overrides DefaultValue sees this
            // assignment.
            result.DefaultValue = DefaultValue;
            result.SelectionType = SelectionType;
            result.Visibility = Visibility;
            result.SaveToAnswerFile = SaveToAnswerFile;
            result.SaveToAnswerFileLabel = SaveToAnswerFileLabel;
            result.RepeatParent = RepeatParent;
            result.Watermark = Watermark;

            // Each condition is copied with Clone, so editing the clone's conditions does not
            // touch the source. Null conditions stay unset on the clone.
            if (ActiveConditions != null)
            {
                result.ActiveConditions = (Condition)ActiveConditions.Clone();
            }
            if (VisibleConditions != null)
            {
                result.VisibleConditions = (Condition)VisibleConditions.Clone();
            }
            if (EditableConditions != null)
            {
                result.EditableConditions = (Condition)EditableConditions.Clone();
            }
            if (MandatoryConditions != null)
            {
                result.MandatoryConditions = (Condition)MandatoryConditions.Clone();
            }

            // Checking HasValidationRules first keeps the source from creating an empty list just
            // by being read.
            if (HasValidationRules)
            {
                foreach (ValidationRule rule in Validations)
                {
                    result.Validations.Add((ValidationRule)rule.Clone());
                }
            }

            result.ID = nextQuestionId;
            nextQuestionId++;
            return result;
        }

        /// <summary>
        /// Sets the defaults shared by the public constructors: visible, an empty default and help
        /// text, single selection and a left width of 150 pixels.
        /// </summary>
        private void InitBase()
        {
            Visibility = true;
            DefaultValue = "";
            HelpText = "";
            AllowComments = false;
            Answers = new Answers
                                    {
                                        ParentQuestion = this
                                    };
            SelectionType = Cybevex.Model.SelectionType.Single;
            SaveToAnswerFileLabel = "";
            LeftQuestionWidth = 150;
            WidthType = WidthType.Pixel;
        }

        public Question(Guid questionGuid)
        {
            QuestionGuid = questionGuid;
            InitBase();
        }

        public Question(Guid questionGuid, string questionText)
        {
            QuestionGuid = questionGuid;
            InitBase();
            Text = questionText;
        }

        /// <summary>
        /// Only sets the four basic defaults and does not run InitBase, so Answers, SelectionType
        /// and the width settings keep their type defaults.
        /// </summary>
        internal Question()
        {
            Visibility = true;
            DefaultValue = "";
            HelpText = "";
            AllowComments = false;
        }

        #region ILayoutNode
        Guid ILayoutNode.ObjectId 
        { 
            get 
            {
                return QuestionGuid;
            }
            set
            {
                QuestionGuid = value;
            }
        }
        /// <summary>
        /// Shows the localised "none" text for a question whose GUID is empty, and shows its Text
        /// otherwise.
        /// </summary>
        public string NodeText 
        { 
            get 
            {
                if (QuestionGuid == System.Guid.Empty)
                {
                    return Strings.None;
                }

                return Text;
            }
        }

        /// <summary>
        /// Reads the stored keywords in their localised form and stores edited text back in keyword
        /// form, using the two helpers below.
        /// </summary>
        public string TranslatedText
        {
            get
            {
                return KeywordValueToTranslation(Text);
            }
            set
            {
                Text = TranslationToKeywordValue(value);
            }
        }

        public Guid NodeValue
        {
            get
            {
                return QuestionGuid;
            }
        }
        #endregion

        /// <summary>
        /// Built on first read, so reading this property always returns a list and never null.
        /// </summary>
        public Validations Validations
        {
            get
            {
                if (m_Validations == null)
                {
                    m_Validations = new Validations();
                }

                return m_Validations;
            }
        }

        /// <summary>
        /// The base type accepts no parent. Each subclass decides for itself which parents it
        /// accepts.
        /// </summary>
        public virtual bool IsValidParent(Question parent)
        {
            return false;
        }

        public virtual bool IsDisplayQuestionType
        {
            get { return true; }
        }

        /// <summary>
        /// An empty GUID always gives null, without a search. Otherwise the first answer with a
        /// matching GUID is returned, or null if none matches.
        /// </summary>
        public Answer FindAnswer(Guid answerGuid)
        {
            if (answerGuid == System.Guid.Empty)
            {
                return null;
            }
            
            return Answers.FirstOrDefault(an => an.AnswerGuid == answerGuid);
        }

        public bool HasValidationRules
        {
            get
            {
                return m_Validations != null && m_Validations.Count > 0;
            }
        }

        /// <summary>
        /// Only compares against this question's own GUID, so a plain question counts as its own
        /// child and has no others. An empty GUID never matches.
        /// </summary>
        public bool HasChild(Guid childGuid)
        {
            if (childGuid == Guid.Empty)
            {
                return false;
            }

            return QuestionGuid == childGuid;
        }

        /// <summary>
        /// Replaces each keyword suffix, ending in a closing bracket, with the localised word. For
        /// example, "[Table.rowcount]" becomes "[Table." followed by Strings.RowCount and "]". The
        /// matching is case-sensitive, and null input returns null.
        /// </summary>
        public string KeywordValueToTranslation(string keywordValue)
        {
            if (keywordValue == null)
            {
                return null;
            }

            return keywordValue.Replace("rowcount]", Strings.RowCount + "]")
                        .Replace("rownumber]", Strings.RowNumber + "]")
                        .Replace("rowid]", Strings.RowId + "]")
                        .Replace(".FileName]", "." + Strings.FileNameWithoutBlanks + "]");
        }

        /// <summary>
        /// Does the reverse of KeywordValueToTranslation and ignores case, so localised words typed
        /// in any case turn back into the fixed lowercase keywords. The ".FileName" form keeps its
        /// own casing.
        /// </summary>
        public string TranslationToKeywordValue(string translation)
        {
            return translation.ReplaceIgnoreCase(Strings.RowCount + "]", "rowcount]")
                .ReplaceIgnoreCase(Strings.RowNumber + "]", "rownumber]")
                .ReplaceIgnoreCase(Strings.RowId + "]", "rowid]")
                .ReplaceIgnoreCase("." + Strings.FileNameWithoutBlanks + "]", ".FileName]");
        }
    }
}
