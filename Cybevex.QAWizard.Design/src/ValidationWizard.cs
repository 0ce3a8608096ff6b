/*
 * Checks a wizard design against lookup data supplied by the caller: available placeholders,
 * content items, data sources and fields, routing attributes and fragment outputs. Each problem is
 * reported by raising ValidationResult with a ValidationError; problems are neither thrown nor
 * returned. Validate walks the pages in order and works out, for each page, the guid of the
 * question that follows it. It checks repeat settings, fragments and conditions, then recurses
 * through the layout tree with ValidateLayout, which passes each question to ValidateQuestion.
 * Each checked question is appended to a shared foundQuestions list, so conditions and rules may
 * refer only to questions already visited, and the walk order decides what counts as valid. After
 * the pages it checks the finish page, actions, document conditions and workflow states, with all
 * questions already found.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Common.Extensions;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Holds no per-run state beyond m_Wizard and the two events, so a single instance can run
    /// Validate repeatedly, but only one run at a time because m_Wizard is overwritten at the start
    /// of each run.
    /// </summary>
    public class ValidationWizard
    {
        /// <summary>
        /// Receives one ValidationError per detected problem; a single design element can produce
        /// several calls if it breaks several rules.
        /// </summary>
        public delegate void ValidationResultEventHandler(ValidationError result);
        /// <summary>
        /// Receives a progress percentage after each question has been validated.
        /// </summary>
        public delegate void ValidationProgressMadeEventHandler(int percentage);

        /// <summary>
        /// Raised synchronously from RaiseValidationError for every problem; when no handler is
        /// attached, the error object is built and then dropped.
        /// </summary>
        public event ValidationResultEventHandler ValidationResult;
        /// <summary>
        /// Raised at the end of ValidateQuestion, once per validated question, and only when a
        /// handler is attached.
        /// </summary>
        public event ValidationProgressMadeEventHandler ValidationProgressMade;

        /// <summary>
        /// Set at the start of Validate and read by helpers such as ValidateFilter, ValidateRule,
        /// ValidateActionDocuments and ValidateQuestion, so those helpers rely on being reached
        /// through Validate.
        /// </summary>
        private Wizard m_Wizard;
        /// <summary>
        /// Entry point for the whole check. Lookup dictionaries are keyed by guid.
        /// escalationAttributes must hold every escalation routing type id, customQuestionInputs
        /// every custom question type id, and fragmentOutputs every fragment node's ObjectId,
        /// because these are read with the indexer and a missing key throws KeyNotFoundException.
        /// dataObjects must hold an entry for every guid listed in dataSources.
        /// </summary>
        public void Validate(Wizard projWizard,
            Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            ContentItemCollection contentItems,
            List<Guid> dataSources,
            Dictionary<Guid, DataObjectCollection> dataObjects,
            Dictionary<Guid, List<SchemaField>> dataFields,
            Dictionary<Guid, List<KeyField>> keyFields,
            ContentFolderCollection contentFolders,
            List<PlaceholderReference> contentItemPlaceholders,
            Dictionary<Guid, RoutingElementTypeCollection> actionAttributes,
            Dictionary<Guid, RoutingElementTypeCollection> customQuestionInputs,
            Dictionary<Guid, RoutingElementTypeCollection> escalationAttributes,
            Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            // Must be set before any helper runs, because the filter, rule-input, action-document
            // and content-library checks read the wizard through this field rather than through a
            // parameter.
            m_Wizard = projWizard;

            // Grows in walk order as ValidateQuestion finishes each question. Condition and rule
            // checks look up parent guids here, so a reference to a question not yet visited is
            // reported as an ordering error, or, once every question is known, as a deleted
            // parent.
            List<Guid> foundQuestions = new List<Guid>();
            // Labels already claimed for saving to the answer file. The first answer or content
            // library question using a label claims it, and every later use is reported as
            // DuplicateUniqueLabel.
            List<string> answerFileLabels = new List<string>();
            // Repeat placeholders already bound to a repeated page, section or data source
            // question. RepeatPlaceholdersBeenUsed reports any second binding of the same
            // placeholder.
            List<PlaceholderReference> usedRepeatPlaceholders = new List<PlaceholderReference>();
            // Total question count, used as the divisor when reporting progress.
            int numQuestions = m_Wizard.Questions.Count;
            int counter = 0;

            // Flattens the content item collection into a guid list so that later checks on
            // answers, actions and content library questions can use a simple Contains.
            List<Guid> contentItemIDs = new List<Guid>();
            foreach (Cybevex.Model.ContentItem item in contentItems)
            {
                contentItemIDs.Add(item.ContentItemGuid);
            }

            // Same list as projWizard.Questions. A question's index in this list is used to find
            // the question that comes after a page or a layout node.
            List<Question> questions = projWizard.Questions;

            // Pages are visited in their stored order. This order, together with the depth-first
            // layout walk, decides which questions count as earlier for condition and rule
            // references.
            foreach (Page page in projWizard.Pages)
            {
                // Guid of the first question after this page, or Guid.Empty when there is none. It
                // is passed to the repeat title and repeat count formulas and to fragment checks
                // as their stop question.
                Guid nextQuestionGuid;

                // With no questions in the wizard there is nothing to stop at, so every page gets
                // Guid.Empty.
                if (questions.Count == 0)
                {
                    nextQuestionGuid = Guid.Empty;
                }
                else
                {
                    int nextQuestion = 0;
                    // A page with no direct questions uses the number of questions found so far as
                    // the index of the next one. Both branches give the same value, for example 0
                    // when none have been found, or 3 when three have been found, which points at
                    // questions[3].
                    if (page.Questions.Count == 0)
                    {
                        if (foundQuestions.Count == 0)
                        {
                            nextQuestion = 0;
                        }
                        else
                        {
                            nextQuestion = foundQuestions.Count;
                        }
                    }
                    else
                    {
                        // For a page with questions, the next question is the one after the page's
                        // last question in the wizard list. If that last question sits at index 4,
                        // the next index is 5.
                        nextQuestion = questions.IndexOf(page.Questions[page.Questions.Count - 1]) + 1;
                    }

                    // An index at or past the end means this page holds the last question, so no
                    // stop question exists. For example, index 5 in a list of 5 gives Guid.Empty.
                    if (nextQuestion < questions.Count)
                    {
                        nextQuestionGuid = questions[nextQuestion].QuestionGuid;
                    }
                    else
                    {
                        nextQuestionGuid = Guid.Empty;
                    }
                }

                // Repeat settings are checked only on repeated pages. Their formulas use the
                // page's next question as the stop point, and their placeholders must exist and
                // must not be bound elsewhere.
                if (page.IsRepeated)
                {
                    //Repeat title
                    ValidateFormulaField(page.RepeatTitle, projWizard, page, dataFields, ValidationErrorType.BadFormulaReferenceRepeatTitle, ValidationErrorType.BadFormulaRepeatTitle, nextQuestionGuid, fragmentOutputs);

                    //Maximum Repeats
                    ValidateFormulaField(page.MaximumRepeats, projWizard, page, dataFields, ValidationErrorType.BadFormulaReferenceMaximumRepeats, ValidationErrorType.BadFormulaReferenceMaximumRepeats, nextQuestionGuid, fragmentOutputs);

                    //Minimum Repeats
                    ValidateFormulaField(page.MinimumRepeats, projWizard, page, dataFields, ValidationErrorType.BadFormulaReferenceMinimumRepeats, ValidationErrorType.BadFormulaReferenceMinimumRepeats, nextQuestionGuid, fragmentOutputs);

                    //Repeat placeholders
                    PlaceholdersInDocuments(page, page.RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);

                    //Repeat placeholders used only once
                    RepeatPlaceholdersBeenUsed(page, page.RepeatPlaceholders, usedRepeatPlaceholders);                    
                }

                // A fragment page also gets the fragment checks on its document placeholders,
                // fixed-value inputs and declared outputs.
                if (page is FragmentPage)
                {
                    ValidateFragment((FragmentPage)page, projWizard, dataFields, fragmentOutputs, nextQuestionGuid, availablePlaceholders, contentItemPlaceholders);
                }

                // Page conditions are checked before the page's layout, so the page's own
                // questions are not yet in foundQuestions. A page condition on one of its own
                // questions is therefore reported as InvalidParentQuestionOrder. The overload used
                // passes no known actions.
                ValidateCondition(page.ActiveConditions, projWizard, foundQuestions, page, fragmentOutputs);
                // The visible conditions follow the same rules as the active ones above, with this
                // page as the containing object.
                ValidateCondition(page.VisibleConditions, projWizard, foundQuestions, page, fragmentOutputs);
                // The editable conditions follow the same rules, with the page as the containing
                // object.
                ValidateCondition(page.EditableConditions, projWizard, foundQuestions, page, fragmentOutputs);

                //Check layout
                if (foundQuestions.Count == 0)
                {
                    // With no question found yet, the layout walk starts with a null previous
                    // question. ValidateLayout then looks up index -1, so the first section or
                    // fragment reference before any question uses questions[0] as its stop
                    // question.
                    ValidateLayout(page.Children.ToArray(), projWizard, dataFields, null, questions, availablePlaceholders, contentItemPlaceholders, 
                        dataSources, dataObjects, keyFields, contentItemIDs, answerFileLabels, contentFolders, foundQuestions, counter, numQuestions, 
                        usedRepeatPlaceholders, customQuestionInputs, fragmentOutputs);
                }
                else
                {
                    // The most recently validated question, possibly on an earlier page, becomes
                    // the previous question for this page's layout. Sections and fragment
                    // references that come before the page's first question use it to find their
                    // stop question.
                    Question questionBeforeThisLayout = projWizard.FindQuestion(foundQuestions[foundQuestions.Count - 1]);
                    ValidateLayout(page.Children.ToArray(), projWizard, dataFields, questionBeforeThisLayout, questions, availablePlaceholders, contentItemPlaceholders, 
                        dataSources, dataObjects, keyFields, contentItemIDs, answerFileLabels, contentFolders, 
                        foundQuestions, counter, numQuestions, usedRepeatPlaceholders, customQuestionInputs, fragmentOutputs);
                }
            }

            //Check finish page
            ValidateCondition(m_Wizard.FinishPageConditions, m_Wizard, foundQuestions, "finish", fragmentOutputs);
            // The finish page's text fields use the string "finish" as the error item and
            // Guid.Empty as the stop question, because they come after every question.
            ValidateFormulaField(m_Wizard.GenerateButtonText, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishGenerateButtonText, ValidationErrorType.BadFormulaFinishGenerateButtonText, Guid.Empty, fragmentOutputs);
            ValidateFormulaField(m_Wizard.GeneratingText, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishGeneratingText, ValidationErrorType.BadFormulaFinishGeneratingText, Guid.Empty, fragmentOutputs);
            ValidateFormulaField(m_Wizard.DownloadPageTitle, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishDownloadPageTitle, ValidationErrorType.BadFormulaFinishDownloadPageTitle, Guid.Empty, fragmentOutputs);
            ValidateFormulaField(m_Wizard.FinishTitle, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishPageTitle, ValidationErrorType.BadFormulaFinishPageTitle, Guid.Empty, fragmentOutputs);

            //Check actions
            List<Action> foundActions = new List<Action>();
            // Top-level actions are validated in order, and each is appended to foundActions
            // together with its children. A condition may therefore refer to an earlier action, to
            // the action itself, or to one of its ancestors, but not to a later one.
            foreach (Action action in projWizard.Actions)
            {
                ValidateAction(action, foundActions, projWizard, foundQuestions, actionAttributes, dataFields, contentItemIDs, fragmentOutputs);
            }


            //Document conditions
            foreach (DocumentTemplate doc in projWizard.Documents)
            {
                // Document conditions are checked after all pages and actions, so
                // allQuestionsFound is true and a missing parent question is reported as
                // ParentQuestionDeleted rather than as an ordering error. Every top-level action
                // is available as an action parent.
                ValidateCondition(doc.Conditions, projWizard, foundQuestions, true, doc, foundActions, fragmentOutputs);
            }

            //Workflow conditions
            if (m_Wizard.Workflow.HasWorkflow && projWizard.Workflow.FullStateList != null)
            {
                // Each workflow state is checked in its stored order. Actions on a state's
                // transitions are added to the same foundActions list, so later transitions and
                // states can refer to them.
                foreach (WorkflowState state in m_Wizard.Workflow.FullStateList)
                {
                    foreach (Escalation escalation in state.EscalationList)
                    {
                        // Collects the element type ids that this escalation supplies, so that
                        // each required attribute of the escalation type can be checked for
                        // presence.
                        List<Guid> usedInputs = new List<Guid>();
                        foreach (EscalationInput input in escalation.EscalationInputs)
                        {
                            usedInputs.Add(input.ElementTypeId);
                            // Fixed values on escalation inputs are checked as formulas or as text
                            // with references, with Guid.Empty as the stop question because
                            // workflow runs after the whole wizard.
                            ValidateFormulaField(input.FixedValue, projWizard, escalation, dataFields, ValidationErrorType.BadFormulaReferenceEscalationAttribute, ValidationErrorType.BadFormulaReferenceEscalationAttribute, Guid.Empty, fragmentOutputs);
                        }
                        // Looks up the escalation type's attribute definitions by routing type id,
                        // so escalationAttributes must contain that id.
                        foreach (RoutingElementType type in escalationAttributes[escalation.Type.RoutingTypeId])
                        {
                            // One RequiredAttribute error is raised for each required attribute
                            // that has no matching input.
                            if (type.Required && !usedInputs.Contains(type.RoutingElementTypeId))
                            {
                                RaiseValidationError(escalation, ValidationErrorType.RequiredEscalationAttributeNotFound, 0);
                            }
                        }
                      
                        // Checks the escalation's expiry-date question reference once its inputs
                        // are done.
                        ValidateEscalationQuestionReference(escalation, projWizard, foundQuestions);        
                    }

                    // Each transition is checked in three steps: its conditions with all questions
                    // known, then its question reference, then its actions. Its actions are
                    // appended to foundActions only after its own conditions are checked.
                    foreach (StateTransition tran in state.Transitions)
                    {
                        // The state is the containing object, so any error on a transition
                        // condition is reported against the state rather than against the
                        // transition.
                        ValidateCondition(tran.Conditions, projWizard, foundQuestions, true, state, foundActions, fragmentOutputs);
                        // Checks the question that the transition sends to, when it is of that
                        // kind.
                        ValidateWorkflowQuestionReference(tran, projWizard, foundQuestions);

                        foreach (Action action in tran.Actions)
                        {
                            // Transition actions go through the same checks as top-level actions,
                            // including the recursive walk over child actions.
                            ValidateAction(action, foundActions, projWizard, foundQuestions, actionAttributes, dataFields, contentItemIDs, fragmentOutputs);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies only when the escalation is initialised from a question. The expiry-date
        /// question must have been visited during the walk, otherwise it is reported as deleted. If
        /// it was visited but is absent from GetNonRepeatedQuestions(Guid.Empty), it is reported as
        /// repeated, since a single workflow value cannot come from a repeated question.
        /// </summary>
        private void ValidateEscalationQuestionReference(Escalation escalation, Wizard projWizard, List<Guid> foundQuestions)
        {
            if (escalation.InitialisationType == EscalationInitialisationType.QuestionReference)
            {
                bool foundQuestion = false;
                // A linear search of the visited question guids, which by this point covers every
                // question in the layout.
                foreach (Guid found in foundQuestions)
                {
                    if (escalation.ExpiryDateQuestionReference == found)
                    {
                        foundQuestion = true;
                        break;
                    }
                }

                if (!foundQuestion)
                {
                    RaiseValidationError(escalation, ValidationErrorType.WorkflowParentQuestionDeleted, 1);
                }
                else
                {
                    //Check to see if we found the non repeated qeustion
                    bool found = false;
                    // Only reached when the question exists. This second search tells a repeated
                    // question apart from a non-repeated one.
                    foreach (Question question in projWizard.GetNonRepeatedQuestions(Guid.Empty))
                    {
                        if (question.QuestionGuid == escalation.ExpiryDateQuestionReference)
                        {
                            found = true;
                            break;
                        }
                    }

                    if (!found)
                    {
                        RaiseValidationError(escalation, ValidationErrorType.WorkflowQuestionReferenceIsRepeated, 1);
                    }
                }
            }
        }

        /// <summary>
        /// Applies only to transitions that send to a question. An empty question guid, a guid
        /// never visited, and a question inside a repeat are each reported with the same kinds of
        /// error used for escalations.
        /// </summary>
        private void ValidateWorkflowQuestionReference(StateTransition tran, Wizard projWizard, List<Guid> foundQuestions)
        {
            if (tran.SendToType == StateTransitionSendToType.QuestionReference)
            {
                // An empty guid is reported as a deleted parent straight away, without searching
                // the visited list.
                if (tran.QuestionGuid == Guid.Empty)
                {
                    RaiseValidationError(tran, ValidationErrorType.WorkflowParentQuestionDeleted, 1);
                }
                else
                {
                    // The transition's question must be among the visited questions, which by this
                    // point covers all of them.
                    bool foundQuestion = false;
                    foreach (Guid found in foundQuestions)
                    {
                        if (tran.QuestionGuid == found)
                        {
                            foundQuestion = true;
                            break;
                        }
                    }

                    if (!foundQuestion)
                    {
                        RaiseValidationError(tran, ValidationErrorType.WorkflowParentQuestionDeleted, 1);
                    }
                    else
                    {
                        // Check to see if we found the non repeated qeustion
                        bool found = false;
                        // Confirms the referenced question is outside any repeat, as the
                        // escalation check also does.
                        foreach (Question question in projWizard.GetNonRepeatedQuestions(Guid.Empty))
                        {
                            if (question.QuestionGuid == tran.QuestionGuid)
                            {
                                found = true;
                                break;
                            }
                        }

                        if (!found)
                        {
                            RaiseValidationError(tran, ValidationErrorType.WorkflowQuestionReferenceIsRepeated, 1);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Recursively checks a data source question's filter tree. AllOf and any unrecognised
        /// clause type recurse into the sub clauses, Comparison checks the field and its parent,
        /// and Basic needs nothing. Despite its name, the dataFields parameter receives the key
        /// field lookup from ValidateQuestion. Errors are raised against the containing question at
        /// level 0.
        /// </summary>
        private void ValidateFilter(Filter filter, Dictionary<Guid, List<KeyField>> dataFields, DatasourceQuestion containingQuestion)
        {
            switch (filter.Type)
            {
                case ClauseType.AllOf:
                default:
                    foreach (Filter subClause in filter.SubClauses)
                    {
                        ValidateFilter(subClause, dataFields, containingQuestion);
                    }
                    return;
                case ClauseType.Comparison:
                    // The compared field must be a key field of the question's data object. An
                    // unknown data object also counts as missing.
                    if (!DoesKeyFieldExist(dataFields, containingQuestion.DataObjectGuid, filter.FieldName))
                    {
                        RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                    }

                    // An input parent must match the routing element type id of one of the
                    // wizard's available inputs.
                    if (filter.ParentType == FilterParentType.Input)
                    {
                        bool inputFound = false;
                        foreach (AvailableInput input in m_Wizard.AvailableInputs)
                        {
                            if (input.RoutingElementTypeId == filter.ParentItemGuid)
                            {
                                inputFound = true;
                                break;
                            }
                        }
                        if (!inputFound)
                        {
                            RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                        }
                    }
                    else if (filter.ParentType == FilterParentType.Reference && filter.ParentItemGuid != Guid.Empty)
                    {
                        // A question parent must still exist and must be accepted by the
                        // containing question's own IsValidParent rule. A missing question and a
                        // rejected parent raise the same error.
                        Question question = m_Wizard.FindQuestion(filter.ParentItemGuid);
                        if (question == null || !containingQuestion.IsValidParent(question))
                        {
                            RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                        }

                        // The deeper checks run only when the parent question exists, so a deleted
                        // parent is reported once rather than twice.
                        if (question != null)
                        {
                            // When neither an answer nor a field name is chosen, the question's
                            // value as a whole is used. Address prompt, auto logic, data source
                            // and variable parents are rejected in that case.
                            if (filter.ParentAttributeGuid == Guid.Empty && string.IsNullOrEmpty(filter.ParentFieldName))
                            {
                                if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.AddressPrompt
                                    || question.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic
                                    || question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource
                                    || question.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable)
                                {
                                    RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                                }
                            }
                            else if (filter.ParentAttributeGuid != Guid.Empty && question.FindAnswer(filter.ParentAttributeGuid) == null)
                            {
                                RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                            }
                        }
                    }
                    return;
                // Basic clauses carry no field or parent, so nothing is checked.
                case ClauseType.Basic:
                    return;
            }
        }

        /// <summary>
        /// Convenience overload for layout elements, questions and answers. Not every question is
        /// known yet, so allQuestionsFound is false, and an empty action list is passed, so any
        /// action-parent comparison reached through this overload reports InvalidParentAction.
        /// </summary>
        private void ValidateCondition(Condition condition, Wizard projWizard, List<Guid> foundQuestions, object containingObject, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            ValidateCondition(condition, projWizard, foundQuestions, false, containingObject, new List<Action>(), fragmentOutputs);
        }
        /// <summary>
        /// Recursively checks a condition tree. Comparison leaves are checked according to their
        /// parent type: workflow state, action, input, fragment output, or a question for any other
        /// type. Errors are raised against containingObject at level 1. allQuestionsFound decides
        /// whether an unseen question counts as deleted or as out of order.
        /// </summary>
        private void ValidateCondition(Condition condition, Wizard projWizard, List<Guid> foundQuestions, bool allQuestionsFound, object containingObject, List<Action> foundActions, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            // A null condition or a Basic one has nothing to check. Returning early also keeps the
            // switch below from recursing into a null tree.
            if (condition == null || condition.Type == ClauseType.Basic)
            {
                return;
            }

            switch (condition.Type)
            {
                // AllOf and any unrecognised clause type are treated as groups, so every sub
                // clause is checked with the same context.
                case ClauseType.AllOf:
                default:
                    foreach (Condition subClause in condition.SubClauses)
                    {
                        ValidateCondition(subClause, projWizard, foundQuestions, allQuestionsFound, containingObject, foundActions, fragmentOutputs);
                    }
                    return;
                case ClauseType.Comparison:
                    // State comparisons store the target state id as text in CompareTo, so each
                    // state id is converted to a string for comparison. No match raises
                    // InvalidParentState.
                    if (condition.ParentType == ConditionParentType.State)
                    {
                        bool stateFound = false;

                        foreach (WorkflowState state in projWizard.Workflow.FullStateList)
                        {
                            if (state.Id.ToString() == condition.CompareTo)
                            {
                                stateFound = true;
                                break;
                            }
                        }

                        if (!stateFound)
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentState, 1);
                        }
                    }
                    else if (condition.ParentType == ConditionParentType.Action)
                    {
                        bool actionFound = false;
                        // Only actions validated so far can be parents. Every match is examined,
                        // so duplicate action guids each get the parent-action rule applied.
                        foreach (Action action in foundActions)
                        {
                            if (action.ActionGuid == condition.ParentItemGuid)
                            {
                                actionFound = true;

                                // The parent-action rules apply only when the containing object is
                                // an Action. Other containing objects only need the action to exist.
                                // Every matching action in foundActions is checked, so there is no
                                // break.
                                if (containingObject is Action && !IsValidParentAction(action, (Action)containingObject, projWizard))
                                {
                                    RaiseValidationError(containingObject, ValidationErrorType.InvalidParentAction, 1);
                                }
                            }
                        }

                        // A parent action that is absent from foundActions, either deleted or
                        // later in the walk, raises InvalidParentAction, as a disallowed parent
                        // does.
                        if (!actionFound)
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentAction, 1);
                        }

                    }
                    else if (condition.ParentType == ConditionParentType.Input)
                    {
                        // Input parents are checked against the wizard's available inputs by
                        // routing element type id.
                        bool inputFound = false;
                        foreach (AvailableInput input in projWizard.AvailableInputs)
                        {
                            if (input.RoutingElementTypeId == condition.ParentItemGuid)
                            {
                                inputFound = true;
                                break;
                            }
                        }

                        if (!inputFound)
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentInput, 1);
                        }
                    }
                    else if (condition.ParentType == ConditionParentType.FragmentOutput)
                    {
                        // The fragment named by ParentItemGuid must be a key in fragmentOutputs.
                        // Otherwise the fragment is reported, and the output is not looked at.
                        if (!fragmentOutputs.ContainsKey(condition.ParentItemGuid))
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentFragment, 1);
                        }
                        else
                        {
                            bool outputFound = false;
                            // The chosen output guid must be among that fragment's available
                            // outputs.
                            foreach (AvailableOutput output in fragmentOutputs[condition.ParentItemGuid])
                            {
                                if (output.RoutingOptionGuid == condition.ParentAttributeGuid)
                                {
                                    outputFound = true;
                                    break;
                                }
                            }

                            if (!outputFound)
                            {
                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentOutput, 1);
                            }
                        }
                    }
                    else
                    {
                        // Every other parent type is treated as a question. A guid absent from
                        // foundQuestions is either deleted, when all questions are known, or
                        // positioned after the object it controls.
                        if (!foundQuestions.Contains(condition.ParentItemGuid))
                        {
                            if (allQuestionsFound)
                            {
                                RaiseValidationError(containingObject, ValidationErrorType.ParentQuestionDeleted, 1);
                            }
                            else
                            {
                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionOrder, 1);
                            }
                        }
                        else
                        {
                            // Set when the parent question is met in the page scan below, so that
                            // the later branch can tell whether the parent came before the
                            // containing question on the same page.
                            Question containingQuestion = null;

                            bool found = false;
                            // Scans page questions in order. The page loop stops after the first
                            // page where the parent or the containing question was met, although
                            // the rest of that page's questions are still scanned.
                            foreach (Page page in projWizard.Pages)
                            {
                                foreach (Question question in page.Questions)
                                {
                                    if (question.QuestionGuid == condition.ParentItemGuid)
                                    {
                                        containingQuestion = question;
                                        found = true;

                                        // Only Is and IsNot comparisons name a specific answer.
                                        // For these, the chosen answer must still exist on the
                                        // parent question.
                                        if (condition.ComparisonType == ClauseComparisonType.Is || condition.ComparisonType == ClauseComparisonType.IsNot)
                                        {
                                            if (condition.ParentAttributeGuid != Guid.Empty)
                                            {
                                                bool answerFound = false;
                                                foreach (Answer ans in question.Answers)
                                                {
                                                    if (ans.AnswerGuid == condition.ParentAttributeGuid)
                                                    {
                                                        answerFound = true;
                                                        break;
                                                    }
                                                }

                                                if (!answerFound)
                                                {
                                                    RaiseValidationError(containingObject, ValidationErrorType.ParentAnswerDeleted, 1);
                                                }
                                            }
                                        }

                                        // A data source question that lets the user make a
                                        // selection cannot be a condition parent.
                                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource &&
                                            question.SelectionType != SelectionType.None)
                                        {
                                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestion, 1);
                                        }

                                        // Layout elements, other than actions, must not depend on
                                        // a question inside a repeat that does not also contain
                                        // them. A null result means neither node was reached in
                                        // the repeat-aware walk, and a false one means the
                                        // containing node came first. Both raise
                                        // InvalidParentQuestion.
                                        if (containingObject is ILayoutNode && !(containingObject is Action))
                                        {
                                            bool? validPosition = IsValidRepeatPosition(m_Wizard.Pages.ToArray(), containingQuestion, (ILayoutNode)containingObject);
                                            if (validPosition == null || validPosition == false)
                                            {
                                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestion, 1);
                                            }
                                        }
                                    }

                                    // Reached when the scan arrives at the containing question
                                    // itself. If the parent was already met, it is on this same
                                    // page or is the question itself, so the parent's type must
                                    // allow same-page use. If the parent was not yet met, it comes
                                    // later on this page and the order is wrong.
                                    if (containingObject is Question && question.QuestionGuid == ((Question)containingObject).QuestionGuid)
                                    {
                                        if (containingQuestion != null)
                                        {
                                            if (!IsValidSamePageConditionParentQuestion(containingQuestion))
                                            {
                                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionSamePage, 1);
                                            }
                                        }
                                        else
                                        {
                                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionOrder, 1);
                                        }
                                        
                                        found = true;
                                        break;
                                    }
                                }

                                // Stops scanning pages once the parent or the containing question
                                // has been met on this page.
                                if (found)
                                {
                                    break;
                                }
                            }
                        }
                    }
                    return;
            }
        }

        /// <summary>
        /// Public rule for the question types that may act as condition parents: simple and group
        /// logic, label, user prompt, variable, address prompt, custom, geolocation, data source
        /// and numeric. Any other type returns false.
        /// </summary>
        public static bool IsValidConditionParentQuestionType(QuestionType.QuestionTypeEnum parentQuestionType)
        {
            if (parentQuestionType == QuestionType.QuestionTypeEnum.SimpleLogic ||
                parentQuestionType == QuestionType.QuestionTypeEnum.GroupLogic ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Label ||
                parentQuestionType == QuestionType.QuestionTypeEnum.UserPrompt ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Variable ||
                parentQuestionType == QuestionType.QuestionTypeEnum.AddressPrompt ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Custom ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Geolocation ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Datasource ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Numeric)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Stricter rule for a parent on the same page as the question it controls. It matches the
        /// list above without address prompts, and data source parents qualify only when shown as a
        /// list or a multi-select.
        /// </summary>
        public static bool IsValidSamePageConditionParentQuestion(Question parentQuestion)
        {
            if (parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Label ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Geolocation ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Numeric ||
                (parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && (
                    parentQuestion.DisplayType == QuestionDisplayType.List || parentQuestion.DisplayType == QuestionDisplayType.MultiSelect)))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Recursively checks an auto logic answer's rule tree against the answer that owns it.
        /// Question references must point to questions already visited, inputs and fragment outputs
        /// must exist, and formula or aggregate rules are checked as formulas stopping at the
        /// answer's own question.
        /// </summary>
        private void ValidateRule(Rule r, Wizard projWizard, List<Guid> foundQuestions, Answer containingAnswer, Dictionary<Guid, List<SchemaField>> dataFields, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
    
            switch (r.Type)
            {
                case ClauseType.AllOf:
                default:
                    foreach (Rule subClause in r.SubClauses)
                    {
                        ValidateRule(subClause, projWizard, foundQuestions, containingAnswer, dataFields, fragmentOutputs);
                    }
                    return;
                case ClauseType.Comparison:
                    switch (r.ParentType)
                    {
                        case RuleParentType.Reference:
                            // The owning question is added to foundQuestions only after its
                            // answers are checked, so a rule that refers to its own question fails
                            // here as out of order.
                            if (!foundQuestions.Contains(r.ParentItemGuid))
                            {
                                RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentQuestionOrderRule, 1);
                            }
                            else
                            {
                                // Scans pages to confirm the named answer and the position of the
                                // parent relative to the owning question. For example, if the
                                // parent sits at index 3 of a page and the owning question at
                                // index 1, the owning question is met first and the order is
                                // reported as invalid.
                                bool found = false;
                                foreach (Page page in projWizard.Pages)
                                {
                                    foreach (Question question in page.Questions)
                                    {
                                        if (question.QuestionGuid == r.ParentItemGuid)
                                        {
                                            found = true;

                                            // An empty attribute guid means the rule uses the
                                            // question as a whole, so only a named answer is
                                            // checked for existence.
                                            if (r.ParentAttributeGuid != Guid.Empty)
                                            {
                                                bool answerFound = false;
                                                foreach (Answer ans in question.Answers)
                                                {
                                                    if (ans.AnswerGuid == r.ParentAttributeGuid)
                                                    {
                                                        answerFound = true;
                                                        break;
                                                    }
                                                }

                                                if (!answerFound)
                                                {
                                                    RaiseValidationError(containingAnswer, ValidationErrorType.ParentAnswerDeletedRule, 1);
                                                }
                                            }
                                        }

                                        // Meeting the owning question ends the page's scan. If the
                                        // parent has not been met by then, the parent appears
                                        // after it on this page.
                                        if (question.QuestionGuid == containingAnswer.Question.QuestionGuid)
                                        {
                                            if (!found)
                                            {
                                                RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentQuestionOrderRule, 1);
                                            }
                                            found = true;
                                            break;
                                        }
                                    }

                                    if (found)
                                    {
                                        break;
                                    }
                                }
                            }
                            return;
                        // Inputs are checked against the wizard's available inputs. This is raised
                        // at level 0, while the other rule errors use level 1.
                        case RuleParentType.Input:
                            bool inputFound = false;
                            foreach(AvailableInput input in m_Wizard.AvailableInputs)
                            {
                                if (input.RoutingElementTypeId == r.ParentItemGuid)
                                {
                                    inputFound = true;
                                    break;
                                }
                            }
                            if (!inputFound)
                            {
                                RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentInput, 0);
                            }
                            return;
                        // The fragment and then the named output must both exist, as for condition
                        // parents.
                        case RuleParentType.FragmentOutput:
                            if (!fragmentOutputs.ContainsKey(r.ParentItemGuid))
                            {
                                RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentFragment, 1);
                            }
                            else
                            {
                                bool outputFound = false;
                                foreach (AvailableOutput output in fragmentOutputs[r.ParentItemGuid])
                                {
                                    if (output.RoutingOptionGuid == r.ParentAttributeGuid)
                                    {
                                        outputFound = true;
                                        break;
                                    }
                                }

                                if (!outputFound)
                                {
                                    RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentOutput, 1);
                                }
                            }
                            break;
                        // Formula and aggregate rules stop at the owning question, and errors are
                        // raised against the answer.
                        case RuleParentType.Formula:
                        case RuleParentType.Aggregate:
                            ValidateFormulaField(r.Formula, projWizard, containingAnswer, dataFields, ValidationErrorType.BadFormulaReferenceRule, ValidationErrorType.BadFormulaRule, containingAnswer.Question.QuestionGuid, fragmentOutputs);
                            break;
                    }
                    break;
                case ClauseType.Basic:
                    return;
            }
        }

        /// <summary>
        /// Public rule for auto logic parents. The child must be a question, the parent must be one
        /// of eleven listed types, and the parent must come strictly earlier: a lower index on the
        /// same page, or an earlier page in projWizard.Pages. For example, a parent on page 0 with
        /// a child on page 2 gives true, while a question compared with itself gives false because
        /// the indexes are equal.
        /// </summary>
        public static bool IsValidRuleParent(Wizard projWizard, Question parent, Page parentPage, object child, Page childPage)
        {
            if (child is Question)
            {
                if (parent.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.AddressPrompt ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Label ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Geolocation ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Numeric)
                {
                    if (parentPage == childPage)
                    {
                        if (parentPage.Questions.IndexOf(parent) < parentPage.Questions.IndexOf((Question)child))
                        {
                            return true;
                        }
                    }
                    else if (projWizard.Pages.IndexOf(parentPage) < projWizard.Pages.IndexOf(childPage))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Public rule for one action conditioning another. If the parent is repeated with a known
        /// repeater, the child must also be repeated, either on the same repeater or on one nested
        /// inside the parent's repeater. Otherwise the child must not be a merge source action.
        /// Every other case returns true.
        /// </summary>
        public static bool IsValidParentAction(Action parent, Action child, Wizard projWizard)
        {
            if (parent.IsRepeated && parent.RepeaterGuid != Guid.Empty)
            {
                if (child.IsRepeated)
                {
                    // A child on a different repeater is allowed only when the parent's repeater
                    // node contains the child's repeater among its children.
                    if (child.RepeaterGuid != parent.RepeaterGuid && !projWizard.FindLayoutNode(parent.RepeaterGuid).HasChild(child.RepeaterGuid))
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                if (child.IsMergeSourceAction(projWizard))
                {
                    return false;
                }                
            }
            return true;
        }

        private void ValidateFormulaField(string field, Wizard projWizard, object item, Dictionary<Guid, List<SchemaField>> dataFields, ValidationErrorType referenceErrorMessage, ValidationErrorType formulaErrorMessage, Guid stopQuestionGuid, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs, bool checkActionRef = false, object subItem = null)
        {
            if (!string.IsNullOrEmpty(field))
            {
                AnswerExpressionBuilder builder = new AnswerExpressionBuilder();
                // This is the char overload of StartsWith, so only a leading '=' marks a full
                // formula, with no culture rules involved.
                if (field.StartsWith('='))
                {
                    if (!builder.IsValidFormula(field, projWizard, null, stopQuestionGuid, dataFields, checkActionRef, fragmentOutputs))
                    {
                        // The ordinal prefix test tells a reference problem apart from a general
                        // syntax problem, so each can be reported with its own error type.
                        if (builder.ErrorDescription != null && builder.ErrorDescription.StartsWith("@@REFERENCE ERROR:", StringComparison.Ordinal))
                        {
                            RaiseValidationError(item, referenceErrorMessage, 0, GetBadReference(builder.ErrorDescription), subItem);
                        }
                        else
                        {
                            RaiseValidationError(item, formulaErrorMessage, 0, "", subItem);
                        }
                    }
                }
                else
                {
                    // Plain text cannot be a bad formula, so any description the reference scan
                    // sets is treated as a bad reference.
                    builder.ValidateReferences(field, projWizard, null, stopQuestionGuid, dataFields, checkActionRef, fragmentOutputs);

                    if (!string.IsNullOrEmpty(builder.ErrorDescription))
                    {
                        RaiseValidationError(item, referenceErrorMessage, 0, GetBadReference(builder.ErrorDescription), subItem);
                    }
                }
            }
        }

        /// <summary>
        /// Depth-first walk over a layout list. Each node gets the checks for its kind, and the
        /// walk then descends into any container after the container's own checks. Because of this
        /// order, a container's conditions are checked before the questions inside it are in
        /// foundQuestions. prevQuestion is used to find the next question, which becomes the stop
        /// point for section and fragment-reference formulas.
        /// </summary>
        private void ValidateLayout(IList<ILayoutNode> layout, Wizard projWizard, Dictionary<Guid, List<SchemaField>> dataFields, Question questionBeforeThisLayout, List<Question> questions, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            List<PlaceholderReference> contentItemPlaceholders, List<Guid> dataSources, Dictionary<Guid, DataObjectCollection> dataObjects, Dictionary<Guid, List<KeyField>> keyFields, List<Guid> contentItemIDs, List<string> answerFileLabels,
            ContentFolderCollection contentFolders, List<Guid> foundQuestions, int counter, int numQuestions, List<PlaceholderReference> usedRepeatPlaceholders,
            Dictionary<Guid, RoutingElementTypeCollection> customQuestionInputs,
            Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            Question prevQuestion = questionBeforeThisLayout;

            foreach (ILayoutNode node in layout)
            {
                if (node is Question)
                {
                    // Questions are checked where they appear in the tree, so foundQuestions
                    // follows document order across pages, sections, columns and tabs.
                    ValidateQuestion((Question)node, projWizard, dataSources, dataObjects, keyFields, dataFields, availablePlaceholders,
                        contentItemPlaceholders, contentItemIDs, answerFileLabels, contentFolders, foundQuestions, counter, numQuestions, usedRepeatPlaceholders, customQuestionInputs, fragmentOutputs);
                    prevQuestion = (Question)node;
                }
                else if (node is Section)
                {
                    Section section = (Section)node;
                    Guid nextQuestionGuid;
                    // The next question is the one after prevQuestion in the wizard list. With
                    // prevQuestion at index 2 of 5, that is questions[3]. At index 4 it is
                    // Guid.Empty. With a null prevQuestion, IndexOf returns -1 and questions[0] is
                    // used, unless the list is empty.
                    if (questions.IndexOf(prevQuestion) == questions.Count - 1)
                    {
                        nextQuestionGuid = Guid.Empty;
                    }
                    else
                    {
                        nextQuestionGuid = questions[questions.IndexOf(prevQuestion) + 1].QuestionGuid;
                    }
                    
                    // Description
                    ValidateFormulaField(section.Description, projWizard, section, dataFields, ValidationErrorType.BadFormulaReferenceSectionDescription, ValidationErrorType.BadFormulaSectionDescription, nextQuestionGuid, fragmentOutputs);

                    // Maximum Repeats
                    ValidateFormulaField(section.MaximumRepeats, projWizard, section, dataFields, ValidationErrorType.BadFormulaReferenceMaximumRepeats, ValidationErrorType.BadFormulaReferenceMaximumRepeats, nextQuestionGuid, fragmentOutputs);

                    // Minimum Repeats
                    ValidateFormulaField(section.MinimumRepeats, projWizard, section, dataFields, ValidationErrorType.BadFormulaReferenceMinimumRepeats, ValidationErrorType.BadFormulaReferenceMinimumRepeats, nextQuestionGuid, fragmentOutputs);

                    // Section conditions, including the repeat condition, see only the questions
                    // found before the section, not those inside it.
                    ValidateCondition(section.ActiveConditions, projWizard, foundQuestions, section, fragmentOutputs);
                    ValidateCondition(section.VisibleConditions, projWizard, foundQuestions, section, fragmentOutputs);
                    ValidateCondition(section.EditableConditions, projWizard, foundQuestions, section, fragmentOutputs);
                    ValidateCondition(section.RepeatConditions, projWizard, foundQuestions, section, fragmentOutputs);
                    
                    // A repeated section's placeholders must exist in a document or a content
                    // item, and must not already be bound by another repeat.
                    if (((Section)node).IsRepeated)
                    {
                        //Repeat placeholders
                        PlaceholdersInDocuments(node, ((Section)node).RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);

                        //Repeat placeholders used only once
                        RepeatPlaceholdersBeenUsed(node, ((Section)node).RepeatPlaceholders, usedRepeatPlaceholders);
                    }
                }
                else if (node is Column)
                {
                    Column column = (Column)node;
            
                    // Columns carry only active, visible and editable conditions. They are checked
                    // before the column's children.
                    ValidateCondition(column.ActiveConditions, projWizard, foundQuestions, column, fragmentOutputs);
                    ValidateCondition(column.VisibleConditions, projWizard, foundQuestions, column, fragmentOutputs);
                    ValidateCondition(column.EditableConditions, projWizard, foundQuestions, column, fragmentOutputs);
                }
                else if (node is TabGroup)
                {
                    TabGroup tg = (TabGroup)node;
                    
                    // Tab groups are checked in the same way as columns.
                    ValidateCondition(tg.ActiveConditions, projWizard, foundQuestions, tg, fragmentOutputs);
                    ValidateCondition(tg.VisibleConditions, projWizard, foundQuestions, tg, fragmentOutputs);
                    ValidateCondition(tg.EditableConditions, projWizard, foundQuestions, tg, fragmentOutputs);
                }
                else if (node is TabPage)
                {
                    TabPage tp = (TabPage)node;
                    
                    // Tab pages are checked in the same way, before the questions they contain.
                    ValidateCondition(tp.ActiveConditions, projWizard, foundQuestions, tp, fragmentOutputs);
                    ValidateCondition(tp.VisibleConditions, projWizard, foundQuestions, tp, fragmentOutputs);
                    ValidateCondition(tp.EditableConditions, projWizard, foundQuestions, tp, fragmentOutputs);
                }
                else if (node is FragmentReference)
                {
                    Guid nextQuestionGuid;
                    // Fragment references use the same next-question lookup as sections for their
                    // stop question.
                    if (questions.IndexOf(prevQuestion) == questions.Count - 1)
                    {
                        nextQuestionGuid = Guid.Empty;
                    }
                    else
                    {
                        nextQuestionGuid = questions[questions.IndexOf(prevQuestion) + 1].QuestionGuid;
                    }

                    ValidateFragment((FragmentReference)node, projWizard, dataFields, fragmentOutputs, nextQuestionGuid, availablePlaceholders, contentItemPlaceholders);
                }

                // Any container is walked after its own checks, and prevQuestion is passed down so
                // that nested sections and fragments compute their stop question from the last
                // question seen at this level.
                if (node is IContainer)
                {
                    ValidateLayout(((IContainer)node).Children, projWizard, dataFields, prevQuestion, questions, availablePlaceholders, contentItemPlaceholders, 
                        dataSources, dataObjects, keyFields, contentItemIDs, answerFileLabels, contentFolders, foundQuestions, counter, numQuestions, usedRepeatPlaceholders, customQuestionInputs, fragmentOutputs);
                }

            }
        }

        /// <summary>
        /// Each repeat placeholder must equal a reference listed under some document in
        /// availablePlaceholders, or appear in the content item placeholders. Otherwise
        /// RepeatPlaceholderNotFound is raised against the repeat owner at level 2, once per
        /// missing placeholder.
        /// </summary>
        private void PlaceholdersInDocuments(object errorItem, List<PlaceholderReference> placeholders, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            List<PlaceholderReference> contentItemPlaceholders)
        {
            foreach (PlaceholderReference repeat in placeholders)
            {
                bool placeholderFound = false;

                // Searches every document's list and stops at the first match.
                foreach (Guid guid in availablePlaceholders.Keys)
                {
                    foreach (PlaceholderReference reference in availablePlaceholders[guid])
                    {
                        if (reference.Equals(repeat))
                        {
                            placeholderFound = true;
                            break;
                        }
                    }

                    if (placeholderFound)
                    {
                        break;
                    }
                }

                if (!placeholderFound && !contentItemPlaceholders.Contains(repeat))
                {
                    RaiseValidationError(errorItem, ValidationErrorType.RepeatPlaceholderNotFound, 2);
                }
            }
        }

        private string GetBadReference(string errorMessage)
        {
            return errorMessage.Substring(19, errorMessage.Length - 21);
        }

        /// <summary>
        /// Short form for errors that carry no message and no sub item.
        /// </summary>
        private void RaiseValidationError(object item, ValidationErrorType errorType, int errorLevel)
        {
            RaiseValidationError(item, errorType, errorLevel, "", null);
        }

        /// <summary>
        /// Packs the item, optional sub item (such as the input whose fixed value failed), error
        /// type, level and message into a new ValidationError, and hands it synchronously to the
        /// ValidationResult handlers.
        /// </summary>
        private void RaiseValidationError(object item, ValidationErrorType errorType, int errorLevel, string message, object subItem)
        {
            ValidationError result = new ValidationError();
            result.Item = item;
            result.SubItem = subItem;
            result.ErrorType = errorType;
            result.ErrorLevel = errorLevel;
            result.Message = message;
            if (ValidationResult != null)
            {
                ValidationResult(result);
            }
        }

        /// <summary>
        /// False when the data object is unknown. Otherwise true when any schema field's name
        /// equals fieldName exactly, since string == is ordinal and case-sensitive.
        /// </summary>
        private bool DoesFieldExist(Dictionary<Guid, List<SchemaField>> dataFields, Guid dataObjectGuid, string fieldName)
        {
            if (!dataFields.ContainsKey(dataObjectGuid))
            {
                return false;
            }

            return dataFields[dataObjectGuid].Where(field => field.Name == fieldName).FirstOrDefault() != null;
        }

        /// <summary>
        /// Same lookup over key fields, used by filter comparisons.
        /// </summary>
        private bool DoesKeyFieldExist(Dictionary<Guid, List<KeyField>> dataFields, Guid dataObjectGuid, string fieldName)
        {
            if (!dataFields.ContainsKey(dataObjectGuid))
            {
                return false;
            }

            return dataFields[dataObjectGuid].Cast<KeyField>().Where(field => field.Name == fieldName).FirstOrDefault() != null;
        }

        /// <summary>
        /// Depth-first walk that returns true if parent is reached before child, false if child is
        /// reached first, and null if neither is reached. Repeated pages and sections are entered
        /// only when they contain child, so a parent inside a repeat that does not hold the child
        /// is never reached. Nodes are compared by reference.
        /// </summary>
        private static bool? IsValidRepeatPosition(IList<ILayoutNode> nodes, ILayoutNode parent, ILayoutNode child)
        {
            foreach (ILayoutNode node in nodes)
            {
                // The current node is compared with parent before child, so when both are the same
                // node the result is true.
                if (parent == node)
                {
                    return true;
                }

                if (child == node)
                {
                    return false;
                }

                if (node is IContainer)
                {
                    IContainer container = (IContainer)node;
                    Page page = node as Page;
                    Section section = node as Section;

                    // && binds tighter than ||, so a container is entered when it is neither a
                    // repeated page nor a repeated section, or when it contains child. For
                    // example, with a parent inside repeated section S and the child after S, S is
                    // skipped and the child is reached first, giving false.
                    if ((page == null || !page.IsRepeated) && 
                        (section == null || !section.IsRepeated) ||
                        ContainsLayoutNode(container.Children, child))
                    {
                        bool? result = IsValidRepeatPosition(container.Children, parent, child);
                        // A null result means the subtree held neither node, so the walk moves on
                        // to the next sibling instead of returning.
                        if (result != null)
                        {
                            return result;
                        }
                    }
                }
            }

            return null;
        }
       
        /// <summary>
        /// Checks each custom document of an action by its kind: wizard documents by guid, content
        /// items against the id list, and questions through FindQuestion. Any other document type
        /// is not checked.
        /// </summary>
        private void ValidateActionDocuments(Action a, List<Guid> contentItemIDs)
        {
            if (a.HasCustomDocuments)
            {
                foreach (Cybevex.Model.ActionDocument doc in a.CustomDocuments)
                {
                    switch (doc.Type)
                    {
                        case ActionDocumentType.Document:
                            if (m_Wizard.Documents.FirstOrDefault(d => d.DocumentGuid == doc.DocumentGuid) == null)
                            {
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            }
                            break;
                        case ActionDocumentType.ContentItem:
                            if (!contentItemIDs.Contains(doc.DocumentGuid))
                            {
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            }
                            break;
                        case ActionDocumentType.Question:
                            if (m_Wizard.FindQuestion(doc.DocumentGuid) == null)
                            {
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Checks one action and then its children depth-first. The action is added to foundActions
        /// before its conditions are checked, so it may refer to itself, to its ancestors and to
        /// earlier actions. Its children are added after, so it cannot refer to them.
        /// </summary>
        private void ValidateAction(Action a, List<Action> foundActions, Wizard projWizard, List<Guid> foundQuestions, Dictionary<Guid, RoutingElementTypeCollection> actionAttributes, 
            Dictionary<Guid, List<SchemaField>> dataFields, List<Guid> contentItemIDs,
            Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            foundActions.Add(a);
  

            // Action conditions run with allQuestionsFound true because actions are checked after
            // the whole layout. The action is also the containing object, which makes
            // ValidateCondition apply IsValidParentAction.
            ValidateCondition(a.Conditions, projWizard, foundQuestions, true, a, foundActions, fragmentOutputs);
            
            if (a.IsRepeated)
            {
                // A repeated action needs a repeater guid that the wizard can still resolve.
                if (a.RepeaterGuid == Guid.Empty || projWizard.FindRepeater(a.RepeaterGuid) == null)
                {
                    RaiseValidationError(a, ValidationErrorType.NoRepeaterDefined, 0);
                }
            }
            // An action whose routing type id is missing from actionAttributes is reported as not
            // found, and its input checks are skipped.
            if (!actionAttributes.ContainsKey(a.Type.RoutingTypeId))
            {
                RaiseValidationError(a, ValidationErrorType.ActionNotFound, 0);
            }
            else
            {
                List<Guid> usedInputs = new List<Guid>();
                foreach (ActionInput input in a.ActionInputs)
                {
                    usedInputs.Add(input.ElementTypeId);
                    // Only fixed-value inputs carry text to check. checkActionRef is true here,
                    // and the input is passed as the sub item of any error.
                    if (input.SourceType == RoutingSourceType.FixedValue)
                    {
                        ValidateFormulaField(input.FixedValue, projWizard, a, dataFields, ValidationErrorType.BadFormulaAction, ValidationErrorType.BadFormulaAction, Guid.Empty, fragmentOutputs, true, input);
                    }
                }
                // Each required attribute of the action type that no input supplies raises its own
                // error.
                foreach (RoutingElementType type in actionAttributes[a.Type.RoutingTypeId])
                {
                    if (type.Required && !usedInputs.Contains(type.RoutingElementTypeId))
                    {
                        RaiseValidationError(a, ValidationErrorType.RequiredAttributeNotFound, 0);
                    }
                }
            }
            ValidateActionDocuments(a, contentItemIDs);

            // Children are checked recursively after their parent, so a child's conditions can
            // refer to the parent.
            foreach (Action child in a.Children)
            {
                ValidateAction(child, foundActions, projWizard, foundQuestions, actionAttributes, dataFields, contentItemIDs, fragmentOutputs);
            }
        }

        /// <summary>
        /// Runs every check that applies to one question and then records it as found. The checks
        /// cover data source settings, content library settings, custom question inputs, validator
        /// rules, each answer (placeholders, content items, formulas, data fields, rules,
        /// conditions and labels), user prompt validations, default value and text formulas, and
        /// the question's own conditions. Adding the guid to foundQuestions last means nothing in
        /// this method can refer to its own question as already found.
        /// </summary>
        private void ValidateQuestion(Question quest, Wizard projWizard, List<Guid> dataSources, Dictionary<Guid, DataObjectCollection> dataObjects,
           Dictionary<Guid, List<KeyField>> keyFields, Dictionary<Guid, List<SchemaField>> dataFields, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            List<PlaceholderReference> contentItemPlaceholders, List<Guid> contentItemIDs, List<string> answerFileLabels, ContentFolderCollection contentFolders, 
            List<Guid> foundQuestions, int counter, int numQuestions, List<PlaceholderReference> usedRepeatPlaceholders,
            Dictionary<Guid, RoutingElementTypeCollection> customQuestionInputs,
            Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {           
            //Check datasource questions
            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)quest).DataSourceGuid != Guid.Empty)
            {
                DatasourceQuestion ds = (DatasourceQuestion)quest;

                //Check repeats
                if (ds.DataSourceGuid == DatasourceQuestion.QARepeat)
                {
                    // For a repeat source, the data object guid names a repeater in the wizard,
                    // which must exist and be repeated.
                    IRepeatSource foundRepeated = projWizard.FindRepeater(ds.DataObjectGuid);
                    if (foundRepeated == null || !foundRepeated.IsRepeated)
                    {
                        RaiseValidationError(quest, ValidationErrorType.DataObjectNotFound, 1);
                    }
                }
                else
                { 
                    //Check datasource and dataobject exist
                    if (!dataSources.Contains(ds.DataSourceGuid))
                    {
                        RaiseValidationError(quest, ValidationErrorType.DataSourceNotFound, 1);
                    }
                    else if (!dataObjects[ds.DataSourceGuid].Contains(ds.DataObjectGuid))
                    {
                        // dataObjects is indexed here only after the source guid has been
                        // confirmed in dataSources.
                        RaiseValidationError(quest, ValidationErrorType.DataObjectNotFound, 1);
                    }
                    else
                    {
                        //Check display field exists
                        if (quest.DisplayType == QuestionDisplayType.List || quest.DisplayType == QuestionDisplayType.MultiSelect)
                        {
                            // A visible list or multi-select needs a display field. Hidden
                            // questions and other display types skip this check.
                            if (quest.Visibility && string.IsNullOrEmpty(ds.DisplayField))
                            {
                                RaiseValidationError(quest, ValidationErrorType.NoDisplayField, 1);
                            }
                        }

                        //Check filters
                        if (ds.Filters != null)
                        {
                            // Filters are checked against key fields rather than schema fields.
                            ValidateFilter(ds.Filters, keyFields, ds);
                        }

                        //Check display fields referenced still exist.
                        foreach (DisplayField df in ds.DisplayFields)
                        {
                            if (!DoesFieldExist(dataFields, ds.DataObjectGuid, df.Name))
                            {
                                RaiseValidationError(quest, ValidationErrorType.InvalidDisplayField, 1);
                            }
                        }

                        //Check sort fields referenced still exist.
                        foreach (SortField sf in ds.SortFields)
                        {
                            if (!DoesFieldExist(dataFields, ds.DataObjectGuid, sf.Name))
                            {
                                RaiseValidationError(quest, ValidationErrorType.InvalidSortField, 1);
                            }
                        }

                        // Data source questions that let no selection be made act as repeaters, so
                        // only they have repeat placeholders to check.
                        if (quest.SelectionType == SelectionType.None)
                        {
                            PlaceholdersInDocuments(quest, ds.RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);
                            RepeatPlaceholdersBeenUsed(quest, ds.RepeatPlaceholders, usedRepeatPlaceholders);
                        }
                    }
                } 
            }

            //Check content library questions if they have dynamic answering enabled. 
            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary)
            {
                // A content library question with dynamic answering must name a parent that still
                // exists and that the question accepts as a parent.
                if (quest.RepeatParent != Guid.Empty)
                {
                    Question parent = m_Wizard.FindQuestion(quest.RepeatParent);
                    if (parent == null || !quest.IsValidParent(parent))
                    {
                        RaiseValidationError(quest, ValidationErrorType.InvalidDynamicAnswering, 0);
                    }
                }

                // A visible content library question shown as a text box must point to an existing
                // content item.
                if (quest.Visibility && quest.DisplayType == QuestionDisplayType.TextBox)
                {
                    if (!contentItemIDs.Contains(((ContentLibraryQuestion)quest).ExistingContentItemGuid))
                    {
                        RaiseValidationError(quest, ValidationErrorType.ContentItemNotFound, 1);
                    }
                }
            }

            // Custom questions follow the same input pattern as actions. Fixed values are checked
            // with the question as their stop point, and every required input type must be
            // supplied. customQuestionInputs must contain the question's custom type id.
            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom)
            {
                List<Guid> usedInputs = new List<Guid>();
                CustomQuestion custom = (CustomQuestion)quest;
                foreach (RoutingOption input in custom.Inputs)
                {
                    usedInputs.Add(input.ElementTypeId);
                    if (input.SourceType == RoutingSourceType.FixedValue)
                    {
                        ValidateFormulaField(input.FixedValue, projWizard, custom, dataFields, ValidationErrorType.BadFormulaCustomInput, ValidationErrorType.BadFormulaCustomInput, custom.QuestionGuid, fragmentOutputs, false, input);
                    }
                }
                foreach (RoutingElementType type in customQuestionInputs[custom.CustomQuestionTypeId])
                {
                    if (type.Required && !usedInputs.Contains(type.RoutingElementTypeId))
                    {
                        RaiseValidationError(custom, ValidationErrorType.RequiredAttributeNotFound, 0);
                    }
                }
            }
            
            // Validator questions are checked through their validation rule and need no answers.
            // Any other type with no answers raises AnswerNotFound.
            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Validator)
            {
                ValidateValidationRule(((ValidationQuestion)quest).ValidationRule, projWizard, foundQuestions, quest, dataFields, fragmentOutputs);
            }
            else if (quest.Answers.Count == 0)
            {
                RaiseValidationError(quest, ValidationErrorType.AnswerNotFound, 0);
            }

            //Check answers
            foreach (Answer ans in quest.Answers)
            {
                //Check Eligible Placeholders if its the Document Placeholder Display type
                if (ans.HasPlaceholders)
                {
                    // Only answers that hold placeholders are checked against the document and
                    // content item placeholder lists.
                    ValidatePlaceholders(ans.Placeholders, availablePlaceholders, contentItemPlaceholders);
                }

                //Check content items
                foreach (ContentItem item in ans.ContentItems)
                {
                    // Each content item on an answer must be among the supplied content items, and
                    // each missing one is reported against the content item itself.
                    if (!contentItemIDs.Contains(item.ContentItemGuid))
                    {
                        RaiseValidationError(item, ValidationErrorType.ContentItemNotFound, 1);
                    }
                }

                // A visible content library question raises one error for each of its answers that
                // carries content items.
                if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary && quest.Visibility && ans.ContentItems.Count > 0)
                {
                    RaiseValidationError(quest, ValidationErrorType.ContentItemOnVisibleContentLibrary, 0);
                }

                if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable || quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                {
                    // Formula and aggregate answers are marked by a pseudo data field, compared
                    // case-insensitively. Their formula is read from the answer type of the
                    // question type.
                    if (ans.DataField.EqualsIgnoreCase("[formula]") || ans.DataField.EqualsIgnoreCase("[aggregate]"))
                    {
                        AnswerExpressionBuilder builder = new AnswerExpressionBuilder();
                        string formula;
                        if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable)
                        {
                            formula = ((VariableAnswer)ans).Formula;
                        }
                        else
                        {
                            formula = ((DatasourceAnswer)ans).Formula;
                        }

                        // The stop question is the answer's own question, and the answer is passed
                        // to the builder, unlike text fields, which pass null.
                        if (!builder.IsValidFormula(formula, projWizard, ans, quest.QuestionGuid, dataFields, false, fragmentOutputs))
                        {
                            if (builder.ErrorDescription != null && builder.ErrorDescription.StartsWith("@@REFERENCE ERROR:", StringComparison.Ordinal))
                            {
                                RaiseValidationError(ans, ValidationErrorType.BadFormulaReference, 0, GetBadReference(builder.ErrorDescription), null);
                            }
                            else
                            {
                                RaiseValidationError(ans, ValidationErrorType.BadFormula, 0);
                            }
                        }
                    }
                }
                

                // Plain data fields are checked only on data source questions with no hierarchy,
                // and the formula, aggregate, row count and row number pseudo fields are excluded.
                if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)quest).DataSourceHierarchyGuid == Guid.Empty
                    && ans.DataField.NotEqualsIgnoreCase("[formula]") && ans.DataField.NotEqualsIgnoreCase("[aggregate]")
                    && ans.DataField.NotEqualsIgnoreCase("[rowcount]") && ans.DataField.NotEqualsIgnoreCase("[rownumber]"))
                {
                    DatasourceQuestion ds = (DatasourceQuestion)quest;
                    // Check repeats
                    if (ds.DataSourceGuid != DatasourceQuestion.QARepeat)
                    {
                        // For an external source, the field must be a schema field of the data
                        // object.
                        if (!DoesFieldExist(dataFields, ds.DataObjectGuid, ans.DataField))
                        {
                            RaiseValidationError(ans, ValidationErrorType.DataFieldNotFound, 1);
                        }
                    }
                    else
                    {
                        // For a repeat source, the field is checked as a bracketed reference
                        // through the expression builder. If the repeater node cannot be found,
                        // the check is skipped, because the earlier repeat check already reported
                        // that case.
                        ILayoutNode repeatedDS = projWizard.FindLayoutNode(ds.DataObjectGuid);
                        if (repeatedDS != null)
                        {
                            AnswerExpressionBuilder builder = new AnswerExpressionBuilder();
                            builder.ValidateReferences("[" + ans.DataField + "]", projWizard, ans, quest.QuestionGuid, dataFields, false, fragmentOutputs);

                            if (!string.IsNullOrEmpty(builder.ErrorDescription))
                            {
                                RaiseValidationError(ans, ValidationErrorType.DataFieldNotFound, 1);
                            }
                        }
                    }
                }

                if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic)
                {
                    // Every answer of an auto logic question is cast to its auto logic type and
                    // its rule tree is checked with the answer as the containing object.
                    ValidateRule(((AutoLogicAnswer)ans).Rules, projWizard, foundQuestions, ans, dataFields, fragmentOutputs);
                }

                // Answer conditions run with the answer as the containing object. Because it is
                // not a layout node, the repeat position test does not apply to it.
                ValidateCondition(ans.ActiveConditions, projWizard, foundQuestions, ans, fragmentOutputs);

                // Only answers saved by label with a non-empty label take part. The first one
                // claims the label, and later ones anywhere in the walk are reported.
                if (ans.SaveToAnswerFile && ans.SaveToAnswerFileBy == Answer.SaveAnswerByEnum.SaveByLabel && !string.IsNullOrEmpty(ans.SaveToAnswerFileLabel))
                {
                    if (answerFileLabels.Contains(ans.SaveToAnswerFileLabel))
                    {
                        RaiseValidationError(ans, ValidationErrorType.DuplicateUniqueLabel, 0);
                    }
                    else
                    {
                        answerFileLabels.Add(ans.SaveToAnswerFileLabel);
                    }
                }
            }
            // Each validation rule of a user prompt has its expression and message checked, both
            // stopping at the question itself.
            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt && quest.HasValidationRules)
            {
                foreach (ValidationRule r in quest.Validations)
                {
                    ValidateFormulaField(r.Expression, projWizard, quest, dataFields, ValidationErrorType.BadFormulaReferenceValidationValue, ValidationErrorType.BadFormulaReferenceValidationValue, quest.QuestionGuid, fragmentOutputs);
                    ValidateFormulaField(r.Message, projWizard, quest, dataFields, ValidationErrorType.BadFormulaReferenceMessage, ValidationErrorType.BadFormulaReferenceMessage, quest.QuestionGuid, fragmentOutputs);
                }
            }

            // Check Default Value
            ValidateFormulaField(quest.DefaultValue, projWizard, quest, dataFields, ValidationErrorType.BadFormulaReferenceDefaultValue, ValidationErrorType.BadFormulaDefaultValue, quest.QuestionGuid, fragmentOutputs);

            //Check the question text
            ValidateFormulaField(quest.Text, projWizard, quest, dataFields, ValidationErrorType.BadFormulaReferenceQuestionText, ValidationErrorType.BadFormulaQuestionText, quest.QuestionGuid, fragmentOutputs);

            //Check conditional stuff
            ValidateCondition(quest.ActiveConditions, projWizard, foundQuestions, quest, fragmentOutputs);
            // Visible conditions are checked with the same rules as the active ones above.
            ValidateCondition(quest.VisibleConditions, projWizard, foundQuestions, quest, fragmentOutputs);
            // Editable conditions are checked with the same rules.
            ValidateCondition(quest.EditableConditions, projWizard, foundQuestions, quest, fragmentOutputs);
            // Mandatory conditions are checked with the same rules.
            ValidateCondition(quest.MandatoryConditions, projWizard, foundQuestions, quest, fragmentOutputs);

            if (quest.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary)
            {
                //Check unique labels
                if (quest.Visibility && quest.SaveToAnswerFile)
                {
                    // A visible content library question saved to the answer file shares the same
                    // label list as answers, so a clash with an answer's label is also reported.
                    if (answerFileLabels.Contains(quest.SaveToAnswerFileLabel))
                    {
                        RaiseValidationError(quest, ValidationErrorType.DuplicateUniqueLabel, 0);
                    }
                    else
                    {
                        answerFileLabels.Add(quest.SaveToAnswerFileLabel);
                    }
                }

                //Check Content Folder
                if (((ContentLibraryQuestion)quest).ContentFolder != Guid.Empty)
                {
                    // A chosen content folder must still exist among the supplied folders, and an
                    // empty folder guid skips the check.
                    bool folderFound = false;
                    foreach (ContentFolder folder in contentFolders)
                    {
                        if (folder.FolderGuid == ((ContentLibraryQuestion)quest).ContentFolder)
                        {
                            folderFound = true;
                            break;
                        }
                    }

                    if (!folderFound)
                    {
                        RaiseValidationError(quest, ValidationErrorType.ContentFolderDeleted, 0);
                    }
                }
            }

            //Notify the calling code how much we've validated
            counter++;
            // Recorded only after every check above, so later questions, sections and conditions
            // may refer to this one, but this question's own conditions could not.
            foundQuestions.Add(quest.QuestionGuid);

            // Progress is raised only when a handler is attached.
            if (ValidationProgressMade != null)
            {
                ValidationProgressMade(counter / numQuestions * 100);
            }
        }

        /// <summary>
        /// Internal placeholders are looked up under their document's guid. A missing document and
        /// a missing reference are reported differently, both at level 0. External placeholders
        /// must appear among the content item placeholders, reported at level 2 when absent.
        /// </summary>
        private void ValidatePlaceholders(List<Placeholder> placeholders, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders, List<PlaceholderReference> contentItemPlaceholders)
        {
            foreach (Placeholder ph in placeholders)
            {
                if (!ph.External)
                {
                    if (!availablePlaceholders.ContainsKey(ph.DocumentGuid))
                    {
                        RaiseValidationError(ph, ValidationErrorType.PlaceholderFromRemovedDocument, 0);
                    }
                    else
                    {
                        if (!availablePlaceholders[ph.DocumentGuid].Contains(ph.Reference))
                        {
                            RaiseValidationError(ph, ValidationErrorType.PlaceholderNotFound, 0);
                        }
                    }
                }
                else
                {
                    if (!contentItemPlaceholders.Contains(ph.Reference))
                    {
                        RaiseValidationError(ph, ValidationErrorType.ExternalPlaceholderNotInContentItem, 2);
                    }
                }
            }
        }

        /// <summary>
        /// The first owner of each repeat placeholder claims it, and every later owner is reported
        /// at level 1. Which owner gets the error therefore depends on walk order: pages and
        /// sections in layout order, then data source questions where they appear.
        /// </summary>
        private void RepeatPlaceholdersBeenUsed(object errorItem, List<PlaceholderReference> repeats, List<PlaceholderReference> usedRepeatPlaceholders)
        {
            foreach (PlaceholderReference r in repeats)
            {
                if (usedRepeatPlaceholders.Contains(r))
                {
                    RaiseValidationError(errorItem, ValidationErrorType.RepeatPlaceholderAlreadyUsed, 1);
                }
                else
                {
                    usedRepeatPlaceholders.Add(r);
                }
            }
        }

        /// <summary>
        /// Recursive search by reference for a node anywhere below the given list, including inside
        /// repeated containers.
        /// </summary>
        private static bool ContainsLayoutNode(IList<ILayoutNode> layout, ILayoutNode node)
        {
            foreach (ILayoutNode child in layout)
            {
                if (child == node)
                {
                    return true;
                }

                if (child is IContainer)
                {
                    if (ContainsLayoutNode(((IContainer)child).Children, node))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Recursively checks a validator question's rule tree. Comparison leaves must refer to a
        /// question already visited, and to an existing answer when one is named. The expression is
        /// always checked as a formula stopping at the validator itself, even after a reference
        /// error.
        /// </summary>
        private void ValidateValidationRule(ValidationRule r, Wizard projWizard, List<Guid> foundQuestions, Question containingQuestion, Dictionary<Guid, List<SchemaField>> dataFields, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            switch (r.Type)
            {
                case ClauseType.AllOf:
                default:
                    foreach (ValidationRule subClause in r.SubClauses)
                    {
                        ValidateValidationRule(subClause, projWizard, foundQuestions, containingQuestion, dataFields, fragmentOutputs);
                    }
                    return;
                case ClauseType.Comparison:
                    if (!foundQuestions.Contains(r.QuestionGuid))
                    {
                        RaiseValidationError(containingQuestion, ValidationErrorType.InvalidParentQuestionOrderRule, 1);
                    }
                    else if (r.AnswerGuid != Guid.Empty)
                    {
                        // Reached only when the question guid is in foundQuestions, so the
                        // question was visited during this walk.
                        Question question = projWizard.FindQuestion(r.QuestionGuid);
                        bool answerFound = false;
                        foreach (Answer ans in question.Answers)
                        {
                            if (ans.AnswerGuid == r.AnswerGuid)
                            {
                                answerFound = true;
                                break;
                            }
                        }
                        if (!answerFound)
                        {
                            RaiseValidationError(containingQuestion, ValidationErrorType.ParentAnswerDeletedRule, 1);
                        }
                    }

                    // Both error types are BadFormula, so reference and syntax problems are
                    // reported alike here.
                    ValidateFormulaField(r.Expression, projWizard, containingQuestion, dataFields, ValidationErrorType.BadFormula, ValidationErrorType.BadFormula, containingQuestion.QuestionGuid, fragmentOutputs);
                    break;
                case ClauseType.Basic:
                    return;
            }
        }

        /// <summary>
        /// Checks a fragment page or a fragment reference. Placeholders of its documents are
        /// checked, fixed-value inputs are checked as formulas up to the given stop question, and
        /// each declared output must still be offered by the fragment. The fragment is cast to
        /// ILayoutNode to get its ObjectId, which must be a key in fragmentOutputs.
        /// </summary>
        private void ValidateFragment(IFragment fragment, Wizard projWizard, Dictionary<Guid, List<SchemaField>> dataFields, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs, Guid stopQuestionGuid, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            List<PlaceholderReference> contentItemPlaceholders)
        {
            if (fragment.HasDocuments)
            {
                foreach (FragmentDocument doc in fragment.Documents)
                {
                    ValidatePlaceholders(doc.Placeholders, availablePlaceholders, contentItemPlaceholders);
                }
            }

            foreach (RoutingOption input in fragment.Inputs)
            {
                if (input.SourceType == RoutingSourceType.FixedValue)
                {
                    ValidateFormulaField(input.FixedValue, projWizard, fragment, dataFields, ValidationErrorType.BadFormulaFragmentInput, ValidationErrorType.BadFormulaFragmentInput, stopQuestionGuid, fragmentOutputs);
                }
            }

            foreach (FragmentOutput output in fragment.Outputs)
            {
                bool found = false;
                // Declared outputs are matched by guid against the routing option guids available
                // for this fragment node.
                foreach (AvailableOutput available in fragmentOutputs[((ILayoutNode)fragment).ObjectId])
                {
                    if (available.RoutingOptionGuid == output.OutputGuid)
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    // Each stale output is reported against the output itself, not against the
                    // fragment.
                    RaiseValidationError(output, ValidationErrorType.OutputNotFoundInFragment, 0);
                }
            }
        }
    }
}
