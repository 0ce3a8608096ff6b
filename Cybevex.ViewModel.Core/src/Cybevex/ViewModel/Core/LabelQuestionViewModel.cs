/*
 * Wraps a label question and adds nothing to the base view model.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class LabelQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.LabelQuestion>
    {
        public LabelQuestionViewModel(Cybevex.QAWizard.LabelQuestion model)
            : base(model) { }
    }
}
