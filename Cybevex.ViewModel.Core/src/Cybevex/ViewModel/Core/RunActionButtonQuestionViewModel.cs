/*
 * Wraps a run-action-button question for the view, exposing its design-time model and class name
 * by casting the question's QuestionModel.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class RunActionButtonQuestionViewModel : QuestionViewModel<RunActionButtonQuestion>
    {
        public RunActionButtonQuestionViewModel(RunActionButtonQuestion model) : base(model)
        {
        }

        public QAWizard.Design.RunActionButtonQuestion ActionSetQuestionModel
        {
            // The cast throws InvalidCastException if the model is of another type.
            get { return (QAWizard.Design.RunActionButtonQuestion)this.Question.QuestionModel; }
        }

        public string ClassName
        {
            get { return ((QAWizard.Design.RunActionButtonQuestion)this.Question.QuestionModel).ClassName; }
        }
    }
}
