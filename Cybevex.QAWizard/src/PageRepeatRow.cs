using System;
using System.ComponentModel;
using System.Linq;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Row of a repeating page
    /// </summary>
    [Serializable]
    public class PageRepeatRow : RepeatRow, INotifyPropertyChanged
    {
        private event PropertyChangedEventHandler m_PropertyChanged;

        /// <summary>
        /// Event for when a property changes
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                // A handler that is already subscribed is not added again, so repeated wiring does
                // not raise the event twice for one listener.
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

        /// <summary>
        /// The formatted title of the repeat replacing any references
        /// </summary>
        public string RepeatTitleFormatted
        {
            get
            {
                // AssociatedQANode must be a Page, otherwise the cast throws.
                Page parentPage = (Page)RepeatRows.AssociatedQANode;
                var title = AnswerExpressionBuilder.EvaluateValidReferences(parentPage.PageModel.RepeatTitle, parentPage.WizardFragment, this, "");
                // An empty or unresolved title expression falls back to the page's formatted name.
                if (string.IsNullOrEmpty(title))
                {
                    title = parentPage.NameFormatted;
                }
                return title;
            }
        }

        /// <summary>
        /// Create a new instance with the supplied capacity
        /// </summary>
        /// <param name="capacity">Number of elements to add to each row to start with - used for giving history a lookup reference</param>
        public PageRepeatRow(int capacity) : base(capacity)
        {
        }

        protected void OnPropertyChanged(string name)
        {
            // Copying to a local keeps the check and the call on the same list if a handler
            // unsubscribes in between.
            var handlers = m_PropertyChanged;
            if (handlers != null)
            {
                handlers(this, new PropertyChangedEventArgs(name));
            }
        }

        /// <summary>
        /// Setup the repeat title expression
        /// </summary>
        internal void SetDefaults()
        {
            WireReferences(null);
        }

        /// <summary>
        /// The repeat parent has added a row, so update the repeat title to reflect any new rows added
        /// </summary>
        /// <param name="changedRow">The added row from the parent page</param>
        internal virtual void WireReferences(RepeatRow changedRow)
        {
            var page = (Page)RepeatRows.AssociatedQANode;
            AnswerExpressionBuilder.WireParentReferences(page.PageModel.RepeatTitle, page, this,
                ParentValueChanged, ParentRepeatModified, null, changedRow, true, null, page.WizardFragment);
        }

        private void ParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("RepeatTitleFormatted");
        }

        private void ParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // Only added rows need their references rewired. Every modification still refreshes
            // the title.
            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                // Rebuild the expression for the new rows
                foreach (var rw in args.Rows)
                {
                    WireReferences(rw);
                }
            }
            OnPropertyChanged("RepeatTitleFormatted");
        }

        /// <summary>
        /// Cleanup references after submission.
        /// </summary>
        public override void Cleanup()
        {
            base.Cleanup();
            // Handlers are dropped after the base cleanup so this row no longer holds its
            // listeners.
            m_PropertyChanged = null;
        }

    }
}
