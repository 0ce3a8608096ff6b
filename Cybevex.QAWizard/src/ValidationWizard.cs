/*
 * Checks a wizard definition for broken references and ordering problems, and reports each problem
 * through the ValidationResult event rather than a return value; ValidationProgressMade reports
 * progress as questions are processed. Validate walks groups and their questions in order and
 * builds a list of questions already checked, so a condition or rule that points at a question not
 * yet reached is reported as an order error. It then checks the finish page, actions, document
 * conditions and workflow transitions against the complete list. Helper methods recurse through
 * condition, rule, filter and layout trees. Formula text goes to AnswerExpressionBuilder, whose
 * error text is split into reference errors and general formula errors. The wizard under check is
 * kept in a field that the instance helpers read, and the public static methods answer whether one
 * item may be a condition, rule or action parent of another.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.Common;
using Microsoft.VisualBasic;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Validates a wizard to make sure there is nothing tht will cause issues when executing.
    /// </summary>
    public class ValidationWizard
    {
        /// <summary>
        /// Raised once for each problem found. Validate returns nothing, so if no handler is
        /// attached the problems are built and then dropped.
        /// </summary>
        public delegate void ValidationResultEventHandler(ValidationError result);
        public event ValidationResultEventHandler ValidationResult;

        /// <summary>
        /// Receives a whole percentage of questions checked so far. It is the running count divided
        /// by the wizard's question count, using integer division.
        /// </summary>
        public delegate void ValidationProgressMadeEventHandler(int percentage);
        public event ValidationProgressMadeEventHandler ValidationProgressMade;

        /// <summary>
        /// AnswerExpressionBuilder error text is compared against this prefix to tell a bad
        /// reference from a general formula error. GetBadReference strips the prefix, along with
        /// the last two characters, to get the reference name.
        /// </summary>
        private const string BadReferenceError = "@@REFERENCE ERROR: ";

        /// <summary>
        /// Set at the start of Validate and read by the instance helpers through FindQuestion and
        /// the document list. Those helpers therefore look at whichever wizard was passed to the
        /// latest Validate call.
        /// </summary>
        Wizard m_wizard = null;

        /// <summary>
        /// Validates a wizard to make sure there is nothing tht will cause issues when executing.
        /// </summary>
        public void Validate(Wizard projWizard, 
            Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders,
            ContentItemCollection contentItems,
            List<Guid> dataSources,
            Dictionary<Guid, DataObjectCollection> dataObjects,
            Dictionary<Guid, List<DisplayField>> dataFields,
            Dictionary<Guid, KeyFieldCollection> keyFields,
            ContentFolderCollection contentFolders,
            List<PlaceholderReference> contentItemPlaceholders,
            Dictionary<Guid, RoutingElementTypeCollection> actionAttributes)
        {
            // questionsCount is the size of the wizard's flat question list, and questionsCounter
            // counts questions checked across all groups. Together they drive the progress
            // percentage.
            int questionsCount = 0;
            int questionsCounter = 0;
            List<Guid> contentItemIDs = null;

            // foundQuestions grows by one GUID after each question is fully checked, so it always
            // holds the questions that come before the current one in group order. Condition and
            // rule checks use it to detect references to later questions. usedUniqueLabels
            // collects answer-file labels from answers and content library questions alike.
            List<Guid> foundQuestions = new List<Guid>();
            List<string> usedUniqueLabels = new List<string>();

            m_wizard = projWizard;
            questionsCount = m_wizard.Questions.Count;
            questionsCounter = 0;

            // Get list of All Content Item GUIDs
            contentItemIDs = new List<Guid>();
            // The GUID list is built once and reused for answer content items and for content
            // library action documents.
            foreach (ContentItem contentItem in contentItems)
            {
                contentItemIDs.Add(contentItem.ContentItemGuid);
            }

            // Flat question list, used to find the question that follows a group or section. The
            // code expects its order to match the order of groups and their questions.
            List<Question> questions = projWizard.Questions;

            //Check Groups and Questions
            foreach (Group grp in projWizard.Groups)
            {
                // Works out the GUID of the first question after this group, which is passed to
                // the repeat title formula check as the stop question.
                Guid groupFinishQuestionGuid = default(Guid);
                if (questions.Count == 0)
                {
                    groupFinishQuestionGuid = Guid.Empty;
                }
                else
                {
                    int questionIndex = 0;
                    // A group with no questions uses the number of questions checked so far as the
                    // index of the next question; with the flat list in group order, that is where
                    // the next group's first question sits. Otherwise the index is one past the
                    // group's last question, so a group ending at index 4 gives 5. If that
                    // question is missing from the flat list, IndexOf returns -1 and the index
                    // becomes 0.
                    if (grp.Questions.Count == 0)
                    {
                        if (foundQuestions.Count == 0)
                        {
                            questionIndex = 0;
                        }
                        else
                        {
                            questionIndex = foundQuestions.Count;
                        }
                    }
                    else
                    {
                        questionIndex = questions.IndexOf(grp.Questions[grp.Questions.Count - 1]) + 1;
                    }
                    // An index at or past the end means no question follows this group, so
                    // Guid.Empty is used.
                    if (questionIndex < questions.Count)
                    {
                        groupFinishQuestionGuid = questions[questionIndex].QuestionGuid;
                    }
                    else
                    {
                        groupFinishQuestionGuid = Guid.Empty;
                    }
                }

                //Validate repeating group formula
                if (grp.IsRepeated)
                {
                    // A repeated group has a repeat title that may be a formula or may contain
                    // references. It also has repeat placeholders, which must exist in some
                    // document or in the content item placeholders.
                    ValidateFormulaField(grp.RepeatTitle, projWizard, grp, dataFields, ValidationErrorType.BadFormulaReferenceRepeatTitle, ValidationErrorType.BadFormulaRepeatTitle, groupFinishQuestionGuid);
                    PlaceholdersInDocuments(grp, grp.RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);
                }

                //Validate group clauses
                if (grp.ActiveConditions.Type != ClauseType.Group)
                {
                    // Only non-Group root clauses are checked, because ValidateCondition acts only
                    // on All, Any and Check. The short overload reports a reference to a question
                    // not yet in foundQuestions as an order error.
                    ValidateCondition(grp.ActiveConditions, projWizard, foundQuestions, grp);
                }

                if (grp.VisibleConditions.Type != ClauseType.Group)
                {
                    ValidateCondition(grp.VisibleConditions, projWizard, foundQuestions, grp);
                }

                //Validate layout
                if (foundQuestions.Count == 0)
                {
                    // The layout check needs the question just before the group, so that sections
                    // at the top of the layout know which question follows them. For the first
                    // group that question is null.
                    ValidateLayout(grp.Layout.ToArray(), projWizard, dataFields, null, questions, availablePlaceholders, contentItemPlaceholders);
                }
                else
                {
                    Question tmpQuestion = projWizard.FindQuestion(foundQuestions[foundQuestions.Count - 1]);
                    ValidateLayout(grp.Layout.ToArray(), projWizard, dataFields, tmpQuestion, questions, availablePlaceholders, contentItemPlaceholders);
                }
                
                // Each question is checked in group order and only then added to foundQuestions,
                // so its own conditions cannot refer to itself or to anything after it.
                foreach (Question q in grp.Questions)
                {
                    //Check datasource has Data object
                    if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)q).DataSourceGuid != Guid.Empty)
                    {
                        // A datasource question with no data source chosen skips these checks. The
                        // outcomes are exclusive: a missing data source hides the data object
                        // check, and a missing data object hides the display field, filter, sort
                        // and repeat placeholder checks. Indexing dataObjects needs an entry for
                        // every GUID in dataSources; a missing key throws KeyNotFoundException.
                        if (dataSources.Contains(((DatasourceQuestion)q).DataSourceGuid) == false)
                        {
                            RaiseValidationError(q, ValidationErrorType.DataSourceNotFound, 1);
                        }
                        else if (dataObjects[((DatasourceQuestion)q).DataSourceGuid].Contains(((DatasourceQuestion)q).DataObjectGuid)== false)
                        {
                            RaiseValidationError(q, ValidationErrorType.DataObjectNotFound, 1);
                        }
                        else
                        {
                            // A display field is only required when a visible question shows its
                            // rows in a dropdown or list box.
                            if (q.DisplayType == QuestionDisplayType.Dropdown || q.DisplayType == QuestionDisplayType.ListBox)
                            {
                                if (q.Visibility && string.IsNullOrEmpty(((DatasourceQuestion)q).DisplayField))
                                {
                                    RaiseValidationError(q, ValidationErrorType.NoDisplayField, 1);
                                }
                            }

                            // Filters are optional. When present, the whole filter tree is checked
                            // against the key fields of the question's data object.
                            if (((DatasourceQuestion)q).Filters != null)
                            {
                                ValidateFilter(((DatasourceQuestion)q).Filters, projWizard, keyFields, (DatasourceQuestion)q);
                            }

                            // Each sort field that does not name a display field of the question's
                            // data object raises its own error, so two bad sort fields give two
                            // errors.
                            foreach (SortField sortField in ((DatasourceQuestion)q).SortFields)
                            {
                                if (!DoesFieldExist(dataFields, ((DatasourceQuestion)q).DataObjectGuid, sortField.Name))
                                {
                                    RaiseValidationError(q, ValidationErrorType.InvalidSortField, 1);
                                }
                            }

                            // Only questions that select multiple rows have repeat placeholders to
                            // check.
                            if (q.SelectionType == SelectionType.MultipleRows)
                            {
                                PlaceholdersInDocuments(q, ((DatasourceQuestion)q).RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);
                            }
                        }
                    }
                    
                    //check for dynamic answering parent question
                    if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary && q.RepeatParent != Guid.Empty)
                    {
                        // For a content library question driven by a repeating parent, the parent
                        // must still exist and must pass the question's own IsValidParent test.
                        Question question = default(Question);
                        question = null;
                        question = m_wizard.FindQuestion(q.RepeatParent);

                        if (question == null || q.IsValidParent(question) == false)
                        {
                            RaiseValidationError(q, ValidationErrorType.InvalidDynamicAnswering, 0);
                        }
                    }

                    // A question with no answers is reported but still goes through the remaining
                    // checks, whose answer loops then do nothing.
                    if (q.Answers.Count == 0)
                    {
                        //No answers found
                        RaiseValidationError(q, ValidationErrorType.AnswerNotFound, 0);
                    }


                    foreach (Answer a in q.Answers)
                    {
                        // Internal placeholders are checked against the placeholder list of the
                        // document they came from, which tells a removed document apart from a
                        // removed placeholder. External placeholders only need to appear in the
                        // content item placeholder list.
                        foreach (var ph in a.Placeholders)
                        {
                            if (ph.External == false)
                            {
                                if (!availablePlaceholders.ContainsKey(ph.DocumentGuid))
                                {
                                    //Document was removed after answer linked
                                    RaiseValidationError(ph, ValidationErrorType.PlaceholderFromRemovedDocument, 0);
                                }
                                else if (!availablePlaceholders[ph.DocumentGuid].Contains(ph.Reference))
                                {
                                    //No placeholders
                                    RaiseValidationError(ph, ValidationErrorType.PlaceholderNotFound, 0);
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

                        //ensure content item found for each question
                        foreach (var ph in a.ContentItems)
                        {
                            // Each content item linked from an answer must match an item in the
                            // content item collection passed to Validate.
                            if (contentItemIDs.Contains(ph.ContentItemGuid) == false)
                            {
                                //Content Item removed after answer linked
                                RaiseValidationError(ph, ValidationErrorType.ContentItemNotFound, 1);
                            }
                        }

                        // On a visible content library question, any answer with content items
                        // attached directly to it is reported, once per such answer.
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary && q.Visibility == true && a.ContentItems.Count > 0)
                        {
                            RaiseValidationError(q, ValidationErrorType.ContentItemOnVisibleContentLibrary, 0);
                        }

                        //Check variables and datasources
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable || q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                        {
                            //Check formuals
                            if (Strings.LCase(a.DataField) == "[formula]" || Strings.LCase(a.DataField) == "[aggregate]")
                            {
                                //valid formula check
                                var aeb = new AnswerExpressionBuilder();
                                // Strings.LCase makes the marker test case insensitive, so
                                // "[Formula]" also selects this check. The answer and its question
                                // GUID are passed to the builder. On failure, Strings.Left
                                // compares at most the prefix length, so a description shorter
                                // than the prefix fails the comparison and is reported as a
                                // general formula error.
                                if (aeb.IsValidFormula(a.Formula, projWizard, a, q.QuestionGuid, dataFields))
                                {
                                    //valid formula, no error raised
                                }
                                else if (Strings.Left(aeb.ErrorDescription, BadReferenceError.Length) == BadReferenceError)
                                {
                                    //Bad Reference
                                    RaiseValidationError(a, ValidationErrorType.BadFormulaReference, 0, GetBadReference(aeb.ErrorDescription));
                                }
                                else
                                {
                                    //Unspecified error
                                    RaiseValidationError(a, ValidationErrorType.BadFormula, 0);
                                }
                            }
                        }

                        // A datasource answer that maps to a real field must name a display field
                        // of the question's data object. The four bracketed markers are skipped
                        // because no field stands behind them, and the comparison ignores case.
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && Strings.LCase(a.DataField) != "[formula]" && Strings.LCase(a.DataField) != "[aggregate]" && Strings.LCase(a.DataField) != "[rowcount]" && Strings.LCase(a.DataField) != "[rownumber]")
                        {
                            if (!DoesFieldExist(dataFields, ((DatasourceQuestion)q).DataObjectGuid, a.DataField))
                            {
                                RaiseValidationError(a, ValidationErrorType.DataFieldNotFound, 1);
                            }
                        }

                        //Check rules
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic)
                        {
                            // The cast needs every answer of an AutoLogic question to be an
                            // AutoLogicAnswer; any other answer type throws InvalidCastException.
                            ValidateRule(((AutoLogicAnswer)a).Rules, projWizard, foundQuestions, a, dataFields);
                        }

                        //Check answer clauses
                        if (a.ActiveConditions.Type != ClauseType.Group)
                        {
                            // Answer active conditions follow the same order rule as question
                            // conditions: any referenced question must already be in
                            // foundQuestions.
                            ValidateCondition(a.ActiveConditions, projWizard, foundQuestions, a);
                        }

                        //check unique labels are not being used
                        if(a.SaveToAnswerFile && a.SaveToAnswerFileBy == Answer.SaveAnswerByEnum.SaveByLabel && !string.IsNullOrEmpty(a.SaveToAnswerFileLabel))
                        {
                            // Labels are tracked only for answers saved by label with a non-empty
                            // label. The first user of a label claims it, and every later answer
                            // or content library question using it is reported as a duplicate.
                            if (usedUniqueLabels.Contains(a.SaveToAnswerFileLabel))
                            {
                                RaiseValidationError(a, ValidationErrorType.DuplicateUniqueLabel, 0);
                            }
                            else
                            {
                                usedUniqueLabels.Add(a.SaveToAnswerFileLabel);
                            }
                        }
                    }

                    // Default value and question text are checked with the question itself as the
                    // stop question. Group repeat titles instead use the question after the group.
                    ValidateFormulaField(q.DefaultValue, projWizard, q, dataFields, ValidationErrorType.BadFormulaReferenceDefaultValue, ValidationErrorType.BadFormulaDefaultValue, q.QuestionGuid);
                    ValidateFormulaField(q.Text, projWizard, q, dataFields, ValidationErrorType.BadFormulaReferenceQuestionText, ValidationErrorType.BadFormulaQuestionText, q.QuestionGuid);

                    //Check question clauses
                    if (q.ActiveConditions.Type != ClauseType.Group)
                    {
                        ValidateCondition(q.ActiveConditions, projWizard, foundQuestions, q);
                    }

                    if (q.VisibleConditions.Type != ClauseType.Group)
                    {
                        ValidateCondition(q.VisibleConditions, projWizard, foundQuestions, q);
                    }

                    //check unique labels are not being used
                    if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary)
                    {
                        // Visible content library questions that save to the answer file share the
                        // label list with answers, so a question label that clashes with an answer
                        // label is reported too.
                        if (q.Visibility && q.SaveToAnswerFile)
                        {
                            if (usedUniqueLabels.Contains(q.SaveToAnswerFileLabel))
                            {
                                RaiseValidationError(q, ValidationErrorType.DuplicateUniqueLabel, 0);
                            }
                            else
                            {
                                usedUniqueLabels.Add(q.SaveToAnswerFileLabel);
                            }
                        }

                        // A chosen content folder must still be in contentFolders. Folders are
                        // matched by GUID in a linear search that stops at the first hit.
                        if (((ContentLibraryQuestion)q).ContentFolder != Guid.Empty)
                        {
                            bool found = false;
                            foreach (ContentFolder fld in contentFolders)
                            {
                                if (fld.FolderGuid == ((ContentLibraryQuestion)q).ContentFolder)
                                {
                                    found = true;
                                    break;
                                }
                            }

                            if (!found)
                            {
                                RaiseValidationError(q, ValidationErrorType.ContentFolderDeleted, 0);
                            }
                        }
                    }

                    //All question validation finished, add to found list
                    questionsCounter += 1;
                    // Adding the question to foundQuestions only after all its checks is what
                    // makes self-references and forward references fail the order check.
                    foundQuestions.Add(q.QuestionGuid);
                    if (ValidationProgressMade != null)
                    {
                        // Example: the third of eight questions reports 3 * 100 / 8 = 37, because
                        // the division is integer.
                        ValidationProgressMade((questionsCounter * 100) / questionsCount);
                    }
                }
            }

            //Validate Finish Page
            ValidateCondition(m_wizard.FinishPageConditions, m_wizard, foundQuestions, "finish");
            // By now foundQuestions holds every question in every group. The finish page
            // conditions use the short overload, with the string "finish" as the containing
            // object, and each finish text is checked with Guid.Empty as the stop question. The
            // same error type is used for reference errors and general formula errors.
            ValidateFormulaField(m_wizard.GenerateButtonText, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishGenerateButtonText, ValidationErrorType.BadFormulaFinishGenerateButtonText, Guid.Empty);
            ValidateFormulaField(m_wizard.GeneratingText, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishGeneratingText, ValidationErrorType.BadFormulaFinishGeneratingText, Guid.Empty);
            ValidateFormulaField(m_wizard.DownloadPageTitle, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishDownloadPageTitle, ValidationErrorType.BadFormulaFinishDownloadPageTitle, Guid.Empty);
            ValidateFormulaField(m_wizard.FinishTitle, projWizard, "finish", dataFields, ValidationErrorType.BadFormulaFinishPageTitle, ValidationErrorType.BadFormulaFinishPageTitle, Guid.Empty);

            //Validate Actions
            var foundActions = new List<Action>();
            // foundActions grows as actions are visited, so an action's condition may refer to
            // itself or to an earlier action but not a later one. mergeFound becomes true at the
            // first action that is not a merge source and stays true.
            var mergeFound = false;

            foreach (Action a in projWizard.Actions)
            {
                foundActions.Add(a);

                // allQuestionsFound is true here, so a referenced question missing from
                // foundQuestions is reported as deleted rather than out of order.
                ValidateCondition(a.Conditions, projWizard, foundQuestions, true, a, foundActions);

                // A repeated action must name the repeater that drives it.
                if (a.IsRepeated && a.RepeaterGuid == Guid.Empty)
                    RaiseValidationError(a, ValidationErrorType.NoRepeaterDefined, 0);

                // actionAttributes is keyed by routing type. An action whose type has no entry is
                // reported, and its inputs are not checked.
                if (!actionAttributes.ContainsKey(a.Type.RoutingTypeId))
                {
                    RaiseValidationError(a, ValidationErrorType.ActionNotFound, 0);
                }
                else
                {
                    var existingAttributes = new List<Guid>();

                    // Inputs are collected by element type so that required attributes can be
                    // matched afterwards.
                    foreach (ActionInput input in a.ActionInputs)
                    {
                        existingAttributes.Add(input.ElementTypeId);

                        // Only calculation inputs are formula checked; their formula is in
                        // FixedValue and Guid.Empty is the stop question.
                        if (input.SourceType == RoutingSourceType.Calculation)
                            ValidateFormulaField(input.FixedValue, projWizard, a, dataFields, ValidationErrorType.BadFormulaAction, ValidationErrorType.BadFormulaAction, Guid.Empty);
                    }

                    // Each required attribute with no matching input raises its own error, so an
                    // action missing two required attributes gets two errors.
                    foreach (RoutingElementType attribute in actionAttributes[a.Type.RoutingTypeId])
                    {
                        if (attribute.Required && !existingAttributes.Contains(attribute.RoutingElementTypeId))
                        {
                            RaiseValidationError(a, ValidationErrorType.RequiredAttributeNotFound, 0);
                        }
                    }
                }

                // Merge source actions must all come before any other action. For the order merge,
                // merge, email, merge, only the fourth action is reported, because mergeFound
                // became true at the email action.
                if (a.IsMergeSourceAction(projWizard))
                {
                    //If a merge source comes after a non merge action then throw validation error
                    if (mergeFound)
                        RaiseValidationError(a, ValidationErrorType.InvalidActionOrder, 0);
                }
                else
                {
                    mergeFound = true;
                }


                //Validate document/content item repeaters exist
                ValidateActionDocuments(a, projWizard, contentItemIDs);
            }

            //Validate document conditions
            foreach (DocumentBinary bin in projWizard.Documents)
            {
                // Conditions is checked only when it is a Condition whose root is not a Group. Any
                // other object type fails the as-cast and is skipped.
                if (bin.Conditions as Condition != null)
                {
                    if (((Condition)(bin.Conditions)).Type != ClauseType.Group)
                    {
                        ValidateCondition((Condition)bin.Conditions, projWizard, foundQuestions, true, bin, foundActions);
                    }
                }
            }

            // Workflow checks run only when the wizard has a workflow. Transition conditions see
            // every action in foundActions and use the state as the containing object.
            if (m_wizard.Workflow.HasWorkflow)
            {
                if (projWizard.Workflow.States != null)
                {
                    foreach (WorkflowState state in m_wizard.Workflow.States)
                    {
                        foreach (StateTransition transition in state.Transitions)
                        {
                            ValidateCondition(transition.Conditions, projWizard, foundQuestions, true, state, foundActions);
                        }
                    }
                }

                // Actions fired by transitions use the short ValidateCondition overload, which
                // passes an empty action list and allQuestionsFound false. So a condition on such
                // an action that names another action is reported as an invalid parent action, and
                // a missing question is reported as an order error.
                foreach (WorkflowState state in projWizard.Workflow.States)
                {
                    foreach (StateTransition transition in state.Transitions)
                    {
                        foreach (Action a in transition.Actions)
                        {
                            ValidateCondition(a.Conditions, projWizard, foundQuestions, a);
                            // Transition actions get the same document and repeater checks as
                            // top-level actions, but not the routing type, required attribute or
                            // merge order checks.
                            ValidateActionDocuments(a, projWizard, contentItemIDs);

                            if (a.IsRepeated && a.RepeaterGuid == Guid.Empty)
                                RaiseValidationError(a, ValidationErrorType.NoRepeaterDefined, 0);
                        }
                    }
                }
            }

            
        }

        /// <summary>
        /// Checks that a question is within the structure column
        /// </summary>
        private bool ColHasQuestion(ILayoutNode[] layout, Question question)
        {
            // Searches the layout depth first for the question, recursing into containers and
            // structures. GUIDs are compared by their string form, which matches direct comparison
            // because both use the default format.
            foreach (var node in layout)
            {
                if (node is ILayoutContainer)
                {
                    return ColHasQuestion(((ILayoutContainer)node).Layout.ToArray(), question);
                }
                else if (node is ILayoutStructure)
                {
                    return ColHasQuestion(((ILayoutStructure)node).Items, question);
                }
                else if (node is Question)
                {
                    var id = ((Question)node).QuestionGuid;
                    if (id.ToString() == question.QuestionGuid.ToString())
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Checks that datafilter datasource is valid.
        /// </summary>
        private void ValidateFilter(Filter filter, Wizard projWizard, Dictionary<Guid, KeyFieldCollection> keyFields, DatasourceQuestion containingQuestion)
        {
            // Filters form a tree: All and Any nodes recurse into their sub clauses, and only
            // Check leaves are validated. Every error is reported against the containing
            // datasource question.
            switch (filter.Type)
            {
                case ClauseType.All:
                case ClauseType.Any:
                    foreach (Filter f in filter.SubClauses)
                    {
                        ValidateFilter(f, projWizard, keyFields, containingQuestion);
                    }
                    break;
                case ClauseType.Check:
                    Question question = null;

                    // The filtered field must be a key field of the question's own data object. A
                    // data object with no key field entry counts as a missing field.
                    if(!DoesKeyFieldExist(keyFields, containingQuestion.DataObjectGuid, filter.FieldName))
                    {
                        RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                    }

                    // A filter may take its value from a parent question. That question must exist
                    // and be a valid parent of the containing question, and both failures give the
                    // same error type.
                    if (filter.ParentQuestionGuid != Guid.Empty)
                    {
                        question = m_wizard.FindQuestion(filter.ParentQuestionGuid);
                        if (question == null || containingQuestion.IsValidParent(question) == false)
                        {
                            RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                        }

                        // check data field is valid for the parent question
                        if(question != null)
                        {
                            // When neither an answer nor a field name is chosen, address prompt,
                            // AutoLogic, datasource and variable parents are rejected. The early
                            // return skips nothing else, since only the break follows.
                            if (filter.ParentAnswerGuid == Guid.Empty && string.IsNullOrEmpty(filter.ParentFieldName))
                            {
                                if(question.QuestionTypeID == QuestionType.QuestionTypeEnum.AddressPrompt
                                || question.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic
                                || question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource
                                || question.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable)
                                {
                                    RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                                    return;
                                }
                            } else if (filter.ParentAnswerGuid != Guid.Empty)
                            {
                                // Check answer GUID valid
                                Answer answer = question.FindAnswer(filter.ParentAnswerGuid);

                                // A chosen answer must still exist on the parent question; a
                                // chosen field name is not checked here.
                                if(answer == null)
                                {
                                    RaiseValidationError(containingQuestion, ValidationErrorType.InvalidDataFilter, 0);
                                }
                            }
                        }
                    }

                    break;
            }
        }

        /// <summary>
        /// Check the parent condition.
        /// </summary>
        private void ValidateCondition(Condition condition, Wizard projWizard, List<Guid> foundQuestions, object containingObject)
        {
            // Short form for items checked while questions are still being gathered:
            // allQuestionsFound is false and the action list is empty. As a result, any
            // action-parent condition reached through it reports an invalid parent action.
            ValidateCondition(condition, projWizard, foundQuestions, false, containingObject, new List<Action>());
        }

        /// <summary>
        /// Check the parent condition for a structure or group.
        /// </summary>
        private void ValidateCondition(Condition condition, Wizard projWizard, List<Guid> foundQuestions, bool allQuestionsFound, object containingObject, List<Action> foundActions)
        {
            // All and Any nodes recurse with the same arguments. Check leaves are resolved by
            // parent type: a workflow state, an action, or otherwise a question. Any other clause
            // type does nothing.
            switch (condition.Type)
            {
                case ClauseType.All:
                case ClauseType.Any:
                    foreach (Condition c in condition.SubClauses)
                    {
                        ValidateCondition(c, projWizard, foundQuestions, allQuestionsFound, containingObject, foundActions);
                    }
                    break;
                case ClauseType.Check:
                    if (condition.ParentType == ConditionParentType.State)
                    {
                        bool stateFound = false;
                        foreach (var state in projWizard.Workflow.States)
                        {
                            // CompareTo is unboxed to Guid, which throws InvalidCastException if
                            // it holds anything else. The matching state must be one of the
                            // workflow's states.
                            if (state.Id == (Guid)condition.CompareTo)
                            {
                                stateFound = true;
                                break;
                            }
                        }

                        if (!stateFound)
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentState, 1);
                            return;
                        }

                    }
                    else if (condition.ParentType == ConditionParentType.Action)
                    {
                        var actionFound = false;
                        // Each matching action is tested with IsValidParentAction when
                        // containingObject is an Action. Other containers only need the action
                        // to exist.
                        foreach (var action in foundActions)
                        {
                            // The loop does not stop at a match, so each action in the list with
                            // this ID is tested against the containing action.
                            if (action.ID == condition.ActionGuid)
                            {
                                actionFound = true;
                                if (containingObject is Action && !IsValidParentAction(action, (Action)containingObject, projWizard))
                                {
                                    RaiseValidationError(containingObject, ValidationErrorType.InvalidParentAction, 1);
                                }
                            }
                        }

                        if (!actionFound)
                        {
                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentAction, 1);
                            return;
                        }
                    }
                    else
                    {
                        Question question = null;
                        question = null;
                        // The question is looked up in the whole wizard before the order check. It
                        // is used below for the same-page type test.
                        question = m_wizard.FindQuestion(condition.QuestionGuid);

                        // A question not yet checked is either later in the wizard or gone, and
                        // allQuestionsFound decides which error is given. Either way the remaining
                        // checks are skipped.
                        if (foundQuestions.Contains(condition.QuestionGuid) == false)
                        {
                            if (allQuestionsFound)
                            {
                                RaiseValidationError(containingObject, ValidationErrorType.ParentQuestionDeleted, 1);
                                return;
                            }
                            else
                            {
                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionOrder, 1);
                                return;
                            }
                        }

                        bool questionFound =false;
                        // Scans groups in order for the parent question. For an Is or IsNot
                        // comparison against a specific answer, that answer must still exist on
                        // the question.
                        foreach (Group grp in projWizard.Groups)
                        {
                            foreach (Question q in grp.Questions)
                            {
                                if (q.QuestionGuid == condition.QuestionGuid)
                                {
                                    questionFound = true;
                                    if (condition.ComparisonType == ClauseComparisonType.Is || condition.ComparisonType == ClauseComparisonType.IsNot)
                                    {
                                        if (condition.AnswerGuid != Guid.Empty)
                                        {
                                            //Check answer exists
                                            bool answerFound = false;
                                            foreach (Answer a in q.Answers)
                                            {
                                                if (a.AnswerGuid == condition.AnswerGuid)
                                                {
                                                    answerFound = true;
                                                    break;
                                                }
                                            }

                                            if (!answerFound)
                                            {
                                                //Parent answer not found
                                                RaiseValidationError(containingObject, ValidationErrorType.ParentAnswerDeleted, 1);
                                            }
                                        }
                                    }

                                    // A datasource parent must select a single value to be usable
                                    // as a condition parent.
                                    if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && q.SelectionType != SelectionType.SingleValue)
                                    {
                                        RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestion, 1);
                                    }
                                }

                                // The outer loop stops after the group where the parent appeared,
                                // so reaching the containing question here means both are in the
                                // same group. If questionFound is true, the parent comes earlier
                                // on the same page and must be a same-page type. If it is false,
                                // the parent comes after the child.
                                if (containingObject is Question)
                                {
                                    if (q.QuestionGuid == ((Question)containingObject).QuestionGuid)
                                    {
                                        if (questionFound)
                                        {
                                            //Check parent type is label/user prompt (static)
                                            if (!IsValidSamePageConditionParentQuestion(question))
                                            {
                                                RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionSameGroup, 1);
                                            }
                                        }
                                        else
                                        {
                                            RaiseValidationError(containingObject, ValidationErrorType.InvalidParentQuestionOrder, 1);
                                        }
                                        questionFound = true;
                                        break;
                                    }
                                }
                            }

                            // Stops after the group that holds the parent, so questions in later
                            // groups are never compared with the containing object.
                            if (questionFound)
                            {
                                break;
                            }
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// An item is never its own parent. A question parent is allowed from an earlier group when
        /// its type is in the general list. It is allowed from the same group when its type suits a
        /// same-page parent and it comes first in the layout. Documents, actions and the finish
        /// page only need a suitable question type, and one action may be a parent of another only
        /// if it comes earlier in Actions.
        /// </summary>
        public static bool IsValidConditionParent(Wizard projWizard, object parent, Group parentGroup, object child, Group childGroup)
        {
            if (parent == child)
            {
                return false;
            }

            if (parent is Question)
            {
                if ((child is Question) || (child is TabGroup) || (child is TabPage) || (child is Section) || (child is Column))
                {
                    if (ReferenceEquals(parentGroup, childGroup))
                    {
                        if (IsValidSamePageConditionParentQuestion((Question)parent))
                        {
                            // Value throws InvalidOperationException when CheckNodeOrder finds
                            // neither node, so both nodes must be in the group's layout. True
                            // means the parent was met first.
                            var nodeOrdering = CheckNodeOrder(parentGroup.Layout.ToArray(), (ILayoutNode)parent, (ILayoutNode)child);
                            if (nodeOrdering.Value)
                                return true;
                        }

                        return false;
                    }
                    else if (IsValidConditionParentQuestionType(((Question)parent).QuestionTypeID) && projWizard.Groups.IndexOf(parentGroup) < projWizard.Groups.IndexOf(childGroup))
                    {
                        return true;
                    }

                    return false;
                }
                else if (child is Group)
                {
                    // Across groups only group order counts: a parent in the first group may
                    // control a child group that comes later, but not the reverse.
                    if (IsValidConditionParentQuestionType(((Question)parent).QuestionTypeID) && projWizard.Groups.IndexOf(parentGroup) < projWizard.Groups.IndexOf(childGroup))
                    {
                        return true;
                    }

                    return false;
                }
                else if (child is DocumentBinary)
                {
                    return IsValidConditionParentQuestionType(((Question)parent).QuestionTypeID);
                }
                else if (child is Action)
                {
                    return IsValidConditionParentQuestionType(((Question)parent).QuestionTypeID);
                }
                else if (child is string)
                {
                    // The finish page is identified by the string "finish", the same value
                    // Validate passes as the containing object for finish page checks.
                    if (child.ToString() == "finish" && IsValidConditionParentQuestionType(((Question)parent).QuestionTypeID))
                    {
                        return true;
                    }
                }
            }

            // Reached for a question parent with any other child type, and for any non-question
            // parent. Only an action listed before the child action gives true.
            if (parent is Action && child is Action)
            {
                if (projWizard.Actions.IndexOf((Action)parent) < projWizard.Actions.IndexOf((Action)child))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Question types whose answers may drive a condition on an item in a later group, a
        /// document, an action or the finish page.
        /// </summary>
        private static bool IsValidConditionParentQuestionType(QuestionType.QuestionTypeEnum parentQuestionType)
        {
            if (parentQuestionType == QuestionType.QuestionTypeEnum.SimpleLogic ||
                parentQuestionType == QuestionType.QuestionTypeEnum.GroupLogic ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Label ||
                parentQuestionType == QuestionType.QuestionTypeEnum.UserPrompt ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Variable ||
                parentQuestionType == QuestionType.QuestionTypeEnum.AddressPrompt ||
                parentQuestionType == QuestionType.QuestionTypeEnum.Datasource)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Stricter list for a parent on the same page as its child: address prompts are excluded,
        /// and a datasource only qualifies when shown as a dropdown or list box.
        /// </summary>
        private static bool IsValidSamePageConditionParentQuestion(Question parentQuestion)
        {
            if (parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Label ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt ||
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable ||
                (
                parentQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource &&
                (parentQuestion.DisplayType == QuestionDisplayType.Dropdown ||
                parentQuestion.DisplayType == QuestionDisplayType.ListBox)))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Check the questions for each rule. Ensures that the question exists.
        /// </summary>
        private void ValidateRule(Rule r, Wizard projWizard, List<Guid> foundQuestions, Answer containingAnswer, Dictionary<Guid, List<DisplayField>> dataFields)
        {
            // Rules mirror conditions: All and Any recurse, and Check leaves either reference a
            // question or hold a formula or aggregate. Every error is reported against the answer
            // that owns the rules.
            switch (r.Type)
            {
                case ClauseType.All:
                case ClauseType.Any:
                    foreach (Rule rl in r.SubClauses)
                    {
                        ValidateRule(rl, projWizard, foundQuestions, containingAnswer, dataFields);
                    }
                    break;
                case ClauseType.Check:
                    switch (r.ParentType)
                    {
                        case RuleParentType.Reference:
                            Question question = null;
                            question = null;
                            question = m_wizard.FindQuestion(r.QuestionGuid);

                            // The current question is only added to foundQuestions after all its
                            // answers are checked, so a rule that refers to its own question fails
                            // here as out of order.
                            if (foundQuestions.Contains(r.QuestionGuid) == false)
                            {
                                RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentQuestionOrderRule, 1);
                                return;
                            }

                            bool questionFound =false;
                            // The scan finds the referenced question and checks that any chosen
                            // answer still exists. It stops at the group holding the answer's own
                            // question; meeting that question before the referenced one means the
                            // reference comes later.
                            foreach (Group grp in projWizard.Groups)
                            {
                                foreach (Question q in grp.Questions)
                                {
                                    var qId = q.QuestionGuid;
                                    if (qId.ToString() == r.QuestionGuid.ToString())
                                    {
                                        questionFound = true;
                                        if (r.AnswerGuid != Guid.Empty)
                                        {
                                            //Check answer exists
                                            bool answerFound = false;
                                            foreach (Answer a in q.Answers)
                                            {
                                                if (a.AnswerGuid == r.AnswerGuid)
                                                {
                                                    answerFound = true;
                                                    break;
                                                }
                                            }

                                            if (!answerFound)
                                            {
                                                //Parent answer not found
                                                RaiseValidationError(containingAnswer, ValidationErrorType.ParentAnswerDeletedRule, 1);
                                            }
                                        }
                                    }

                                    var qId2 = q.QuestionGuid;
                                    if (qId2.ToString() == containingAnswer.Question.QuestionGuid.ToString())
                                    {
                                        if (questionFound == false)
                                        {
                                            RaiseValidationError(containingAnswer, ValidationErrorType.InvalidParentQuestionOrderRule, 1);
                                        }
                                        questionFound = true;
                                        break;
                                    }
                                }

                                if (questionFound)
                                {
                                    break;
                                }
                            }
                            break;

                        // Formula and aggregate rules are validated with the owning answer's
                        // question as the stop question.
                        case RuleParentType.Formula:
                        case RuleParentType.Aggregate:
                            ValidateFormulaField(r.Formula, projWizard, containingAnswer, dataFields, ValidationErrorType.BadFormulaReferenceRule, ValidationErrorType.BadFormulaRule, containingAnswer.Question.QuestionGuid);
                            break;
                    }
                    break;
            }
        }

        /// <summary>
        /// Check if the condition parent can be assigned to the group/question
        /// </summary>
        /// <returns>Returns true if parent is valid</returns>
        public static bool IsValidRuleParent(Wizard projWizard, Question parent, Group parentGroup, object child, Group childGroup)
        {
            // Only Question children can have rule parents, and only eight parent types qualify.
            // Within one group the parent must come earlier in the group's question list, for
            // example index 2 before index 5. Across groups the parent's group must come first,
            // and any other combination gives false.
            if (child is Question)
            {
                if (parent.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.AddressPrompt ||
                    parent.QuestionTypeID == QuestionType.QuestionTypeEnum.Label)
                {
                    if (ReferenceEquals(parentGroup, childGroup))
                    {
                        if (parentGroup.Questions.IndexOf(parent) < parentGroup.Questions.IndexOf((Question)child))
                        {
                            return true;
                        }
                    }
                    else if (projWizard.Groups.IndexOf(parentGroup) < projWizard.Groups.IndexOf(childGroup))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// When the parent is repeated over a repeater, the child must be repeated over the same
        /// repeater; a child that is not repeated is rejected. When the parent has no repeater, the
        /// child must not be a merge source action.
        /// </summary>
        public static bool IsValidParentAction(Action parent, Action child, Wizard projWizard)
        {
            if (parent.IsRepeated && parent.RepeaterGuid != Guid.Empty)
            {
                if (child.IsRepeated)
                {
                    if (child.RepeaterGuid != parent.RepeaterGuid)
                        return false;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                if (child.IsMergeSourceAction(projWizard))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Check the formula validity
        /// </summary>
        private void ValidateFormulaField(string field, Wizard projWizard, object item, Dictionary<Guid, List<DisplayField>> dataFields, ValidationErrorType referenceErrorMessage, ValidationErrorType formulaErrorMessage, Guid stopQuestionGuid)
        {
            // Null or empty text has nothing to check. Text starting with "=" is validated as a
            // whole formula. Any other text is only checked for references embedded in it, and any
            // error there is reported as a reference error. Unlike the answer formula check in
            // Validate, null is passed for the answer.
            if (!string.IsNullOrEmpty(field))
            {
                // make sure questions referenced exist
                var aeb = new AnswerExpressionBuilder();
                if (field.StartsWith("="))
                {
                    if (!aeb.IsValidFormula(field, projWizard, null, stopQuestionGuid, dataFields))
                    {
                        if (Strings.Left(aeb.ErrorDescription, BadReferenceError.Length) == BadReferenceError)
                        {
                            RaiseValidationError(item, referenceErrorMessage, 0, GetBadReference(aeb.ErrorDescription));
                        }
                        else
                        {
                            RaiseValidationError(item, formulaErrorMessage, 0);
                        }
                    }
                }
                else
                {
                    aeb.ValidateReferences(field, projWizard, null, stopQuestionGuid, dataFields);
                    if (!string.IsNullOrEmpty(aeb.ErrorDescription))
                        RaiseValidationError(item, referenceErrorMessage, 0, GetBadReference(aeb.ErrorDescription));
                }
            }
        }

        /// <summary>
        /// Validate that all questions are valid for a particular layout structure
        /// </summary>
        private void ValidateLayout(ILayoutNode[] layout, Wizard projWizard, Dictionary<Guid, List<DisplayField>> dataFields, Question questionBeforeThisLayout, List<Question> questions, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders, List<PlaceholderReference> contentItemPlaceholders)
        {
            // Tracks the latest question met at this level, starting from the question before the
            // layout. Each recursive call gets its own copy, so questions inside a nested
            // structure do not move it for later siblings.
            Question lastVisibleQuestion = questionBeforeThisLayout;

            foreach (var item in layout)
            {
                if (item == null) continue;

                if (item is Question)
                {
                    lastVisibleQuestion = (Question)item;
                }
                else if (item is Section)
                {
                    var section = (Section)item;
                    var groupFinishQuestionGuid = default(Guid);
                    
                    // The question after the last one seen is the stop question for the section
                    // description. If the last one is the final question, Guid.Empty is used;
                    // Guid.Empty is also used when the list is empty, since IndexOf(null) then
                    // gives -1, which equals Count - 1. With no earlier question and a non-empty
                    // list, IndexOf gives -1 and questions[0] is taken.
                    if (questions.IndexOf(lastVisibleQuestion) == (questions.Count - 1))
                    {
                        groupFinishQuestionGuid = Guid.Empty;
                    }
                    else
                    {
                        groupFinishQuestionGuid = questions[questions.IndexOf(lastVisibleQuestion) + 1].QuestionGuid;
                    }

                    ValidateFormulaField(section.Description, projWizard, section, dataFields, ValidationErrorType.BadFormulaReferenceSectionDescription, ValidationErrorType.BadFormulaSectionDescription, groupFinishQuestionGuid);

                    // Repeated sections also need their repeat placeholders to exist somewhere.
                    if (((Section)item).IsRepeated)
                    {
                        PlaceholdersInDocuments(item, ((Section)item).RepeatPlaceholders, availablePlaceholders, contentItemPlaceholders);
                    }
                }

                // Structures expose Items and containers expose Layout; both are walked with the
                // current last question.
                if (item is ILayoutStructure)
                {
                    ValidateLayout(((ILayoutStructure)item).Items, projWizard, dataFields, lastVisibleQuestion, questions, availablePlaceholders, contentItemPlaceholders);
                }
                else if (item is ILayoutContainer)
                {
                    ValidateLayout(((ILayoutContainer)item).Layout.ToArray(), projWizard, dataFields, lastVisibleQuestion, questions, availablePlaceholders, contentItemPlaceholders);
                }
            }
        }

        /// <summary>
        /// A repeat placeholder passes if it equals any placeholder in any available document,
        /// searched across documents until the first match, or if it appears in the content item
        /// placeholders. Each placeholder missing from both raises its own error.
        /// </summary>
        private void PlaceholdersInDocuments(object errorItem, List<PlaceholderReference> placeholders, Dictionary<Guid, List<PlaceholderReference>> availablePlaceholders, List<PlaceholderReference> contentItemPlaceholders)
        {
            foreach (var phRef in placeholders)
            {
                bool phFound = false;
                foreach (var docId in availablePlaceholders.Keys)
                {
                    foreach (var ph in availablePlaceholders[docId])
                    {
                        if (ph.Equals(phRef))
                        {
                            phFound = true;
                            break;
                        }
                    }
                    if (phFound) break;
                }

                if (!phFound && !contentItemPlaceholders.Contains(phRef))
                    RaiseValidationError(errorItem, ValidationErrorType.RepeatPlaceholderNotFound, 2);
            }
        }

        /// <summary>
        /// Cuts the prefix off the front and two characters off the end. For example, a
        /// 30-character message yields the 9 characters starting at index 19. A message shorter
        /// than the prefix plus two characters makes Substring throw ArgumentOutOfRangeException.
        /// </summary>
        private string GetBadReference(string errorMessage)
        {
            return errorMessage.Substring(BadReferenceError.Length, errorMessage.Length - BadReferenceError.Length - 2);
        }

        /// <summary>
        /// Raisess a ValidationError event
        /// </summary>
        private void RaiseValidationError(object item, ValidationErrorType errorType, int errorLevel)
        {
            // Errors without a message get an empty string rather than null.
            RaiseValidationError(item, errorType, errorLevel, "");
        }

        /// <summary>
        /// Raisess a ValidationError event
        /// </summary>
        private void RaiseValidationError(object item, ValidationErrorType errorType, int errorLevel, string message)
        {
            ValidationError result = null;

            result = new ValidationError();
            result.Item = item;
            result.ErrorType = errorType;
            result.ErrorLevel = errorLevel;
            result.Message = message;

            // The error object is built even when no one listens; this check avoids invoking an
            // event that has no handlers.
            if (ValidationResult != null)
            {
                ValidationResult(result);
            }
        }

        /// <summary>
        /// A data object missing from dataFields has no fields. Name matching is case sensitive,
        /// and SingleOrDefault throws InvalidOperationException if two display fields share the
        /// name.
        /// </summary>
        private bool DoesFieldExist(Dictionary<Guid, List<DisplayField>> dataFields, Guid dataObjectGuid, string fieldName)
        {
            if (!dataFields.ContainsKey(dataObjectGuid))
                return false;

            var foundField = dataFields[dataObjectGuid]
                .Where(field => field.Name == fieldName)
                .SingleOrDefault();

            return (foundField != null);
        }

        /// <summary>
        /// Same lookup over key fields. Cast treats each item as a KeyField and throws
        /// InvalidCastException for any other item type.
        /// </summary>
        private bool DoesKeyFieldExist(Dictionary<Guid, KeyFieldCollection> dataFields, Guid dataObjectGuid, string fieldName)
        {
            if (!dataFields.ContainsKey(dataObjectGuid))
                return false;

            var foundField = dataFields[dataObjectGuid]
                .Cast<KeyField>()
                .Where(field => field.Name == fieldName)
                .SingleOrDefault();

            return (foundField != null);
        }

        /// <summary>
        /// Checks if the parent node comes before the child node in the layout
        /// Returns true if the parent node comes first
        /// Returns false if the child node comes first
        /// && Returns nothing if neither node is present
        /// </summary>
        /// <returns>true if parent is found first.</returns>
        static bool? CheckNodeOrder(ILayoutNode[] nodes, ILayoutNode parent, ILayoutNode child)
        {
            // Depth-first walk that compares nodes by reference; whichever of the two nodes is met
            // first decides the answer. A nested search only returns when it found one of them;
            // otherwise the walk continues with the next sibling.
            foreach (var node in nodes)
            {
                if (ReferenceEquals(parent, node))
                {
                    return true;
                }
                else if (ReferenceEquals(child, node))
                {
                    return false;
                }

                if (node is ILayoutStructure)
                {
                    var ilayoutResult = CheckNodeOrder(((ILayoutStructure)node).Items, parent, child);
                    if (ilayoutResult.HasValue)
                        return ilayoutResult;
                }
                else if (node is ILayoutContainer)
                {
                    var ilayoutResult = CheckNodeOrder(((ILayoutContainer)node).Layout.ToArray(), parent, child);
                    if (ilayoutResult.HasValue)
                        return ilayoutResult;
                }
            }

            return null;
        }

        /// <summary>
        /// Only actions with custom documents are checked. A template reference must be in the
        /// wizard's documents, looked up by the GUID's string form; a content library document must
        /// be in contentItemIDs; a repeater must be a question the wizard can find. Other document
        /// types are not checked, and each bad document raises a separate error.
        /// </summary>
        private void ValidateActionDocuments(Action a, Wizard wiz, List<Guid> contentItemIDs)
        {
            if (a.HasCustomDocuments)
            {
                foreach (var actionDocument in a.CustomDocuments)
                {
                    switch (actionDocument.Type)
                    {
                        case ActionDocumentType.TemplateReference:
                            if (!m_wizard.Documents.Contains(actionDocument.DocumentGuid.ToString()))
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            break;
                        case ActionDocumentType.ContentLibrary:
                            if (!contentItemIDs.Contains(actionDocument.DocumentGuid))
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            break;
                        case ActionDocumentType.Repeater:
                            var q = m_wizard.FindQuestion(actionDocument.DocumentGuid);
                            if (q == null)
                                RaiseValidationError(a, ValidationErrorType.InvalidActionDocument, 0);
                            break;
                    }
                }
            }
        }
    }
}
