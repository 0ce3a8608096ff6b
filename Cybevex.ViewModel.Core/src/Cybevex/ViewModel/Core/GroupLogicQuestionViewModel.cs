/*
 * Wraps a group logic question and adds nothing to the base view model.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class GroupLogicQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.GroupLogicQuestion>
    {
        public GroupLogicQuestionViewModel(Cybevex.QAWizard.GroupLogicQuestion model)
            : base(model) { }
    }
}
