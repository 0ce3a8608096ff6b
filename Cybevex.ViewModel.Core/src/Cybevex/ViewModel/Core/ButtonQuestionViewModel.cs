/*
 * Wraps a button question. It exposes the question's design model and a selected state stored as
 * text in the question's value, plus a helper that pads short hex colour strings.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class ButtonQuestionViewModel : QuestionViewModel<ButtonQuestion>
    {
        public QAWizard.Design.ButtonQuestion ButtonQuestionModel
        {
            get
            {
                return (QAWizard.Design.ButtonQuestion)Question.QuestionModel;
            }
        }

        public bool IsSelected
        {
            get
            {
                // The setter writes bool.ToString, which gives "True" or "False", so this exact
                // comparison round-trips. A null value reads as not selected.
                return Question.Value != null && Question.Value.ToString() == "True";
            }
            set
            {
                Question.Value = value.ToString();
            }
        }

        public ButtonQuestionViewModel(ButtonQuestion model) : base(model)
        { }

        public string FormatHexColour(string colour)
        {
            // For example, "#AB" becomes "#0000AB" and "#ABCD" becomes "#00ABCD". Other lengths
            // pass through unchanged, and a null colour throws.
            if (colour.Length == 3)
            {
                colour = "#0000" + colour.Substring(1);
            }
            else if (colour.Length == 5)
            {
                colour = "#00" + colour.Substring(1);
            }
            return colour;
        }
    }
}
