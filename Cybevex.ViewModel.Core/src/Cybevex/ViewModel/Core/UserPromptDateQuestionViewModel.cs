/*
 * Presents a user-prompt question as a date field. The constructor builds a short-date display
 * string and a yyyy-MM-dd string from the stored value. Value converts between the question's
 * untyped value and a nullable DateTime. MinDate and MaxDate turn comparison validation rules into
 * inclusive date bounds, and YearRange joins their years into a from:to string.
 */
using System;
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.Common;
using UserPromptQuestion = Cybevex.QAWizard.UserPromptQuestion;

namespace Cybevex.ViewModel.Core
{
    public class UserPromptDateQuestionViewModel : QuestionViewModel<UserPromptQuestion>
    {
        /// <summary>
        /// This lock is static, so one lock is shared by every instance; it guards only the read of
        /// Question.Value in the Value getter.
        /// </summary>
        private static object valueLock = new object();

        #region Constructors
        /// <summary>
        /// There are three cases. A stored DateTime fills both strings, so 5 March 2024 gives
        /// "2024-03-05" plus the culture's short date. A null raw value gives two empty strings.
        /// Any other raw value, such as text that is not a boxed DateTime, is shown as its text
        /// with no universal string.
        /// </summary>
        public UserPromptDateQuestionViewModel(UserPromptQuestion model)
            : base(model)
        {
            if (Value.HasValue)
            {
                this.ValueString = Value.Value.ToString("d");
                this.ValueUniversalString = Value.Value.ToString("yyyy-MM-dd");
            }
            else if (model.Value == null)
            {
                this.ValueString = "";
                this.ValueUniversalString = "";
            }
            else
            {
                this.ValueString = model.Value.ToString();
                this.ValueUniversalString = "";
            }
        }
        #endregion

        public bool UseNativePicker { get; set; }
        public string ValueString { get; set; }
        public string ValueUniversalString { get; set; }

        /// <summary>
        /// The getter returns null for a null or empty-text value, and also for any value that is
        /// not a boxed DateTime, because the unboxing cast then throws and is caught; a date held
        /// as a string therefore reads as null.
        /// </summary>
        public DateTime? Value
        {
            get
            {
                object value = null;

                lock (valueLock)
                {
                    value = Question.Value;
                }

                if (value == null || string.IsNullOrEmpty(value.ToString()))
                {
                    return null;
                }
                else
                {
                    try
                    {
                        return (DateTime)value;
                    }
                    catch
                    {
                        return (DateTime?)null;
                    }
                }
            }
            set
            {
                if (value.HasValue)
                {
                    Question.Value = value.Value;
                }
                else
                {
                    Question.Value = null;
                }
            }
        }


        public DateTime? MinDate
        {
            get
            {
                foreach (Cybevex.QAWizard.Design.ValidationRule rule in Question.QuestionModel.Validations)
                {
                    // The first GreaterThan or GreaterThanOrEquals rule whose expression parses as a date sets
                    // the minimum; later rules are ignored.
                    if (rule.ComparisonType == ComparisonType.GreaterThan || rule.ComparisonType == ComparisonType.GreaterThanOrEquals)
                    {
                        DateTime datevalue = DateTime.MinValue;
                        string ruleValue = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(rule.Expression, Question.WizardFragment, Question.LayoutRepeatParent);

                        if (DateHelper.TryParseDate(ruleValue, ref datevalue, Question.WizardFragment.WizardSession.LocalTimezone, System.Globalization.CultureInfo.CurrentCulture))
                        {
                            // GreaterThan is exclusive, so the bound moves one day on to the first
                            // allowed date: "greater than 10 March" gives 11 March.
                            if (rule.ComparisonType == ComparisonType.GreaterThan)
                                datevalue = datevalue.AddDays(1);

                            return datevalue;
                        }
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Mirrors MinDate: the first LessThan or LessThanOrEquals rule whose evaluated expression
        /// parses as a date sets the maximum, and the result is null when none parses.
        /// </summary>
        public DateTime? MaxDate
        {
            get
            {
                foreach (Cybevex.QAWizard.Design.ValidationRule rule in Question.QuestionModel.Validations)
                {
                    if (rule.ComparisonType == ComparisonType.LessThan || rule.ComparisonType == ComparisonType.LessThanOrEquals)
                    {
                        DateTime datevalue = DateTime.MinValue;
                        string ruleValue = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(rule.Expression, Question.WizardFragment, Question.LayoutRepeatParent);

                        if (DateHelper.TryParseDate(ruleValue, ref datevalue, Question.WizardFragment.WizardSession.LocalTimezone, System.Globalization.CultureInfo.CurrentCulture))
                        {
                            // LessThan is exclusive, so "less than 10 March" becomes an inclusive
                            // maximum of 9 March.
                            if (rule.ComparisonType == ComparisonType.LessThan)
                                datevalue = datevalue.AddDays(-1);

                            return datevalue;
                        }
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Each side falls back to its relative text when no bound exists, so a minimum in 2020
        /// with no maximum gives "2020:c+100". Each HasValue and Value access re-runs the rule
        /// evaluation.
        /// </summary>
        public string YearRange
        {
            get
            {
                string yearRange = MinDate.HasValue ? MinDate.Value.Year.ToString() : "c-100";
                yearRange += ":";
                yearRange += MaxDate.HasValue ? MaxDate.Value.Year.ToString() : "c+100";

                return yearRange;
            }
        }

        #region External Event Handlers
        #endregion
    }
}
