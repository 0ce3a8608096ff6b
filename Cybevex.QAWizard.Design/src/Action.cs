/*
 * Represents one node in a tree of wizard actions. Each node holds its routing type, run and show
 * rules, conditions, an optional repeater binding, documents, inputs, retry settings and child
 * actions. Clone copies a whole subtree, HasChild searches one by guid, and IsMergeSourceAction
 * asks the owning Wizard about the bound repeater.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class Action : ILayoutNode
    {
        /// <summary>
        /// Every new instance, each clone included, gets a fresh ActionGuid and non-null conditions
        /// and lists, so callers can add to Children or CustomDocuments at once.
        /// </summary>
        public Action()
        {
            ActionGuid = Guid.NewGuid();
            Type = new RoutingType();
            Conditions = new Condition();
            CustomDocuments = new List<Cybevex.Model.ActionDocument>();
            Children = new List<Action>();
            Retries = 0;
            RetryWait = 0;
        }

        /// <summary>
        /// Explicit interface member: reading or writing ObjectId through ILayoutNode reads or
        /// replaces ActionGuid, the value HasChild compares against.
        /// </summary>
        Guid ILayoutNode.ObjectId { get { return ActionGuid; } set { ActionGuid = value; } }
        /// <summary>
        /// Deep copy of this action and its subtree; because the constructor issues new guids, the
        /// copy carries none of the source's ids. The id counters and target page are only passed
        /// on to each child's Clone here.
        /// </summary>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            Action newAction = new Action();
            // Type is assigned as is, while Conditions, documents, inputs and children each get
            // their own copies below.
            newAction.Type = Type;
            newAction.Name = Name;
            newAction.RunActionWhen = RunActionWhen;
            newAction.ShowActionWhen = ShowActionWhen;
            newAction.SubmissionStage = SubmissionStage;
            newAction.Conditions = (Condition)Conditions.Clone();
            newAction.IsRepeated = IsRepeated;
            newAction.RepeaterGuid = RepeaterGuid;
            newAction.HasCustomDocuments = HasCustomDocuments;
            newAction.Retries = Retries;
            newAction.RetryWait = RetryWait;

            foreach (Action child in Children)
            {
                // Children are copied in order, so sibling order is kept; each result comes back
                // as ILayoutNode and is cast to Action.
                newAction.Children.Add((Action)child.Clone(ref nextQuestionId, ref nextAnswerId, addQuestionsToPage));
            }
            foreach (Cybevex.Model.ActionDocument document in CustomDocuments)
            {
                newAction.CustomDocuments.Add(document.Clone());
            }
            // Reading ActionInputs creates the collection if it is missing, so a source with no
            // inputs gives the copy an empty collection.
            foreach (ActionInput input in ActionInputs)
            {
                newAction.ActionInputs.Add(input.Clone());
            }

            return newAction;
        }

        private RoutingOptionCollection m_ActionInputs;
        /// <summary>
        /// Created on first read and has no setter, so callers add to it in place and never get
        /// null.
        /// </summary>
        public RoutingOptionCollection ActionInputs
        {
            get
            {
                if (m_ActionInputs == null)
                {
                    m_ActionInputs = new RoutingOptionCollection();
                }
                return m_ActionInputs;
            }
        }

        /// <summary>
        /// True only when the action repeats, has a non-empty repeater guid, and the wizard finds
        /// that repeater with documents enabled; a repeater it cannot find gives false.
        /// </summary>
        public bool IsMergeSourceAction(Wizard wiz)
        {
            if (IsRepeated && RepeaterGuid != Guid.Empty)
            {
                IRepeatSource source = wiz.FindRepeater(RepeaterGuid);
                if (source != null && source.IsDocumentEnabled)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Depth-first search over all descendants but not the action itself. Example: for A with
        /// child B with child C, A.HasChild on C's guid checks B, then recurses into B and finds C.
        /// </summary>
        public bool HasChild(Guid childGuid)
        {
            foreach (Action childAct in Children)
            {
                if (childAct.ActionGuid == childGuid || childAct.HasChild(childGuid))
                {
                    return true;
                }
            }

            return false;
        }

        public bool HasRetries
        {
            get
            {
                return Retries > 0;
            }
        }

        /// <summary>
        /// The guid for this action
        /// </summary>
        public Guid ActionGuid { get; set; }

        /// <summary>
        /// The type of action.
        /// </summary>
        public RoutingType Type { get; set; }

        /// <summary>
        /// The label for the action.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// The criteria for running the action.
        /// </summary>
        public RunActionWhen RunActionWhen { get; set; } = RunActionWhen.Always;

        /// <summary>
        /// The conditions for performing a given action.
        /// </summary>
        public RunActionWhen ShowActionWhen { get; set; }

        /// <summary>
        /// When to run this action.
        /// </summary>
        public SubmissionStage SubmissionStage { get; set; }

        /// <summary>
        /// The condition for this action.
        /// </summary>
        public Condition Conditions { get; set; }

        /// <summary>
        /// True if the action will be executed multiple times.
        /// </summary>
        public bool IsRepeated { get; set; }

        /// <summary>
        /// The unique key for the data which is used during loops.
        /// </summary>
        public Guid RepeaterGuid { get; set; }

        /// <summary>
        /// Kept apart from CustomDocuments; nothing here keeps the flag and the list in step.
        /// </summary>
        public bool HasCustomDocuments { get; set; }

        /// <summary>
        /// Documents associated with the document generator.
        /// </summary>
        public List<Cybevex.Model.ActionDocument> CustomDocuments { get; set; }

        public List<Action> Children { get; set; }

        public int Retries { get; set; }
        public int RetryWait { get; set; }
    }
}
