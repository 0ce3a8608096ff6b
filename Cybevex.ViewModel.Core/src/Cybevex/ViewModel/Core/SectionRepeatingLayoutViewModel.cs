/*
 * Wraps one repeating Section for the view, exposing its limits, lock state, nesting depth and
 * localized button labels. Add, fill-down and delete turn into calls on the Section, and each then
 * raises change events for the limit and fill-down properties, which are computed from the live
 * row count. VisibilityChangedSource returns the Section itself, where the page view model returns
 * null. A Section must be supplied at construction, since nearly every member reads it.
 */
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using System.ComponentModel;
using Cybevex.ViewModel.Core.Resources;
using System;
using Cybevex.QAWizard.Design.Extensions;

namespace Cybevex.ViewModel.Core
{
    /// <summary>
    /// View model for a repeating section's rows and their add, fill-down and delete actions.
    /// </summary>
    public class SectionRepeatingLayoutViewModel : ViewModelBase
    {
        public Section Section { get; set; }
        /// <summary>
        /// Left null for a section that has no repeat parent.
        /// </summary>
        public string RepeatPath { get; set; }
        public bool LogInteractions 
        {
            get
            {
                return Section.WizardFragment.WizardSession.LogInteractions;
            }
        }

        public bool CanModifyRepeat
        {
            get
            {
                return Section.IsRepeatUnlocked;
            }
        }

        public bool IsMaximumRepeatsReached
        {
            get
            {
                int max = Section.MaximumRepeats;
                // A limit of 0 means no limit; e.g. a maximum of 5 is reached at 5 rows.
                if (max != 0 && Section.Rows.Count >= max)
                {
                    return true;
                }
                return false;
            }
        }

        public bool IsMinimumRepeatsReached
        {
            get
            {
                int minimumVisibleRows = Section.MinimumRepeats;
                // A minimum of 0 means none; with a minimum of 2, two or fewer rows count as
                // reached, including 0.
                if (minimumVisibleRows != 0 && Section.Rows.Count <= minimumVisibleRows)
                {
                    return true;
                }
                return false;
            }
        }

        public bool ShowFillDownButton 
        {
            get
            {
                // Fill-down needs a row to copy, though OnFillDown can also add to an empty
                // section.
                return Section.SectionModel.ShowFillDownButton  && !IsMaximumRepeatsReached && Section.Rows.Count > 0;
            }
        }
        public bool DisplayImportOptions { get; set; }
        public bool IsSortable { get; set; }

        public SectionRepeatingLayoutViewModel(Section model)
        {
            Section = model;
            // Both settings are copied once, so later model changes are not reflected here.
            DisplayImportOptions = model.SectionModel.DisplayImportOptions;
            IsSortable = model.SectionModel.AllowSorting;

            if (model.LayoutRepeatParent != null)
            {
                RepeatPath = model.LayoutRepeatParent.RepeatPath();
            }
        }

        public virtual void OnAddRepeatedInstance()
        {
            // New instances are always appended at the end.
            Section.AddRepeatedInstance(Section.Rows.Count);
            // These three are computed from Rows, so they are raised after every change for the
            // view to re-read.
            RaisePropertyChanged("IsMaximumRepeatsReached");
            RaisePropertyChanged("IsMinimumRepeatsReached");
            RaisePropertyChanged("ShowFillDownButton");
        }

        public virtual void OnFillDown()
        {
            // An empty section has nothing to copy, so a blank row is added instead.
            if (Section.Rows.Count == 0)
            {
                Section.AddRepeatedInstance(Section.Rows.Count);
            }
            else
            {
                // Copies the last row, e.g. index 2 when there are 3 rows; the maximum is not
                // checked here, only through ShowFillDownButton.
                Section.CopyRepeatedInstance(Section.Rows.Count - 1);
            }
            RaisePropertyChanged("IsMaximumRepeatsReached");
            RaisePropertyChanged("IsMinimumRepeatsReached");
            RaisePropertyChanged("ShowFillDownButton");
        }

        /// <summary>
        /// Deletes from the last index down so earlier deletions don't shift later ones; indexes
        /// must be in ascending order.
        /// </summary>
        public virtual void OnDeleteRepeatInstance(int[] indexes)
        {
            // E.g. indexes [1, 3] remove row 3 first and then row 1, so both refer to the original
            // positions.
            for (int i = indexes.Length - 1; i >= 0; i--)
            {
                Section.RemoveRepeatedInstance(indexes[i]);
            }
            RaisePropertyChanged("IsMaximumRepeatsReached");
            RaisePropertyChanged("IsMinimumRepeatsReached");
            RaisePropertyChanged("ShowFillDownButton");
        }

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return Section;
        }

        public bool IsNested 
        {
            get
            {
                // A repeat parent whose node is not a Section leaves this false.
                return Section.LayoutRepeatParent != null && Section.LayoutRepeatParent.RepeatRows.AssociatedQANode is Section;
            }
        }

        /// <summary>
        /// Counts section ancestors recursively; a top-level section gives 0.
        /// </summary>
        public int NestedLevel(Section parent)
        {
            // E.g. a section inside a section inside a top-level section gives 2; it measures the
            // section passed in, not this view model's own.
            if (parent.LayoutRepeatParent != null && parent.LayoutRepeatParent.RepeatRows.AssociatedQANode is Section)
            {
                // We can't just test Section == parent.LayoutRepeatParent.RepeatRows.AssociatedQANode because we have a list here
                return NestedLevel((Section)parent.LayoutRepeatParent.RepeatRows.AssociatedQANode) + 1;
            }

            return 0;
        }

        public bool IsNamedRepeat
        {
            get
            {
                return !string.IsNullOrEmpty(Section.SectionModel.RepeatName);
            }
        }

        public string RepeatAdd
        {
            get
            {
                return string.Format(Strings.RepeatAdd, Section.SectionModel.RepeatName);
            }
        }

        public string RepeatFillDown
        {
            get
            {
                return string.Format(Strings.RepeatFillDown, Section.SectionModel.RepeatName);
            }
        }

        public string RepeatRemove
        {
            get
            {
                return string.Format(Strings.RepeatRemove, Section.SectionModel.RepeatName);
            }
        }

        public virtual double MainPageWidth()
        {
            // These return fixed defaults here; a subclass can override them.
            return 0;
        }

        public virtual bool IsExporting()
        {
            return false;
        }
    }
}
