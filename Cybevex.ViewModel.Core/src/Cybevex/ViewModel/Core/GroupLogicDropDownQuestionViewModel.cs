/*
 * Wraps a group logic question for dropdown display and adds nothing to the base view model.
 */
namespace Cybevex.ViewModel.Core
{
    public class GroupLogicDropDownQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.GroupLogicQuestion>
    {
        public GroupLogicDropDownQuestionViewModel(Cybevex.QAWizard.GroupLogicQuestion model)
            : base(model) { }
    }
}
