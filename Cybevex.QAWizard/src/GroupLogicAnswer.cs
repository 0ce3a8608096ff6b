/*
 * Implements a selectable answer of a group-logic question. For multi-choice and multi-select
 * display types, its selection can follow a default taken from another question named in the
 * design model. That default can be the tag of that question's selected group-logic answer, the
 * question's value, or one answer's output value, turned into a bool. Two private flags record
 * whether a value was assigned and what default was last computed, and the Selected getter uses
 * them so that a choice that differs from the default is kept. Display text is evaluated from
 * references, and WireReferences hooks change handlers that refresh it. Clone carries both flags
 * to the copy.
 */
using System;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public sealed class GroupLogicAnswer : LogicAnswer
    {
        /// <summary>
        /// True after any call to the Selected setter, including calls made by
        /// ResetSelectedIfNecessary, SetValueAsString and ResetValue.
        /// </summary>
        private bool m_IsValueSet { get; set; }
        /// <summary>
        /// The value of base.Selected at the end of the last DetermineDefault run. The getter
        /// compares against it to tell a default from a deliberate choice.
        /// </summary>
        private bool m_CalculatedDefault { get; set; }

        /// <summary>
        /// Initializes a new instance of <see cref="GroupLogicAnswer" /> class.
        /// </summary>
        public GroupLogicAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="GroupLogicAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public GroupLogicAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Casts the parent question, so it throws InvalidCastException when the parent is not a
        /// GroupLogicQuestion.
        /// </summary>
        public GroupLogicQuestion GroupLogicQuestion { get { return (GroupLogicQuestion)base.Question; } }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            // Any exception from the model cast or from reading Selected is swallowed, and the
            // answer then reports true.
            try
            {
                // Output is false only when Selected equals the model's HideValue. For example,
                // HideValue true with Selected true gives false, while Selected false gives true.
                if (Selected == ((Cybevex.QAWizard.Design.GroupLogicAnswer)AnswerModel).HideValue)
                {
                    return false;
                }
            }
            catch
            {
            }
            return true;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the answer selected.
        /// </summary>
        /// <value>A value indicating whether the answer selected.</value>
        public override bool Selected
        {
            get
            {
                try
                {
                    // Only these two display types recompute a default; other types return the
                    // stored selection unchanged.
                    if (this.Question.QuestionModel.DisplayType == QuestionDisplayType.MultiChoice
                        ||
                        this.Question.QuestionModel.DisplayType == QuestionDisplayType.MultiSelect)
                    {
                        // Recomputes while nothing was assigned, or while the stored selection
                        // still equals the last computed default. Example: the default comes out
                        // true and the user sets false, so base.Selected (false) no longer equals
                        // m_CalculatedDefault (true), and false is kept. Setting true instead
                        // keeps the answer following the referenced question.
                        if ((m_IsValueSet && base.Selected == m_CalculatedDefault) || !m_IsValueSet)
                        {
                            DetermineDefault();
                            return base.Selected;
                        }
                    }
                } 
                catch 
                {
                    // A failure here reports false, not the stored selection.
                    return false;
                }

                return base.Selected;
            }

            set
            {
                // The base setter runs only when the value changes, but the next line marks the
                // value as assigned in either case.
                if (base.Selected != value)
                {
                    base.Selected = value;
                }
                m_IsValueSet = true;
            }
        }

        /// <summary>
        /// Writes base.Selected directly, not through this class's setter, so m_IsValueSet is left
        /// as it was.
        /// </summary>
        private void DetermineDefault()
        {
            Cybevex.QAWizard.Design.GroupLogicAnswer model = (Cybevex.QAWizard.Design.GroupLogicAnswer)AnswerModel;
            // When DefaultQuestionReference is Guid.Empty, no lookup is made and only
            // m_CalculatedDefault is refreshed.
            if (model.DefaultQuestionReference != Guid.Empty)
            {
                // The lookup is given this question's repeat row. If no question is found, the
                // selection stays unchanged.
                Question defaultQuestion = this.Question.WizardFragment.FindQuestion(model.DefaultQuestionReference, this.Question.LayoutRepeatParent);
                object value = null;
                if (defaultQuestion != null)
                {
                    if (model.DefaultAnswerReference == Guid.Empty)
                    {
                        // Takes the TagValue of the first selected answer in the referenced
                        // group-logic question; if none is selected, value stays null. Reading
                        // a.Selected can itself run those answers' own defaults.
                        if (defaultQuestion is GroupLogicQuestion)
                        {
                            foreach (GroupLogicAnswer a in defaultQuestion.Answers)
                            {
                                if (a.Selected)
                                {
                                    value = ((Cybevex.QAWizard.Design.GroupLogicAnswer)a.AnswerModel).TagValue;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            // For any other question type, the whole question value is used.
                            value = defaultQuestion.Value;
                        }
                    }
                    else
                    {
                        // With an answer reference, only the answer with that GUID supplies a
                        // value, as its unformatted output within this row.
                        foreach (Answer a in defaultQuestion.Answers)
                        {
                            if (a.AnswerGuid == model.DefaultAnswerReference)
                            {
                                value = a.OutputValue(this.Question.LayoutRepeatParent, false);
                                break;
                            }
                        }
                    }

                    // Reached whenever the referenced question exists, even if no answer matched
                    // and value is still null.
                    base.Selected = Cybevex.QAWizard.Design.GeneralFunctions.ToBool(value);
                }
            }
            // Recorded after every run, including when no question was referenced or found.
            m_CalculatedDefault = base.Selected;
        }

        /// <summary>
        /// Resets the Selected property if the question is newly active
        /// </summary>
        internal override void ResetSelectedIfNecessary(bool newActiveState)
        {
            if (this.GroupLogicQuestion.QuestionModel.DisplayType == QuestionDisplayType.MultiChoice ||
                this.GroupLogicQuestion.QuestionModel.DisplayType == QuestionDisplayType.MultiSelect)
            {

                // Applies only when the question's default is not the all-zero GUID string and no
                // answer file is being loaded.
                if (this.GroupLogicQuestion.QuestionModel.DefaultValue != "00000000-0000-0000-0000-000000000000" &&
                    !this.GroupLogicQuestion.WizardFragment.WizardSession.AnswerFileLoadMode)
                {
                    // Deactivation clears the answer through the setter, which also marks it as
                    // assigned.
                    if (!newActiveState)
                    {
                        Selected = false;
                        return;
                    }
                    else
                    {
                        // On activation, only the answer whose GUID string equals the question's
                        // DefaultValue is selected, and only if no answer of the question is
                        // selected yet. Reading checkAnswer.Selected goes through each getter, so
                        // defaults may be computed during this scan.
                        if (this.GroupLogicQuestion.QuestionModel.DefaultValue == this.AnswerGuid.ToString())
                        {
                            bool selected = false;
                            foreach (Answer checkAnswer in this.GroupLogicQuestion.Answers)
                            {
                                if (checkAnswer.Selected)
                                {
                                    selected = true;
                                    break;
                                }
                            }

                            if (!selected)
                            {
                                Selected = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets answer value as a string.
        /// </summary>
        /// <param name="includeDefaults">Whether to include default values.</param>
        /// <returns>Answer value as a string.</returns>
        internal override string GetValueAsString(bool includeDefaults)
        {
            // Saves "1" when selected, "0" when unselected on a multi-choice or multi-select
            // question, and null otherwise.
            if (Selected)
            {
                return "1";
            }
            else if (AnswerModel.Question.DisplayType == QuestionDisplayType.MultiChoice ||
                     this.Question.QuestionModel.DisplayType == QuestionDisplayType.MultiSelect)
            {
                return "0";
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Computes the default before applying the loaded value, at question level when the
        /// question has a reference and otherwise at answer level. Then the setter stores the value
        /// and marks it assigned. Example: the default is true and the value converts to false, so
        /// the getter later sees false differ from true and keeps false.
        /// </summary>
        internal override void SetValueAsString(string value, IFormatProvider formatProvider)
        {
            if (this.GroupLogicQuestion.GroupLogicQuestionModel.DefaultQuestionReference != Guid.Empty)
            {
                this.GroupLogicQuestion.SetCalculatedDefault();
            }
            else if (((Cybevex.QAWizard.Design.GroupLogicAnswer)AnswerModel).DefaultQuestionReference != Guid.Empty)
            {
                DetermineDefault();
            }

            this.Question.IsValueSet = true;
            Selected = GeneralFunctions.ToBool(value);
        }

        /// <summary>
        /// Creates a deep copy of the current object.
        /// </summary> 
        /// <param name="layoutRepeatParent">Parent layout row to Clone</param>
        /// <param name="parentQuestion">New Parent Question</param>
        /// <returns>Clone of the answer.</returns>
        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            // The base Clone copies the shared state, and the two flags are copied so the clone
            // keeps the same assigned/default standing.
            GroupLogicAnswer answer = new GroupLogicAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            answer.m_IsValueSet = m_IsValueSet;
            answer.m_CalculatedDefault = m_CalculatedDefault;
            return answer;
        } 

        /// <summary>
        /// Evaluates the references embedded in the model's DisplayText for this fragment and
        /// repeat row on every read.
        /// </summary>
        public string DisplayTextFormatted
        {
            get
            {
                return AnswerExpressionBuilder.EvaluateValidReferences(((Cybevex.QAWizard.Design.GroupLogicAnswer)AnswerModel).DisplayText, this.Question.WizardFragment, this.Question.LayoutRepeatParent, false);
            }
        }

        /// <summary>
        /// Raises a property change so that bindings re-read DisplayTextFormatted when a referenced
        /// value changes.
        /// </summary>
        private void DisplayTextParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("DisplayTextFormatted");
        }

        private void DisplayTextParentRepeatModified(RepeatModifiedEventArgs args)
        {
            OnPropertyChanged("DisplayTextFormatted");
        }

        /// <summary>
        /// Subscribes the two display-text handlers to the questions that DisplayText refers to; no
        /// row-moved handler is passed.
        /// </summary>
        internal override void WireReferences(RepeatRow changedRow)
        {
            AnswerExpressionBuilder.WireParentReferences(((Cybevex.QAWizard.Design.GroupLogicAnswer)AnswerModel).DisplayText,
                                                         this.Question.FindPage(),
                                                         this.Question.LayoutRepeatParent,
                                                         this.DisplayTextParentValueChanged,
                                                         this.DisplayTextParentRepeatModified,
                                                         null,
                                                         changedRow,
                                                         this.Question.IsParentQuestion,
                                                         this,
                                                         this.Question.WizardFragment);
        }

        /// <summary>
        /// Clearing the default first leaves both the flag and the selection false. With
        /// m_IsValueSet now true and base.Selected equal to m_CalculatedDefault, the next read of
        /// Selected recomputes the default.
        /// </summary>
        internal void ResetValue()
        {
            m_CalculatedDefault = false;
            Selected = false;
        }
    }
}
