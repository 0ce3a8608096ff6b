/*
 * Implements the concrete condition clause used by columns and the wizard. A comparison leaf
 * compares one parent item and attribute against a value, and group types hold sub-conditions. Add
 * grows a condition in place, turning an empty Basic condition into the added one and a single
 * comparison into an AllOf group. Clone and HasStateComparison recurse through SubClauses and cast
 * each entry to Condition.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Common;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{   
    [Serializable]
    public class Condition : Clause
    {
        /// <summary>
        /// A parameterless condition is Basic, which Add treats as empty and which ContainsItem and
        /// HasStateComparison report as false.
        /// </summary>
        public Condition() { Type = ClauseType.Basic; ParentType = ConditionParentType.Reference; }
        public Condition(ClauseType clauseType) { Type = clauseType; ParentType = ConditionParentType.Reference; }
        public Condition(ClauseType clauseType, Guid parentItemGuid, Guid parentAttributeGuid, ClauseComparisonType comparisonType, string compareTo, ConditionParentType parentType)
        {
            Type = clauseType;
            ComparisonType = comparisonType;
            CompareTo = compareTo;
            ParentItemGuid = parentItemGuid;
            ParentAttributeGuid = parentAttributeGuid;
            ParentType = parentType;
        }

        public ClauseComparisonType ComparisonType { get; set; }
        public string CompareTo { get; set; }
        public ConditionParentType ParentType { get; set; }
        public Guid ParentItemGuid { get; set; }
        public Guid ParentAttributeGuid { get; set; }

        public override Clause Add(Clause newClause)
        {
            // The cast requires newClause to be a Condition; any other Clause subtype throws
            // InvalidCastException here.
            Condition clause = (Condition)newClause;
            switch (Type)
            {
                case ClauseType.Basic:
                    Type = clause.Type;
                    CompareTo = clause.CompareTo;
                    ComparisonType = clause.ComparisonType;
                    // The sub-clause list is taken from the added clause, not copied, so later
                    // changes to either list show in both.
                    SubClauses = clause.SubClauses;
                    ParentAttributeGuid = clause.ParentAttributeGuid;
                    ParentItemGuid = clause.ParentItemGuid;
                    ParentType = clause.ParentType;
                    // This case returns this same object, while the other cases return the clause
                    // that was passed in.
                    return this;
                case ClauseType.Comparison:
                    SubClauses = new List<Clause>();
                    // Example: a Comparison on question A plus a new comparison on question B
                    // becomes an AllOf with two children, a copy of the A comparison first and B
                    // second.
                    Condition firstCondition = new Condition(ClauseType.Comparison, ParentItemGuid, ParentAttributeGuid, ComparisonType, CompareTo, ParentType);
                    SubClauses.Add(firstCondition);
                    SubClauses.Add(clause);
                    Type = ClauseType.AllOf;
                    break;
                default:
                    // Group types simply append, so adding to an AllOf of two gives three
                    // sub-clauses.
                    SubClauses.Add(clause);
                    break;
            }
            return clause;
        }

        public override Clause Clone()
        {
            Condition result = new Condition(
                this.Type,
                this.ParentItemGuid,
                this.ParentAttributeGuid,
                this.ComparisonType,
                this.CompareTo,
                this.ParentType);

            if (this.HasSubClauses)
            {
                // The foreach casts each sub-clause to Condition and cloning recurses, so the copy
                // is a full tree with no shared nodes.
                foreach (Condition condition in this.SubClauses)
                {
                    result.SubClauses.Add(condition.Clone());
                }
            }

            return result;
        }

        public override bool ComparisonContainsItem(object item)
        {
            // Only Comparison leaves can match. A Question or Action is matched on ParentItemGuid
            // and an Answer on ParentAttributeGuid, and any other object gives false.
            if (Type == ClauseType.Comparison)
            {
                if (item is Question)
                {
                    return ((Question)item).QuestionGuid == ParentItemGuid;
                }
                if (item is Answer)
                {
                    return ((Answer)item).AnswerGuid == ParentAttributeGuid;
                }
                if (item is Action)
                {
                    return ((Action)item).ActionGuid == ParentItemGuid;
                }
            }
            return false;
        }

        public bool HasStateComparison()
        {
            switch (Type)
            {
                case ClauseType.Basic:
                    return false;
                case ClauseType.Comparison:
                    return ParentType == ConditionParentType.State;
                default:
                    if (this.HasSubClauses)
                    {
                        // A group is true when a sub-condition at any depth is a comparison whose
                        // ParentType is State.
                        return this.SubClauses.Cast<Condition>().Any(subCondition => subCondition.HasStateComparison());
                    }
                    break;
            }

            return false;
        }
    }
}
