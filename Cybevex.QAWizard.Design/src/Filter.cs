/*
 * Builds and copies a tree of filter clauses for a data source. Add grows the tree in one of three
 * ways: it appends under grouping clauses, wraps a lone comparison into an AllOf group, or folds a
 * new filter into a Basic clause. The two Clone methods copy the tree recursively; one keeps each
 * node's Question reference and the other points every node at a given DatasourceQuestion.
 * ComparisonContainsItem tells whether a comparison refers to a given question or answer.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;
using Cybevex.Common.Extensions;
using Cybevex.Common;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Defines a filter to apply to a data source
    /// </summary>
    [Serializable()]
    public class Filter : Clause
    {
        public string ConstantValue { get; set; }
        public Guid ID { get; set; }
        public string FieldName { get; set; }
        public Guid ParentItemGuid { get; set; }
        public Guid ParentAttributeGuid { get; set; }
        public string ParentFieldName { get; set; }
        public ComparisonType ComparisonType { get; set; }
        public bool IsAggregate { get; set; }
        /// <summary>
        /// Back-reference to the owning data source question; Clone(DatasourceQuestion) rewrites it
        /// on every copied node.
        /// </summary>
        public DatasourceQuestion Question { get; set; }
        public FilterParentType ParentType { get; set; }

        /// <summary>
        /// A new filter is a single comparison with a fresh ID and ParentType Reference by default.
        /// </summary>
        public Filter()
        {
            Type = ClauseType.Comparison;
            ID = Guid.NewGuid();
            ParentType = FilterParentType.Reference;
        }

        /// <summary>
        /// Clause constructor
        /// </summary>
        /// <param name="newType">Defines if the clause is a parent clause or a filter</param>
        public Filter(Cybevex.Model.ClauseType newType) :
            base()
        {
            Type = newType;
            ID = Guid.NewGuid();
            ParentType = FilterParentType.Reference;
        }

        /// <summary>
        /// Adds a new clause to the current clause
        /// </summary>
        /// <param name="newClause">New clause</param>
        /// <returns>The new clause</returns>
        public override Clause Add(Clause newClause)
        {
            // The cast throws InvalidCastException if a clause that is not a Filter is passed.
            Filter newFilter = (Filter)newClause;

            switch (Type)
            {
                case Cybevex.Model.ClauseType.AllOf:
                    SubClauses.Add(newFilter);
                    break;
                case Cybevex.Model.ClauseType.Comparison:
                    // A lone comparison turns itself into an AllOf group. Clone() runs before Type
                    // changes, so the first child is a Comparison copy of this node. For example,
                    // adding B to comparison A yields AllOf { copy of A, B }, and B is returned.
                    SubClauses = new List<Clause> { Clone(), newFilter };
                    Type = Cybevex.Model.ClauseType.AllOf;
                    return newFilter;
                case Cybevex.Model.ClauseType.Basic:
                    // A Basic clause takes on the new filter's type and values but keeps its own
                    // ID. It shares the new filter's SubClauses list instead of copying it, and it
                    // returns itself rather than the new filter.
                    Type = newFilter.Type;
                    FieldName = newFilter.FieldName;
                    ParentItemGuid = newFilter.ParentItemGuid;
                    SubClauses = newFilter.SubClauses;
                    ParentAttributeGuid = newFilter.ParentAttributeGuid;
                    ParentFieldName = newFilter.ParentFieldName;
                    ComparisonType = newFilter.ComparisonType;
                    ConstantValue = newFilter.ConstantValue;
                    Question = newFilter.Question;
                    ParentType = newFilter.ParentType;
                    IsAggregate = newFilter.IsAggregate;
                    return this;
                default:
                    // Any other clause type appends the filter as a child, the same as AllOf.
                    SubClauses.Add(newFilter);
                    break;
            }
            return newFilter;

        }

        public Clause Clone(DatasourceQuestion question)
        {
            // Each copied node gets a new ID from the constructor and has its Question set to
            // question, down through every sub-clause; each sub-clause must be a Filter or the
            // cast throws.
            Clause result = CloneMe();
            ((Filter)result).Question = question;

            if (HasSubClauses)
            {
                foreach (Clause subClause in SubClauses)
                {
                    ((Filter)result).SubClauses.Add(((Filter)subClause).Clone(question));
                }
            }

            return result;
        }

        /// <summary>
        /// Creates a copy of the current filter
        /// </summary>
        /// <returns>Cloned Filter</returns>
        public override Clause Clone()
        {
            // Unlike Clone(DatasourceQuestion), every copy keeps the same Question reference as
            // its source.
            Clause result = CloneMe();

            if (HasSubClauses)
            {
                foreach (Clause subClause in SubClauses)
                {
                    result.SubClauses.Add(subClause.Clone());
                }
            }

            return result;
        }

        private Clause CloneMe()
        {
            return new Filter(Type)
            {
                FieldName = FieldName,
                ParentItemGuid = ParentItemGuid,
                ParentAttributeGuid = ParentAttributeGuid,
                ParentFieldName = ParentFieldName,
                ComparisonType = ComparisonType,
                ConstantValue = ConstantValue,
                Question = Question,
                ParentType = ParentType,
                IsAggregate = IsAggregate
            };
        }

        public override bool ComparisonContainsItem(object item)
        {
            bool returnValue = false;

            // Only Comparison clauses can match, so grouping clauses return false without checking
            // their children. A Question matches on ParentItemGuid and an Answer on
            // ParentAttributeGuid; anything else is false.
            if (Type == ClauseType.Comparison)
            {
                if (item is Question)
                {
                    returnValue = ((Question)item).QuestionGuid == ParentItemGuid;
                }
                else if (item is Answer)
                {
                    returnValue = ((Answer)item).AnswerGuid == ParentAttributeGuid;
                }
            }

            return returnValue;
        }

    }
}
