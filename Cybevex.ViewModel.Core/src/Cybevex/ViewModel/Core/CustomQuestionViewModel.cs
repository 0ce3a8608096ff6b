/*
 * Wraps a CustomQuestion model in the shared question viewmodel base; the constructor only
 * forwards the model, and the class adds no behaviour of its own.
 */
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.Common;

namespace Cybevex.ViewModel.Core
{
    /// <summary>
    /// Represents the viewmodel for a custom question
    /// </summary>
    public class CustomQuestionViewModel : QuestionViewModel<CustomQuestion>
    {
        #region Constructors
        public CustomQuestionViewModel(CustomQuestion model)
            : base(model)
        {
            
        }
        #endregion

        #region External Event Handlers
        #endregion
    }
}
