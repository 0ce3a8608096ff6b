/*
 * A button question that owns runtime actions built from its design model and holds one action
 * result. SetDefaults creates an action for each model action, attaches its children, binds each
 * to a repeat source or repeat row, and then sets its parents before the base defaults run.
 * Serialization writes the result as an integer attribute plus the results of actions that have
 * one, and deserialization reads both back. Activation changes are passed on to each action.
 */
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class RunActionButtonQuestion : Question
    {
        public List<Action> Actions { get; set; }

        /// <summary>
        /// Deserialization writes this field directly, so loading a saved result raises no
        /// value-changed event.
        /// </summary>
        private ActionResultType m_ActionResult;

        public ActionResultType ActionResult
        {
            get
            {
                return m_ActionResult;
            }
            set
            {
                // Only a real change raises OnValueChanged. Assigning the current value does
                // nothing.
                if (m_ActionResult != value)
                {
                    m_ActionResult = value;
                    OnValueChanged(new ValueChangedEventArgs(this));
                }
            }
        }

        public RunActionButtonQuestion()
            : base()
        { }

        public RunActionButtonQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
            Actions = new List<Action>();
        }

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            // The clone gets its own list, so adding or removing actions on it leaves the original
            // list unchanged, but both lists refer to the same Action objects.
            var cloned = new RunActionButtonQuestion() { Actions = new List<Action>(Actions) };
            Clone(cloned, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            return cloned;
        }

        /// <summary>
        /// Flattens depth-first with each action before its children. For example, A with children
        /// B and C, where B has child D, gives A, B, D, C.
        /// </summary>
        public List<Action> AllActions(List<Action> actions)
        {
            List<Action> all = new List<Action>();
            foreach (Action act in actions)
            {
                all.Add(act);
                if (act.Children.Count > 0)
                {
                    all.AddRange(AllActions(act.Children));
                }
            }

            return all;
        }

        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            Cybevex.QAWizard.Design.RunActionButtonQuestion actionQuestionModel = QuestionModel as Cybevex.QAWizard.Design.RunActionButtonQuestion;
            if (actionQuestionModel != null)
            {
                var thisCopy = this;
                foreach (Cybevex.QAWizard.Design.Action actionModel in actionQuestionModel.Actions)
                {
                    // One runtime action is created per model action, and AddActionChildren builds
                    // its children from the same model.
                    Action newAction = new Action(actionModel, WizardFragment.WizardModel, null, this);
                    thisCopy.Actions.Add(newAction);
                    WizardFragment.AddActionChildren(newAction, actionModel);
                }

                foreach (Action action in thisCopy.Actions)
                {
                    // An action with its own repeater takes its repeat source from the fragment.
                    // Otherwise, inside a repeat row, it is bound to this question's row. With
                    // neither, it stays unbound.
                    if (action.ActionModel.RepeaterGuid != Guid.Empty)
                    {
                        action.SetActionRepeatSource(WizardFragment);
                    }
                    else if (LayoutRepeatParent != null)
                    {
                        action.SetRepeatRow(LayoutRepeatParent);
                    }
                }

                // Runs only after every action has been created and bound to its repeat source or
                // row.
                foreach (Action action in thisCopy.Actions)
                {
                    action.SetParents(WizardFragment, currentPage, this);
                }
            }

            base.SetDefaults(currentPage, defaultInfo);
        }

        public override bool IsOptionalShowing
        {
            get { return false; }
        }

        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            // The enum is stored as its integer value.
            questionNode.Add(new XAttribute("ActionResult", (int)ActionResult));
            foreach (var action in Actions)
            {
                // Actions without a result add nothing to the node.
                if (action.Result != null)
                {
                    questionNode.Add(action.SerializeDataResults());
                }
            }
        }

        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            if (questionNode != null)
            {
                XAttribute actionResultAttribute = questionNode.Attribute("ActionResult");
                int actionResultValue;
                // A missing or non-integer attribute leaves the current result as it is. Any
                // integer is cast to the enum unchecked.
                if (actionResultAttribute != null && int.TryParse(actionResultAttribute.Value, out actionResultValue))
                {
                    m_ActionResult = (ActionResultType)actionResultValue;
                }

                foreach (var action in Actions)
                {
                    action.DeserializeDataResults(questionNode);
                }
            }
        }

        /// <summary>
        /// Only the actions are notified here.
        /// </summary>
        internal override void ActivateChildren(bool newActive)
        {
            foreach (var action in Actions)
            {
                action.BubbleActiveChanged(newActive);
            }
        }
    }
}
