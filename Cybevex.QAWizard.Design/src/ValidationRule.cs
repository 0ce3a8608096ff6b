using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Validation rule
    /// </summary>
    [Serializable()]
    public class ValidationRule : Clause
    {
        /// <summary>
        /// Rule expression
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public string Expression { get; set; }
        /// <summary>
        /// Error message for the rule
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public string Message { get; set; }
        /// <summary>
        /// Question guid the rule applies to
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Guid QuestionGuid { get; set; }
        /// <summary>
        /// Answer guid the rule applies to
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Guid AnswerGuid { get; set; }
        /// <summary>
        /// Rule guid
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Guid Id { get; set; }
        /// <summary>
        /// The type of rule
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ValidationRuleType RuleType { get; set; }
        /// <summary>
        /// The type of comparison used
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ComparisonType ComparisonType { get; set; }

        /// <summary>
        /// Create a new validation rule
        /// </summary>
        public ValidationRule()
        {
            // A new rule starts as a comparison, which the first Add nests under an AND with the
            // added rule. Only a Basic rule takes the added rule over in place.
            Type = ClauseType.Comparison;
            Expression = "";
        }

        /// <summary>
        /// Create a new validation rule
        /// </summary>
        public ValidationRule(ClauseType newType)
        {
            Type = newType;
            Expression = "";
        }

        /// <summary>
        /// Clone a rule
        /// </summary>
        /// <returns></returns>
        public override Clause Clone()
        {
            // Id is not copied, so the clone has Guid.Empty unless set afterwards.
            ValidationRule newClause = new ValidationRule(this.Type);
            newClause.RuleType = this.RuleType;
            newClause.ComparisonType = this.ComparisonType;
            newClause.Expression = this.Expression;
            newClause.Message = this.Message;
            newClause.QuestionGuid = this.QuestionGuid;
            newClause.AnswerGuid = this.AnswerGuid;

            if (HasSubClauses)
            {
                foreach (Clause subClause in SubClauses)
                {
                    // Sub-clauses are deep-cloned through their own Clone, so the copy shares no
                    // sub-clause objects with the source.
                    newClause.SubClauses.Add(subClause.Clone());
                }
            }

            return newClause;
        }

        /// <summary>
        /// Add a rule
        /// </summary>
        /// <param name="newClause"></param>
        /// <returns></returns>
        public override Clause Add(Clause newClause)
        {
            // Throws InvalidCastException when newClause is not a ValidationRule.
            ValidationRule validationClause = (ValidationRule)newClause;

            switch (Type)
            {
                case ClauseType.Basic:
                    //We have found a match
                    this.Type = newClause.Type;
                    this.RuleType = validationClause.RuleType;
                    this.ComparisonType = validationClause.ComparisonType;
                    // Takes over the added rule's SubClauses list itself, not a copy, so both
                    // rules share one list afterwards.
                    this.SubClauses = validationClause.SubClauses;
                    this.Expression = validationClause.Expression;
                    this.QuestionGuid = validationClause.QuestionGuid;
                    this.AnswerGuid = validationClause.AnswerGuid;
                    this.Message = validationClause.Message;
                    return this;
                case ClauseType.Comparison:
                    //We need to move our current object and change the type to AND
                    SubClauses = new List<Clause>();
                    // The clone is made after SubClauses is reset, so the moved copy carries this
                    // rule's fields with an empty sub-clause list.
                    ValidationRule moveClause = (ValidationRule)this.Clone();
                    SubClauses.Add(moveClause);
                    SubClauses.Add(validationClause);
                    // A comparison becomes an AND over its former self and the new rule, and the new
                    // rule is returned as the current node.
                    this.Type = ClauseType.AllOf;
                    return validationClause;
                case ClauseType.AllOf:
                default:
                    //If we don't need to change the type, add model
                    SubClauses.Add(validationClause);
                    return validationClause;
            }
        }

        /// <summary>
        /// Does this clause have an item comparison that matches the
        /// provided object
        /// </summary>
        /// <param name="item">The item to look for</param>
        /// <returns>A boolean indicating if the item exists</returns>
        public override bool ComparisonContainsItem(object item)
        {
            return false;
        }
    }
}
