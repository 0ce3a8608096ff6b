/*
 * Logic answer inside a group question that also carries display text and a default selection,
 * given by a flag plus question and answer references. Clone copies these values and forces saving
 * by id. It then passes the result to LogicAnswer's Clone step, which adds the tag value and hide
 * flag before the Answer base runs.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class GroupLogicAnswer : LogicAnswer
    {
        private string m_DisplayText;
        private bool _isDefaultSelected;
        private Guid _defaultQuestionReference;
        private Guid _defaultAnswerReference;

        public GroupLogicAnswer()
        {
        }

        public bool IsDefaultSelected
        {
            get { return _isDefaultSelected; }
            set { _isDefaultSelected = value; }
        }

        public Guid DefaultQuestionReference
        {
            get { return _defaultQuestionReference; }
            set { _defaultQuestionReference = value; }
        }

        public Guid DefaultAnswerReference
        {
            get { return _defaultAnswerReference; }
            set { _defaultAnswerReference = value; }
        }

        public string DisplayText
        {
            get
            {
                // Null and empty both read as "", so callers never get null.
                if (string.IsNullOrEmpty(m_DisplayText))
                {
                    return "";
                }
                return m_DisplayText;
            }
            set
            {
                if (value == Name)
                {
                    m_DisplayText = Name;
                }
                else
                {
                    m_DisplayText = value;
                }
            }
        }

        public override Answer Clone()
        {
            GroupLogicAnswer result = new GroupLogicAnswer();
            // Goes through the setter; a null source value arrives as "" because the getter
            // already converted it.
            result.DisplayText = DisplayText;
            result.IsDefaultSelected = IsDefaultSelected;
            result.DefaultQuestionReference = DefaultQuestionReference;
            result.DefaultAnswerReference = DefaultAnswerReference;
            result.SaveToAnswerFileBy = SaveAnswerByEnum.SaveById;
            return base.Clone(result);
        }

        public GroupLogicQuestion GroupLogicQuestion
        {
            get
            {
                // The cast throws InvalidCastException if Question holds any other question type;
                // null passes through.
                return (GroupLogicQuestion)Question;
            }

            set
            {
                Question = value;
            }
        }
    }
}
