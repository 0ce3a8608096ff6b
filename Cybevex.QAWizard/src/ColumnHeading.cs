/*
 * Represents a column heading in a section. Its visibility follows the columns attached to it, and
 * its title is an expression evaluated against the wizard fragment and the layout repeat row.
 * AddColumnRow and RemoveColumnRow subscribe and unsubscribe to each column's notifications and
 * pass IsVisible changes on. WireReferences hooks the values referenced by the title, so when one
 * of them changes, or rows are added to a referenced repeat, TitleFormatted is raised.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class ColumnHeading : INotifyPropertyChanged
    {
        private WizardFragment m_WizardFragment;
        private RepeatRow m_LayoutRepeatParent;
        private List<Column> m_ColumnRows = new List<Column>();
        private Section m_Section;
        private PropertyChangedEventHandler m_PropertyChanged;
        /// <summary>
        /// Adding a handler that is already subscribed is ignored, so it runs once per
        /// notification; remove is the plain delegate removal.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                {
                    m_PropertyChanged += value;
                }
            }
            remove
            {
                m_PropertyChanged -= value;
            }
        }

        public bool IsVisible
        {
            get
            {
                // A heading with no columns counts as visible; otherwise it is visible if at least
                // one column is.
                if (m_ColumnRows.Count == 0) return true;

                foreach (var col in m_ColumnRows)
                {
                    if (col.IsVisible) return true;
                }

                return false;
            }
        }

        public Design.Column ColumnModel { get; set; }

        public string TitleFormatted
        {
            // Evaluated on every read; nothing is cached, so change notifications only prompt a
            // re-read.
            get { return AnswerExpressionBuilder.EvaluateValidReferences(ColumnModel.Title, m_WizardFragment, m_LayoutRepeatParent, false); }
        }

        public ColumnHeading(Design.Column columnModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, Section section)
        {
            ColumnModel = columnModel;
            m_WizardFragment = wizardFragment;
            m_LayoutRepeatParent = layoutRepeatParent;
            m_Section = section;
        }

        internal void WireReferences(Page currentPage, RepeatRow changedRow)
        {
            AnswerExpressionBuilder.WireParentReferences(ColumnModel.Title, currentPage, m_LayoutRepeatParent,
                 new ValueChangedEventHandler(TitleParentValueChanged),
                 new RowsModifiedEventHandler(TitleParentRepeatModified),
                 null,
                 changedRow,
                 true,
                 null,
                 m_WizardFragment);
        }

        private void TitleParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("TitleFormatted");
        }

        private void TitleParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // Newly added rows are wired as well, so their values also refresh the title; other
            // modifications only raise the change.
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                var page = m_Section.FindPage();
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(page, row);
                }
            }

            OnPropertyChanged("TitleFormatted");
        }

        public void AddColumnRow(Column col)
        {
            m_ColumnRows.Add(col);
            col.PropertyChanged += Column_PropertyChanged;
            OnPropertyChanged("IsVisible");
        }

        public void RemoveColumnRow(Column col)
        {
            m_ColumnRows.Remove(col);
            col.PropertyChanged -= Column_PropertyChanged;
            OnPropertyChanged("IsVisible");
        }

        private void Column_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsVisible")
            {
                OnPropertyChanged("IsVisible");
            }
        }

        protected void OnPropertyChanged(string name)
        {
            // Copies the delegate before the null check, so a concurrent unsubscribe cannot leave
            // it null between the check and the call.
            PropertyChangedEventHandler handler = m_PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }
    }
}
