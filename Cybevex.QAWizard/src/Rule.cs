/*
 * Evaluates a tree of conditions, built from design-time rule models, against the live answers of
 * a wizard fragment. The public constructor wraps a design rule and its sub-rules recursively.
 * CheckRule then combines sub-rule results for AllOf and AnyOf nodes and sends Comparison nodes to
 * ComparisonResult. ComparisonResult gets the value to test from a question, a chased input or
 * fragment output, a formula, an aggregate or a project property, and passes it to CheckValue,
 * which applies the rule's comparison type against the CompareTo text. Questions in repeaters or
 * multi-select data sources are tested row by row, and Clone copies the whole tree for a repeat
 * row.
 */
#region using

using System;
using System.Globalization;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

#endregion

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Container for what is essentially a parsed string
    /// </summary>
    [Serializable]
    public class Rule : Clause
	{
        /// <summary>
        /// Gets or sets the rule model.
        /// </summary>
        /// <value>
        /// The rule model.
        /// </value>
        private QAWizard.Design.Rule m_RuleModel { get; set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="Rule"/> class.
		/// </summary>
		/// <param name="ruleModel">The rule model.</param>
		public Rule(QAWizard.Design.Rule ruleModel)
		{
			m_RuleModel = ruleModel;

			// Check if this rule has SubRules
			if (ruleModel.HasSubClauses)
			{
				foreach (QAWizard.Design.Clause model in ruleModel.SubClauses)
				{
					// Each design sub-clause is cast to a design Rule and wrapped recursively, so
					// a nested model becomes a matching tree of runtime Rule objects.
					SubClauses.Add(new Rule((QAWizard.Design.Rule)model));
				}
			}
		}

        /// <summary>
        /// Clone uses this overload and then adds cloned sub-clauses itself, so this constructor
        /// does not rebuild sub-clauses from the model.
        /// </summary>
        internal Rule(QAWizard.Design.Rule ruleModel, RepeatRow layoutRepeatRow)
        {
            m_RuleModel = ruleModel;
        }

        /// <summary>
        /// Checks the rule.
        /// </summary>
        /// <returns>True if the condition passes</returns>
        public bool CheckRule(WizardFragment wiz, AutoLogicQuestion autoLogicQuestion)
        {
            switch (m_RuleModel.Type)
            {
                // A Basic clause has no condition and always passes.
                case ClauseType.Basic:
                    return true;
                case ClauseType.Comparison:
                    return ComparisonResult(wiz, autoLogicQuestion);
                // AllOf stops at the first failing sub-rule; with no sub-clauses it returns true.
                case ClauseType.AllOf:
                    // The foreach casts each sub-clause to Rule, so the list is expected to hold
                    // only Rule instances; this method has no try block to absorb a bad cast.
                    foreach (Rule subRule in SubClauses)
                    {
                        if (!subRule.CheckRule(wiz, autoLogicQuestion))
                            return false;
                    }
                    return true;
                // AnyOf stops at the first passing sub-rule; with no sub-clauses it returns false.
                case ClauseType.AnyOf:
                    foreach (Rule subRule in SubClauses)
                    {
                        if (subRule.CheckRule(wiz, autoLogicQuestion))
                            return true;
                    }
                    return false;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Comparisons the result.
        /// </summary>
        /// <returns></returns>
        private bool ComparisonResult(WizardFragment wiz, AutoLogicQuestion autoLogicQuestion)
        {
            // Any exception raised while finding or comparing the value, such as a failed
            // conversion in CheckValue, makes the comparison fail instead of propagating.
            try
            {
                object value;

                switch (m_RuleModel.ParentType)
                {
                    case RuleParentType.Reference:
                        // For a direct reference, the parent item is the question and the parent
                        // attribute is the answer to compare.
                        return ComparisonResultQuestion(wiz, autoLogicQuestion, m_RuleModel.ParentItemGuid, m_RuleModel.ParentAttributeGuid);
                    case RuleParentType.Input:
                    case RuleParentType.FragmentOutput:
                        RoutingOption routingValue;
                        string projectPropValue;

                        if (m_RuleModel.ParentType == RuleParentType.Input)
                        {
                            // ChaseInput follows the input to its source and reassigns wiz to the
                            // fragment it resolves in. All later lookups in this case then use
                            // that fragment rather than the one passed in.
                            routingValue = wiz.ChaseInput(m_RuleModel.ParentItemGuid, out wiz, out projectPropValue);
                        }
                        else
                        {
                            // The source fragment is searched within the caller's layout repeat
                            // parent; if it cannot be found the rule fails.
                            WizardFragment wizFrom = wiz.FindFragment(m_RuleModel.ParentItemGuid, autoLogicQuestion.LayoutRepeatParent);

                            if (wizFrom == null)
                                return false;

                            routingValue = wizFrom.ChaseOutput(m_RuleModel.ParentAttributeGuid, out wiz);
                            projectPropValue = null;
                        }

                        // With no routing option, only a project property value can supply the
                        // comparison. If that is also null, control falls through to the false
                        // return below.
                        if (routingValue == null)
                        {
                            //Go Direct to Value
                            if (projectPropValue != null)
                                return CheckValue(projectPropValue, autoLogicQuestion);
                        }
                        else
                        {
                            // A fixed value takes priority over a question link and is resolved
                            // through the expression builder before it is compared.
                            if (!string.IsNullOrEmpty(routingValue.FixedValue))
                            {
                                value = AnswerExpressionBuilder.RoutingOptionValue(routingValue, wiz, autoLogicQuestion.LayoutRepeatParent, null, null, null, null, null, null, null, null, null);
                                return CheckValue(value, autoLogicQuestion);
                            }

                            if (routingValue.QuestionGuid != Guid.Empty)
                            {
                                return ComparisonResultQuestion(wiz, autoLogicQuestion, routingValue.QuestionGuid, routingValue.AnswerGuid);
                            }
                        }
                        return false;
                    case RuleParentType.Formula:
                        AnswerExpressionBuilder builder = new AnswerExpressionBuilder();
                        // A leading '=' is stripped before the formula is resolved, so "=A+B" is
                        // evaluated as "A+B". Any error reported by the builder fails the rule.
                        value = builder.ResolveFormula(m_RuleModel.Formula.TrimStart('='), wiz, null, autoLogicQuestion.LayoutRepeatParent);
                        if (!string.IsNullOrEmpty(builder.ErrorDescription))
                            return false;
                        return CheckValue(value, autoLogicQuestion);
                    case RuleParentType.Aggregate:
                        builder = new AnswerExpressionBuilder();
                        // Same as the Formula case, but with the extra true argument passed to
                        // ResolveFormula for aggregate evaluation.
                        value = builder.ResolveFormula(m_RuleModel.Formula.TrimStart('='), wiz, null, autoLogicQuestion.LayoutRepeatParent, null, true);
                        if (!string.IsNullOrEmpty(builder.ErrorDescription))
                            return false;
                        return CheckValue(value, autoLogicQuestion);
                    case RuleParentType.ProjectProperty:
                        // The first project property whose model id matches the parent item is
                        // compared; if none matches the rule fails.
                        foreach (var prop in wiz.Properties)
                        {
                            if (prop.Model.Id == m_RuleModel.ParentItemGuid)
                            {
                                return CheckValue(prop.Value, autoLogicQuestion);
                            }
                        }
                        return false;
                    case RuleParentType.None:
                    default:
                        return false;
                }
            }
            catch
            {
                return false;
            }
        }

        private bool ComparisonResultQuestion(WizardFragment wiz, AutoLogicQuestion autoLogicQuestion, Guid questionGuid, Guid answerGuid)
        {
            object value;
            // The question is looked up first within the caller's repeat row, and then across the
            // whole fragment.
            Question parentQuestion = wiz.FindQuestion(questionGuid, autoLogicQuestion.LayoutRepeatParent);
            Answer answer = null;

            if (parentQuestion == null)
            {
                //not found in this fragment
                parentQuestion = wiz.FindQuestion(questionGuid, null);
            }

            // An inactive question, or an inactive specific answer below, makes the rule fail
            // before any value is read.
            if (!parentQuestion.IsActive) return false;

            if (answerGuid != Guid.Empty)
            {
                answer = parentQuestion.Answers.FindAnswer(answerGuid);
                if (!answer.IsActive) return false;
            }

            //If repeated or inside a repeater
            if (parentQuestion.LayoutRepeatParent != null && parentQuestion.LayoutRepeatParent != autoLogicQuestion.LayoutRepeatParent)
            {
                RepeatRow repeatParent = parentQuestion.LayoutRepeatParent;
                // The running result starts true for Every and false for one-of. With Every, the
                // first failing row sets it to false; otherwise the first passing row sets it to
                // true. An empty repeater gives true for Every and false for one-of.
                value = (m_RuleModel.EveryOrOneOf == RepeaterChoice.Every);

                for (int i = 0; i < repeatParent.RepeatRows.Count; i++)
                {
                    // The question, and its answer below, are re-found by GUID inside each row,
                    // because every row holds its own copy.
                    parentQuestion = (Question)repeatParent.RepeatRows[i].FindChildObject(questionGuid);

                    if (answerGuid != Guid.Empty)
                    {
                        answer = parentQuestion.Answers.FindAnswer(answerGuid);
                    }

                    bool passed = CheckValue(GetValue(parentQuestion, answer), autoLogicQuestion);

                    if (m_RuleModel.EveryOrOneOf == RepeaterChoice.Every && !passed)
                    {
                        value = false;
                        break;
                    }
                    else if (m_RuleModel.EveryOrOneOf != RepeaterChoice.Every && passed)
                    {
                        value = true;
                        break;
                    }
                }
                return (bool)value;
            }
            // Check for repeating datasource
            else if (parentQuestion is DatasourceQuestion &&
                parentQuestion.QuestionModel.SelectionType == SelectionType.Multiple &&
                (autoLogicQuestion.QuestionModel.RepeatParent == Guid.Empty || autoLogicQuestion.QuestionModel.RepeatParent != parentQuestion.QuestionGuid))
            {
                // The special "[rowcount]" data field compares the number of rows rather than any
                // row's value.
                if (answer.AnswerModel.DataField.EqualsIgnoreCase("[rowcount]"))
                    value = CheckValue(((DatasourceQuestion)parentQuestion).RowCount(), autoLogicQuestion);
                else
                {
                    var qnSource = (DatasourceQuestion)parentQuestion;

                    // Rows are read from the data source through RowCount(true), and each row's
                    // output value goes through the same Every/one-of short-circuit as the
                    // repeater loop.
                    int rowCount = qnSource.DataSource.RowCount(true);
                    value = m_RuleModel.EveryOrOneOf == RepeaterChoice.Every;
                    for (int i = 0; i < rowCount; i++)
                    {
                        object valueCheck = ((DatasourceAnswer)answer).OutputValue(i, true, false);

                        if (m_RuleModel.EveryOrOneOf == RepeaterChoice.Every)
                        {
                            if (!CheckValue(valueCheck, autoLogicQuestion))
                            {
                                value = false;
                                break;
                            }
                        }
                        else
                        {
                            if (CheckValue(valueCheck, autoLogicQuestion))
                            {
                                value = true;
                                break;
                            }
                        }
                    }
                }
                return (bool)value;
            }

            // Else it's a non-repeating question/answer
            value = GetValue(parentQuestion, answer);

            return CheckValue(value, autoLogicQuestion);
        }

        private object GetValue(Question q, Answer a)
        {
            // The value read depends on the question type: prompt-like and numeric types read the
            // answer's output, display types read the question's own Value, and AutoLogic and
            // unknown types give null.
            switch (q.QuestionModel.QuestionTypeID)
            {
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                case QuestionType.QuestionTypeEnum.UserPrompt:
                case QuestionType.QuestionTypeEnum.Variable:
                case QuestionType.QuestionTypeEnum.Numeric:
                case QuestionType.QuestionTypeEnum.Custom:
                case QuestionType.QuestionTypeEnum.Geolocation:
                    return a.OutputValue(false);
                case QuestionType.QuestionTypeEnum.Label:
                case QuestionType.QuestionTypeEnum.ContentLibrary:
                case QuestionType.QuestionTypeEnum.RichText:
                case QuestionType.QuestionTypeEnum.Barcode:
                    return ((Question)q).Value;
                case QuestionType.QuestionTypeEnum.Datasource:
                    // A multi-select data source that is not the session's repeat source reads the
                    // answer at the question's selected row index.
                    if (q.QuestionModel.SelectionType == SelectionType.Multiple && q != q.WizardFragment.WizardSession.RepeatSource)
                        return ((DatasourceAnswer)a).OutputValue(((DatasourceQuestion)q).SelectedIndex, true, false);
                    else
                        return ((DatasourceAnswer)a).OutputValue(false);
                case QuestionType.QuestionTypeEnum.AutoLogic:
                default:
                    return null;
            }
        }

        private bool CheckValue(object value, AutoLogicQuestion autoLogicQuestion)
        {
            bool boolValue = false;
            // References embedded in CompareTo are resolved against the auto-logic question's
            // fragment and repeat row before any comparison.
            string compareTo = AnswerExpressionBuilder.EvaluateValidReferences(m_RuleModel.CompareTo, autoLogicQuestion.WizardFragment, autoLogicQuestion.LayoutRepeatParent);

            switch (m_RuleModel.ComparisonType)
            {
                // Equals, IsNotEqual and Contains compare the value's string form
                // case-insensitively. For example, "YES" equals "yes".
                case ClauseComparisonType.Equals:
                    return value.ToString().EqualsIgnoreCase(compareTo);
                case ClauseComparisonType.IsNotEqual:
                    return value.ToString().NotEqualsIgnoreCase(compareTo);
                case ClauseComparisonType.Contains:
                    return value.ToString().ContainsIgnoreCase(compareTo);
                case ClauseComparisonType.Is:
                case ClauseComparisonType.IsNot:
                    // A numeric value counts as true when non-zero. Any other value counts as true
                    // only for "t", "true", "y" or "yes" in any case.
                    if (Functions.IsNumeric(value))
                        boolValue = Convert.ToInt32(value) != 0;
                    else
                    {
                        string boolString = value.ToString().ToLowerInvariant();
                        if (boolString == "t" || boolString == "true" || boolString == "y" || boolString == "yes")
                            boolValue = true;
                        else
                            boolValue = false;
                    }

                    // The raw CompareTo text, not the resolved one, decides inversion. For
                    // example, value "Yes" with Is and "False" gives true, which is inverted to
                    // false; IsNot with "False" is not inverted and returns true.
                    if ((m_RuleModel.ComparisonType == ClauseComparisonType.IsNot && m_RuleModel.CompareTo == "Selected") ||
                        (m_RuleModel.ComparisonType == ClauseComparisonType.IsNot && m_RuleModel.CompareTo == "True") ||
                        (m_RuleModel.ComparisonType == ClauseComparisonType.Is && m_RuleModel.CompareTo == "False"))
                        boolValue = !boolValue;

                    return boolValue;
            }

            // The ordering comparisons below need a non-empty comparison text, otherwise they
            // fail.
            if (string.IsNullOrEmpty(compareTo) || value == (object)"")
                return false;

            // DateTime values are compared with dates, and everything else with decimals.
            // CompareTo is always parsed with the invariant culture, so value 12.5 with
            // GreaterThan and "10" returns true.
            if (value is DateTime)
            {
                switch (m_RuleModel.ComparisonType)
                {
                    case ClauseComparisonType.GreaterThan:
                        return Convert.ToDateTime(value) > Convert.ToDateTime(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.LessThan:
                        return Convert.ToDateTime(value) < Convert.ToDateTime(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.GreaterThanOrEquals:
                        return Convert.ToDateTime(value) >= Convert.ToDateTime(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.LessThanOrEquals:
                        return Convert.ToDateTime(value) <= Convert.ToDateTime(compareTo, CultureInfo.InvariantCulture);
                }
            }
            else
            {
                switch (m_RuleModel.ComparisonType)
                {
                    case ClauseComparisonType.GreaterThan:
                        return Convert.ToDecimal(value) > Convert.ToDecimal(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.LessThan:
                        return Convert.ToDecimal(value) < Convert.ToDecimal(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.GreaterThanOrEquals:
                        return Convert.ToDecimal(value) >= Convert.ToDecimal(compareTo, CultureInfo.InvariantCulture);
                    case ClauseComparisonType.LessThanOrEquals:
                        return Convert.ToDecimal(value) <= Convert.ToDecimal(compareTo, CultureInfo.InvariantCulture);
                }
            }
            // Comparison types not handled above fail.
            return false;
        }

        public override Clause Clone(RepeatRow layoutRepeatRow)
        {
            // The copy is built recursively: each sub-clause is cloned for the same layout repeat
            // row, so the clone shares the design models but not the runtime clause objects.
            Rule result = new Rule(m_RuleModel, layoutRepeatRow);

            if (HasSubClauses)
            {
                foreach (Clause subRule in SubClauses)
                {
                    result.SubClauses.Add(subRule.Clone(layoutRepeatRow));
                }
            }

            return result;
        }
	}
}
