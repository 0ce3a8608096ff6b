/*
 * Wraps a Section for the view layer and returns the section itself as the source of
 * property-change notifications for visibility.
 */
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using System.ComponentModel;

namespace Cybevex.ViewModel.Core
{
    public class SectionLayoutViewModel : ViewModelBase
    {
        public Section Section { get; set; }

        public SectionLayoutViewModel(Section model)
        {
            Section = model;
        }

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return Section;
        }
    }
}
