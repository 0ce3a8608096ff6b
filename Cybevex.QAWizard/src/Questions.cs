/*
 * A list of questions that can be tied to a wizard and a group. When one is set, adding or
 * inserting a question stamps that wizard or group onto the question before storing it. Apart from
 * that, every list operation passes straight through to an inner List. Extra lookups find
 * questions by integer ID or by guid with a linear scan.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class Questions : System.Collections.Generic.IList<Question>
    {
        /// <summary>
        /// The backing store for the list. The IList members below delegate to it.
        /// </summary>
        private List<Question> m_Questions = new List<Question>();
        /// <summary>
        /// When null, Add and Insert leave the question's Wizard unchanged.
        /// </summary>
        private Wizard m_Wizard;
        private Group m_Group;
        public Wizard Wizard
        {
            get
            {
                return m_Wizard;
            }

            set
            {
                m_Wizard = value;
            }
        }

        internal Group Group
        {
            get
            {
                return m_Group;
            }

            set
            {
                m_Group = value;
            }
        }

        /// <summary>
        /// Assigns the owning wizard and group, when present, before storing the item, so a
        /// question added here reports this collection's owners. A null owner is skipped rather
        /// than clearing the item's existing value.
        /// </summary>
        public void Add(Question item)
        {
            if (m_Wizard != null)
            {
                item.Wizard = m_Wizard;
            }
            if (m_Group != null)
            {
                item.Group = m_Group;
            }

            m_Questions.Add(item);
        }

        public void Clear()
        {
            m_Questions.Clear();
        }

        public bool Contains(Question item)
        {
            return m_Questions.Contains(item);
        }

        /// <summary>
        /// Scans in list order and stops at the first question whose ID matches. If the list is
        /// empty, it returns false.
        /// </summary>
        public bool Contains(int id)
        {
            foreach (Question item in m_Questions)
            {
                if (item.ID == id)
                    return true;
            }
            return false;
        }

        public bool Contains(Guid guid)
        {
            foreach (Question item in m_Questions)
            {
                if (item.QuestionGuid == guid)
                    return true;
            }
            return false;
        }

        public void CopyTo(Question[] array, int arrayIndex)
        {
            m_Questions.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return m_Questions.Count; }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public bool Remove(Question item)
        {
            return m_Questions.Remove(item);
        }

        public IEnumerator<Question> GetEnumerator()
        {
            return m_Questions.GetEnumerator();
        }

        public int IndexOf(Question item)
        {
            return m_Questions.IndexOf(item);
        }

        /// <summary>
        /// Applies the same wizard and group stamping as Add before placing the item at the given
        /// index.
        /// </summary>
        public void Insert(int index, Question item)
        {
            if (m_Wizard != null)
            {
                item.Wizard = m_Wizard;
            }
            if (m_Group != null)
            {
                item.Group = m_Group;
            }

            m_Questions.Insert(index, item);
        }

        public Question this[int index]
        {
            get
            {
                return m_Questions[index];
            }
            // The setter stores the question as given and does not assign Wizard or Group, unlike
            // Add and Insert.
            set
            {
                m_Questions[index] = value;
            }
        }

        /// <summary>
        /// Returns the first question with a matching ID, so if IDs repeat, later matches are never
        /// returned. It returns null when nothing matches.
        /// </summary>
        public Question ItemById(int id)
        {
            foreach (Question item in m_Questions)
            {
                if (item.ID == id)
                    return item;
            }
            return null;
        }

        /// <summary>
        /// Same lookup keyed on QuestionGuid, returning null when no question has that guid.
        /// </summary>
        public Question ItemById(Guid guid)
        {
            foreach (Question item in m_Questions)
            {
                if (item.QuestionGuid == guid)
                    return item;
            }
            return null;
        }

        public void RemoveAt(int index)
        {
            m_Questions.RemoveAt(index);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_Questions.GetEnumerator();
        }
    }
}
