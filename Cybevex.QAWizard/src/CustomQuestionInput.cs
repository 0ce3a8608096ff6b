using System;

using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Item for rendering with a custom question.
    /// </summary>
    [Serializable()]
    public class CustomQuestionInput
    {
        private CustomQuestion m_ParentQuestion;
        private bool m_RefreshingValue;

        /// <summary>
        /// Gets or sets the value of this item.
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// Gets or sets the input this item refers to.
        /// </summary>
        public RoutingOption InputModel { get; set; }

        /// <summary>
        /// Creates a new instance of this class.
        /// </summary>
        /// <param name="inputModel">Input model to retrieve data from.</param>
        /// <param name="parentQuestion">The Parent question.</param>
        public CustomQuestionInput(RoutingOption inputModel, CustomQuestion parentQuestion)
        {
            InputModel = inputModel;
            m_ParentQuestion = parentQuestion;
        }

        /// <summary>
        /// Creates a new instance of this class.
        /// </summary>
        /// <param name="inputModel">Input model to retrieve data from.</param>
        /// <param name="layoutRepeatParent">The page which this layout item sits on.</param>
        /// <param name="value">The value of the user questions input.</param>
        /// <param name="parentQuestion">The Parent question.</param>
        internal CustomQuestionInput(RoutingOption inputModel, RepeatRow layoutRepeatParent, string value, CustomQuestion parentQuestion)
        {
            InputModel = inputModel;
            this.Value = value;
            m_ParentQuestion = parentQuestion;
        }

        /// <summary>
        /// Gets the input type id.
        /// </summary>
        public Guid InputTypeId
        {
            get
            {
                // InputModel must be set, otherwise reading this throws.
                return InputModel.ElementTypeId;
            }
        }

        /// <summary>
        /// Gets the identifier of the input.
        /// </summary>
        public string Key
        {
            get
            {
                return InputModel.Key;
            }
        }

        internal void RefreshValue()
        {
            // A nested call made while the expression is being evaluated returns at once,
            // leaving Value and the guard to the outer call.
            if (m_RefreshingValue)
            {
                return;
            }

            try
            {
                m_RefreshingValue = true;
                var expressionResult = AnswerExpressionBuilder.RoutingOptionValue(InputModel, m_ParentQuestion.WizardFragment, m_ParentQuestion.LayoutRepeatParent);
                // An array result takes its first element, and an empty array throws. Any other
                // non-string result fails the cast. A null result sets Value to null.
                if (expressionResult is string[])
                {
                    this.Value = ((string[])expressionResult)[0];
                }
                else
                {
                    this.Value = (string)expressionResult;
                }
            }
            catch (Exception e)
            {
                // Failures are reported as an error on the session rather than thrown, and Value
                // keeps its previous content.
                m_ParentQuestion.WizardFragment.WizardSession.AddMessage(new Message(((Design.Question)m_ParentQuestion.CustomQuestionModel).Text + " Failure: Problem loading input - " + e.Message, MessageLevel.Error));
            }
            finally
            {
                m_RefreshingValue = false;
            }
        }
    }
}
