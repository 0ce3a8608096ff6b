/*
 * Wraps a wizard column model for layout and hands that column back as the INotifyPropertyChanged
 * source that the base view model requests through VisibilityChangedSource.
 */
using Talrarix.ViewModel;
using System.ComponentModel;

namespace Cybevex.ViewModel.Core
{
    public class ColumnLayoutViewModel : ViewModelBase
    {
        public Cybevex.QAWizard.Column Column { get; set; }

        public ColumnLayoutViewModel(Cybevex.QAWizard.Column model)
        {
            Column = model;
        }
        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return Column;
        }
    }
}
