/*
 * Defines an event-args type carrying a fixed active flag and several sealed wizard question types
 * built on Question. The rich-text question rewrites its stored HTML by finding each marked
 * reference span and replacing the span's inner text with the evaluated answer expression. The
 * simple logic question maps an empty value to false. The user-prompt question validates answers
 * by their model validation type and turns them into invariant, encrypted or XML-escaped strings.
 * The variable question attaches its answers to their references once it becomes a parent
 * question. Each Clone creates a blank instance of the same type and passes it to the base Clone
 * overload to be populated.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Resources;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Event arguments that carry one read-only boolean, fixed when the object is constructed.
    /// </summary>
    public class ActiveEventArgs : EventArgs
    {
        private bool m_Active;

        public ActiveEventArgs(bool active)
        {
            m_Active = active;
        }

        public bool Active
        {
            get { return m_Active; }
        }
    }

    /// <summary>
    /// Question whose value is HTML text that can embed live references to other answers.
    /// </summary>
    [Serializable]
    public sealed class RichTextQuestion : Question
    {
        #region Constructors

        public RichTextQuestion()
        { }

        public RichTextQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent) : 
            base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }
        #endregion

        #region Properties
        /// <summary>
        /// Casts the shared question model to the rich-text design type, so it assumes the model
        /// was built as one.
        /// </summary>
        public Design.RichTextQuestion RichTextQuestionModel
        {
            get { return (Design.RichTextQuestion)QuestionModel; }
        }
        #endregion

        #region Methods

        /// <summary>
        /// The mandatory check runs first; the model's validation rules run only if that passed and
        /// the value is non-empty, so an empty optional answer always passes.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool isValid = true;

            if (IsMandatory && string.IsNullOrEmpty((string)Value))
            {
                LastValidationMessage = Strings.RequiredField;
                isValid = false;
            }

            if (isValid && QuestionModel.HasValidationRules && !string.IsNullOrEmpty(System.Convert.ToString(Value)))
            {
                isValid = ValidateRules(Value, QuestionModel.Validations, Strings.Value);
            }

            return isValid;
        }

        /// <summary>
        /// Every reference span is marked by the same literal opening text, followed by an optional
        /// 36-character fragment GUID and then the reference expression up to the closing quote.
        /// Each span's old inner content is replaced with the expression evaluated now. For
        /// example, with the value "Q1" as the reference and "old" as the span's inner text, "old"
        /// is removed and the evaluation result of "Q1" is inserted in its place.
        /// </summary>
        internal override object GetValue()
        {
            string retVal = Convert.ToString(base.GetValue() ?? "");

            int startPos = retVal.IndexOf("<span class=\"mceNonEditable\" data-qref=\"", StringComparison.OrdinalIgnoreCase);
            while (startPos != -1)
            {
                //Get the fragment guid from 'data-qref'
                Guid referenceGuid = Guid.Empty;
                // With no fragment GUID prefix, the reference is evaluated against the
                // session-level fragment.
                WizardFragment referenceFragment = WizardFragment.WizardSession;
                // The marker text is exactly 40 characters long, so this moves startPos to the
                // first character of the data-qref value.
                startPos += 40;
                // A GUID in the standard 8-4-4-4-12 form has a hyphen at offset 8, which serves as
                // a quick test before parsing. An out-of-range index on a short string is
                // swallowed, leaving the session fragment in use.
                try {
                    if (retVal[startPos + 8] == '-' && 
                        Guid.TryParse(retVal.Substring(startPos, 36), out referenceGuid))
                    {
                        // The 36 GUID characters are skipped, so the reference text starts right
                        // after them.
                        startPos += 36;
                        referenceFragment = WizardFragment.FindFragmentInstance(referenceGuid);
                    }
                } catch { }

                //Find the end of the value
                int endValuePos = retVal.IndexOf("\">", startPos);
                // referenceValue is whatever follows the optional GUID, up to the `">` that closes
                // the opening tag.
                string referenceValue = retVal.Substring(startPos, endValuePos - startPos);

                //Find the end of the rich text object
                retVal = retVal.Remove(endValuePos + 2, FindEndSpan(retVal, endValuePos + 2) - endValuePos - 2);

                AnswerExpressionBuilder expressionBuilder = new AnswerExpressionBuilder();
                retVal = retVal.Insert(endValuePos + 2,
                    expressionBuilder.Evaluate(referenceValue, referenceFragment,
                    null, true, LayoutRepeatParent, false, "", null, null).ToString());

                // The search resumes a few characters past the current opening tag, so the same
                // marker is not found again. Any markers inside the newly inserted text are still
                // searched and expanded.
                startPos = retVal.IndexOf("<span class=\"mceNonEditable\" data-qref=\"", endValuePos + 9, StringComparison.OrdinalIgnoreCase);
            }

            return retVal;
        }

        /// <summary>
        /// Returns the index of the `&lt;/span&gt;` that closes the span whose content starts at
        /// startIndex. It skips nested `&lt;span` tags by recursing into each one. For example, for
        /// "a&lt;span&gt;b&lt;/span&gt;c&lt;/span&gt;" starting at 0, the nested span found at 1 is
        /// resolved to its closing tag at 8, and the search then continues to return 16.
        /// </summary>
        private int FindEndSpan(string toSearch, int startIndex)
        {
            //note: this will return the first index in nested tags.
            int retPos = startIndex;

            //Find the first closing span tag
            int closingSpanPos = toSearch.IndexOf("</span>", retPos);
            //Find the first opening span tag
            int openingSpanPos = toSearch.IndexOf("<span", retPos, closingSpanPos - retPos);

            //find the last closing span tag
            while (openingSpanPos != -1)
            {
                // The recursion starts inside the nested opening tag, so it looks for that tag's
                // own closing tag.
                retPos = FindEndSpan(toSearch, openingSpanPos + 4);
                // Starting past retPos skips the nested closing tag just found, so the next
                // `</span>` is a candidate for this level.
                closingSpanPos = toSearch.IndexOf("</span>", retPos + 4);

                // The count confines the search for further nested openings to text before the
                // candidate closing tag.
                openingSpanPos = toSearch.IndexOf("<span", retPos + 4, closingSpanPos - retPos);
            }

            return closingSpanPos;
        }

        /// <summary>
        /// The same clone pattern is used by every subclass here: an empty instance is created and
        /// the base Clone fills it for the target fragment and parents.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            RichTextQuestion instance = new RichTextQuestion();
            Clone(instance, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return instance;
        }

        /// <summary>
        /// Runs the base wiring first. When the model shows protected fields, it also wires each
        /// protected field reference of the wizard model against this question's page and repeat
        /// parent, passing the changed row through.
        /// </summary>
        internal override void WireReferences(RepeatRow changedRow)
        {
            base.WireReferences(changedRow);

            if (RichTextQuestionModel.ShowProtectedFields)
            {
                Page parentPage = FindPage();

                foreach (ProtectedField field in WizardFragment.WizardModel.ProtectedFields)
                {
                    AnswerExpressionBuilder.WireParentReferences(field.Reference, parentPage, LayoutRepeatParent, null,
                        null, null, changedRow, true, this, WizardFragment);
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// A logic question whose empty value is reported as false instead of an empty string.
    /// </summary>
    [Serializable]
    public sealed class SimpleLogicQuestion : LogicQuestion
    {
        #region Constructors

        public SimpleLogicQuestion()
        { }

        public SimpleLogicQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent) :
            base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }

        #endregion

        #region Methods

        /// <summary>
        /// The comparison ignores case. "", "0", "n", "no", "f" and "false" give false, and any
        /// other text, such as "x" or "2", gives true.
        /// </summary>
        private bool StringToBool(string inputString)
        {
            switch (inputString.ToLowerInvariant())
            {
                case "":
                case "0":
                case "n":
                case "no":
                case "f":
                case "false":
                    return false;
                default:
                    break;
            }
            return true;
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            SimpleLogicQuestion instance = new SimpleLogicQuestion();
            Clone(instance, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return instance;
        }

        /// <summary>
        /// Only an empty string form is mapped to false. Any other base value is returned unchanged
        /// and is not converted to a bool.
        /// </summary>
        internal override object GetValue()
        {
            object retVal = base.GetValue();

            if (string.IsNullOrEmpty(retVal.ToString()))
                return false;
            else
                return retVal;
        }
        #endregion
    }

    /// <summary>
    /// Free-entry question whose checks and string output both depend on the model's
    /// ValidationType.
    /// </summary>
    [Serializable]
    public sealed class UserPromptQuestion : Question
    {
        #region Constants

        public const string PASSWORD_DEFAULT = "######";
        #endregion

        #region Contructors

        public UserPromptQuestion()
        { }

        public UserPromptQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent) : 
            base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }

        #endregion

        #region Properties

        public Design.UserPromptQuestion UserPromptQuestionModel
        {
            get { return (Design.UserPromptQuestion)QuestionModel; }
        }
        #endregion

        #region Methods

        /// <summary>
        /// The checks run in a fixed order: mandatory, type-specific format, maximum length, then
        /// model rules. Each later stage runs only while isValid is still true, so
        /// LastValidationMessage holds the first failure found.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool isValid = true;

            object value = Value;

            if (IsMandatory)
            {
                if (value == null || (value is String && string.IsNullOrEmpty((string)value)))
                {
                    LastValidationMessage = Strings.RequiredField;
                    isValid = false;
                }
            }

            // messageText only holds the string form of the value during the length check below.
            string messageText;
            if (isValid)
            {
                // DateTime.MaxValue acts as the "no date obtained" marker, so the weekday check
                // below is skipped for empty answers. A DateTime answer is accepted as is. A
                // string is parsed in the session's local timezone; "today" is also accepted. Any
                // other non-empty string is reported as an invalid date.
                if (UserPromptQuestionModel.ValidationType == ValidationType.DateType)
                {
                    //Check the answer is a valid date
                    var val = new DateTime(DateTime.MaxValue.Ticks);
                    if (value is DateTime)
                    {
                        val = (DateTime)value;
                    }
                    else if (value as string != null && value as string != "")
                    {
                        if (!DateHelper.TryParseDate(value.ToString(), ref val, WizardFragment.WizardSession.LocalTimezone, CultureInfo.CurrentCulture)
                            && !(value as string).EqualsIgnoreCase("today"))
                        {
                            LastValidationMessage = Strings.InvalidDate;
                            isValid = false;
                        }
                    }
                    if (val != DateTime.MaxValue)
                    {
                        isValid = CheckValidWeekDay(val);
                    }
                }
                else if (UserPromptQuestionModel.ValidationType == ValidationType.Numeric ||
                    UserPromptQuestionModel.ValidationType == ValidationType.Currency)
                {
                    //Check value is a number
                    if (!Functions.IsNumeric(value) && !string.IsNullOrEmpty(value as string))
                    {
                        LastValidationMessage = Strings.NumericType;
                        isValid = false;
                    }

                    // A string can pass IsNumeric but still not parse as a decimal, for example
                    // when it is beyond decimal's range of about 7.9e28. That case gets the
                    // separate too-small-or-large message.
                    if (!string.IsNullOrEmpty(value as string) && isValid)
                    {
                        decimal convertedValue;
                        if (!decimal.TryParse(value.ToString(),
                            out convertedValue))
                        {
                            LastValidationMessage = Strings.ValueTooSmallOrLarge;
                            isValid = false;
                        }
                    }
                }
                else if (UserPromptQuestionModel.ValidationType == ValidationType.Email)
                {
                    if (!string.IsNullOrEmpty(value as string) && !Functions.IsValidEmailAddress(value as string))
                    {
                        LastValidationMessage = Strings.InvalidEmail;
                        isValid = false;
                    }
                }
                else if (UserPromptQuestionModel.ValidationType == ValidationType.Time)
                {
                    DateTime dt;
                    // The time must be exactly two-digit 24-hour hours and minutes: "09:05" and
                    // "21:30" pass, while "9:05" fails.
                    if (!string.IsNullOrEmpty(value as string) && !DateTime.TryParseExact(value.ToString(), "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
                    {
                        LastValidationMessage = Strings.InvalidTime;
                        isValid = false;
                    }
                }
            }

            //CheckMaximumLength
            if (isValid)
            {
                // Only Text, Email, Password and PhoneNumber answers are length-limited, and a
                // MaxLength of zero or less means no limit. For example, with MaxLength 5,
                // "abcdef" fails.
                if (UserPromptQuestionModel.ValidationType == ValidationType.Text |
                    UserPromptQuestionModel.ValidationType == ValidationType.Email |
                    UserPromptQuestionModel.ValidationType == ValidationType.Password |
                    UserPromptQuestionModel.ValidationType == ValidationType.PhoneNumber)
                {
                    if (UserPromptQuestionModel.MaxLength > 0 && 
                        (messageText = value as string) != null && messageText.Length > UserPromptQuestionModel.MaxLength)
                    {
                        LastValidationMessage = String.Format(Strings.LengthNoMoreThan,
                            UserPromptQuestionModel.MaxLength, "");
                        isValid = false;
                    }
                }
            }

            //Check regex validation if we haven't failed already and we have validation
            if (isValid && QuestionModel.HasValidationRules && !string.IsNullOrEmpty(System.Convert.ToString(value)))
            {
                isValid = ValidateRules(value, QuestionModel.Validations, Strings.Value);
            }

            return isValid;
        }

        /// <summary>
        /// Has a side effect: on a Saturday or Sunday it sets the validation message as well as
        /// returning false. Without WeekdaysOnly, any date passes.
        /// </summary>
        internal bool CheckValidWeekDay(DateTime date)
        {
            if (UserPromptQuestionModel.WeekdaysOnly)
            {
                if (date.DayOfWeek == DayOfWeek.Saturday ||
                    date.DayOfWeek == DayOfWeek.Sunday)
                {
                    LastValidationMessage = Strings.PleaseSelectAWeekDay;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Converts the answer into a culture-independent string. A null or empty value, or a date
        /// or number that cannot be converted, gives "". A conversion failure also adds an error
        /// message to the session.
        /// </summary>
        internal string GetValueAsString(bool includeDefaults)
        {
            object value = GetValue(includeDefaults);
            string retVal = null;
            if (value == null || (value is String && string.IsNullOrEmpty((string)value)))
            {
                retVal = "";
            }
            else
            {
                switch (UserPromptQuestionModel.ValidationType)
                {
                    case ValidationType.DateType:
                        // DateTime.MinValue marks "no usable date" and results in an empty string.
                        var ticksAns = DateTime.MinValue;
                        if (value is DateTime)
                        {
                            ticksAns = (DateTime)value;
                        }
                        else if (!DateTime.TryParse((string)value, out ticksAns))
                        {
                            WizardFragment.WizardSession.AddMessage(new Message("Wizard to Answer File: Error converting " + value + " to a date for question " + ID, MessageLevel.Error, "ValidationMessage"));
                            ticksAns = DateTime.MinValue;
                        }

                        if (ticksAns == DateTime.MinValue)
                        {
                            retVal = "";
                        }
                        else
                        {
                            // Dates are written as invariant ISO dates; for example, 5 March 2021
                            // becomes "2021-03-05".
                            retVal = ticksAns.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                        }
                        break;
                    case ValidationType.Numeric:
                    case ValidationType.Currency:
                        decimal numAns;
                        if (decimal.TryParse(value.ToString(), out numAns))
                        {
                            // The value is parsed with the current culture and written with the
                            // invariant format, so, for example, a parsed 1234.5 is always written
                            // as "1234.5".
                            retVal = numAns.ToString(CultureInfo.InvariantCulture.NumberFormat);
                        }
                        else
                        {
                            WizardFragment.WizardSession.AddMessage(new Message("Wizard to Answer File: Error converting " + value + " to a number for question " + ID, MessageLevel.Error, "ValidationMessage"));
                            retVal = "";
                        }
                        break;
                    case ValidationType.Password:
                        // Passwords are never written in clear. The service resolved from the
                        // locator encrypts the text, with the question GUID string as the second
                        // argument, and the bytes are stored as Base64.
                        var cryptoService = ServiceLocator.Current.GetInstance<Cybevex.Model.IDataProtect>();
                        var ansEncodedBytes = cryptoService.Encrypt(value.ToString(), QuestionGuid.ToString());
                        retVal = Convert.ToBase64String(ansEncodedBytes);
                        break;
                    default:
                        // Every other validation type is passed through XmlHelper.GetString.
                        retVal = XmlHelper.GetString(value.ToString());
                        break;
                }
            }

            return retVal;
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            UserPromptQuestion instance = new UserPromptQuestion();
            Clone(instance, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return instance;
        }

        /// <summary>
        /// Returns "" for an empty answer. Otherwise it parses non-decimal values as currency in
        /// CurrencyCulture and formats them with the model's decimal places, so DecimalPlaces 2
        /// builds the format "{0:C2}". If parsing or formatting throws, the raw text is returned.
        /// </summary>
        public string ValueAsCurrencyString
        {
            get
            {
                object value = Value;
                if (value == null || (value is string && (string)value == string.Empty))
                {
                    return string.Empty;
                }

                try
                {
                    CultureInfo currencyCulture = CurrencyCulture;

                    if (!(value is decimal))
                    {
                        value = decimal.Parse(value.ToString(), NumberStyles.Currency, currencyCulture);
                    }
                    return string.Format(currencyCulture, "{0:C" + UserPromptQuestionModel.DecimalPlaces.ToString() + "}", value);
                }
                catch
                {
                    return value.ToString();
                }
            }
        }

        /// <summary>
        /// Starts from the current culture and returns it unchanged when its currency symbol and
        /// both patterns match the model. Otherwise it returns a clone with those three settings
        /// overridden, because the current culture's number format may be read-only.
        /// </summary>
        public CultureInfo CurrencyCulture
        {
            get
            {
                var question = UserPromptQuestionModel;
                CultureInfo currencyCulture = CultureInfo.CurrentCulture;
                if (currencyCulture.NumberFormat.CurrencySymbol != question.CurrencySymbol ||
                    currencyCulture.NumberFormat.CurrencyPositivePattern != question.CurrencyPositivePattern ||
                    currencyCulture.NumberFormat.CurrencyNegativePattern != question.CurrencyNegativePattern)
                {
                    currencyCulture = (CultureInfo) currencyCulture.Clone();
                    currencyCulture.NumberFormat.CurrencySymbol = question.CurrencySymbol;
                    currencyCulture.NumberFormat.CurrencyPositivePattern = question.CurrencyPositivePattern;
                    currencyCulture.NumberFormat.CurrencyNegativePattern = question.CurrencyNegativePattern;
                }

                return currencyCulture;
            }
        }

        /// <summary>
        /// The answerGuid argument is ignored; the question's whole value is returned.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            return Value;
        }
        #endregion
    }

    /// <summary>
    /// Question whose answers are variables that can be shown while troubleshooting.
    /// </summary>
    [Serializable]
    public sealed class VariableQuestion : Question
    {
        #region Constructors

        public VariableQuestion()
        { }

        public VariableQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent) : 
            base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }
        #endregion

        /// <summary>
        /// Acts only on a real change. Becoming a parent attaches every answer to its references,
        /// while clearing the flag does nothing more than store false.
        /// </summary>
        public override bool IsParentQuestion
        {
            get { return base.IsParentQuestion; }
            set
            {
                if (base.IsParentQuestion != value)
                {
                    base.IsParentQuestion = value;
                    if (value)
                        AttachToReferences();
                }
            }
        }

        private void AttachToReferences()
        {
            // Every answer is cast to VariableAnswer, so this question must only hold answers of
            // that type.
            foreach (var ans in Answers)
            {
                ((VariableAnswer)ans).AttachToReferences();
            }
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            var instance = new VariableQuestion();
            Clone(instance, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return instance;
        }

        /// <summary>
        /// Resolves the given answer and returns its output value, or null when no answer has that
        /// GUID.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            Answer answer = FindAnswer(answerGuid);
            if (answer == null)
            {
                return null;
            }

            return answer.OutputValue(true);
        }

        /// <summary>
        /// The question is forced to display exactly when the session's troubleshooting settings
        /// ask for variables to be shown.
        /// </summary>
        protected override bool AlwaysDisplay()
        {
            return WizardFragment.WizardSession.Troubleshooting.ShowVariables;
        }
    }
}
