/*
 * Question view model for the comments popup that adds only a query string.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class CommentsPopupWindowViewModel : QuestionViewModel<Question>
    {
        public string QueryString { get; set; }

        public CommentsPopupWindowViewModel(Question model)
            : base(model)
        { }
    }
}
