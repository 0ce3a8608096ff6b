using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Resources;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Runtime question whose answers are picked from a group, with an optional default pulled from
    /// another question (DefaultQuestionReference) that keeps tracking that question until the user
    /// picks something else.
    /// </summary>
    [Serializable]
    public sealed class GroupLogicQuestion : LogicQuestion
    {
        public GroupLogicQuestion()
            : base()
        {
        }

        public GroupLogicQuestion(Cybevex.QAWizard.Design.Question questionModel, 
            WizardFragment wizardFragment, 
            RepeatRow layoutRepeatParent, 
            IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        public Cybevex.QAWizard.Design.GroupLogicQuestion GroupLogicQuestionModel
        {
            get
            {
                return (Cybevex.QAWizard.Design.GroupLogicQuestion)QuestionModel;
            }
        }

        /// <summary>
        /// A mandatory question passes only if at least one active answer is selected.
        /// ActiveAnswers runs UpdateDefault first, so validation can change the selection before it
        /// is checked.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool result = true;

            if (IsMandatory)
            {
                if (!ActiveAnswers().Any(a => a.Selected))
                {
                    LastValidationMessage = Strings.RequiredField;
                    result = false;
                }
            }

            return result;
        }

        /// <summary>
        /// Refreshes the reference-driven default first, so callers that use the list also keep the
        /// selection in step with the referenced question.
        /// </summary>
        public List<Answer> ActiveAnswers()
        {
            UpdateDefault();
            // Need a projection so we don't risk the answers collection
            // being modified or enumerated while picking out active items.
            return Answers.Where(a => a.IsActive).ToList();
        }

        /// <summary>
        /// Reapplies the referenced default only while the selection still matches the last
        /// calculated default, which keeps a user's own choice from being overwritten.
        /// </summary>
        private void UpdateDefault()
        {
            var model = (Cybevex.QAWizard.Design.GroupLogicQuestion)QuestionModel;
            if (model.DefaultQuestionReference != Guid.Empty)
            {
                // Already set: refresh only if nothing is selected and there is no calculated
                // default, or the selected answer's TagValue equals the calculated default.
                // Example: CalculatedDefault "Yes" and a selected tag "yes" match
                // case-insensitively, so the answer is re-derived; if the referenced question now
                // gives "No", the answer tagged "No" becomes selected.
                if (IsValueSet)
                {
                    var result = (GroupLogicAnswer)FindSelectedAnswer();
                    var curVal = CalculatedDefault;
                    string temp = null;
                    if (curVal != null)
                    {
                        temp = curVal.ToString();
                    }

                    if ((result == null && temp == null) ||
                        (result != null && temp != null
                        && string.Equals(((Cybevex.QAWizard.Design.GroupLogicAnswer)result.AnswerModel).TagValue, temp, StringComparison.OrdinalIgnoreCase)))
                    {
                        SetCalculatedDefaultForReferenceAndSelectIt();
                        return;
                    }
                }
                else
                {
                    // First use: apply the referenced default and mark the value set, so later
                    // calls go through the matching check above.
                    SetCalculatedDefaultForReferenceAndSelectIt();
                    IsValueSet = true;
                }
            }
        }

        /// <summary>
        /// Does nothing in answer-file load mode, so loaded selections are not replaced by
        /// defaults.
        /// </summary>
        public void ResetValue()
        {
            var session = WizardFragment.WizardSession;
            if (!session.AnswerFileLoadMode)
            {
                // Multi-select: answers flagged IsDefaultSelected are selected and every other
                // answer is cleared.
                if (QuestionModel.DisplayType == QuestionDisplayType.MultiSelect || QuestionModel.DisplayType == QuestionDisplayType.MultiSelectToggleButton)
                {
                    foreach (var answer in Answers)
                    {
                        if (((Cybevex.QAWizard.Design.GroupLogicAnswer)answer.AnswerModel).IsDefaultSelected)
                        {
                            // Select the answer marked as default
                            answer.Selected = true;
                        }
                        else
                        {
                            // Make sure none of the other answers are selected
                            ((GroupLogicAnswer)answer).ResetValue();
                        }
                    }
                }
                else
                {
                    // Single-choice with a reference: the referenced default wins and DefaultValue
                    // is not used as an answer GUID here.
                    if (((Cybevex.QAWizard.Design.GroupLogicQuestion)QuestionModel).DefaultQuestionReference != Guid.Empty)
                    {
                        //Set default from reference
                        SetCalculatedDefaultForReferenceAndSelectIt();
                        return;
                    }

                    // Exactly the answer whose GUID string equals DefaultValue is selected. If
                    // none matches, all answers end up cleared.
                    for (int i = 0; i < Answers.Count; i++)
                    {
                        Answers[i].Selected = Answers[i].AnswerGuid.ToString() == QuestionModel.DefaultValue;
                    }
                }
            }
        }

        /// <summary>
        /// Selects every answer whose TagValue matches the calculated default, ignoring case, and
        /// clears the rest. More than one answer can be selected if tags repeat.
        /// </summary>
        private void SetCalculatedDefaultForReferenceAndSelectIt()
        {
            SetCalculatedDefault();
            var curVal = CalculatedDefault;
            string temp = null;
            bool answerSelected = false;

            if (curVal != null)
            {
                temp = curVal.ToString();
            }

            foreach (var answer in Answers)
            {
                if (temp != null && string.Equals(((Cybevex.QAWizard.Design.GroupLogicAnswer)answer.AnswerModel).TagValue, temp, StringComparison.OrdinalIgnoreCase)) 
                {
                    answer.Selected = true;
                    answerSelected = true;
                }
                else
                {
                    answer.Selected = false;
                }
            }

            //Reset calc default if no match
            if (!answerSelected)
            {
                CalculatedDefault = null;
            }
        }

        /// <summary>
        /// Looks up the referenced question within the same repeat row. If the question or a
        /// matching answer is not found, CalculatedDefault keeps its previous value.
        /// </summary>
        internal void SetCalculatedDefault()
        {

            var question = WizardFragment.FindQuestion(((Cybevex.QAWizard.Design.GroupLogicQuestion)this.QuestionModel).DefaultQuestionReference, LayoutRepeatParent);
            if (question != null)
            {
                // This DefaultValue means "copy the referenced question's current value". It uses
                // the TagValue of the first selected answer for group questions, or Value for any
                // other kind.
                if (QuestionModel.DefaultValue == Guid.Empty.ToString())
                {
                    if (question is GroupLogicQuestion)
                    {
                        foreach (var answer in question.Answers)
                        {
                            if (answer.Selected)
                            {
                                CalculatedDefault = ((Cybevex.QAWizard.Design.GroupLogicAnswer)answer.AnswerModel).TagValue;
                                return;
                            }
                        }
                    }
                    else
                    {
                        CalculatedDefault = question.Value;
                        return;
                    }
                }
                else
                {
                    // Otherwise DefaultValue names one answer of the referenced question, and its
                    // output value becomes the default.
                    foreach (var answer in question.Answers)
                    {
                        if (answer.AnswerGuid.ToString() == QuestionModel.DefaultValue)
                        {
                            CalculatedDefault = answer.OutputValue(LayoutRepeatParent, false);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The default is refreshed before saving. A value that is set and editable forces the
        /// question into the output.
        /// </summary>
        protected override void SerializeDataInternal(AnswerFileFormat format,
            bool inProgress,
            bool includeDefaults,
            System.Xml.Linq.XDocument xmlDom,
            System.Xml.Linq.XElement labelsNode,
            Dictionary<Guid, string> providedData,
            System.Xml.Linq.XElement questionNode,
            ref bool forceQuestion)
        {
            UpdateDefault();
            if (IsValueSet && IsEditable)
            {
                forceQuestion = true;
            }
        }

        /// <summary>
        /// Load mode is switched off so ResetValue can run, then switched back on for the rest of
        /// the load.
        /// </summary>
        protected override void DeserializeDataPost(DefaultInfo defaultInfo)
        {
            WizardFragment.WizardSession.AnswerFileLoadMode = false;
            if (QuestionModel.DisplayType == QuestionDisplayType.MultiSelect 
                || QuestionModel.DisplayType == QuestionDisplayType.MultiSelectToggleButton)
            {
                // Multi-select defaults are applied only for a partial answer file when no value
                // was loaded.
                if (defaultInfo.PartialAnswerFile && !IsValueSet)
                {
                    ResetValue();
                }
            }
            else
            {
                // Single-choice defaults fill in only when the file selected nothing.
                if (!Answers.Any(a => a.Selected))
                {
                    ResetValue();
                }
            }
            WizardFragment.WizardSession.AnswerFileLoadMode = true;
        }

        /// <summary>
        /// Subscribes to the referenced question's change events so the default follows it after
        /// setup.
        /// </summary>
        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            base.SetDefaults(currentPage, defaultInfo);
            if (GroupLogicQuestionModel.DefaultQuestionReference != Guid.Empty)
            {
                Question defaultQuestion = WizardFragment.FindQuestion(GroupLogicQuestionModel.DefaultQuestionReference, LayoutRepeatParent);

                if (defaultQuestion != null)
                {
                    Answer defaultAnswer = null;
                    // A specific source answer is passed only when DefaultValue names one;
                    // otherwise defaultAnswer stays null.
                    if (this.GroupLogicQuestionModel.DefaultValue != null && this.GroupLogicQuestionModel.DefaultValue != "00000000-0000-0000-0000-000000000000")
                    {
                        foreach (Answer answer in defaultQuestion.Answers)
                        {                           
                            if (answer.AnswerGuid.ToString() == this.GroupLogicQuestionModel.DefaultValue)
                            {
                                defaultAnswer = answer;
                                break;
                            }
                        }
                    }

                    WizardFragment.SubscribeToChangedEvents(defaultQuestion, GroupLogicParentValueChanged, currentPage, defaultAnswer, this, LayoutRepeatParent, null, null, true);
                }
            }
        }

        /// <summary>
        /// ActiveAnswers is called only to refresh the default from the changed parent; its list is
        /// discarded.
        /// </summary>
        internal void GroupLogicParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            ActiveAnswers();
            ParentValueChanged(sender, e);
        }

        /// <summary>
        /// A new empty instance is created, then the shared base Clone fills in its state.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            GroupLogicQuestion clone = new GroupLogicQuestion();
            Clone(clone, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            return clone;
        }

        /// <summary>
        /// answerGuid is ignored. The result is the TagValue of the first selected answer, or null
        /// if nothing is selected.
        /// </summary>
        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            foreach (Answer ans in Answers)
            {
                if (ans.Selected)
                {
                    return ((Cybevex.QAWizard.Design.GroupLogicAnswer)ans.AnswerModel).TagValue;
                }
            }

            return null;
        }

        /// <summary>
        /// An active but hidden question cannot be changed by the user, so its default is refreshed
        /// before listeners are notified.
        /// </summary>
        protected override void RaiseValueChanged(ValueChangedEventArgs e)
        {
            if (IsActive && !IsVisible)
            {
                UpdateDefault();
            }

            base.RaiseValueChanged(e);
        }

        /// <summary>
        /// For these single-choice display types, a question with a specific DefaultValue is never
        /// offered as removable.
        /// </summary>
        public override bool IsOptionalShowing
        {
            get
            {
                Cybevex.QAWizard.Design.GroupLogicQuestion model = (Cybevex.QAWizard.Design.GroupLogicQuestion)QuestionModel;
                if (model.DisplayType == QuestionDisplayType.List
                    || model.DisplayType == QuestionDisplayType.Dropdown
                    || model.DisplayType == QuestionDisplayType.TileButton
                    || model.DisplayType == QuestionDisplayType.MultiChoiceToggleButton)
                {
                    //We shouldn't allow removal of any unit from these list types
                    if (QuestionModel.DefaultValue != Guid.Empty.ToString())
                    {
                        return false;
                    }
                }

                return base.IsOptionalShowing;
            }
        }
    }

    /// <summary>
    /// Display-only question. Its workflow value is its Value and it is never shown as optional.
    /// </summary>
    [Serializable]
    public sealed class LabelQuestion : Question
    {
        public LabelQuestion()
            : base()
        {
        }

        public LabelQuestion(Cybevex.QAWizard.Design.Question questionModel, 
            WizardFragment wizardFragment, 
            RepeatRow layoutRepeatParent, 
            IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        /// <summary>
        /// Creates an empty instance and lets the base Clone copy the state.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            LabelQuestion clone = new LabelQuestion();
            Clone(clone, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            return clone;
        }

        public override object WorkflowReferenceValue(Guid answerGuid)
        {
            return Value;
        }

        public override bool IsOptionalShowing
        {
            get
            {
                return false;
            }
        }      
    }

    /// <summary>
    /// Shared base for choice questions, where selection is held on each answer's Selected flag.
    /// </summary>
    [Serializable]
    public abstract class LogicQuestion : Question
    {
        public LogicQuestion()
            : base()
        {
        }

        public LogicQuestion(Cybevex.QAWizard.Design.Question questionModel, 
            WizardFragment wizardFragment, 
            RepeatRow layoutRepeatParent, 
            IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        /// <summary>
        /// Returns the first selected answer in collection order, or null when none is selected.
        /// </summary>
        public override Answer FindSelectedAnswer()
        {
            foreach (var result in Answers)
            {
                if (result.Selected)
                    return result;
            }

            return null;
        }

        /// <summary>
        /// Returns a snapshot list, so callers can enumerate it while Answers changes.
        /// </summary>
        public override System.Collections.Generic.List<Answer> FindSelectedAnswers()
        {
            // We need to return a projection so that items don't get
            // added to the Answers collection elsewhere while it's
            // being enumerated.
            return Answers.Where(a => a.Selected).ToList();
        }
    }
}
