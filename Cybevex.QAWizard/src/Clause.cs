/*
 * Base for clauses that can hold child clauses, with each subclass supplying its own Clone.
 * SubClauses creates its list on first read, while HasSubClauses looks at the backing store
 * without creating a list.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
    [Serializable]
    public abstract class Clause
    {
        #region Constructors

        protected Clause()
        {
        }

        #endregion Constructors

        #region Member variables

        private List<Clause> m_Clauses { get; set; }

        public List<Clause> SubClauses
        {
            get
            {
                // Reading SubClauses on a new clause allocates an empty list; assigning null makes
                // the next read create a fresh one.
                if (m_Clauses == null)
                {
                    m_Clauses = new List<Clause>();
                }

                return m_Clauses;
            }
            set
            {
                m_Clauses = value;
            }
        }

        public bool HasSubClauses
        {
            get
            {
                // Checks the backing list directly, so asking this never allocates, and a null or
                // empty list both give false.
                return (m_Clauses != null && m_Clauses.Count > 0);
            }
        }


        #endregion Member variables

        public abstract Clause Clone(RepeatRow layoutRepeatParent);
    }
}
