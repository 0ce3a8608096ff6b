/*
 * Evaluates a runtime condition tree built from a design condition model. Basic clauses always
 * pass, Comparison clauses compare a value from a linked source against the model's CompareTo
 * text, and AllOf/AnyOf clauses combine their sub-clauses. After construction, SetParents wires
 * each comparison leaf to its source, which may be the workflow state, an action result, a project
 * property, an input, a fragment output or a question or answer. It subscribes to the source's
 * change events where one exists and seeds a cached result. Later events go through
 * UpdateConditionResult, which stores the new result and fires ConditionChangedCallback only when
 * that result flips; CheckCondition just reads these cached values.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    //A runtime condition or clause
    [Serializable]
    public class Condition : Clause
    {
        /// <summary>
        /// Cached outcome of the last evaluation made by SetCondition; it stays false until
        /// SetParents seeds it, and CheckCondition returns it for Comparison leaves instead of
        /// re-evaluating.
        /// </summary>
        private bool m_ConditionResult;
        /// <summary>
        /// Whether the linked question or answer is active; the one-argument SetCondition sets it
        /// to true, and ActiveChanged events overwrite it.
        /// </summary>
        private bool m_ReferenceIsActive;
        /// <summary>
        /// Repeat row this condition is scoped to; FindQuestion uses it to pick the matching
        /// question instance, and it is passed to input wiring and RoutingOptionValue.
        /// </summary>
        private RepeatRow m_LayoutRepeatParent;
        private QAWizard.Design.Condition m_ConditionModel;
        /// <summary>
        /// Owning action, handed to SetIndexByChildAction on the referenced action so that the
        /// right output index is used during execution.
        /// </summary>
        private Action m_ParentAction;
        /// <summary>
        /// Routing option filled by the out parameter of WireInput or WireOutput; when set for
        /// Input or FragmentOutput parents, value changes are resolved through it rather than taken
        /// from the raw event value.
        /// </summary>
        private RoutingOption m_InputOutput;
        /// <summary>
        /// Invoked by OnConditionChanged when a leaf's result flips or its source's active state
        /// changes; may be null.
        /// </summary>
        public System.Action ConditionChangedCallback { get; set; }

        // Initalise from Design clauses
        public Condition(QAWizard.Design.Condition conditionModel, RepeatRow layoutRepeatParent = null, System.Action conditionChangedCallback = null)
        {
            // Only stores references, so the result and active flag stay false until SetParents
            // runs.
            m_ConditionModel = conditionModel;
            m_LayoutRepeatParent = layoutRepeatParent;
            ConditionChangedCallback = conditionChangedCallback;

            // If clause has sub-clauses, take care of these.
            if (conditionModel.HasSubClauses)
            {
                // Sub-conditions are built recursively with the same repeat row and callback, so
                // the whole tree shares one callback; the cast expects each design sub-clause to
                // be a Design.Condition.
                SubClauses = new List<Clause>(conditionModel.SubClauses.Count);
                foreach (var c in conditionModel.SubClauses)
                {
                    Condition condition = new Condition((QAWizard.Design.Condition)c, layoutRepeatParent, ConditionChangedCallback);
                    SubClauses.Add(condition);
                }
            }
        }

        //Clone Constructor
        internal Condition(bool conditionResult, bool referenceIsActive, QAWizard.Design.Condition conditionModel, RepeatRow layoutRepeatParent, Action parentAction)
        {
            // Copies the cached result and active flag so the clone evaluates like the source
            // before it is rewired; Clone adds the callback and sub-clauses afterwards.
            m_ConditionResult = conditionResult;
            m_ReferenceIsActive = referenceIsActive;
            m_ConditionModel = conditionModel;
            m_LayoutRepeatParent = layoutRepeatParent;
            m_ParentAction = parentAction;
        }

        /// <summary>
        /// Reads cached state only. For example, an AllOf over leaves holding true and false
        /// returns false. Passing ignoreActionConditions as true makes every Action-parented
        /// comparison pass, at any depth.
        /// </summary>
        public bool CheckCondition(bool ignoreActionConditions = false)
        {
            switch (m_ConditionModel.Type)
            {
                case ClauseType.Basic:
                    return true;
                case ClauseType.Comparison:
                    // State comparisons are seeded through the one-argument SetCondition, which
                    // always marks the reference active, so only the result matters.
                    if (m_ConditionModel.ParentType == QAWizard.Design.ConditionParentType.State)
                    {
                        return m_ConditionResult;
                    }
                    else if (ignoreActionConditions && m_ConditionModel.ParentType == QAWizard.Design.ConditionParentType.Action)
                    {
                        return true;
                    }
                    else
                    {
                        // Other sources need both a matching value and an active reference, so a
                        // hidden question whose value matches still yields false.
                        return m_ConditionResult && m_ReferenceIsActive;
                    }
                case ClauseType.AllOf:
                    // Stops at the first failing sub-clause; an empty sub-clause list gives true.
                    foreach (var clause in SubClauses)
                        if (!((Condition)clause).CheckCondition(ignoreActionConditions))
                            return false;
                    return true;
                case ClauseType.AnyOf:
                    // Stops at the first passing sub-clause; an empty sub-clause list gives false.
                    foreach (var clause in SubClauses)
                        if (((Condition)clause).CheckCondition(ignoreActionConditions))
                            return true;
                    return false;
                default:
                    // Any clause type outside the four handled ones passes.
                    return true; // shouldn't get here
            }
        }

        /// <summary>
        /// Public entry point with no node, stop page or current page, so FindQuestion searches
        /// every page of the fragment.
        /// </summary>
        public void SetParents(WizardFragment wizardFragment, bool allowRealTimeParent = false)
        {
            SetParents(wizardFragment, null, null, null, allowRealTimeParent);
        }

        /// <summary>
        /// Wiring from a layout node: when the node is a Question it becomes the stop question,
        /// limiting the search to questions ahead of it.
        /// </summary>
        internal void SetParents(WizardFragment wizardFragment, ILayoutNode node, Page currentPage, bool allowRealTimeParent)
        {
            SetParents(wizardFragment, node, null, currentPage, allowRealTimeParent);
        }

        /// <summary>
        /// Limits the question search to pages before stopPage.
        /// </summary>
        internal void SetParents(WizardFragment wizardFragment, Page stopPage, bool allowRealTimeParent)
        {
            SetParents(wizardFragment, null, stopPage, null, allowRealTimeParent);
        }

        /// <summary>
        /// Dispatches on clause type, then on parent type. Each branch links the condition to its
        /// source, subscribes to that source's events where one exists, and seeds the cached result
        /// through SetCondition.
        /// </summary>
        private void SetParents(WizardFragment wizardFragment, ILayoutNode node, Page stopPage, Page currentPage, bool allowRealTimeParent)
        {
            //These break premature and therefore don't require associations
            if (m_ConditionModel.Type == ClauseType.Basic) return;

            // Composite clauses only forward the wiring; CheckCondition recurses into sub-clauses,
            // so the composite node needs no subscriptions of its own.
            if (m_ConditionModel.Type == ClauseType.AllOf || m_ConditionModel.Type == ClauseType.AnyOf)
            {
                foreach (var clause in SubClauses)
                {
                    ((Condition)clause).SetParents(wizardFragment, node, stopPage, currentPage, allowRealTimeParent);
                }
                return;
            }

            // Compares against the current workflow state id, or Guid.Empty when there is none. No
            // event is subscribed, so the result changes only when SetParents runs again.
            if (m_ConditionModel.ParentType == QAWizard.Design.ConditionParentType.State)
            {
                if (wizardFragment.WizardSession.Workflow.CurrentState != null)
                {
                    SetCondition(wizardFragment.WizardSession.Workflow.CurrentState.Id);
                }
                else
                {
                    SetCondition(Guid.Empty);
                }
                return;
            }

            if (m_ConditionModel.ParentType == QAWizard.Design.ConditionParentType.Action)
            {
                // If the referenced action is not found, nothing is wired and the cached result
                // keeps its earlier value.
                var parentAction = wizardFragment.WizardSession.FindAction(m_ConditionModel.ParentItemGuid);
                if (parentAction != null)
                {
                    //If this refers to the current action be sure to save the index within the parent.
                    //This is needed in order for the correct action output values to be selected during execution.
                    parentAction.SetIndexByChildAction(m_ParentAction);

                    // Later results arrive through ActionProcessed; until then the condition is
                    // seeded from the current result, if any.
                    parentAction.ActionProcessed += new ActionProcessedEventHandler(ActionProcessed);
                    // With no result yet, a condition on the action itself is compared against
                    // NotRun, while a condition on an output attribute gets null.
                    if (parentAction.Result == null)
                    {
                        if (m_ConditionModel.ParentAttributeGuid == Guid.Empty)
                        {
                            //Default the condition to CantProcess
                            SetCondition(QAWizard.Design.ActionResultType.NotRun);
                        }
                        else
                        {
                            SetCondition(null);
                        }
                    }
                    else
                    {
                        if (m_ConditionModel.ParentAttributeGuid == Guid.Empty)
                        {
                            // The result enum is rendered as text, which the Action branch of
                            // GetConditionResult compares with CompareTo as an exact string.
                            SetCondition(parentAction.Result.Result.ToString());
                        }
                        else
                        {
                            // The first output whose ID matches the attribute guid seeds the
                            // result; the return skips the null fallback below.
                            foreach (var parameter in parentAction.Result.Outputs)
                            {
                                if (parameter != null && parameter.ID == m_ConditionModel.ParentAttributeGuid)
                                {
                                    SetCondition(parameter.Value);
                                    return;
                                }
                            }

                            // No output carries the attribute guid.
                            SetCondition(null);
                        }
                    }
                }

                return;
            }
            else if (m_ConditionModel.ParentType == ConditionParentType.ProjectProperty)
            {
                // The first property whose model Id matches is used for seeding and subscription;
                // when none matches, nothing is wired.
                foreach (var property in wizardFragment.Properties)
                {
                    if (property.Model.Id == m_ConditionModel.ParentItemGuid)
                    {
                        SetCondition(property.Value);
                        property.ValueChanged += ParentValueChanged;

                        break;
                    }
                }
                return;
            }

            // Question-based sources. parentGuid starts as the design's attribute guid and is
            // replaced by the routing option's answer guid for Input and FragmentOutput parents.
            Question childQuestion = null;
            Guid parentGuid = m_ConditionModel.ParentAttributeGuid;

            // The node only acts as a stop question for FindQuestion when it is itself a Question.
            if (node is Question)
            {
                childQuestion = (Question)node;
            }

            Question parentQuestion;

            if (m_ConditionModel.ParentType == QAWizard.Design.ConditionParentType.Input)
            {
                // WireInput is given ParentValueChanged to subscribe and fills m_InputOutput. A
                // Question result is linked below. A string result is compared once with the
                // reference active, and any other result leaves the condition unwired.
                var parentLinkObject = wizardFragment.WireInput(m_ConditionModel.ParentItemGuid, m_LayoutRepeatParent, ParentValueChanged, null, null, null, out m_InputOutput, true);
                if (parentLinkObject is Question)
                {
                    parentQuestion = (Question)parentLinkObject;
                    parentGuid = m_InputOutput.AnswerGuid;
                }
                else if (parentLinkObject is string)
                {
                    SetCondition(true, parentLinkObject.ToString());
                    return;
                }
                else
                {
                    return;
                }
            }
            else if (m_ConditionModel.ParentType == ConditionParentType.FragmentOutput)
            {
                // The source fragment is looked up within the node's repeat row when a node is
                // given.
                var parentFragment = wizardFragment.FindFragment(m_ConditionModel.ParentItemGuid, (node != null ? node.LayoutRepeatParent : null));

                // Only a Question result can be linked; any other result leaves the condition
                // unwired.
                var parentLinkObject = parentFragment.WireOutput(m_ConditionModel.ParentAttributeGuid, currentPage, m_LayoutRepeatParent, ParentValueChanged, null, null, null, out m_InputOutput, true);

                if (parentLinkObject is Question)
                {
                    parentQuestion = (Question)parentLinkObject;
                    parentGuid = m_InputOutput.AnswerGuid;
                }
                else
                {
                    return;
                }
            }
            else
            {
                // Other parent types locate the question by ParentItemGuid, bounded by the stop
                // page or stop question.
                parentQuestion = FindQuestion(wizardFragment, stopPage, currentPage, childQuestion); 
            }

            if (parentQuestion != null)
            {
                // Links to the whole question when there is no attribute guid, or when the
                // question is not one of the six types whose answers carry their own values. For
                // example, an ordinary question with an attribute guid set is still linked as a
                // whole.
                if ((parentGuid == Guid.Empty)
                    || ((!(parentQuestion is DatasourceQuestion))
                        && (!(parentQuestion is GroupLogicQuestion))
                        && (!(parentQuestion is VariableQuestion))
                        && (!(parentQuestion is AddressQuestion))
                        && (!(parentQuestion is CustomQuestion))
                        && (!(parentQuestion is GeolocationQuestion)))
                       )
                {
                    //set the parent to the main parent item (eg. Question)
                    parentQuestion.ValueChanged += new ValueChangedEventHandler(ParentValueChanged);
                    parentQuestion.ActiveChanged += new ActiveChangedEventHandler(ReferenceActiveChanged);
                    // Seeds from the question's current active state and value.
                    SetCondition(parentQuestion.IsActive, parentQuestion.Value);
                    FlagParentQuestion(parentQuestion, node, allowRealTimeParent);
                }
                else
                {
                    //need to find the routing option attached to the parent item (eg. DataField)
                    foreach (Answer answer in parentQuestion.Answers)
                    {
                        if (parentGuid == answer.AnswerGuid)
                        {
                            answer.ActiveChanged += new ActiveChangedEventHandler(ReferenceActiveChanged);
                            if (parentQuestion is DatasourceQuestion)
                            {
                                // For the repeat-default case, the answer's output value is read
                                // for the node's repeat row.
                                if (node != null && ((DatasourceQuestion)parentQuestion).IsRepeatDefault(node.LayoutRepeatParent))
                                {
                                    SetCondition(answer.IsActive, answer.OutputValue(node.LayoutRepeatParent, false));
                                }
                                else
                                {
                                    // A multiple-selection answer yields a list of values, which
                                    // the list overload treats as passing when any single value
                                    // matches.
                                    if (answer.Question.QuestionModel.SelectionType == SelectionType.Multiple)
                                    {
                                        try
                                        {
                                            ((DatasourceAnswer)answer).ValueChanged += new ValueChangedEventHandler(ParentValueChanged);
                                            SetCondition(answer.IsActive, ((DatasourceAnswer)answer).OutputValues(false));
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure here is recorded as a warning on the
                                            // session instead of stopping the wiring, and the
                                            // cached result keeps its earlier value.
                                            wizardFragment.WizardSession.AddMessage(new Message(ex.Message + " on evaluating condition on question: " + parentQuestion.QuestionModel.Text, MessageLevel.Warning));
                                        }
                                    }
                                    else
                                    {
                                        answer.ValueChanged += new ValueChangedEventHandler(ParentValueChanged);
                                        SetCondition(answer.IsActive, answer.OutputValue(false));
                                    }
                                }
                            }
                            else if (parentQuestion is VariableQuestion || parentQuestion is AddressQuestion || parentQuestion is CustomQuestion || parentQuestion is GeolocationQuestion)
                            {
                                // These question types expose their value through the answer's
                                // output value.
                                answer.ValueChanged += new ValueChangedEventHandler(ParentValueChanged);
                                SetCondition(answer.IsActive, answer.OutputValue(false));
                            }
                            else
                            {
                                answer.ValueChanged += new ValueChangedEventHandler(ParentValueChanged);
                                // When the source is an input resolved to a routing option, the
                                // value is computed through RoutingOptionValue in the parent
                                // question's fragment; otherwise the answer's Selected flag is
                                // compared, which suits Is and IsNot.
                                if (m_ConditionModel.ParentType == ConditionParentType.Input && m_InputOutput != null)
                                {
                                    SetCondition(answer.IsActive, AnswerExpressionBuilder.RoutingOptionValue(m_InputOutput, parentQuestion.WizardFragment, m_LayoutRepeatParent, null, null, null, null, null, null, null, null, null));
                                }
                                else
                                {
                                    SetCondition(answer.IsActive, answer.Selected);
                                }
                            }
                            FlagParentQuestion(parentQuestion, node, allowRealTimeParent);

                            // Only the first answer with the matching guid is linked.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Scans the current page first, then the fragment's pages in order. It returns the first
        /// question whose QuestionGuid equals ParentItemGuid and whose repeat parent passes
        /// IsInRepeatPath against this condition's repeat row, or null if there is none.
        /// </summary>
        private Question FindQuestion(WizardFragment wizardFragment, Page stopPage, Page currentPage, Question stopQuestion)
        {
            Guid parentGuid = m_ConditionModel.ParentItemGuid;
            bool stopQuestionFound = false;

            // The flag is set as soon as a stop question is supplied, not when it is met; meeting
            // the stop question ends the scan of that page.
            if (stopQuestion != null)
            {
                stopQuestionFound = true;
            }

            if (currentPage != null)
            {
                foreach (var question in currentPage.GetAllChildQuestions())
                {
                    if (stopQuestionFound && question == stopQuestion)
                    {
                        break;
                    }

                    if (question.QuestionModel.QuestionGuid == parentGuid && WizardFragment.IsInRepeatPath(question.LayoutRepeatParent, m_LayoutRepeatParent))
                    {
                        return question;
                    }
                }
            }

            foreach (var page in wizardFragment.Children)
            {
                // Reaching the stop page ends the whole search with null, so pages from the stop
                // page onward are never scanned; the current page has already been checked before
                // this point.
                if (stopPage != null && page == stopPage)
                {
                    return null;
                }

                foreach (var question in page.GetAllChildQuestions())
                {
                    if (stopQuestionFound && question == stopQuestion)
                    {
                        break;
                    }
                    if (question.QuestionModel.QuestionGuid == parentGuid && WizardFragment.IsInRepeatPath(question.LayoutRepeatParent, m_LayoutRepeatParent))
                    {
                        return question;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Always marks the parent as a parent question. The realtime flag is considered only when
        /// allowRealTimeParent is true and the parent is not yet flagged.
        /// </summary>
        private void FlagParentQuestion(Question parent, ILayoutNode childNode, bool allowRealTimeParent)
        {
            parent.IsParentQuestion = true;

            //If we already found a realtime parent or we are not allowing
            //realtime parents, don't even bother doing this...
            if (!parent.IsRealtimeParentQuestion && allowRealTimeParent)
            {
                // A missing node or a non-question node makes the parent realtime straight away.
                if (childNode == null || !(childNode is Question))
                {
                    parent.IsRealtimeParentQuestion = true;
                    return;
                }

                Question child = (Question)childNode;

                switch (child.QuestionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.RichText:
                    case QuestionType.QuestionTypeEnum.Label:
                        //Info questions are already live updated, so there
                        //is no need to setup a realtime parent for anything that has the
                        //info question as a parent.
                        break;
                    case QuestionType.QuestionTypeEnum.ContentLibrary:
                        //If we are in a visibility rule then the attachment parent has live updates
                        parent.IsRealtimeParentQuestion = child.QuestionModel.Visibility;
                        break;
                    default:
                        parent.IsRealtimeParentQuestion = true;
                        break;
                }
            }
        }

        /// <summary>
        /// Pushes the owning action down the whole tree. SetParents passes m_ParentAction to
        /// SetIndexByChildAction, so this has to run before SetParents for that call to receive the
        /// action.
        /// </summary>
        public void SetParentAction(Action parentAction)
        {
            m_ParentAction = parentAction;

            if (HasSubClauses)
            {
                foreach (var clause in SubClauses)
                {
                    ((Condition)clause).SetParentAction(parentAction);
                }
            }
        }

        /// <summary>
        /// Callers reach this through UpdateConditionResult and ReferenceActiveChanged, which run
        /// only on leaves wired by SetParents.
        /// </summary>
        public void OnConditionChanged()
        {
            if (ConditionChangedCallback != null)
            {
                ConditionChangedCallback();
            }
        }
        
        #region Indirect Logic

        /// <summary>
        /// Sources without an active state, such as state, action, property or string inputs, are
        /// treated as active.
        /// </summary>
        private void SetCondition(object value)
        {
            SetCondition(true, value);
        }

        //Link Sub-Condition to parent inputs
        private void SetCondition(bool referenceActive, object value)
        {
            m_ReferenceIsActive = referenceActive; 
            // The result is reset first, so a clause type outside the four handled ones ends up
            // false.
            m_ConditionResult = false;

            switch (m_ConditionModel.Type)
            {
                case ClauseType.Basic:
                    m_ConditionResult = true;
                    break;
                case ClauseType.Comparison:
                    m_ConditionResult = GetConditionResult(value);
                    break;
                case ClauseType.AllOf:
                    m_ConditionResult = true;
                    // Composites recompute from their sub-clauses' CheckCondition with action
                    // conditions included.
                    foreach (var clause in SubClauses)
                    {
                        if (!((Condition)clause).CheckCondition(false))
                        {
                            m_ConditionResult = false;
                            break;
                        }
                    }
                    break;
                case ClauseType.AnyOf:
                    foreach (var clause in SubClauses)
                    {
                        if (((Condition)clause).CheckCondition(false))
                        {
                            m_ConditionResult = true;
                            break;
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Passes when any value matches; an empty list gives false. For example, values "a" and
        /// "b" under Equals "B" stop at "b" with true.
        /// </summary>
        private void SetCondition(bool referenceActive, List<object> values)
        {
            bool conditionResult = false;
            m_ReferenceIsActive = referenceActive;

            foreach (var value in values)
            {
                conditionResult = GetConditionResult(value);

                if (conditionResult == true)
                {
                    break;
                }
            }

            m_ConditionResult = conditionResult;
        }

        /// <summary>
        /// Any exception during conversion or comparison, including a null value, yields false
        /// through the catch below.
        /// </summary>
        private bool GetConditionResult(object value)
        {
            bool conditionResult = false;

            try
            {
                switch (m_ConditionModel.ComparisonType)
                {
                    case ClauseComparisonType.Equals:
                        // Equals, IsNotEqual and Contains compare the value's text with CompareTo,
                        // ignoring case.
                        conditionResult = value.ToString().EqualsIgnoreCase(m_ConditionModel.CompareTo);
                        break;
                    case ClauseComparisonType.IsNotEqual:
                        conditionResult = value.ToString().NotEqualsIgnoreCase(m_ConditionModel.CompareTo);
                        break;
                    case ClauseComparisonType.Contains:
                        conditionResult = value.ToString().ContainsIgnoreCase(m_ConditionModel.CompareTo);
                        break;
                    default:
                        // DateTime values are compared with CompareTo parsed under the invariant
                        // culture.
                        if (value is DateTime)
                        {
                            switch (m_ConditionModel.ComparisonType)
                            {
                                case ClauseComparisonType.GreaterThan:
                                    conditionResult = Convert.ToDateTime(value) > Convert.ToDateTime(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.LessThan:
                                    conditionResult = Convert.ToDateTime(value) < Convert.ToDateTime(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.GreaterThanOrEquals:
                                    conditionResult = Convert.ToDateTime(value) >= Convert.ToDateTime(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.LessThanOrEquals:
                                    conditionResult = Convert.ToDateTime(value) <= Convert.ToDateTime(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                            }
                        }
                        else if (!(value is string) || (string)value != string.Empty)
                        {
                            switch (m_ConditionModel.ComparisonType)
                            {
                                case ClauseComparisonType.GreaterThan:
                                    conditionResult = Convert.ToDecimal(value) > Convert.ToDecimal(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.LessThan:
                                    conditionResult = Convert.ToDecimal(value) < Convert.ToDecimal(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.GreaterThanOrEquals:
                                    conditionResult = Convert.ToDecimal(value) >= Convert.ToDecimal(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                                case ClauseComparisonType.LessThanOrEquals:
                                    conditionResult = Convert.ToDecimal(value) <= Convert.ToDecimal(m_ConditionModel.CompareTo, CultureInfo.InvariantCulture);
                                    break;
                            }
                        }
                        break;
                    case ClauseComparisonType.Is:
                    case ClauseComparisonType.IsNot:
                        // Action results use an exact, case-sensitive text match, which IsNot
                        // inverts.
                        if (m_ConditionModel.ParentType == ConditionParentType.Action)
                        {
                            conditionResult = value.ToString() == m_ConditionModel.CompareTo;
                            if (m_ConditionModel.ComparisonType == ClauseComparisonType.IsNot)
                            {
                                conditionResult = !conditionResult;
                            }
                            break;
                        }

                        // Other sources are reduced to a truth value: a bool is used as is, a
                        // number counts when non-zero, and text counts only as t, true, y or yes
                        // in any case.
                        if (value is bool)
                        {
                            conditionResult = (bool)value;
                        }
                        else if (Functions.IsNumeric(value))
                        {
                            conditionResult = Convert.ToInt32(value) != 0;
                        }
                        else
                        {
                            string b = value.ToString().ToLowerInvariant();

                            if (b == "t" || b == "true" || b == "y" || b == "yes")
                            {
                                conditionResult = true;
                            }
                        }

                        // The truth value is inverted for IsNot "Selected", IsNot "True" and Is
                        // "False", and used directly for other pairs. For example, "y" under Is
                        // "False" gives false. These CompareTo matches are case-sensitive.
                        if ((m_ConditionModel.ComparisonType == ClauseComparisonType.IsNot && m_ConditionModel.CompareTo == "Selected")
                            || (m_ConditionModel.ComparisonType == ClauseComparisonType.IsNot && m_ConditionModel.CompareTo == "True")
                            || (m_ConditionModel.ComparisonType == ClauseComparisonType.Is && m_ConditionModel.CompareTo == "False"))
                        {
                            conditionResult = !conditionResult;
                        }

                        break;
                }
            }
            catch
            {
                conditionResult = false;
            }

            return conditionResult;
        }

        private void UpdateConditionResult(object value)
        {
            //The client condition routing options can't be predicted beforehand, which is how I build the dependancy lists,
            //therefore, if we have a condition clause that depends on the client then we need to actually invoke a recurive process
            //to update the page when the client variable changes...
            bool isOldResultTrue = m_ConditionResult;
            //If this is a list of routing option IDs, they have been concatenated
            if (value is List<object>)
            {
                SetCondition(m_ReferenceIsActive, (List<object>)value);
            }
            else
            {
                SetCondition(m_ReferenceIsActive, value);
            }

            if (isOldResultTrue != m_ConditionResult)
            {
                OnConditionChanged();
            }
        }

        //Update from parent input value
        private void ParentValueChanged(object sender, ValueChangedEventArgs e)
        {
            // Input and FragmentOutput sources with a routing option are re-resolved in the
            // event's fragment rather than trusting e.Value.
            if (m_InputOutput != null && (m_ConditionModel.ParentType == ConditionParentType.Input || m_ConditionModel.ParentType == ConditionParentType.FragmentOutput))
            {
                UpdateConditionResult(AnswerExpressionBuilder.RoutingOptionValue(m_InputOutput, e.WizardFragment, m_LayoutRepeatParent, null, null, null, null, null, null, null, null, null));
            }
            else
            {
                // Other sources pass the new value straight through.
                UpdateConditionResult(e.Value);
            }
        }

        private void ActionProcessed(object sender, ActionProcessedEventArgs e)
        {
            // A null result is ignored. With no attribute guid the result text is compared;
            // otherwise the first matching output is used, and if no output matches, the cached
            // result is left unchanged.
            if (e.ActionResult != null)
            {
                if (m_ConditionModel.ParentAttributeGuid == Guid.Empty)
                {
                    UpdateConditionResult(((ActionResult)e.ActionResult).Result.ToString());
                    return;
                }
                else
                {
                    foreach (var parameter in ((ActionResult)e.ActionResult).Outputs)
                    {
                        if (parameter != null && parameter.ID == m_ConditionModel.ParentAttributeGuid)
                        {
                            UpdateConditionResult(parameter.Value);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Updates the active flag without re-evaluating the value, and fires the callback every
        /// time, even when the flag has not changed.
        /// </summary>
        private void ReferenceActiveChanged(object sender, ActiveEventArgs e)
        {
            m_ReferenceIsActive = e.Active;
            OnConditionChanged();
        }
        #endregion

        /// <summary>
        /// The clone copies the cached state, model and owning action, and takes a new repeat row
        /// and callback down the whole tree. Event subscriptions and m_InputOutput are not carried
        /// over, so the clone follows changes only after SetParents runs on it.
        /// </summary>
        public Clause Clone(RepeatRow layoutRepeatParent, System.Action conditionChangedCallback)
        {
            Condition condition = new Condition(m_ConditionResult, m_ReferenceIsActive, m_ConditionModel, layoutRepeatParent, m_ParentAction);
            condition.ConditionChangedCallback = conditionChangedCallback;

            if (HasSubClauses)
            {
                foreach (var subClause in SubClauses)
                {
                    var clause = ((Condition)subClause).Clone(layoutRepeatParent, conditionChangedCallback);
                    condition.SubClauses.Add(clause);
                }
            }

            return condition;
        }

        public override Clause Clone(RepeatRow layoutRepeatParent)
        {
            // Reuses this condition's own callback for the clone.
            return Clone(layoutRepeatParent, ConditionChangedCallback);
        }

        public void SetCallbackRecursive(System.Action callback)
        {
            // Only leaf clauses that are neither Basic nor composite take the callback; composite
            // nodes keep whatever callback they already had.
            if (m_ConditionModel.Type == ClauseType.Basic) return;

            if (m_ConditionModel.Type == ClauseType.AllOf || m_ConditionModel.Type == ClauseType.AnyOf)
            {
                foreach (var clause in SubClauses)
                {
                    ((Condition)clause).SetCallbackRecursive(callback);
                }
                return;
            }

            ConditionChangedCallback = callback;
        }
    }
}
