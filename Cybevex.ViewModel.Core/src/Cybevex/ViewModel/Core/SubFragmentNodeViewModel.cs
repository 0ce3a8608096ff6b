/*
 * Wraps a sub-fragment node and returns that node as the source for visibility changes, whereas
 * AnswerFilePromptViewModel supplies none.
 */
using System.ComponentModel;
using Talrarix.ViewModel;
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class SubFragmentNodeViewModel : ViewModelBase
    {
        public SubFragmentNode Fragment { get; set; }

        public SubFragmentNodeViewModel(SubFragmentNode model)
        {
            Fragment = model;
        }

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return Fragment;
        }
    }
}
