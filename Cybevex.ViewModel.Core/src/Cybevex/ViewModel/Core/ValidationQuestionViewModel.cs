/*
 * Wraps a validation question and adds nothing to the base view model.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class ValidationQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.ValidationQuestion>
    {
        public ValidationQuestionViewModel(Cybevex.QAWizard.ValidationQuestion model)
            : base(model) { }
    }
}
