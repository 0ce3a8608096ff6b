/*
 * Implements an answer whose value comes from the design model's DataField rather than from user
 * input. That value is either a formula or a session variable looked up by name. OutputValue gives
 * an empty string when DataField is empty or when the answer is inactive under Version2001
 * compatibility. AttachToReferences subscribes once per instance to whichever source can change
 * the value, and every handler raises OnValueChanged. GetValueAsString serializes dates and
 * decimals in invariant formats.
 */
using System;
using System.Globalization;
using Cybevex.Common.Extensions;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public sealed class VariableAnswer : Answer
    {
        /// <summary>
        /// Set by the first AttachToReferences call so that later calls subscribe nothing more.
        /// </summary>
        private bool m_HasAttachedListeners;

        /// <summary>
        /// Initializes a new instance of <see cref="VariableAnswer" /> class.
        /// </summary>
        public VariableAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="VariableAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public VariableAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            Cybevex.QAWizard.Design.VariableAnswer model = (Cybevex.QAWizard.Design.VariableAnswer)AnswerModel;
            string dataField = model.DataField;

            // && binds tighter than ||, so this reads as an empty DataField, or Version2001
            // compatibility together with an inactive answer.
            if (string.IsNullOrEmpty(dataField) || this.Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2001) && !IsActive)
                return string.Empty;

            // The comparison ignores case, so "[FORMULA]" also selects the formula path.
            if (dataField.EqualsIgnoreCase("[formula]"))
            {
                // The resolved result is formatted only when asked for and when the model has a
                // format string.
                object result = this.ResolveAnswerFormula(model.Formula, null, false);
                if (formatOutput && !string.IsNullOrEmpty(model.FormatString))
                {
                    return FormatData(result, model.FormatString);
                }
                else
                {
                    return result;
                }
            }
            else if ((dataField.ContainsIgnoreCase("user group") && this.Question.WizardFragment.WizardSession.Variables.UserGroupId != 0) || this.Question.WizardFragment.WizardSession.Variables.UserId != 0 || this.Question.WizardFragment.WizardSession.Variables.CreatorId != 0)
            {
                // Reached when DataField contains "user group" and a user group ID is set, or when
                // either the user ID or the creator ID is nonzero; those last two clauses apply to
                // any DataField.
                if (formatOutput)
                {
                    bool isImage = false;
                    // GetValue reports through isImage whether the result is an image, and image
                    // results skip FormatData.
                    object result = this.Question.WizardFragment.WizardSession.Variables.GetValue(dataField, model.FormatString, this.Question.WizardFragment.WizardSession.BusinessUnitGuid, this.Question.LayoutRepeatParent, ref isImage);
                    if (isImage)
                        return result;
                    else
                        return FormatData(result, model.FormatString);
                }
                else
                {
                    // The unformatted overload is called without the format string.
                    return this.Question.WizardFragment.WizardSession.Variables.GetValue(dataField, this.Question.WizardFragment.WizardSession.BusinessUnitGuid, this.Question.LayoutRepeatParent);
                }
            }

            // Reached when all the checked IDs are zero, for example a non-formula field while
            // UserId and CreatorId are both 0.
            return "";
        }

        /// <summary>
        /// The branches are tried in order: formula, then answer-file variable, then connection
        /// state. A DataField that matches none of them subscribes to nothing, although the guard
        /// flag is still set.
        /// </summary>
        internal void AttachToReferences()
        {
            if (!m_HasAttachedListeners)
            {
                m_HasAttachedListeners = true;

                if (AnswerModel.DataField.Equals("[formula]", StringComparison.OrdinalIgnoreCase))
                {
                    // Wires all references in the formula to the value, repeat and row-move
                    // handlers below.
                    AnswerExpressionBuilder.WireAllParentReferences(((Cybevex.QAWizard.Design.VariableAnswer)AnswerModel).Formula,
                                                                this.Question.WizardFragment,
                                                                this.Question.FindPage(),
                                                                this.Question.LayoutRepeatParent,
                                                                this.ParentValueChanged,
                                                                this.ParentRepeatModified,
                                                                this.ParentRepeatRowMoved,
                                                                this);
                }
                else if (IsInAnswerFileAnswer())
                {
                    // Answer-file variables refresh this answer through the session's
                    // VariableChanged event.
                    this.Question.WizardFragment.WizardSession.Variables.VariableChanged += new Variables.VariableChangedEventHandler(VariableChanged);
                }
                else if (AnswerModel.DataField.Equals("Connected (True / False)", StringComparison.OrdinalIgnoreCase))
                {
                    // The connection flag refreshes on the session's ConnectionChanged event.
                    this.Question.WizardFragment.WizardSession.ConnectionChanged += new EventHandler(VariableChanged);
                }
            }
        }

        /// <summary>
        /// Acts only for parent questions, rewiring formula references for the changed row, or
        /// answer-file variables. The connection event is not rewired here.
        /// </summary>
        internal override void WireReferences(RepeatRow changedRow)
        {
            if (this.Question.IsParentQuestion)
            {
                if (AnswerModel.DataField.Equals("[formula]", StringComparison.OrdinalIgnoreCase))
                {
                    AnswerExpressionBuilder.WireParentReferences(((Cybevex.QAWizard.Design.VariableAnswer)AnswerModel).Formula,
                                                                this.Question.FindPage(),
                                                                this.Question.LayoutRepeatParent,
                                                                this.ParentValueChanged,
                                                                this.ParentRepeatModified,
                                                                this.ParentRepeatRowMoved,
                                                                changedRow,
                                                                false,
                                                                this,
                                                                this.Question.WizardFragment);
                }
                else if (IsInAnswerFileAnswer())
                {
                    this.Question.WizardFragment.WizardSession.Variables.VariableChanged += new Variables.VariableChangedEventHandler(VariableChanged);
                }
            }
        }

        internal override void ParentRepeatModified(RepeatModifiedEventArgs args)
        {
            // Raises the value change before the base class handles the repeat change.
            OnValueChanged();
            base.ParentRepeatModified(args);
        }

        internal override void ParentRepeatRowMoved()
        {
            // A row move can change what the formula resolves to, so only a value change is
            // raised.
            OnValueChanged();
        }

        /// <summary>
        /// Its (object, EventArgs) signature lets it serve both the VariableChanged and
        /// ConnectionChanged subscriptions.
        /// </summary>
        private void VariableChanged(object sender, EventArgs e)
        {
            OnValueChanged();
        }

        /// <summary>
        /// Gets answer value as a string.
        /// </summary>
        /// <param name="includeDefaults">Whether to include default values.</param>
        /// <returns>Answer value as a string.</returns>
        internal override string GetValueAsString(bool includeDefaults)
        {
            // Serializes the unformatted output.
            object value = OutputValue(false);

            if (value is DateTime)
            {
                // Any nonzero time, even a fraction of a second, keeps the time part. Because FFF
                // drops trailing zeros, 13:05:00.250 is written as "13:05:00.25". A value exactly
                // at midnight is written as the date alone.
                if (((DateTime)value).TimeOfDay.TotalSeconds > 0)
                {
                    // Uses "HH", a 24-hour clock, so 1 pm and 1 am save
                    // differently.
                    return ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss.FFF", CultureInfo.InvariantCulture);
                }
                else
                {
                    return ((DateTime)value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                }
            }
            else if (value is decimal)
            {
                // The invariant culture always writes '.' as the decimal separator.
                return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture.NumberFormat);
            }
            else
            {
                return value.ToString();
            }
        }

        /// <summary>
        /// Creates a deep copy of the current object.
        /// </summary> 
        /// <param name="layoutRepeatParent">Parent layout row to Clone</param>
        /// <param name="parentQuestion">New Parent Question</param>
        /// <returns>Clone of the answer.</returns>
        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            // The new instance starts with m_HasAttachedListeners false, so the clone can attach
            // its own listeners.
            VariableAnswer answer = new VariableAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }

        /// <summary>
        /// Gets an answer that is located in the answer file.
        /// </summary>
        /// <returns>True if tha data in the answer is stored in the answer file.</returns>
        public bool IsInAnswerFileAnswer()
        {
            // Delegates to the static Variables.InAnswerFile check on this answer's DataField.
            return Variables.InAnswerFile(AnswerModel.DataField);
        }
    }
}
