/*
 * Presents a user-prompt question whose behaviour depends on its model's ValidationType. Value
 * masks passwords and formats currency when read, and parses numeric, currency and time input when
 * written, storing other input unchanged. MaxLength caps numeric widths at the length of
 * decimal.MaxValue. MinTime and MaxTime turn comparison validation rules into inclusive HH:mm
 * bounds, and Cleanup raises CleanUpView after the base cleanup.
 */
using System;

using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.Common;
using System.Globalization;
using UserPromptQuestion = Cybevex.QAWizard.UserPromptQuestion;

namespace Cybevex.ViewModel.Core
{
    /// <summary>
    /// Represents the viewmodel for a user prompt question
    /// </summary>
    public class UserPromptQuestionViewModel : QuestionViewModel<UserPromptQuestion>
    {
        /// <summary>
        /// A non-empty password always reads back as a fixed mask, so the real value does not reach
        /// the view through this getter; an empty or null password returns the raw value. Currency
        /// reads the question's own formatted currency string.
        /// </summary>
        public virtual object Value
        {
            get
            {
                if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Password &&
                    Question.Value != null && Question.Value.ToString() != "")
                {
                    return "######";
                }
                else if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Currency)
                {
                    return Question.ValueAsCurrencyString;
                }
                else
                {
                    return Question.Value;
                }
            }
            // For a numeric question, input that Functions.IsNumeric accepts is stored as a
            // decimal parsed in the current culture; input it rejects falls through the chain to
            // the last branch and is stored as given. Currency and time input that fails to parse
            // is also stored as given.
            set
            {
                if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Numeric &&
                            Functions.IsNumeric(value))
                {
                    Question.Value = decimal.Parse(value.ToString());
                }
                else if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Currency)
                {
                    decimal outdec;
                    // NumberStyles.Currency with the question's currency culture accepts symbols
                    // and group separators, so "$1,234.50" under en-US stores 1234.50.
                    if (decimal.TryParse(value.ToString(), NumberStyles.Currency, Question.CurrencyCulture, out outdec))
                    {
                        Question.Value = outdec;
                    }
                    else
                    {
                        Question.Value = value;
                    }
                }
                else if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Time)
                {
                    DateTime tmpTime;
                    // AllowWhiteSpaces and NoCurrentDateDefault let a bare time such as " 2:30 PM
                    // " parse; only the 24-hour time is kept, so under en-US the string "14:30" is
                    // stored.
                    if (DateTime.TryParse(value.ToString(), CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.NoCurrentDateDefault, out tmpTime))
                    {
                        Question.Value = tmpTime.ToString("HH:mm");
                    }
                    else
                    {
                        Question.Value = value;
                    }
                }
                else
                {
                    Question.Value = value;
                }
            }
        }

        /// <summary>
        /// decimal.MaxValue prints as 29 digits, so a numeric or currency question with a zero,
        /// negative or larger limit gets 29: a MaxLength of 0 or 50 gives 29, and 10 gives 10.
        /// Other types return the model's value as is, even when it is zero or negative.
        /// </summary>
        public int MaxLength
        {
            get
            {
                if (Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Numeric ||
                    Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Currency)
                {
                    if (Question.UserPromptQuestionModel.MaxLength <= 0 ||
                        Question.UserPromptQuestionModel.MaxLength >= decimal.MaxValue.ToString().Length)
                    {
                        return decimal.MaxValue.ToString().Length;
                    }
                }

                return Question.UserPromptQuestionModel.MaxLength;
            }
        }

        #region Constructors
        public UserPromptQuestionViewModel(UserPromptQuestion model)
            : base(model)
        {

        }
        #endregion

        /// <summary>
        /// Raised by Cleanup, with this viewmodel as the argument, after the base cleanup has run.
        /// </summary>
        public event CleanUpEventHandler CleanUpView;

        public override void Cleanup()
        {
            base.Cleanup();

            if (CleanUpView != null)
            {
                CleanUpView(this);
            }
        }

        #region External Event Handlers
        #endregion

        public bool IsPassword
        {
            get
            {
                return Question.UserPromptQuestionModel.ValidationType == Cybevex.Model.ValidationType.Password;
            }
        }

        /// <summary>
        /// The first GreaterThan or GreaterThanOrEquals rule that parses, in the session timezone
        /// and invariant culture, gives the minimum, keeping only its HH:mm part. GreaterThan adds
        /// one minute to make the bound inclusive, so "greater than 09:30" gives "09:31" and 23:59
        /// wraps to "00:00". The result is null when no rule parses.
        /// </summary>
        public string MinTime
        {
            get
            {
                foreach (Cybevex.QAWizard.Design.ValidationRule rule in Question.QuestionModel.Validations)
                {
                    if (rule.ComparisonType == ComparisonType.GreaterThan || rule.ComparisonType == ComparisonType.GreaterThanOrEquals)
                    {
                        DateTime datevalue = DateTime.MinValue;
                        string ruleValue = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(rule.Expression, Question.WizardFragment, Question.LayoutRepeatParent);

                        if (DateHelper.TryParseDate(ruleValue, ref datevalue, Question.WizardFragment.WizardSession.LocalTimezone, System.Globalization.CultureInfo.InvariantCulture))
                        {
                            if (rule.ComparisonType == ComparisonType.GreaterThan)
                                datevalue = datevalue.AddMinutes(1);

                            return datevalue.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture);
                        }
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Mirrors MinTime for LessThan and LessThanOrEquals; LessThan subtracts a minute, so "less
        /// than 17:00" gives "16:59".
        /// </summary>
        public string MaxTime
        {
            get
            {
                foreach (Cybevex.QAWizard.Design.ValidationRule rule in Question.QuestionModel.Validations)
                {
                    if (rule.ComparisonType == ComparisonType.LessThan || rule.ComparisonType == ComparisonType.LessThanOrEquals)
                    {
                        DateTime datevalue = DateTime.MinValue;
                        string ruleValue = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(rule.Expression, Question.WizardFragment, Question.LayoutRepeatParent);

                        if (DateHelper.TryParseDate(ruleValue, ref datevalue, Question.WizardFragment.WizardSession.LocalTimezone, System.Globalization.CultureInfo.InvariantCulture))
                        {
                            if (rule.ComparisonType == ComparisonType.LessThan)
                                datevalue = datevalue.AddMinutes(-1);

                            return datevalue.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture);
                        }
                    }
                }

                return null;
            }
        }
    }
}
