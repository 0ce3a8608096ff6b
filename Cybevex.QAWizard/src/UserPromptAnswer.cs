/*
 * Implements the answer of a user-prompt question, which reads and writes the question's Value.
 * For output, a currency prompt that asks for formatting returns the question's currency string.
 * Otherwise the raw value is returned, with FormatString applied unless the value is null or an
 * empty string, and an exception while reading Value gives null. Saving defers to the question's
 * GetValueAsString. Loading parses by validation type: dates through DateHelper with the session
 * time zone, numbers and currency as invariant decimals, passwords by decryption, and anything
 * else as plain text.
 */
using System;
using System.Globalization;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.QAWizard.Design;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public sealed class UserPromptAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="UserPromptAnswer" /> class.
        /// </summary>
        public UserPromptAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="UserPromptAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public UserPromptAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets the user prompt question.
        /// </summary>
        public UserPromptQuestion UserPromptQuestion
        {
            get
            {
                return (UserPromptQuestion)base.Question;
            }
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            // The currency path returns before FormatString is considered, so a model format
            // string has no effect on currency prompts.
            if (formatOutput && this.UserPromptQuestion.UserPromptQuestionModel.ValidationType == ValidationType.Currency)
            {
                return this.UserPromptQuestion.ValueAsCurrencyString;
            }

            object result;

            // Any exception from the question's Value getter is turned into null output.
            try
            {
                result = this.Question.Value;
            }
            catch
            {
                result = null;
            }

            if (formatOutput && result != null && !string.IsNullOrEmpty(AnswerModel.FormatString))
            {
                // An empty string is returned as is; any other value, including non-strings, goes
                // through FormatData.
                if (!(result is string) || (string)result != string.Empty)
                {
                    result = FormatData(result, AnswerModel.FormatString);
                }
            }

            return result;
        }

        internal override string GetValueAsString(bool includeDefaults)
        {
            return this.UserPromptQuestion.GetValueAsString(includeDefaults);
        }

        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
            object text = this.Question.Value;

            // The design model is cast to the user-prompt model to read its validation type.
            ValidationType validationType = ((Cybevex.QAWizard.Design.UserPromptQuestion)this.Question.QuestionModel).ValidationType;

            switch (validationType)
            {
                case ValidationType.DateType:
                    // An empty input stores string.Empty rather than null.
                    if (string.IsNullOrEmpty(value))
                    {
                        this.Question.Value = string.Empty;
                    }
                    else
                    {
                        DateTime dateValue = DateTime.MinValue;
                        // When the date cannot be parsed, Value is left as it was.
                        if (Common.DateHelper.TryParseDate(value, ref dateValue, this.Question.WizardFragment.WizardSession.LocalTimezone, formatProvider))
                        {
                            this.Question.Value = dateValue;
                            break;
                        }
                    }

                    break;

                case ValidationType.Numeric:
                // Currency values are parsed the same way as plain numbers.
                case ValidationType.Currency:
                    if (string.IsNullOrEmpty(value))
                    {
                        this.Question.Value = string.Empty;
                    }
                    else
                    {
                        // Always parsed with the invariant culture, whatever formatProvider is, so
                        // "1234.5" reads as 1234.5. Text that does not parse throws
                        // FormatException, which is not caught here.
                        this.Question.Value = decimal.Parse(value, CultureInfo.InvariantCulture.NumberFormat);
                    }
                    break;

                case ValidationType.Password:
                    if (string.IsNullOrEmpty(value))
                    {
                        this.Question.Value = string.Empty;
                    }
                    else
                    {
                        // The IDataProtect implementation is resolved from the service locator at
                        // each call, so one must be registered before a password is loaded.
                        IDataProtect dataProtect = ServiceLocator.Current.GetInstance<IDataProtect>();
                        // The saved text is decrypted from Base64, using the question GUID as the
                        // second argument.
                        this.Question.Value = dataProtect.Decrypt(Convert.FromBase64String(value), this.Question.QuestionGuid.ToString());
                    }
                    break;

                default:
                    // Other validation types store the text unchanged.
                    this.Question.Value = value;
                    break;
            }
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            UserPromptAnswer answer = new UserPromptAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }
    }
}
