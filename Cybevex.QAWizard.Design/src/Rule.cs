/*
 * Defines one clause of a condition. A clause can compare a question or answer, identified by
 * GUIDs, against a value or formula, and it can hold sub-clauses. Clone copies every field and
 * clones each sub-clause recursively. Add merges a new clause into this one, and its result
 * depends on this clause's current Type.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// A clause is either a rule or a joiner
    /// </summary>
    [Serializable]
    public class Rule : Clause
    {
        public RuleParentType ParentType { get; set; }
        public ClauseComparisonType ComparisonType { get; set; }
        public string CompareTo { get; set; }
        public Guid ParentItemGuid { get; set; }
        public Guid ParentAttributeGuid { get; set; }
        public string Formula { get; set; }
        public RepeaterChoice EveryOrOneOf { get; set; }

        /// <summary>
        /// Starts as a Basic clause with an empty formula. Add treats Basic as empty and takes over
        /// the next clause's contents.
        /// </summary>
        public Rule()
            : base()
        {
            Type = Cybevex.Model.ClauseType.Basic;
            Formula = "";
        }

        public Rule(ClauseType newType)
        {
            Type = newType;
            Formula = "";
        }

        /// <summary>
        /// This is the only constructor that sets EveryOrOneOf. The other two leave it at the enum
        /// default.
        /// </summary>
        public Rule(ClauseType newType, Guid qGuid, Guid aGuid, ClauseComparisonType comparison, string comparer)
        {
            Type = newType;
            ComparisonType = comparison;
            CompareTo = comparer;
            ParentItemGuid = qGuid;
            ParentAttributeGuid = aGuid;
            EveryOrOneOf = RepeaterChoice.NotRepeated;
            Formula = "";
        }

        /// <summary>
        /// Sub-clauses are cloned one by one, so the copy shares no clause objects with the source.
        /// </summary>
        public override Clause Clone()
        {
            Rule result = new Rule(Type);
            result.ParentItemGuid = ParentItemGuid;
            result.ParentAttributeGuid = ParentAttributeGuid;
            result.ComparisonType = ComparisonType;
            result.CompareTo = CompareTo;
            result.Formula = Formula;
            result.ParentType = ParentType;
            result.EveryOrOneOf = EveryOrOneOf;

            if(HasSubClauses)
            {
                foreach (Clause subClause in SubClauses)
                {
                    result.SubClauses.Add(subClause.Clone());
                }
            }

            return result;
        }

        /// <summary>
        /// The argument must be a Rule, because the cast throws for any other Clause. The return
        /// value is the clause that callers should keep working with. This is this clause in the
        /// Basic case, and the added rule in the other cases.
        /// </summary>
        public override Clause Add(Clause newClause)
        {
            Rule rule = (Rule)newClause;

            switch (Type)
            {
                // For any type other than Basic and Comparison, the rule is appended as another
                // sub-clause.
                default:
                    this.SubClauses.Add(rule);
                    break;
                // A Basic clause takes on all of the rule's fields and shares its SubClauses list
                // rather than copying it.
                case Model.ClauseType.Basic:
                    this.Type = rule.Type;
                    this.CompareTo = rule.CompareTo;
                    this.ComparisonType = rule.ComparisonType;
                    this.SubClauses = rule.SubClauses;
                    this.ParentAttributeGuid = rule.ParentAttributeGuid;
                    this.ParentItemGuid = rule.ParentItemGuid;
                    this.ParentType = rule.ParentType;
                    this.Formula = rule.Formula;
                    this.EveryOrOneOf = rule.EveryOrOneOf;
                    return this;
                // Turns a single comparison into an AllOf group. The old comparison is copied
                // after SubClauses has been reset to a new empty list, and the copy goes in first
                // with the new rule second. Adding rule B to comparison A therefore gives AllOf(A
                // copy, B).
                case Model.ClauseType.Comparison:
                    this.SubClauses = new List<Clause>();
                    Rule modelRule = (Rule)this.Clone();
                    this.SubClauses.Add(modelRule);
                    this.SubClauses.Add(rule);
                    this.Type = Model.ClauseType.AllOf;

                    return rule;
            }

            return rule;
        }

        /// <summary>
        /// Only a Comparison clause can match. A Question matches on ParentItemGuid and an Answer
        /// matches on ParentAttributeGuid, and anything else returns false.
        /// </summary>
        public override bool ComparisonContainsItem(object item)
        {
            if (this.Type == Model.ClauseType.Comparison)
            {
                if (item is Question)
                {
                    return ((Question)item).QuestionGuid == this.ParentItemGuid;
                }
                else if (item is Answer)
                {
                    return ((Answer)item).AnswerGuid == this.ParentAttributeGuid;
                }
            }

            return false;
        }
    }

}
