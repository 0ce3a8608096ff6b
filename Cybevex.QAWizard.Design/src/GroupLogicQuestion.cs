using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// A Group Logic question can have sub questions and some sub questions can be conditional on selection of values.
    /// </summary>
    [Serializable]
    public sealed class GroupLogicQuestion : LogicQuestion
    {
        public DisplayDirection DisplayDirection { get; set; }
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.GroupLogic; }
        }
        public GroupLogicQuestion(Guid questionGuid) : base(questionGuid) { }

        /// <summary>
        /// Gives the copy a fresh guid and takes the next question id; answers are not copied here,
        /// only by Clone on the base class.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            var cloneQuestion = new GroupLogicQuestion(System.Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, (Question)cloneQuestion);
            cloneQuestion.DisplayDirection = DisplayDirection;
            // DefaultQuestionReference is set after the shared copy because the base helper knows
            // nothing of group logic fields.
            cloneQuestion.DefaultQuestionReference = DefaultQuestionReference;
            return cloneQuestion;
        }

        /// <summary>
        /// Gets or sets the default value for the question, this will cause
        /// sub questions to be visible or hidden depending upon selection
        /// </summary>
        /// <value> 
        /// The default value.
        /// </value>
        public override string DefaultValue
        {
            // An empty or null stored default is replaced by the all-zero guid string on first
            // read, so the getter writes to the base value as a side effect.
            get
            {
                if (string.IsNullOrEmpty(base.DefaultValue))
                {
                    base.DefaultValue = "00000000-0000-0000-0000-000000000000";
                }
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }

        public Guid DefaultQuestionReference { get; set; }

        /// <summary>
        /// Only the listed question types may act as parent of a group logic question; every other
        /// type, including rich text and simple logic, is refused.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            switch (parent.QuestionTypeID)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                case QuestionType.QuestionTypeEnum.GroupLogic:
                case QuestionType.QuestionTypeEnum.UserPrompt:
                case QuestionType.QuestionTypeEnum.Variable:
                case QuestionType.QuestionTypeEnum.Datasource:
                case QuestionType.QuestionTypeEnum.Label:
                case QuestionType.QuestionTypeEnum.Numeric:
                    return true;
                default:
                    return false;
            }
        }
    }

}
