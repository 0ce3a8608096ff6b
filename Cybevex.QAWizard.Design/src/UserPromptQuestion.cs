/*
 * Defines a free-text question with length, size, validation, alignment, currency and date
 * options. It reports itself as UserPrompt and accepts any parent. Its clone copies the base
 * fields and then every setting declared here.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// User prompt text question.
    /// </summary>
    [Serializable]
    public sealed class UserPromptQuestion : Question
    {
        public int MaxLength { get; set; }
        public int TextRows { get; set; }
        public int TextBoxWidth { get; set; }
        public ValidationType ValidationType { get; set; }
        public bool IsRightAligned { get; set; }
        public byte DecimalPlaces { get; set; }
        public string CurrencyCode { get; set; }
        public string CurrencySymbol { get; set; }
        public int CurrencyPositivePattern { get; set; }
        public int CurrencyNegativePattern { get; set; }
        public bool WeekdaysOnly { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.UserPrompt; }
        }

        /// <summary>
        /// The base constructor has already run InitBase when these defaults are set. MaxLength,
        /// TextRows, TextBoxWidth and WeekdaysOnly keep their type defaults.
        /// </summary>
        public UserPromptQuestion(Guid questionGuid) : base(questionGuid) 
        {
            DecimalPlaces = 2;
            // CurrencyCode and CurrencySymbol both start as the same "$" string.
            CurrencyCode = "$";
            CurrencySymbol = "$";
            CurrencyPositivePattern = 0;
            CurrencyNegativePattern = 1;
        }

        /// <summary>
        /// The clone gets a new GUID and the next question ID from the base copy. The currency
        /// fields it then copies override the constructor's defaults on the clone.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            UserPromptQuestion cloneQuestion = new UserPromptQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            cloneQuestion.MaxLength = MaxLength;
            cloneQuestion.TextRows = TextRows;
            cloneQuestion.TextBoxWidth = TextBoxWidth;
            cloneQuestion.ValidationType = ValidationType;
            cloneQuestion.IsRightAligned = IsRightAligned;
            cloneQuestion.DecimalPlaces = DecimalPlaces;
            cloneQuestion.CurrencyCode = CurrencyCode;
            cloneQuestion.CurrencySymbol = CurrencySymbol;
            cloneQuestion.CurrencyPositivePattern = CurrencyPositivePattern;
            cloneQuestion.CurrencyNegativePattern = CurrencyNegativePattern;
            cloneQuestion.WeekdaysOnly = WeekdaysOnly;
                        
            return cloneQuestion;
        }

        /// <summary>
        /// This overrides the base type, so a user prompt is accepted under any question.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            return true;
        }
    }

}
