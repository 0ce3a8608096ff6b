/*
 * Wraps a tab page for the view, exposing the session's interaction-logging flag and returning the
 * page itself as the source whose property changes drive visibility.
 */
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using System.ComponentModel;

namespace Cybevex.ViewModel.Core
{
    public class TabPageLayoutViewModel : ViewModelBase
    {
        public TabPage TabPage { get; set; }

        public bool LogInteractions
        {
            get { return TabPage.WizardFragment.WizardSession.LogInteractions; }
        }

        #region Constructors
        public TabPageLayoutViewModel(TabPage model)
        {
            this.TabPage = model;
        }
        #endregion

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return TabPage;
        }
    }
}
