/*
 * Defines the abstract base for condition trees. A clause has a ClauseType and a list of
 * sub-clauses, and ContainsItem walks that tree, letting comparison leaves answer through the
 * subclass's ComparisonContainsItem.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public abstract class Clause
    {
        public ClauseType Type { get; set; }
        /// <summary>
        /// Backing store for SubClauses, which stays null until SubClauses is read or set; this
        /// lets HasSubClauses test for children without allocating a list.
        /// </summary>
        private List<Clause> m_Clauses { get; set; }

        public List<Clause> SubClauses
        {
            get
            {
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

        public bool ContainsItem(object item)
        {
            switch (Type)
            {
                case ClauseType.Comparison:
                    return ComparisonContainsItem(item);
                case ClauseType.Basic:
                    return false;
                default:
                    // A group type is true when a sub-clause at any depth refers to the item; with
                    // no sub-clauses Any returns false.
                    return SubClauses.Any(subClause => subClause.ContainsItem(item));
            }
        }

        public bool HasSubClauses
        {
            get { return m_Clauses != null && m_Clauses.Count > 0;}
        }

        public abstract Clause Clone();
        public abstract Clause Add(Clause newClause);

        public abstract bool ComparisonContainsItem(object item);
    }
}
