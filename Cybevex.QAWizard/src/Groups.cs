/*
 * Keyed collection of Group objects, each keyed by its ID as a string; a group inserted while the
 * collection has a Wizard first gets that Wizard, which also reaches its Questions.
 */
using System;
using Cybevex.Library;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class Groups : CybevexCollectionBase<string, Group>
    {
        private Wizard m_Wizard;
        public Wizard Wizard
        {
            get { return m_Wizard; }
            set { m_Wizard = value; }
        }

        protected override void InsertItem(int index, Group item)
        {
            if (m_Wizard != null)
            {
                item.Wizard = m_Wizard;
            }
            base.InsertItem(index, item);
        }

        protected override string GetKeyForItem(Group item)
        {
            return item.ID.ToString();
        }
    }
}
