using System;
using Cybevex.QAWizard.Design;
using Cybevex.Common.Extensions;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// A rule-driven answer: its selection is worked out from Rules every time it is read, not
    /// taken from stored state.
    /// </summary>
    [Serializable()]
    public sealed class AutoLogicAnswer : LogicAnswer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="AutoLogicAnswer" /> class.
        /// </summary>
        public AutoLogicAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="AutoLogicAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public AutoLogicAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
            // The design model is cast to its AutoLogicAnswer form, so any other model type throws
            // here.
            Rules = new Cybevex.QAWizard.Rule(((Cybevex.QAWizard.Design.AutoLogicAnswer)answerModel).Rules);
        }

        /// <summary>
        /// Gets or sets a rules.
        /// </summary>
        public Cybevex.QAWizard.Rule Rules { get; set; }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            // The output is the inverse of matching HideValue. For example, with HideValue true, a
            // selected answer outputs false and an unselected one outputs true.
            if (Selected == ((Cybevex.QAWizard.Design.AutoLogicAnswer)AnswerModel).HideValue)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the answer selected.
        /// </summary>
        /// <value>A value indicating whether the answer selected.</value>
        public override bool Selected
        {
            get
            {

                // Under 11.5 compatibility an inactive answer always reads as unselected, before
                // any rule is evaluated.
                if (this.Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2001) && !IsActive) 
                {
                    return false;
                }

                // The rule is evaluated on every read, so the result can change whenever
                // referenced answers change.
                return Rules.CheckRule(this.Question.WizardFragment, (AutoLogicQuestion)this.Question);
            }

            set
            {
                // Setting the value stores it in the base, but the getter above never reads it
                // back.
                base.Selected = value;
            }
        }

        /// <summary>
        /// Gets answer value as a string.
        /// </summary>
        /// <param name="includeDefaults">Whether to include default values.</param>
        /// <returns>Answer value as a string.</returns>
        internal override string GetValueAsString(bool includeDefaults)
        {
            // Saved as "1" or "0" from the computed selection, whatever includeDefaults says.
            if (Selected)
            {
                return "1";
            }
            else
            {
                return "0";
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
            AutoLogicAnswer answer = new AutoLogicAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            // Rules are cloned against the new repeat row so the copy evaluates within that row.
            answer.Rules = (Rule)Rules.Clone(layoutRepeatParent);
            return answer;
        } 
    }
}
