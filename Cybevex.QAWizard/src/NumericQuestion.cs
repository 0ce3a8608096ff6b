/*
 * Implements a question for a number. Validation checks, in order, that the value is numeric, that
 * it falls within the model's minimum and maximum, and that it passes the model's validation
 * rules. Each step runs only when the previous ones passed. GetValueAsString turns the value into
 * an invariant-culture string, or an empty string when it is blank or cannot be read as a number.
 */
using System;
using System.Globalization;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Resources;
using Question = Cybevex.QAWizard.Design.Question;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The parameterless constructor is used by Clone.
    /// </summary>
    [Serializable]
    public sealed class NumericQuestion : Question
    {

        #region Constructor

        public NumericQuestion() { }
       
        public NumericQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the model representing this control from the database.
        /// </summary>
        public Design.NumericQuestion NumericQuestionModel
        {
            // The model is cast to Design.NumericQuestion, so a model of another type throws here.
            get { return (Design.NumericQuestion)QuestionModel; }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// A null or empty value skips every check and passes, so emptiness is not tested here. For
        /// example, "abc" fails with the numeric message, and "150" with a maximum of 100 fails
        /// with the range message.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool retValue = true;
            object value = Value;

            // This field must contain a number.
            if (!Functions.IsNumeric(value) && !string.IsNullOrEmpty(value as string))
            {
                LastValidationMessage = Strings.NumericType;
                retValue = false;
            }

            // Check maximum and minimum values
            if (!string.IsNullOrEmpty(Convert.ToString(value)) && retValue)
            {
                decimal decimalValue;

                // TryParse uses the current culture. Any value it cannot read gets the range
                // message rather than the numeric one.
                if (!decimal.TryParse(value.ToString(), out decimalValue))
                {
                    LastValidationMessage = Strings.ValueTooSmallOrLarge;
                    retValue = false;
                }
                else if (decimalValue < NumericQuestionModel.MinimumValue || decimalValue > NumericQuestionModel.MaximumValue)
                {
                    LastValidationMessage = Strings.ValueTooSmallOrLarge;
                    retValue = false;
                }
            }

            // Check validation rules for this question.
            if (retValue && QuestionModel.HasValidationRules && !string.IsNullOrEmpty(Convert.ToString(value)))
            {
                // Rules run only on a non-empty value that already passed the type and range
                // checks.
                retValue = ValidateRules(value, QuestionModel.Validations, Strings.Value);
            }

            return retValue;
        }

        /// <summary>
        /// Retrieve the value as a number formatted in the invariant culture (for Excel definitions)
        /// </summary>
        /// <param name="includeDefaults">True to return the default value when a user answer is not available, otherwise false</param>
        /// <returns>Value as a string</returns>
        internal string GetValueAsString(bool includeDefaults)
        {
            // Blank values give "". Otherwise the value is parsed in the current culture and
            // written in the invariant culture; for example, "1,5" under a comma-decimal culture
            // becomes "1.5".
            object objValue = GetValue(includeDefaults);
            string retValue = null;
            if (objValue == null || (objValue is string && string.IsNullOrEmpty((string)objValue)))
            {
                //Blank strings
                retValue = "";
            }
            else
            {
                //Check for packed number representation
                decimal decimalValue;
                if (decimal.TryParse(objValue.ToString(), out decimalValue))
                {
                    retValue = decimalValue.ToString(NumberFormatInfo.InvariantInfo);
                }
                else
                {
                    //Write to log if issue with conversion to number
                    WizardFragment.WizardSession.AddMessage(new Message(string.Concat("Wizard to Answer File: Error converting ", objValue, " to a number for question ", ID), MessageLevel.Info, "ValidationMessage"));
                    // A value that cannot be parsed is logged at Info level and written as "", so
                    // it does not break the output.
                    retValue = "";
                }
            }
            return retValue;

        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            NumericQuestion newQuestion = new NumericQuestion();
            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            return newQuestion;
        }

        /// <summary>
        /// Ignores answerGuid and always returns the raw Value.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            return Value;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Always false, whatever the model says.
        /// </summary>
        public override bool IsOptionalShowing
        {
            get { return false; }
        }

        #endregion

    }
}
