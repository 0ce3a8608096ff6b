/*
 * Binds a yes/no question to two complementary boolean flags, and defines a simple text and value
 * pair type.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class ComboBoxItem
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }

    public class SimpleLogicQuestionViewModel : QuestionViewModel<SimpleLogicQuestion>
    {
        public bool YesSelected
        {
            get
            {
                // Yes holds only when the value's string form is exactly "True", as for a stored
                // true; NoSelected is its complement, so setting No to true stores false.
                return (Question.Value.ToString() == bool.TrueString);
            }
            set
            {
                Question.Value = value;
            }
        }

        public bool NoSelected
        {
            get
            {
                return (Question.Value.ToString() != bool.TrueString);
            }
            set
            {
                Question.Value = !value;
            }
        }

        public SimpleLogicQuestionViewModel(SimpleLogicQuestion model)
            : base(model)
        {
        }
    }
}
