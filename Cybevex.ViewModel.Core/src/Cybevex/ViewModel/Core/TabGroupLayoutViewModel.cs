/*
 * Exposes a tab group to the view: its logging flag, repeat path, accordion display and selected
 * tab. VisibilityChangedSource returns the group itself as the object whose property changes drive
 * visibility. Reading SelectedTabIndex also writes the corrected index back to the group's
 * ActivePage.
 */
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using System.ComponentModel;
using Cybevex.Model;
using Cybevex.Common;
using Cybevex.QAWizard.Design;
using TabGroup = Cybevex.QAWizard.TabGroup;

namespace Cybevex.ViewModel.Core
{
    public class TabGroupLayoutViewModel : ViewModelBase
    {
        public TabGroup TabGroup { get; set; }

        public bool LogInteractions
        {
            get { return TabGroup.WizardFragment.WizardSession.LogInteractions; }
        }

        public string RepeatPath
        {
            get
            {
                // Outside a repeat there is no parent, so the path is empty rather than null.
                if (TabGroup.LayoutRepeatParent != null)
                    return TabGroup.LayoutRepeatParent.RepeatPath();
                else
                    return string.Empty;
            }
        }

        #region Constructors
        public TabGroupLayoutViewModel(TabGroup model)
        {
            this.TabGroup = model;
        }
        #endregion

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return TabGroup;
        }

        public bool IsAccordion
        {
            get
            {
                return TabGroup.TabGroupModel.DisplayType == TabGroupDisplayType.Accordion;
            }
        }

        /// <summary>
        /// An accordion with no open page stays at -1. Otherwise this picks the first visible page
        /// at or after ActivePage, then falls back to the last visible page, and gives -1 if no
        /// page is visible. With ActivePage 2 and visibility [yes, no, no, yes, yes] the result is
        /// 3. With ActivePage 3 and [yes, yes, no, no, no] it is 1.
        /// </summary>
        public int SelectedTabIndex
        {
            get
            {
                if (TabGroup.TabGroupModel.DisplayType == TabGroupDisplayType.Accordion &&
                    TabGroup.ActivePage == -1)
                    return -1;
                
                int i = -1;

                int firstTabIndex = -1;

                foreach (var item in TabGroup.TabPages)
                {
                    i++;
                    if (item.IsVisible)
                    {
                        if (i >= TabGroup.ActivePage || i == TabGroup.TabPages.Count - 1)
                        {
                            firstTabIndex = i;
                            break;
                        }
                    }
                }
                
                i = TabGroup.TabPages.Count - 1;
                for (; i >= 0; i--)
                {
                    if (TabGroup.TabPages[i].IsVisible && firstTabIndex == -1)
                        firstTabIndex = i;
                }

                TabGroup.ActivePage = firstTabIndex;
                return firstTabIndex;
            }
        }
    }
}
