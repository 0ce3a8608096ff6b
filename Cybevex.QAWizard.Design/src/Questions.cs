/*
 * Defines a list of questions that wraps a private List and, when it has an owning Page, sets that
 * page on each question added through Add or Insert. On top of the usual list operations it can
 * look up or test for a question by numeric ID or by GUID, and each of these scans the whole list
 * in order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Collection of questions.
    /// </summary>
    [Serializable]
    public class Questions : IList<Question>
    {
        private List<Question> m_Questions = new List<Question>();

        /// <summary>
        /// Only code in this assembly can set this. While it is null, questions are added without
        /// having their Page changed.
        /// </summary>
        internal Page Page { get; set; }

        /// <summary>
        /// The item's Page is overwritten whenever this collection has a page, so adding a question
        /// here moves its Page reference over.
        /// </summary>
        public void Add(Question item)
        {
            if (Page != null)
            {
                item.Page = Page;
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

        public bool Contains(int id)
        {
            return m_Questions.Any(q => q.ID == id);
        }

        public bool Contains(Guid guid)
        {
            return m_Questions.Any(q => q.QuestionGuid == guid);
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

        public void Insert(int index, Question item)
        {
            if (Page != null)
            {
                item.Page = Page;
            }
            
            m_Questions.Insert(index, item);
        }

        /// <summary>
        /// Unlike Add and Insert, the setter does not set Page on the question put in.
        /// </summary>
        public Question this[int index]
        {
            get
            {
                return m_Questions[index];
            }
            set
            {
                m_Questions[index] = value;
            }
        }

        /// <summary>
        /// Returns the first question with the matching ID, or null. If IDs are duplicated, later
        /// questions with that ID are never found.
        /// </summary>
        public Question ItemById(int id)
        {
            foreach (Question q in m_Questions)
            {
                if (q.ID == id)
                {
                    return q;
                }
            }

            return null;
        }

        /// <summary>
        /// Scans by GUID in the same way and returns the first match or null. Guid.Empty matches
        /// any question whose GUID is empty.
        /// </summary>
        public Question ItemById(Guid guid)
        {
            foreach (Question q in m_Questions)
            {
                if (q.QuestionGuid == guid)
                {
                    return q;
                }
            }

            return null;
        }

        public void RemoveAt(int index)
        {
            m_Questions.RemoveAt(index);
        }

        /// <summary>
        /// Gives the same enumerator as the non-generic interface method below, but as an ordinary
        /// public method.
        /// </summary>
        public System.Collections.IEnumerator GetEnumerator1()
        {
            return m_Questions.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_Questions.GetEnumerator();
        }
    }
}
