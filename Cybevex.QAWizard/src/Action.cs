/*
 * Holds the runtime state of one wizard action and its child actions: conditions, results and
 * processed-event handlers, stored per repeat row. Conditions and results are keyed by
 * IndexToKey(), which joins the current row index of every ancestor action with this one. Handlers
 * are keyed by this action's own row index. Assigning CurrentRowIndex is how callers switch rows,
 * because the setter creates any missing entries for the new key before Conditions or Result are
 * read. Active state comes from this action's own condition, goes through the owning question, and
 * is pushed down to children by BubbleActiveChanged. Results are written to and read back from
 * "RunAction" XML elements, with an "i" row attribute and nested child elements.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using System.Xml.Linq;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class Action
    {
        /// <summary>
        /// Starts at 0, so the constructor's keys are "0" for a top-level action or the parent's
        /// key followed by "_0".
        /// </summary>
        private int m_CurrentRowIndex = 0;
        /// <summary>
        /// Stays null when the action is built without a design model. Otherwise it holds one
        /// condition per IndexToKey() value.
        /// </summary>
        private Dictionary<string, Condition> m_Conditions;
        /// <summary>
        /// Keyed by IndexToKey(), like the conditions, so a nested action keeps one result per
        /// combination of its own row and every ancestor's row.
        /// </summary>
        private Dictionary<string, ActionResult> m_Result;
        /// <summary>
        /// Created on first read by the ActionInputs getter.
        /// </summary>
        private RoutingOptionCollection m_ActionInputs;
        /// <summary>
        /// Set only by SetRepeatSource when the repeater is a Section or Page whose Rows is not
        /// null. Any other repeater, including null, leaves the previous rows in place.
        /// </summary>
        private RepeatRows m_RepeatRows;
        /// <summary>
        /// Keyed by the plain row index rather than IndexToKey(), so one handler list covers a row
        /// whatever rows the ancestors are on.
        /// </summary>
        private Dictionary<int, Delegate> m_ActionProcessed;
        public WizardFragment WizardFragment;
        private Question m_Question;
        /// <summary>
        /// The result of this action's own condition alone, without regard to the parent.
        /// </summary>
        private bool m_IsActiveSelf;
        /// <summary>
        /// The effective state, which BubbleActiveChanged can override with the parent's state.
        /// </summary>
        private bool m_IsActive;

        public Guid ID { get; set; }

        public IRepeatSource Repeater { get; set; }

        public Design.Action ActionModel { get; set; }

        public RepeatRow CurrentRow { get; set; }

        public List<Action> Children { get; set; }

        public Action ParentAction { get; set; }

        public bool CurrentRowHasBeenSet { get; set; }

        public Condition Conditions
        {
            // Uses the dictionary indexer, so the current key must already exist; the
            // CurrentRowIndex setter adds it.
            get { return m_Conditions[this.IndexToKey()]; }
        }

        public ActionResult Result
        {
            // Unlike Conditions, a missing key yields null instead of throwing.
            get { return m_Result.ContainsKey(IndexToKey()) ? m_Result[IndexToKey()] : null; }
            set { m_Result[IndexToKey()] = value; }
        }

        public event ActionProcessedEventHandler ActionProcessed
        {
            // Subscribes only to the current row's delegate, so assign CurrentRowIndex first to
            // attach a handler for another row.
            add { m_ActionProcessed[m_CurrentRowIndex] = (ActionProcessedEventHandler)System.Delegate.Combine(m_ActionProcessed[m_CurrentRowIndex], value); }
            remove { m_ActionProcessed[m_CurrentRowIndex] = (ActionProcessedEventHandler)System.Delegate.Remove(m_ActionProcessed[m_CurrentRowIndex], value); }
        }

        public RoutingOptionCollection ActionInputs
        {
            get
            {
                if (m_ActionInputs == null)
                    m_ActionInputs = new RoutingOptionCollection();
                return m_ActionInputs;
            }
            set { m_ActionInputs = value; }
        }

        public Action()
        {
        }

        public Action(Design.Action actionModel, Design.Wizard wizardModel, Action parent = null, RunActionButtonQuestion actionButtonQuestion = null)
        {
            // ParentAction must be set before any IndexToKey() call below so the initial keys
            // include the parent's key.
            ActionModel = actionModel;

            if (parent != null)
                ParentAction = parent;

            if (actionModel != null)
            {
                ID = actionModel.ActionGuid;

                m_Conditions = new Dictionary<string, Condition>();

                // For a run-action button question, ConditionChanged is passed to the condition so
                // that a change re-runs SetActive.
                if(actionButtonQuestion != null)
                {
                    m_Conditions.Add(IndexToKey(), new Condition(actionModel.Conditions, null, ConditionChanged));
                }
                else
                {
                    m_Conditions.Add(IndexToKey(), new Condition(actionModel.Conditions));
                }

                m_Conditions[IndexToKey()].SetParentAction(this);

                // Reading ActionInputs creates the empty collection that CreateActionInputs fills.
                CreateActionInputs(wizardModel, ActionInputs, ActionModel.ActionInputs);
            }

            this.Children = new List<Action>();

            // The initial key gets a null entry so Result reads null rather than missing.
            m_Result = new Dictionary<string, ActionResult>();
            m_Result.Add(IndexToKey(), null);

            m_ActionProcessed = new Dictionary<int, Delegate>();
            // Seeds row 0, which FinishProcessing and the event accessors index directly.
            m_ActionProcessed.Add(m_CurrentRowIndex, null);
        }

        private void ConditionChanged()
        {
            SetActive();
        }

        /// <summary>
        /// Copies the design inputs recursively into runtime inputs. Each fixed-value input also
        /// gets one extra copy per matching language translation, and each copy has a new Guid.
        /// </summary>
        private void CreateActionInputs(Design.Wizard wizardModel, RoutingOptionCollection actionInputs, RoutingOptionCollection modelActionInputs)
        {
            foreach (Design.ActionInput inputModel in modelActionInputs)
            {
                Cybevex.QAWizard.ActionInput input = new Cybevex.QAWizard.ActionInput(inputModel);
                actionInputs.Add(input);

                if (wizardModel != null && inputModel.SourceType == RoutingSourceType.FixedValue)
                {
                    // A translation matches when its Description is "ActionInput" and its
                    // ControlGuid equals this input's routing Guid.
                    var translations = wizardModel.LanguageTranslations.FindAll(t => t.Description == "ActionInput" && t.ControlGuid == inputModel.RoutingOptionGuid);
                    var originalGuid = inputModel.RoutingOptionGuid;
                    var originalFixedValue = inputModel.FixedValue;
                    var originalLanguage = inputModel.Language;

                    foreach (var translation in translations)
                    {
                        // The shared design input is mutated and then copied for each translation.
                        // The original Guid, value and language are put back after the loop. The
                        // first copy, made above, keeps the original values.
                        inputModel.RoutingOptionGuid = Guid.NewGuid();
                        inputModel.FixedValue = translation.Translations["ActionAttributeFixedValue"];
                        inputModel.Language = translation.Lang;
                        actionInputs.Add(new Cybevex.QAWizard.ActionInput(inputModel));
                    }

                    inputModel.RoutingOptionGuid = originalGuid;
                    inputModel.FixedValue = originalFixedValue;
                    inputModel.Language = originalLanguage;
                }

                // With a null ChildInputs the null-conditional gives null, and null > 0 is false,
                // so the recursion is skipped.
                if (inputModel.ChildInputs?.Count > 0)
                {
                    input.ChildInputs = new RoutingOptionCollection();
                    CreateActionInputs(wizardModel, input.ChildInputs, inputModel.ChildInputs);
                }
            }
        }

        /// <summary>
        /// Raises the handlers registered for the current row index and passes the Result stored
        /// under the current key.
        /// </summary>
        public void FinishProcessing()
        {
            var action = (ActionProcessedEventHandler)m_ActionProcessed[m_CurrentRowIndex];

            if (action != null)
                action(this, new ActionProcessedEventArgs(Result));
        }

        /// <summary>
        /// Sets the fragment on this action, its condition and every descendant. It doesn't record
        /// a question or call SetActive.
        /// </summary>
        public void SetParents(WizardFragment wiz)
        {
            this.WizardFragment = wiz;
            Conditions.SetParents(wiz);

            foreach (var child in Children)
            {
                child.SetParents(wiz);
            }
        }

        /// <summary>
        /// Records the owning question that SetActive needs. The children are set first, and then
        /// this action's active state is evaluated.
        /// </summary>
        internal void SetParents(WizardFragment wiz, Page currentPage, Question parentQuestion)
        {
            m_Question = parentQuestion;
            this.WizardFragment = wiz;
            Conditions.SetParents(wiz, parentQuestion, currentPage, true);

            foreach (var child in Children)
            {
                child.SetParents(wiz, currentPage, parentQuestion);
            }

            SetActive();
        }
        
        public bool IsActive
        {
            get { return m_IsActive; }
            set { m_IsActive = value; }
        }

        /// <summary>
        /// Re-evaluates the condition. m_IsActive changes and ActiveChanged fires only when the
        /// condition's outcome differs from its last value and the question's TunnelActiveChanged
        /// accepts the change. For example, a first passing check moves false to true and the
        /// question is asked; a second passing check changes nothing and the question isn't asked.
        /// The question must already be set by the internal SetParents.
        /// </summary>
        internal void SetActive()
        {
            var current = m_IsActiveSelf;
            m_IsActiveSelf = Conditions == null || Conditions.CheckCondition();
            var newIsActive = m_IsActiveSelf;

            if (current != newIsActive && 
                m_Question.TunnelActiveChanged(newIsActive))
            {
                m_IsActive = newIsActive;
                var e = new ActiveEventArgs(newIsActive);
                OnActiveChanged(e);
            }
        }

        /// <summary>
        /// Only an action whose own condition passes takes the parent's state. It then forwards
        /// that state to its children. An action whose condition fails keeps its state and doesn't
        /// reach its children.
        /// </summary>
        public void BubbleActiveChanged(bool isParentActive)
        {
            if (m_IsActiveSelf && isParentActive != m_IsActive)
            {
                m_IsActive = isParentActive;
                var e = new ActiveEventArgs(isParentActive);
                OnActiveChanged(e);

                foreach (var child in Children)
                {
                    child.BubbleActiveChanged(isParentActive);
                }
            }
        }

        /// <summary>
        /// Being private, this event can be subscribed to only from within this class.
        /// </summary>
        private event ActiveChangedEventHandler m_ActiveChanged;

        protected virtual void OnActiveChanged(ActiveEventArgs e)
        {
            if (m_ActiveChanged != null)
            {
                m_ActiveChanged(this, e);
            }
        }

        /// <summary>
        /// Only a Section or a Page provides rows for State; other repeat sources set Repeater
        /// alone.
        /// </summary>
        public void SetRepeatSource(IRepeatSource newRepeater)
        {
            this.Repeater = newRepeater;

            RepeatRows rows = null;

            if (newRepeater is Section)
                rows = (newRepeater as Section).Rows;
            else if(newRepeater is Page)
                rows = (newRepeater as Page).Rows;

            if (rows != null)
                m_RepeatRows = rows;
        }

        /// <summary>
        /// True only for a repeated action with a non-empty repeater Guid whose repeater, resolved
        /// from the fragment relative to the parent's layout repeat parent, is the session's
        /// current repeat source. An error message is logged only when the Guid isn't found in the
        /// wizard model either.
        /// </summary>
        public bool IsCurrentMergeSourceAction(WizardFragment wiz)
        {
            if (ActionModel.IsRepeated && ActionModel.RepeaterGuid != new Guid())
            {
                var repeater = wiz.FindRepeater(ActionModel.RepeaterGuid, ParentActionLayoutRepeatParent);

                if (repeater == null)
                {
                    if(wiz.WizardModel.FindRepeater(ActionModel.RepeaterGuid) == null)
                        wiz.WizardSession.AddMessage(new Cybevex.Model.Message(ActionModel.Name + " Failure: Bad Repeat Source", MessageLevel.Error));
                }
                else if (wiz.WizardSession.RepeatSource == repeater)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// True when any document template in the fragment repeats from this action's repeater
        /// Guid.
        /// </summary>
        public bool IsAMergeSourceAction(WizardFragment wiz)
        {
            if (ActionModel.IsRepeated && ActionModel.RepeaterGuid != new Guid())
            {
                foreach(var document in wiz.Documents)
                {
                    if(document.DocumentTemplateModel.RepeatSourceType != RepeatSourceType.None
                        && document.DocumentTemplateModel.RepeatSourceGuid == ActionModel.RepeaterGuid)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Binds the repeater for this action and every descendant. An action that isn't repeated,
        /// or has an empty repeater Guid, gets null.
        /// </summary>
        public void SetActionRepeatSource(WizardFragment wiz)
        {
            if (ActionModel.IsRepeated && ActionModel.RepeaterGuid != new Guid())
            {
                SetRepeatSource(wiz.FindRepeater(ActionModel.RepeaterGuid, ParentActionLayoutRepeatParent));                
            }
            else
            {
                SetRepeatSource(null);
            }

            foreach (Action child in Children)
            {
                child.SetActionRepeatSource(wiz);
            } 
        }

        public void SetRepeatRow(RepeatRow row)
        {
            this.CurrentRow = row;
        }
        
        public RepeatRows State
        {
            get
            {
                return m_RepeatRows;
            }
        }

        /// <summary>
        /// Joins the ancestors' current indexes with "_". For example, a grandparent on row 0, a
        /// parent on row 2 and this action on row 1 give "0_2_1". Ancestor indexes are read at call
        /// time, so the key changes whenever an ancestor changes row.
        /// </summary>
        public string IndexToKey()
        {
            if (this.ParentAction != null)
                return ParentAction.IndexToKey() + "_" + CurrentRowIndex;
            return CurrentRowIndex.ToString();
        }

        public int CurrentRowIndex
        {
            get { return m_CurrentRowIndex; }
            set
            {
                // Assigned first so that IndexToKey below includes the new index.
                m_CurrentRowIndex = value;
                var indexKey = IndexToKey();

                // CurrentRow follows the index unless it was pinned through CurrentRowHasBeenSet.
                // If State has no row at that index, CurrentRow keeps its previous value, and the
                // new condition below is built with that row.
                if (State != null && State.Count > m_CurrentRowIndex && !CurrentRowHasBeenSet)
                    CurrentRow = State[m_CurrentRowIndex];

                if (m_Conditions != null)
                {
                    if (!m_Conditions.ContainsKey(indexKey))
                    {
                        m_Conditions.Add(indexKey, new Condition(ActionModel.Conditions, CurrentRow));
                        m_Conditions[indexKey].SetParentAction(this);
                        // New row conditions get the fragment through the public SetParents, which
                        // doesn't take a question or page.
                        m_Conditions[indexKey].SetParents(this.WizardFragment);
                    }
                }

                if (!m_Result.ContainsKey(indexKey))
                    m_Result.Add(indexKey, null);

                // Handler entries use the raw index, unlike the composite keys above.
                if (!m_ActionProcessed.ContainsKey(value))
                    m_ActionProcessed.Add(m_CurrentRowIndex, null);
            }
        }

        /// <summary>
        /// Clears the conditions, then assigns each index the repeater reports so that every row
        /// gets its own condition, and returns to row 0. For example, three rows create the keys
        /// for 0, 1 and 2 and end on 0. Results aren't cleared. Children are set up only when at
        /// least one row was reported, so an action that isn't repeated never recurses.
        /// </summary>
        public void SetupRepeatedAction()
        {
            bool hasRows = false;
            if (ActionModel.IsRepeated && ActionModel.RepeaterGuid != new Guid())
            {
                if (Repeater == null)
                {
                    WizardFragment.WizardSession.AddMessage(new Cybevex.Model.Message("Action Repeat Source not found (" + ActionModel.Name + ")", Cybevex.Model.MessageLevel.Warning));
                    // Returning here also skips the children's setup.
                    return;
                }

                if (m_Conditions != null)
                {
                    m_Conditions.Clear();
                }
                Repeater.RepeatSourceForEach((actionIndex) =>
                    {
                        hasRows = true;
                        this.CurrentRowIndex = actionIndex;
                    });
                // Also recreates the row-0 condition after Clear when the repeater reported no
                // rows.
                this.CurrentRowIndex = 0;
            }

            if (hasRows)
            {
                foreach (Action child in Children)
                {
                    child.SetupRepeatedAction();
                }
            }
        }

        /// <summary>
        /// Moves this action to the row that matches a child's row. With the same repeater the
        /// index is copied. Otherwise, if this action repeats and the child isn't in its design
        /// model, the child's repeater gives the index of this action's repeater, and -1 leaves the
        /// index unchanged.
        /// </summary>
        internal void SetIndexByChildAction(Action childAction)
        {
            if (childAction != null && childAction.ActionModel.RepeaterGuid != new Guid())
            {
                if (childAction.ActionModel.RepeaterGuid == this.ActionModel.RepeaterGuid)
                {
                    this.CurrentRowIndex = childAction.CurrentRowIndex;
                    return;
                }

                if (ActionModel.RepeaterGuid != new Guid() && !ActionModel.HasChild(childAction.ActionModel.ActionGuid))
                {
                    var index = childAction.Repeater.CurrentIndexOfParent(ActionModel.RepeaterGuid);
                    if (index != -1)
                    {
                        this.CurrentRowIndex = index;
                    }
                }
            }
        }

        /// <summary>
        /// Gives null when there is no parent or the parent has no repeater.
        /// </summary>
        public RepeatRow ParentActionLayoutRepeatParent
        {
            get
            {
                if (this.ParentAction == null)
                {
                    return null;
                }

                if (this.ParentAction.Repeater == null)
                {
                    return null;
                }

                return this.ParentAction.Repeater.LayoutRepeatParent;
            }
        }

        /// <summary>
        /// Counts every stored key, including keys for other ancestor rows and keys whose result is
        /// still null.
        /// </summary>
        public int RepeatResultCount
        {
            get
            {
                if (m_Result == null)
                    return 0;
                return m_Result.Count;
            }
        }

        /// <summary>
        /// With repeat rows, returns one element per row that has a result. Otherwise it returns at
        /// most one element, for the current key, with no "i" attribute and no child elements.
        /// </summary>
        public List<XElement> SerializeDataResults()
        {
            List<XElement> xElements = new List<XElement>();

            if (m_RepeatRows != null)
            {
                xElements.AddRange(this.ProcessRepeatRows(m_RepeatRows));
            }
            else
            {
                if (this.Result != null)
                {
                    XElement xRun = new XElement("RunAction");
                    xRun.Add(new XAttribute("ActionName", this.ActionModel.Name));
                    xRun.Add(new XAttribute("ActionResult", (int)this.Result.Result));
                    xRun.Add(new XAttribute("ActionId", this.ActionModel.ActionGuid));

                    if (this.Result.Outputs != null)
                    {
                        foreach (ActionOutput actionOutput in this.Result.Outputs)
                        {
                            XElement xOutput = new XElement("ActionOutput");
                            xOutput.Add(new XAttribute("OutputName", actionOutput.Name));
                            xOutput.Add(new XAttribute("ID", actionOutput.ID));

                            if (actionOutput.Value != null)
                            {
                                xOutput.Add(new XAttribute("OutputValue", actionOutput.Value));
                            }
                            else
                            {
                                xOutput.Add(new XAttribute("OutputValue", string.Empty));
                            }

                            xRun.Add(xOutput);
                        }
                    }

                    xElements.Add(xRun);
                }
            }

            return xElements;
        }

        /// <summary>
        /// Walks indexes 0 to n-1 alongside the rows, so the index, not the row value, chooses each
        /// Result. The index advances even when a result is null, so "i" always equals the row
        /// position. Children are serialized while this row is current, so their keys include it.
        /// Ending at index n adds entries for that key before the saved index is restored.
        /// </summary>
        private List<XElement> ProcessRepeatRows(RepeatRows repeatRows)
        {
            int current = this.CurrentRowIndex;

            this.CurrentRowIndex = 0;
            List<XElement> resultXml = new List<XElement>();

            foreach (var row in repeatRows)
            {
                if (this.Result != null)
                {
                    XElement xRun = new XElement("RunAction");
                    xRun.Add(new XAttribute("ActionName", this.ActionModel.Name));
                    xRun.Add(new XAttribute("ActionResult", (int)this.Result.Result));
                    xRun.Add(new XAttribute("ActionId", this.ActionModel.ActionGuid));
                    xRun.Add(new XAttribute("i", this.CurrentRowIndex));

                    if (this.Result.Outputs != null)
                    {
                        foreach (ActionOutput actionOutput in this.Result.Outputs)
                        {
                            XElement xOutput = new XElement("ActionOutput");
                            xOutput.Add(new XAttribute("OutputName", actionOutput.Name));
                            xOutput.Add(new XAttribute("ID", actionOutput.ID));

                            if (actionOutput.Value != null)
                            {
                                xOutput.Add(new XAttribute("OutputValue", actionOutput.Value));
                            }
                            else
                            {
                                xOutput.Add(new XAttribute("OutputValue", string.Empty));
                            }

                            xRun.Add(xOutput);
                        }
                    }
                    
                    if (this.Children.Count > 0)
                    {
                        foreach(Cybevex.QAWizard.Action child in this.Children)
                        {
                            xRun.Add(child.SerializeDataResults());
                        }
                    }

                    resultXml.Add(xRun);
                }

                this.CurrentRowIndex++;
            }

            this.CurrentRowIndex = current;
            return resultXml;
        }

        /// <summary>
        /// The given element must itself carry an ActionResult attribute. Only its direct RunAction
        /// children whose ActionId equals ID are read. A missing ActionId, ActionResult or
        /// ActionName attribute, or a value that isn't a Guid or an integer, throws.
        /// </summary>
        public void DeserializeDataResults(XElement result)
        {
            if (result != null)
            {
                XElement xResult = result;

                if (result.Attribute("ActionResult") != null)
                {
                    foreach (XElement xActions in xResult.Elements("RunAction"))
                    {
                        if (xActions != null && this.ID == new Guid(xActions.Attribute("ActionId").Value))
                        {
                            Design.ActionResultType actionResultType = (Design.ActionResultType)Convert.ToInt32(xActions.Attribute("ActionResult").Value);

                            string name = xActions.Attribute("ActionName").Value;
                            int i = 0;
                            if (xActions.Attribute("i") != null)
                            {
                                i = Convert.ToInt32(xActions.Attribute("i").Value);
                            }

                            int current = this.CurrentRowIndex;
                            // Without an "i" attribute the result is stored for row 0. Switching
                            // the index makes the Result setter below write under that row's key.
                            this.CurrentRowIndex = i;

                            // Replaces any earlier result for the row. The new result's Outputs
                            // list comes from the ActionResult constructor.
                            this.Result = new ActionResult();
                            this.Result.Result = actionResultType;
                            
                            if (xActions.HasElements)
                            {
                                foreach (XElement element in xActions.Elements())
                                {
                                    var actionElementName = element.Name;
                                    if (actionElementName.LocalName.Equals("ActionOutput"))
                                    {
                                        string outputName = element.Attribute("OutputName").Value;
                                        string outputValue = element.Attribute("OutputValue").Value;
                                        Guid id = new Guid(element.Attribute("ID").Value);

                                        Result.Outputs.Add(new ActionOutput() { ID = id, Name = outputName, Value = outputValue });
                                    }
                                    else if (actionElementName.LocalName.Equals("RunAction"))
                                    {
                                        Guid actionId = new Guid(element.Attribute("ActionId").Value);

                                        foreach (Action action in this.Children)
                                        {
                                            if (action.ID == actionId)
                                            {
                                                // Runs while this row is current, so the child's
                                                // keys include this row.
                                                action.DeserializeDataResults(element);
                                            }
                                        }
                                    }
                                }
                            }

                            this.CurrentRowIndex = current;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Joins one value per row with "|". A row gets the result type name when outputName is
        /// "result" in any case, or else the value of each output with that name. Rows whose result
        /// is null add nothing. For example, outputs "A" and "B" on two rows give "A|B". State must
        /// not be null. As in ProcessRepeatRows, the index passes through the row count before it
        /// is restored.
        /// </summary>
        public string RepeatedResults(string outputName)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            int iIndex = this.CurrentRowIndex;
            this.CurrentRowIndex = 0;
            foreach (RepeatRow row in this.State)
            {
                if (this.Result != null)
                {
                    if (outputName.Equals("result", StringComparison.OrdinalIgnoreCase))
                    {
                        sb.Append(this.Result.Result.ToString());
                        sb.Append("|");
                    }
                    else if (this.Result.Outputs != null)
                    {
                        foreach (ActionOutput actionOutput in this.Result.Outputs)
                        {
                            if (actionOutput.Name.Equals(outputName, StringComparison.OrdinalIgnoreCase))
                            {
                                sb.Append(actionOutput.Value);
                                sb.Append("|");
                            }
                        }
                    }
                }

                this.CurrentRowIndex++;
            }
            this.CurrentRowIndex = iIndex;
            if (sb.Length > 0)
                sb.Length--;//Trim action ending
            return sb.ToString();
        }
    }

    /// <summary>
    /// Passes the processed row's result to handlers. It is exposed as object, so handlers must
    /// cast it.
    /// </summary>
    public class ActionProcessedEventArgs : EventArgs
    {
        private ActionResult m_ActionResult;

        public ActionProcessedEventArgs(ActionResult result)
        {
            m_ActionResult = result;
        }
        
        public object ActionResult
        {
            get
            {
                return m_ActionResult;
            }
        }
    }
}
