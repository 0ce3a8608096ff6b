/*
 * Implements a question whose answering, validation, HTML rendering and answer-file storage are
 * all handled by a custom question service resolved from the service locator. Every service call
 * is keyed by the model's CustomQuestionTypeId. The question's state is passed as a Properties
 * object that wraps the Attributes dictionary. Inputs are built from the model's routing options.
 * When a referenced control, repeat row or input changes, UpdateInputs refreshes each input and
 * tells the service which ones changed. SetDefaults creates Properties, so it must run before
 * validation, WriteHtml or serialization use it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Resources;
using Question = Cybevex.QAWizard.Design.Question;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Inputs and Attributes are public fields set up at construction, so a clone or a new instance
    /// always starts with empty, non-null collections.
    /// </summary>
    [Serializable]
    public sealed class CustomQuestion : Question
    {

        #region Constructor

        /// <summary>
        /// Used by Clone, which fills the new instance through the base Clone and then copies
        /// Inputs and Attributes itself.
        /// </summary>
        public CustomQuestion() { }

        /// <summary>
        /// The model is cast to Design.CustomQuestion, so a model of any other type throws
        /// InvalidCastException here. Each routing option becomes one input that holds a reference
        /// back to this question.
        /// </summary>
        public CustomQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
            foreach (RoutingOption input in ((Design.CustomQuestion)questionModel).Inputs)
            {
                Inputs.Add(new CustomQuestionInput(input, this));
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the model representing this control from local datasource.
        /// </summary>
        public Design.CustomQuestion CustomQuestionModel
        {
            // Uses the same cast as the constructor and fails the same way for a model of another
            // type.
            get { return (Design.CustomQuestion)QuestionModel; }
        }

        /// <summary>
        /// Gets/sets the Properties
        /// </summary>
        public CustomQuestionProperties Properties { get; set; }

        /// <summary>
        /// List of inputs
        /// </summary>
        public List<CustomQuestionInput> Inputs = new List<CustomQuestionInput>();

        /// <summary>
        /// List of attributes
        /// </summary>
        public Dictionary<Guid, object> Attributes = new Dictionary<Guid, object>();

        #endregion 

        #region Private Functions

        /// <summary>
        /// Resolves the service again on each call rather than caching it, so every method picks up
        /// whatever implementation the locator currently returns.
        /// </summary>
        private ICustomQuestionService CustomQuestionService()
        {
            return ServiceLocator.Current.GetInstance<ICustomQuestionService>();
        }

        #endregion

        #region Overrides

        /// <summary>
        /// The mandatory check runs first and stops on failure, so the service's own rules only see
        /// answered or optional questions. Any exception from the service is logged and swallowed,
        /// and the method then returns true, so a failing service never blocks the wizard.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            try
            {
                if (IsMandatory)
                {
                    // Custom question should indicate if an item has been selected.
                    if (!CustomQuestionService().HasBeenAnswered(CustomQuestionModel.CustomQuestionTypeId, Properties))
                    {
                        LastValidationMessage = Strings.RequiredField;
                        return false;
                    }
                }

                // Check any rules applied by the custom logic.
                string message = "";
                // The message starts empty, and the service may overwrite it through the ref
                // parameter; it is shown only when IsValid returns false.
                bool valid = CustomQuestionService().IsValid(CustomQuestionModel.CustomQuestionTypeId, Properties, ref message);

                if (!valid)
                {
                    LastValidationMessage = message;
                    return false;
                }
            }
            catch (Exception ex)
            {
                // The error is logged at Info level and the question is treated as valid.
                WizardFragment.WizardSession.AddMessage(new Message("Custom Question Error (" + QuestionModel.Text + "): " + ex.Message, MessageLevel.Info));
            }

            return true;
        }

        /// <summary>
        /// Each input is rebuilt against the new repeat parent but keeps its current Value, so a
        /// cloned row starts with the same input values as its source.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            CustomQuestion newQuestion = new CustomQuestion();
            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            foreach (CustomQuestionInput input in Inputs)
            {
                newQuestion.Inputs.Add(new CustomQuestionInput(input.InputModel, layoutRepeatParent, input.Value, newQuestion));
            }

            // Only the dictionary is new; values that are reference types end up shared between
            // this question and the clone.
            foreach (Guid attribute in Attributes.Keys)
            {
                newQuestion.Attributes.Add(attribute, Attributes[attribute]);
            }

            return newQuestion;
        }

        public override bool IsParentQuestion
        {

            set
            {
                base.IsParentQuestion = value;
            }
            get
            {
                return base.IsParentQuestion;
            }
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Write the HTML using the server functions.
        /// </summary>
        /// <param name="idPrefix">Prefix to use on all the WCRE ids.</param>
        /// <param name="writer">Output stream.</param>
        public void WriteHtml(string idPrefix, TextWriter writer)
        {
            // If the service throws, the error is logged at Error level and the question shows the
            // loading error as its validation message instead of failing the page.
            try
            {
                CustomQuestionService().WriteHtml(CustomQuestionModel.CustomQuestionTypeId, idPrefix, Properties, writer);
            }
            catch (Exception ex)
            {
                WizardFragment.WizardSession.AddMessage(new Message("Custom Question Error (" + QuestionModel.Text + "): " + ex.Message, MessageLevel.Error));
                LastValidationMessage = Strings.ErrorLoadingQuestion;
            }

            // Add general messages from this question instance.
            foreach (Message message in Properties.Messages)
            {
                // Runs whether or not rendering succeeded, and forwards whatever messages
                // Properties holds at the time of each call.
                WizardFragment.WizardSession.AddMessage(message);
            }
        }

        /// <summary>
        /// Update the input variable that was updated by the user.
        /// </summary>
        /// <param name="sender">Input question.</param>
        /// <param name="e">Event args.</param>
        public void OnInputChanged(object sender, EventArgs e)
        {
            // While an answer file is loading, input changes are ignored, so restoring saved
            // values does not trigger InputChanged calls on the service.
            if (!WizardFragment.WizardSession.AnswerFileLoadMode)
            {
                UpdateInputs();
            }
        }

        /// <summary>
        /// Wiring happens only for visible questions or realtime parents. Each input is wired with
        /// this question's three handlers, and changedRow lets references inside the same repeat
        /// row bind to that row.
        /// </summary>
        internal override void WireReferences(RepeatRow changedRow)
        {
            // Sometimes referenced controls are in the same repeat row as this control.
            // Wire those up again using the new row.

            if (QuestionModel.Visibility || IsRealtimeParentQuestion)
            {
                foreach (CustomQuestionInput input in Inputs)
                {
                    AnswerExpressionBuilder.WireRoutingOption(input.InputModel, FindPage(), LayoutRepeatParent, new ValueChangedEventHandler(InputValueChanged), new RowsModifiedEventHandler(ParentRepeatModified), new RowMovedEventHandler(ParentRowMoved), changedRow, WizardFragment, this, false);
                }
            }
        }

        /// <summary>
        /// When rows are added, references are rewired for each new row first. UpdateInputs then
        /// runs for every kind of modification, including removals.
        /// </summary>
        internal void ParentRepeatModified(RepeatModifiedEventArgs args)
        {

            if (args.ModificationType == RepeatModifiedEventArgs.RepeatModificationType.Add)
            {
                foreach (RepeatRow row in args.Rows)
                {
                    WireReferences(row);
                }
            }

            // Changed by another control on this page.
            UpdateInputs();
        }

        /// <summary>
        /// Any change in a referenced value leads to a full refresh of all inputs, not just the one
        /// that changed.
        /// </summary>
        internal void InputValueChanged(object sender, ValueChangedEventArgs e)
        {
            // Changed by another control on this page.
            UpdateInputs();
        }

        /// <summary>
        /// Moving a row can change which values the inputs resolve to, so all inputs are refreshed.
        /// </summary>
        internal void ParentRowMoved()
        {
            UpdateInputs();
        }

        /// <summary>
        /// Compares Attributes with a snapshot taken earlier. An answer is notified when its
        /// OutputTypeId key was added, removed, or maps to a value that differs under the object !=
        /// operator. For example, a key present only in the old snapshot fires OnValueChanged,
        /// while a key missing from both does not.
        /// </summary>
        public void CheckChanged(Dictionary<Guid, object> oldAttributes)
        {

            foreach (CustomAnswer answer in Answers)
            {
                Guid outputGuid = answer.CustomAnswerModel.OutputTypeId;
                if (Attributes.ContainsKey(outputGuid))
                {
                    if (!oldAttributes.ContainsKey(outputGuid) ||
                        Attributes[answer.CustomAnswerModel.OutputTypeId] !=
                            oldAttributes[answer.CustomAnswerModel.OutputTypeId])
                    {
                        answer.OnValueChanged();
                    }
                }
                else
                {
                    if (oldAttributes.ContainsKey(outputGuid))
                    {
                        answer.OnValueChanged();
                    }
                }
            }
        }

        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            // The service writes its data inside a CustomQData child element, which
            // DeserializeDataInternal looks for when reading it back.
            XElement customQDataElement = new XElement("CustomQData");
            CustomQuestionService().FillAnswerFileNode(CustomQuestionModel.CustomQuestionTypeId, customQDataElement, Properties);
            questionNode.Add(customQDataElement);
        }

        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            // Element names are matched case-insensitively, and every matching child is passed to
            // the service in document order.
            if (questionNode != null)
            {
                foreach (XElement element in questionNode.Elements())
                {
                    if (element.Name.ToString().EqualsIgnoreCase("customqdata"))
                    {
                        CustomQuestionService().ReadAnswerFileNode(CustomQuestionModel.CustomQuestionTypeId, element, Properties);
                    }
                }
            }
        }

        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            // A new Properties object is created on each call around the same Attributes
            // dictionary, so attribute values survive while the Properties object itself is
            // replaced.
            Properties = new CustomQuestionProperties(Attributes, this);
            if (defaultInfo.SetValue)
            {
                // Inputs are refreshed before InitialiseInputs so that the service initialises
                // from current input values.
                foreach (CustomQuestionInput input in Inputs)
                {
                    input.RefreshValue();
                }
            }

            CustomQuestionService().InitialiseInputs(CustomQuestionModel.CustomQuestionTypeId, Properties);
            base.SetDefaults(currentPage, defaultInfo);
        }

        #endregion

        #region Private Functions

        /// <summary>
        /// Each input's old value is captured before RefreshValue, and the service is called only
        /// when the string differs. For example, a change from "5" to "7" calls InputChanged with
        /// "5" as the old value, while "5" to "5" makes no call.
        /// </summary>
        private void UpdateInputs()
        {
            // Reset the values of the input variables.
            // Call service if any of the values have changed.

            foreach (CustomQuestionInput input in Inputs)
            {
                string currentValue = input.Value;
                input.RefreshValue();
                if (currentValue != input.Value)
                {
                    CustomQuestionService().InputChanged(CustomQuestionModel.CustomQuestionTypeId, input, currentValue, Properties);
                }
            }
        }

        /// <summary>
        /// Returns null when no answer has that Guid; otherwise returns the answer's output value
        /// with true passed to OutputValue.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            var answer = FindAnswer(answerGuid);
            if (answer == null)
            {
                return null;
            }

            return answer.OutputValue(true);
        }
        #endregion

    }


}
