/*
 * A button question that never reports itself as optional. Its title and badge are expressions
 * evaluated against other answers in the wizard fragment. WireReferences subscribes change
 * handlers to the values and repeats those expressions refer to. Each handler raises
 * PropertyChanged for TitleFormatted or BadgeFormatted, so bindings re-read the text.
 */
using System;

using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class ButtonQuestion : LogicQuestion
    {
        public ButtonQuestion()
            : base()
        { }

        public ButtonQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        { }

        /// <summary>
        /// Creates an empty ButtonQuestion and lets the base Clone overload fill it in for the
        /// target fragment and parents.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            var cloned = new ButtonQuestion();
            Clone(cloned, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return cloned;
        }

        public override bool IsOptionalShowing
        {
            get { return false; }
        }

        public string TitleFormatted
        {
            // The title is evaluated afresh on every read; nothing is cached, so a property-change
            // notification is enough to refresh it.
            get { return AnswerExpressionBuilder.EvaluateValidReferences(((Design.ButtonQuestion)QuestionModel).Title, WizardFragment, LayoutRepeatParent, false); }
        }

        public string BadgeFormatted
        {
            get { return AnswerExpressionBuilder.EvaluateValidReferences(((Design.ButtonQuestion)QuestionModel).Badge, WizardFragment, LayoutRepeatParent, false); }
        }

        internal override void WireReferences(RepeatRow changedRow)
        {
            // Base wiring runs first. Title and badge then each get their own handler pair, so a
            // change to one raises a notification only for that property.
            base.WireReferences(changedRow);

            AnswerExpressionBuilder.WireParentReferences(
                        ((Design.ButtonQuestion)QuestionModel).Title,
                        FindPage(),
                        LayoutRepeatParent,
                        TitleParentValueChanged,
                        TitleParentRepeatModified,
                        null,
                        changedRow,
                        true,
                        this,
                        WizardFragment);

            AnswerExpressionBuilder.WireParentReferences(
                        ((Design.ButtonQuestion)QuestionModel).Badge,
                        FindPage(),
                        LayoutRepeatParent,
                        BadgeParentValueChanged,
                        BadgeParentRepeatModified,
                        null,
                        changedRow,
                        true,
                        this,
                        WizardFragment);
        }

        /// <summary>
        /// Any change to a value the title refers to makes TitleFormatted stale.
        /// </summary>
        private void TitleParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("TitleFormatted");
        }

        /// <summary>
        /// Adding or removing repeat rows can change what the title expression resolves to.
        /// </summary>
        private void TitleParentRepeatModified(RepeatModifiedEventArgs args)
        {
            OnPropertyChanged("TitleFormatted");
        }

        /// <summary>
        /// The badge handlers mirror the title handlers but notify BadgeFormatted.
        /// </summary>
        private void BadgeParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            OnPropertyChanged("BadgeFormatted");
        }

        private void BadgeParentRepeatModified(RepeatModifiedEventArgs args)
        {
            OnPropertyChanged("BadgeFormatted");
        }
    }
}
