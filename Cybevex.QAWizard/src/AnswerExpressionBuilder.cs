/*
 * Resolves bracketed references such as [q5.Name], [Previous.Total], input, fragment-output and
 * action references into runtime values, both for plain text substitution and for formulas handed
 * to the calc engine. Evaluate and ResolveFormula split a string into references with
 * ParseExpressions and pass each one to EvaluateExpression. EvaluateExpression finds the
 * referenced question, input, output or action and reads its value, joining the values of repeated
 * rows with '|'. Nested evaluation shares the fragment's ReferenceCallStack, which detects
 * circular references, and each builder instance carries ErrorDescription, which callers check
 * after every step, so a builder is created fresh or Reset before it is reused. The Wire methods
 * subscribe change handlers to whatever a reference depends on, and RoutingOptionValue with
 * ReplaceConstants produce routing-option values and fill workflow constants such as [ProjectLink]
 * and [Choice.*].
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Collections;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.CalcEngine;
using Cybevex.Common;
using Cybevex.Common.Extensions;
namespace Cybevex.QAWizard
{
    /// <summary>
    /// Runtime builder that extends the design-time builder of the same name. The instance state
    /// that matters here is ErrorDescription: EvaluateExpression and its helpers set it on failure
    /// and do not clear it. For that reason the static entry points below each construct a new
    /// builder, and Reset exists for callers that keep one across evaluations.
    /// </summary>
    [Serializable]
    public class AnswerExpressionBuilder : Cybevex.QAWizard.Design.AnswerExpressionBuilder
    {
        /// <summary>
        /// Evaluates valid answer and routing option references.  
        /// Unlike Evaluate, references aren't resolved if not found.
        /// </summary>
        public static string EvaluateValidReferences(string content, WizardFragment wizardFragment, RepeatRow state, string resultIfEmpty, bool protectAll = false)
        {
            // Delegates to the overload below, then substitutes resultIfEmpty only for a null or
            // empty outcome. A reference that stays as literal text is not empty, so it comes back
            // unchanged and resultIfEmpty is not used.
            var result = EvaluateValidReferences(content, wizardFragment, state, protectAll);

            // Empty covers both empty input and input whose references all resolve to nothing. For
            // example, "[q3.Note]" with a blank answer is defaulted to "" inside
            // EvaluateExpression, Evaluate replaces the reference with "", and resultIfEmpty "n/a"
            // is returned instead.
            if (string.IsNullOrEmpty(result))
            {
                return resultIfEmpty;
            }

            return result;
        }

        /// <summary>
        /// Evaluates valid answer and routing option references.  
        /// Unlike Evaluate, references aren't resolved if not found.
        /// </summary>
        public static string EvaluateValidReferences(string content, WizardFragment wizardFragment, RepeatRow state = null, bool protectAll = false)
        {
            // Null or empty content returns "" before any builder is created, which the overload
            // above then turns into its resultIfEmpty.
            if (string.IsNullOrEmpty(content))
            {
                return string.Empty;
            }

            // A builder per call keeps ErrorDescription from any earlier evaluation out of this
            // one, because the value is only read back after CheckForAndResolveFormula has
            // finished.
            var abld = new AnswerExpressionBuilder();
            string result = string.Empty;

            try
            {
                // A leading '=' selects formula resolution and anything else selects text
                // substitution. state scopes every lookup to one repeat row, and protectAll wraps
                // each resolved value in a non-editable span.
                result = abld.CheckForAndResolveFormula(content, wizardFragment, state, protectAll).ToString();
            }
            catch (Exception)
            {
                // Any exception raised during resolution gives back the original content, so a
                // failing reference cannot stop the caller from rendering its text.
                return content;
            }

            // An error recorded during resolution, such as a circular reference or a failed
            // sibling-column read, discards the partial result. The caller then gets the content
            // exactly as written instead of text with only some references substituted.
            if (string.IsNullOrEmpty(abld.ErrorDescription))
                return result;

            return content;
        }

        /// <summary>
        /// Text-mode substitution. Each parsed reference is evaluated with forFormulaResolution
        /// false, so unknown references stay as literal text instead of recording an error, and
        /// every occurrence of the reference text is replaced by its value. ErrorDescription is not
        /// checked inside the loop; callers such as EvaluateValidReferences inspect it afterwards.
        /// </summary>
        internal object Evaluate(string content, WizardFragment wizardFragment, Answer currentAnswer, bool formatExpressions, RepeatRow state, bool protectAll = false, string resultForEmptyRef = "{NULL}", StateTransition currentTransition = null, Action currentAction = null)
        {
            // Strings are immutable, so result is rebuilt by each Replace. Because Replace swaps
            // every occurrence, a reference written twice in the text is fully substituted the
            // first time it is handled.
            string result = content;

            foreach (string expression in ParseExpressions(content))
            {
                // currentDataRow is passed as null, so the sibling-column branch for data rows
                // does not apply in text mode, and aggregation is false, so repeated values are
                // joined only under the row-context rule inside EvaluateExpression.
                Object value = EvaluateExpression(expression, wizardFragment, currentAnswer, formatExpressions, null, state,
                        false, resultForEmptyRef, false, currentTransition, currentAction, protectAll);

                if (value != null)
                {
                    // The value is turned into text with its own ToString, so numbers and dates
                    // appear in that method's default format.
                    result = result.Replace(expression, value.ToString());
                }
                else
                {
                    // A null value reaches here only from early returns that carry the still-unset
                    // value, such as a circular reference without Protect; ordinary empty results
                    // were already replaced by the expression's default inside EvaluateExpression.
                    result = result.Replace(expression, resultForEmptyRef);
                }
            }

            return result;
        }

        /// <summary>
        /// Resolves one bracketed reference to a value. It first strips the Protect and Previous
        /// prefixes and answers the row keywords, then chooses a target in one of three branches:
        /// dotted references (question, input, fragment output or action), bare numeric question
        /// references, and bare names. The value is then read according to the question type, with
        /// '|'-joined values for repeated questions. Pushes onto ReferenceCallStack around nested
        /// reads detect circular references, ErrorDescription reports failures, and the result is
        /// defaulted and optionally wrapped by ProtectIfNecessary.
        /// </summary>
        private object EvaluateExpression(string expression, WizardFragment wizardFragment, Answer currentAnswer, bool formatExpression, IDataRow currentDataRow, RepeatRow state,
            bool forFormulaResolution, string resultForEmptyRef, bool aggregation, StateTransition currentTransition, Action currentAction, bool protectAll)
        {
            // Stays null unless a branch sets it. A null, empty or [SkipWithoutValue] value at the
            // end is replaced by the expression's "|default" or by resultForEmptyRef.
            Object value = null;
            Question refQuestion = null;
            Answer refAnswer = null;
            // Set only by the bare-numeric branch. GetTagValue then combines the selected answers
            // instead of reading one named answer.
            bool foundSelected = false;
            string answerRef = null;
            string questionRef;
            bool requiredFieldMissing;
            Object foundAnswerRef = null;
            // True when a repeat row was supplied; the row keywords and the [Previous.] prefix are
            // honoured only in that case.
            bool inside = state != null;
            // True when an input or action supplied the value. It skips both the question lookup
            // and the type switch, so only the final defaulting applies.
            bool found = false;
            string outputFragmentName = "";
            WizardFragment outputFragment = null;
            // The row every lookup uses. It equals state until a [Previous.] prefix moves it to
            // the row before the current one.
            RepeatRow referenceState = state;
            // Normalised copy that loses the Protect and Previous prefixes. expression keeps the
            // caller's text for the not-found returns and for error messages.
            string thisExpression = expression;
            Page outputFragmentPage = null;
            // Whether the final value is wrapped by ProtectIfNecessary; set either by the Protect
            // prefix or by protectAll.
            bool protect = false;

            // The prefix test ignores case, so "[protect.q5.Name]" is handled like
            // "[Protect.q5.Name]". The "+ 2" covers the "[" and the ".", which with the seven
            // letters of Protect make the nine characters removed.
            if (expression.StartsWith("[Protect.", StringComparison.OrdinalIgnoreCase))
            {
                // Strips "[Protect." and puts "[" back, so "[Protect.q5.Name]" becomes
                // "[q5.Name]". The original expression is still kept for the not-found return
                // paths further down.
                thisExpression = "[" + expression.Substring("Protect".Length + 2);
                protect = true;
            }
            else if (protectAll)
            {
                // protectAll wraps results without changing the expression text, so nothing is
                // stripped in this case.
                protect = true;
            }
            

            if (thisExpression.EqualsIgnoreCase("[SkipWithoutValue]"))
            {
                // [SkipWithoutValue] is returned as literal text. The final empty-value check
                // treats that text like an empty result, so it becomes the default.
                return ProtectIfNecessary(thisExpression, thisExpression, protect, wizardFragment);
            }

            if (inside)
            {
                // These row keywords resolve only inside a repeat row. Outside a row, they go
                // through the normal answer lookup.
                if (thisExpression.EqualsIgnoreCase("[rowcount]"))
                    return ProtectIfNecessary(state.RepeatRows.Count, thisExpression, protect, wizardFragment);

                // IndexOf is zero-based, so the first row reports 1. For example, the third row of
                // five gives 3.
                if (thisExpression.EqualsIgnoreCase("[rownumber]"))
                    return ProtectIfNecessary(state.RepeatRows.IndexOf(state) + 1, thisExpression, protect, wizardFragment);

                // Returns the current row's InstanceId. These keyword tests compare the whole
                // expression, so a form with a default such as "[rowid|x]" does not match and goes
                // through the normal lookup.
                if (thisExpression.EqualsIgnoreCase("[rowid]"))
                    return ProtectIfNecessary(state.InstanceId, thisExpression, protect, wizardFragment);

                // The Previous prefix is matched ignoring case, like Protect. It is only
                // recognised inside a row because this whole block depends on inside.
                if (thisExpression.StartsWith("[Previous.", StringComparison.OrdinalIgnoreCase))
                {
                    // Position of this row among its siblings, 0 for the first. For the third row
                    // it is 2, and the lookup row becomes the sibling at index 1.
                    int index = state.RepeatRows.IndexOf(state);

                    // The first row has no previous row, so the expression's "|default" is used,
                    // or else resultForEmptyRef.
                    if (index == 0)
                    {
                        return ProtectIfNecessary(ExtractDefault(thisExpression, resultForEmptyRef), thisExpression, protect, wizardFragment);
                    }
                    
                    // Later lookups run against the previous row, but the original state is still
                    // used for the row keywords above.
                    referenceState = state.RepeatRows[index - 1];
                    // "[Previous.Name]" becomes "[Name]" before question and answer parsing.
                    thisExpression = "[" + thisExpression.Substring("Previous".Length + 2);
                }
            }
            

            // questionRef is the question part of the normalised expression. requiredFieldMissing
            // is the second output used, together with a dot in the expression, to pick the dotted
            // branch below.
            questionRef = ExtractQuestionRef(thisExpression, out requiredFieldMissing);

            // Dotted references (q.answer, input, fragment, action) and references that report a
            // missing required field take this branch. A bare "[5]" goes to the numeric branch,
            // and a bare name goes to the final branch.
            if (requiredFieldMissing || (thisExpression.IndexOf('.') > -1))
            {
                // With no question part, refQuestion stays null and the reference is tried in turn
                // as rowcount, an input, a fragment output and finally an action.
                if (!string.IsNullOrEmpty(questionRef))
                {
                    // FindQuestionByRef tries the reference row first and rejects an unscoped
                    // match that belongs to another row of the same repeat.
                    refQuestion = FindQuestionByRef(questionRef, wizardFragment, currentAnswer, referenceState);
                }

                if (refQuestion == null)
                {
                    // qreference is the part after the dot. It names the input to look up, and the
                    // value rowcount is answered at once.
                    string qreference = ExtractAnswerRef(thisExpression);

                    // A rowcount whose question cannot be found counts as zero rows instead of an
                    // error.
                    if (String.Equals(qreference, "rowcount", StringComparison.OrdinalIgnoreCase))
                    {
                        return ProtectIfNecessary(0, thisExpression, protect, wizardFragment);
                    }

                    // Input references resolve against the inputs declared on this fragment's
                    // model; the value comes from this fragment's binding when one exists.
                    if (IsInputReference(thisExpression))
                    {
                        foreach (AvailableInput ai in wizardFragment.WizardModel.AvailableInputs)
                        {
                            // Input descriptions are matched case-insensitively. The value bound
                            // on this fragment's inputs wins, and the declared default is used
                            // only when no binding exists.
                            if (ai.Description.EqualsIgnoreCase(qreference))
                            {
                                foreach (var i in wizardFragment.Inputs)
                                {
                                    // The binding and the declared input share a routing-option
                                    // guid. RoutingOptionValue evaluates the binding against the
                                    // parent fragment, with the same reference row and transition.
                                    if (i.RoutingOptionGuid == ai.RoutingElementTypeId)
                                    {
                                        value = RoutingOptionValue(i, wizardFragment.ParentFragment, referenceState, currentTransition);
                                        found = true;
                                        break;
                                    }
                                }

                                // The inner break only leaves the bindings loop; this second check
                                // also leaves the inputs loop once a binding has supplied the
                                // value.
                                if (found)
                                    break;

                                value = ai.DefaultValue;
                                found = true;

                                break;
                            }
                        }
                    }
                    else if (IsFragmentReference(thisExpression))
                    {
                        // The fragment name is kept because the per-row loops below look the
                        // fragment up again by name through FindFragmentOnPage when a row belongs
                        // to another instance.
                        outputFragmentName = ExtractFragmentRef(thisExpression);
                        // outputRef is the output name that is matched against the fragment's
                        // declared outputs.
                        string outputRef = ExtractOutputNameRef(thisExpression);
                        // outputFragment may be reassigned by ChaseOutput to the fragment that
                        // finally produces the output. The later per-row loops compare row
                        // fragment ids against that final fragment.
                        outputFragment = wizardFragment.FindFragment(outputFragmentName, referenceState, out outputFragmentPage);
                        
                        if (outputFragment != null)
                        {
                            // Declared outputs of the named fragment are compared by name ignoring
                            // case, and the first matching output decides the outcome.
                            foreach (var aor in outputFragment.WizardModel.AvailableOutputs)
                            {
                                if (aor.Name.EqualsIgnoreCase(outputRef))
                                {
                                    // The out argument replaces outputFragment, so the later
                                    // per-row comparisons use the fragment that ChaseOutput
                                    // reports as the producer of the output.
                                    var route = outputFragment.ChaseOutput(aor.RoutingOptionGuid, out outputFragment);
                                    
                                    if (route != null)
                                    {
                                        // On success, refQuestion and answerRef are set here, and
                                        // found stays false. The common question-type handling
                                        // below then evaluates the fragment output as an ordinary
                                        // answer reference.
                                        refQuestion = outputFragment.FindQuestion(route.QuestionGuid, referenceState);

                                        // When the producing question is missing, the loop ends
                                        // with refQuestion null. outputFragment is non-null here,
                                        // since FindQuestion was just called on it, so the action
                                        // fallback below is skipped and the not-found handling
                                        // applies.
                                        if (refQuestion == null)
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            // A route with an answer guid names one answer, whose
                                            // ID becomes answerRef. A route without one names a
                                            // data-source column through FieldName.
                                            if (route.AnswerGuid != Guid.Empty)
                                            {
                                                refAnswer = refQuestion.FindAnswer(route.AnswerGuid);

                                                if (refAnswer == null)
                                                {
                                                    break;
                                                }
                                                else
                                                {
                                                    // This answerRef survives because the later
                                                    // ExtractAnswerRef call runs only when
                                                    // outputFragment is null.
                                                    answerRef = refAnswer.ID.ToString();
                                                }
                                            }
                                            else
                                            {
                                                answerRef = route.FieldName;
                                            }
                                        }

                                        break;
                                    }
                                }
                            }
                        }
                    }

                    // Only when the reference is neither an input nor a fragment does it fall back
                    // to actions. Transition actions take priority over fragment actions.
                    if (!found && outputFragment == null)
                    {
                        // The action name is the part before the first dot, so "[Send.Status]"
                        // looks for an action named Send and then for its Status output.
                        string actionRef = ExtractActionRef(thisExpression);
                        // A copy of the action list, taken from the transition when one is active
                        // and from the fragment otherwise.
                        var actions = new List<Action>((currentTransition == null ? wizardFragment.Actions : currentTransition.Actions));

                        // Returns null when no action has that name, and sets found when one does,
                        // including matches among nested child actions.
                        value = FindInputOrAction(wizardFragment, actions, currentAction, actionRef, thisExpression, out found);

                        bool foundChildAction = false;
                        RunActionButtonQuestion actionButtonQuestion = null;
                        
                        if (value == null)
                        {
                            // If no action matches, the actions owned by run-action-button
                            // questions are searched. The value then comes from that button's own
                            // action results.
                            value = FindInputOrActionButtonQuestion(wizardFragment, referenceState, currentAction, actionRef, thisExpression, out found, out foundChildAction, out actionButtonQuestion);

                            // When a button owns the action, the first value is replaced by
                            // ActionRefResult, which also handles repeated buttons and actions
                            // with their own repeater.
                            if (actionButtonQuestion != null)
                            {
                                value = ActionRefResult(actionButtonQuestion, thisExpression, actionRef, wizardFragment, referenceState, currentAction, aggregation);
                            }
                        }
                        
                    }
                }
            }
            else if (Functions.IsUInt(questionRef))
            {
                // A bare numeric reference means the question's selected answers. foundSelected
                // makes GetTagValue sum or join every selected tag.
                refQuestion = FindQuestionByRef(questionRef, wizardFragment, currentAnswer, referenceState);
                foundSelected = true;
            }
            else
            {
                // For a bare name such as "[Total]" this is the name itself. It is matched in turn
                // against project properties, keywords, the current question's answers and
                // columns, and then answer names across the pages.
                answerRef = ExtractAnswerRef(thisExpression);

                //check the properties
                foreach (ProjectProperty p in wizardFragment.Properties)
                {
                    if (p.Name.EqualsIgnoreCase(answerRef))
                        return ProtectIfNecessary(p.Value, thisExpression, protect, wizardFragment);
                }

                // Keywords are tested only after properties, so a property named ProjectName wins
                // over the workflow constant of that name.
                if (IsKeyword(answerRef))
                {
                    // Keywords are left as text so that ReplaceConstants can fill them later, once
                    // workflow context exists.
                    return ProtectIfNecessary(thisExpression, thisExpression, protect, wizardFragment);
                }

                if (currentAnswer != null)
                {
                    // When resolving an answer's own formula, rowcount, rownumber and sibling
                    // answer names refer to the current question first.
                    if (answerRef.EqualsIgnoreCase("rowcount") || 
                        answerRef.EqualsIgnoreCase("rownumber"))
                    {
                        // rowcount and rownumber are then read from the current question itself,
                        // which matters for data-source formulas evaluated per data row.
                        refQuestion = currentAnswer.Question;
                    }
                    else
                    {
                        // A sibling answer name binds the reference to the current question, even
                        // when another question has an answer with the same name.
                        foreach (Answer a in currentAnswer.Question.Answers)
                        {
                            if (a.AnswerModel.Name.EqualsIgnoreCase(answerRef))
                            {
                                refQuestion = currentAnswer.Question;
                                break;
                            }
                        }

                        // For data-source answers, a bare column name of the current question's
                        // data source also counts as a sibling reference.
                        if (refQuestion == null && currentAnswer is DatasourceAnswer)
                        {
                            // GetData(false) supplies the current data source's column list; only
                            // its column names are compared here.
                            foreach (IDataColumn col in ((DatasourceQuestion)(currentAnswer.Question)).DataSource.GetData(false).Columns)
                            {
                                if (col.ColumnName.EqualsIgnoreCase(answerRef))
                                {
                                    refQuestion = currentAnswer.Question;
                                    break;
                                }
                            }
                        }
                    }
                }

                if (refQuestion == null)
                {
                    // The first question with a matching answer name in search order, kept as a
                    // fallback when none lies in the current row's scope.
                    Question firstCandidateQuestion = null;
                    // In session mode the layout is this fragment and the main design is the
                    // session. Otherwise, the layout is a separate fragment, if any.
                    var mainDesignFragment = wizardFragment.WizardModel.TypeId == ProjectType.Layout ? wizardFragment.WizardSession : wizardFragment;
                    var layoutDesignFragment = wizardFragment.WizardModel.TypeId == ProjectType.Layout ? wizardFragment : wizardFragment.LayoutFragment;

                    // There are two passes, so both the layout pages and the main pages are
                    // searched. LayoutQuestionsFirst decides which is searched first. Without a
                    // layout fragment, only the main pages are searched.
                    for (int i = 0; i < 2; i++)
                    {
                        Pages pagesToSearch;

                        if (layoutDesignFragment != null)
                        {
                            if (i == 0 && layoutDesignFragment.WizardModel.LayoutQuestionsFirst ||
                               i == 1 && !layoutDesignFragment.WizardModel.LayoutQuestionsFirst)
                            {
                                pagesToSearch = layoutDesignFragment.Children;
                            }
                            else
                            {
                                pagesToSearch = mainDesignFragment.Children;
                            }
                        }
                        else if (i == 0)
                        {
                            pagesToSearch = mainDesignFragment.Children;
                        }
                        else
                        {
                            break;
                        }

                        // Pages are scanned in order and, within each page, questions and answers
                        // in order, so the first in-scope match in that order is chosen.
                        foreach (Page pageInstance in pagesToSearch)
                        {
                            foreach (Question q in pageInstance.GetAllChildQuestions())
                            {
                                foreach (Answer a in q.Answers)
                                {
                                    // Answer names are compared ignoring case, as in every other
                                    // name lookup of this method.
                                    if (a.AnswerModel.Name.EqualsIgnoreCase(answerRef))
                                    {
                                        // If no candidate yet, record this as the first candidate
                                        if (firstCandidateQuestion == null)
                                        {
                                            firstCandidateQuestion = q;
                                        }

                                        // If answer is in current scope (ie current row or no row), then use it
                                        if (WizardFragment.IsInRepeatPath(q.LayoutRepeatParent, referenceState))
                                        {
                                            refQuestion = q;
                                            break;
                                        }
                                    }
                                }

                                // The breaks at each level carry the match out of all four loops
                                // once it is found.
                                if (refQuestion != null)
                                    break;
                            }

                            if (refQuestion != null)
                                break;
                        }

                        if (refQuestion != null)
                            break;
                    }

                    // If no question found in current scope, but we know an answerRef exists in a question,
                    // then use the first question we found with the matching answerRef. ie use the question from other row
                    // We don't do this if some references were found, but in a later scope
                    if (refQuestion == null && firstCandidateQuestion != null)
                    {
                        refQuestion = firstCandidateQuestion;
                    }

                    // Still nothing at runtime. The design models now decide between returning the
                    // default and falling through to the not-found handling below.
                    if (refQuestion == null)
                    {
                        bool answerRefExistsInDesign = false;

                        // If the name only exists in the design and no runtime question has it yet
                        // (for example, pages not instantiated), the default is returned instead
                        // of a not-found reference. The design lookup order mirrors the page
                        // search order.
                        if (layoutDesignFragment != null && layoutDesignFragment.WizardModel.LayoutQuestionsFirst)
                        {
                            answerRefExistsInDesign = layoutDesignFragment.WizardModel.Questions.Any((questionModel) => questionModel.Answers.Any((answerModel) => answerModel.Name.EqualsIgnoreCase(answerRef)));
                        }

                        // The main design is searched when the layout search found nothing or was
                        // skipped because layout questions do not come first.
                        if (!answerRefExistsInDesign)
                             answerRefExistsInDesign = mainDesignFragment.WizardModel.Questions.Any((questionModel) => questionModel.Answers.Any((answerModel) => answerModel.Name.EqualsIgnoreCase(answerRef)));

                        // The layout design is searched last when LayoutQuestionsFirst is off,
                        // mirroring the page order used above.
                        if (!answerRefExistsInDesign && layoutDesignFragment != null && !layoutDesignFragment.WizardModel.LayoutQuestionsFirst)
                            answerRefExistsInDesign = layoutDesignFragment.WizardModel.Questions.Any((questionModel) => questionModel.Answers.Any((answerModel) => answerModel.Name.EqualsIgnoreCase(answerRef)));

                        // If there's no answerref in design, then nothing found
                        if (answerRefExistsInDesign)
                            return ProtectIfNecessary(ExtractDefault(thisExpression, resultForEmptyRef), thisExpression, protect, wizardFragment);
                    }
                }
            }

            // Inputs and actions that set found bypass all question handling and go straight to
            // defaulting.
            if (!found)
            {
                if (refQuestion == null)
                {
                    // A reference unknown to the design is either an error during formula
                    // resolution or left as literal text. A known reference that has no instance
                    // uses the default.
                    if (FindQuestionModelByRef(questionRef, wizardFragment) == null)
                    {
                        // In formula mode the error is recorded, which makes ResolveFormula return
                        // the formula text unchanged; value is still null at this point.
                        if (forFormulaResolution)
                        {
                            ErrorDescription = string.Format(Resources.Strings.ReferenceError_CannotFindQuestion, questionRef);
                            return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                        }

                        // Text mode returns the caller's raw expression, including any Protect
                        // prefix, wrapped in a span when protect is set.
                        return ProtectIfNecessary(expression, thisExpression, protect, wizardFragment);
                    }
                    else
                        return ProtectIfNecessary(ExtractDefault(thisExpression, resultForEmptyRef), thisExpression, protect, wizardFragment);
                }

                // These question types are pushed onto the reference stack for the whole lookup
                // and popped in the matching switch at the end. The two case lists must stay
                // identical.
                switch (refQuestion.QuestionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.Variable:
                    case QuestionType.QuestionTypeEnum.Custom:
                    case QuestionType.QuestionTypeEnum.Numeric:
                    case QuestionType.QuestionTypeEnum.AutoLogic:
                    case QuestionType.QuestionTypeEnum.Barcode:
                    case QuestionType.QuestionTypeEnum.RichText:
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                        // A question already on the stack is being evaluated further up the chain,
                        // so reading it again would recurse. The error text lists the chain when
                        // troubleshooting is on.
                        if (wizardFragment.ReferenceCallStack.Contains(refQuestion))
                        {
                            ErrorDescription = CircularReferenceError(wizardFragment, expression);
                            return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                            
                        }
                        else
                        {
                            // Pushed before any value is read. The second switch after the value
                            // switch pops it, so every non-returning path stays balanced.
                            wizardFragment.ReferenceCallStack.Push(refQuestion);
                        }
                        break;
                }

                // For ordinary references the answer part is read from the normalised expression.
                // A fragment output keeps the answerRef that its route supplied.
                if (outputFragment == null)
                {
                    answerRef = ExtractAnswerRef(thisExpression);
                }

                // Resolves a reference to a sibling column or answer while evaluating one data row
                // of the current data-source question.
                if (currentAnswer != null && refQuestion.ID == currentAnswer.Question.ID && currentDataRow != null)
                {
                    // The reference may name a formula answer of the same question, which is
                    // evaluated for this row, or a raw column, which is read from the row
                    // directly.
                    refAnswer = FindAnswerByRef(answerRef, refQuestion);

                    // A self-reference is treated as a plain column read, not a recursive answer
                    // evaluation.
                    if (refAnswer == currentAnswer)
                        refAnswer = null;

                    if (refAnswer != null)
                    {
                        // The sibling answer is guarded like any other. If it is already being
                        // evaluated, the error is recorded and the unset value returned.
                        if (wizardFragment.ReferenceCallStack.Contains(refAnswer))
                        {
                            ErrorDescription = CircularReferenceError(wizardFragment, expression);
                            return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                        }
                        else
                        {
                            wizardFragment.ReferenceCallStack.Push(refAnswer);
                        }
                    }

                    // Aggregation joins the value of every data row with '|'. For example, three
                    // rows "a","b","c" give "a|b|c". Null outputs leave empty slots.
                    if (aggregation)
                    {
                        // Values are gathered from every result of this data row and joined with
                        // '|'.
                        StringBuilder answers = new StringBuilder();
                        foreach (var row in currentDataRow.DataResults)
                        {
                            if (refAnswer != null)
                            {
                                Object output = ((DatasourceAnswer)refAnswer).OutputValue(row, false);
                                if (output != null)
                                    answers.Append(output.ToString());
                            }
                            else
                            {
                                // Without a formula answer, the column is read by name from each
                                // result row.
                                answers.Append(row[answerRef].ToString());
                            }

                            // A separator follows every row, including rows with no output, so the
                            // positions in the joined text line up with the rows.
                            answers.Append('|');
                        }

                        // Removes the trailing separator. An empty result stays empty.
                        if (answers.Length > 0)
                            answers.Length--;

                        value = answers.ToString();
                    }
                    else
                    {
                        if (refAnswer != null)
                        {
                            // The formula answer's output for this data row only, with an empty
                            // string in place of null.
                            value = ((DatasourceAnswer)refAnswer).OutputValue(currentDataRow, false);
                            if (value == null)
                                value = "";
                        }
                        else if (answerRef.EqualsIgnoreCase("rowcount"))
                        {
                            // Counts the data results of this row set; four results give 4.
                            value = currentDataRow.DataResults.Count;
                        }
                        else if (answerRef.EqualsIgnoreCase("rownumber"))
                        {
                            // Index is zero-based, so the first data row reports 1 and the fourth
                            // reports 4.
                            value = currentDataRow.Index + 1;
                        }
                        else
                        {
                            try
                            {
                                // Reads the named column from this data row. A failure records
                                // ErrorDescription and leaves value null, which is defaulted at
                                // the end.
                                value = currentDataRow[answerRef];
                            }
                            catch (Exception ex)
                            {
                                ErrorDescription = string.Format(Resources.Strings.ReferenceError_Generic, expression.Trim(new char[] { '[', ']' }));
                                // With FullMessages on, the exception text is appended directly
                                // after the generic reference message.
                                if (wizardFragment.WizardSession.Troubleshooting.FullMessages)
                                    ErrorDescription += ex.Message;
                            }
                        }
                    }

                    // Only the sibling-answer path pushed onto the stack, so the pop is
                    // conditional to keep the stack balanced.
                    if (refAnswer != null)
                        wizardFragment.ReferenceCallStack.Pop();
                }
                else
                {
                    // Reads the value according to the question type. Each case either sets value
                    // and breaks, or returns early. A break inside a per-row branch skips the
                    // single-value read that follows it.
                    switch (refQuestion.QuestionModel.QuestionTypeID)
                    {
                        case QuestionType.QuestionTypeEnum.Variable:
                        case QuestionType.QuestionTypeEnum.Custom:
                        case QuestionType.QuestionTypeEnum.AddressPrompt:
                        case QuestionType.QuestionTypeEnum.Geolocation:
                            // Variable, custom, address and geolocation questions are all read
                            // through one named answer.
                            refAnswer = FindAnswerByRef(answerRef, refQuestion);

                            if (refAnswer == null)
                            {
                                // Of these four types only Variable and Custom were pushed by the
                                // first switch, so only they are popped before this early return.
                                if (refQuestion.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable || refQuestion.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom)
                                    wizardFragment.ReferenceCallStack.Pop();

                                if (forFormulaResolution)
                                {
                                    ErrorDescription = string.Format(Resources.Strings.ReferenceError_CannotFindAnswer, expression.Trim(new char[] { '[', ']' }));
                                    // In formulas a missing answer is an error. In plain text the
                                    // whole expression, including any Protect prefix, stays
                                    // visible.
                                    return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                                }
                                else
                                {
                                    return ProtectIfNecessary(expression, thisExpression, protect, wizardFragment);
                                }
                            }

                            // If this answer is already on the evaluation stack, the reference
                            // would recurse forever. It is reported instead.
                            if (wizardFragment.ReferenceCallStack.Contains(refAnswer))
                            {
                                ErrorDescription = CircularReferenceError(wizardFragment, expression);
                                // The answer has not been pushed yet, and the question was pushed
                                // only for Variable and Custom, so only that push is undone.
                                if (refQuestion.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Variable || refQuestion.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom)
                                    wizardFragment.ReferenceCallStack.Pop();
                                return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                            }
                            else
                            {
                                // The answer joins the question on the stack, so formulas it
                                // evaluates can detect a loop back to this answer.
                                wizardFragment.ReferenceCallStack.Push(refAnswer);
                            }

                            // Every path after the push pops in finally, including the early break
                            // out of the repeated branch.
                            try
                            {
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                                {
                                    // Values are collected across rows when there is no row
                                    // context, when the question lives in a child repeat of the
                                    // current row, or when aggregating. Otherwise, only the answer
                                    // in the current row is used. The '|' is non-short-circuit, so
                                    // aggregation is always evaluated.
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        // ForEachPathPartial calls the callback for each row it
                                        // visits under the question's repeat, starting from
                                        // referenceState; each visited row holds its own copy of
                                        // the question.
                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                Question thisQuestion;
                                                Answer tempAnswer = null;

                                                // Rows belonging to another fragment instance need
                                                // the question to be looked up again through that
                                                // instance of the named fragment.
                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    // A row of another fragment instance holds a
                                                    // different question object, so it is found again
                                                    // through the named fragment on the recorded page.
                                                    thisQuestion = wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);

                                                    if (thisQuestion != null)
                                                        tempAnswer = thisQuestion.FindAnswer(refAnswer.AnswerGuid);
                                                }
                                                else
                                                {
                                                    // Within the same fragment, the row's own copy of
                                                    // the question is found by guid.
                                                    thisQuestion = (Question)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                    tempAnswer = thisQuestion.Answers.FindAnswer(refAnswer.AnswerGuid);
                                                }

                                                // AppendAnswerOutputValue dereferences tempAnswer,
                                                // so each row must hold the answer.
                                                this.AppendAnswerOutputValue(stringResult, tempAnswer);
                                            }
                                        );

                                        // Each row appended a trailing '|', so the last one is
                                        // removed once; for example "x|y|" becomes "x|y".
                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();

                                        // Leaves the switch from inside try. The finally block
                                        // still pops the answer, and the second switch pops the
                                        // question.
                                        break;
                                    }
                                }
                                // The non-repeated case, or a row context that selects one row:
                                // the answer's output, formatted when formatExpression is true.
                                value = refAnswer.OutputValue(formatExpression);

                                // A nested circular reference comes back as the error text. It is
                                // copied into ErrorDescription so that formula resolution stops.
                                if (value is string && value.ToString() == Resources.Strings.CircularReferenceError)
                                    ErrorDescription = Resources.Strings.CircularReferenceError;
                            }
                            finally
                            {
                                wizardFragment.ReferenceCallStack.Pop();
                            }

                            break;
                        case QuestionType.QuestionTypeEnum.Datasource:
                            // Per-row data sources return all selected rows joined. This is
                            // skipped while the question is the active repeat source, is in its
                            // default repeat, or is resolving its own per-row formula, which would
                            // otherwise recurse.
                            if (refQuestion.QuestionModel.SelectionType == SelectionType.Multiple 
                                && wizardFragment.WizardSession.RepeatSource != refQuestion 
                                && !((DatasourceQuestion)refQuestion).IsRepeatDefault(referenceState)
                                && !((DatasourceQuestion)refQuestion).IsResolvingPerRowFormula)
                            {
                                // The same row-collection rule as for variable answers decides
                                // between one joined list and a single read.
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                                {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                DatasourceQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (DatasourceQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (DatasourceQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                }

                                                // Each row contributes its own '|'-joined list, so
                                                // row separators and value separators are the same
                                                // character. For example, rows "a|b" and "c" give
                                                // "a|b|c".
                                                stringResult.Append(GetMultiRowDataSourceValues(thisQuestion, answerRef, thisExpression));
                                                stringResult.Append('|');
                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;


                                        value = stringResult.ToString();
                                        break;
                                    }
                                }
                                // Outside a repeat, or with a row context, only this question's
                                // own rows are joined.
                                value = GetMultiRowDataSourceValues((DatasourceQuestion)refQuestion, answerRef, thisExpression);
                                break;
                            }

                            // rowcount on a single-selection data source is the source's row
                            // count. In a repeat without a row context, it is one count per row,
                            // for example "3|0|5".
                            if (answerRef.EqualsIgnoreCase("rowcount"))
                            {
                                // The same repeat rule applies to row counts, giving one count per
                                // visited row.
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                                {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                DatasourceQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (DatasourceQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (DatasourceQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                }

                                                    // RowCount(true) is taken from each row's copy of
                                                    // the data source.
                                                    stringResult.Append(thisQuestion.DataSource.RowCount(true).ToString());
                                                    stringResult.Append('|');
                                                

                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();
                                        break;
                                    }
                                    
                                }
                                // Single case: the row count of this data source.
                                value = ((DatasourceQuestion)refQuestion).DataSource.RowCount(true);
                                break;
                            }

                            // A single-selection data source, or a multiple one excluded above.
                            // The reference is now a column, a formula answer or rownumber.
                            DatasourceQuestion thisQuestion2 = (DatasourceQuestion)refQuestion;
                            bool questionNotFound = false;
                            // Columns are tried before formula answers, so a column wins over an
                            // answer with the same name.
                            int colIndex = FindDataColByRef(thisQuestion2, answerRef, ref questionNotFound);

                            // A column matched and the source reported columns, so the column
                            // value is read.
                            if (colIndex > -1 && !questionNotFound)
                            {
                                if (WizardFragment.IsRepeatedObject(thisQuestion2.LayoutRepeatParent))
                                {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(thisQuestion2.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        thisQuestion2.LayoutRepeatParent.ForEachPathPartial(referenceState, thisQuestion2.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                DatasourceQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (DatasourceQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (DatasourceQuestion)currentRow.FindChildObject(thisQuestion2.QuestionGuid);
                                                }


                                                // The column value is read with referenceState, not
                                                // currentRow, for every row.
                                                stringResult.Append(thisQuestion.DataSource.ColumnValue(referenceState, colIndex).ToString());
                                                // Separator after each row, removed once after the
                                                // loop.
                                                stringResult.Append('|');

                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();
                                        break;
                                    }
                                }

                                // Single read of the column at this index for the reference row.
                                value = thisQuestion2.DataSource.ColumnValue(referenceState, colIndex);
                                break;
                            }

                            // Not a column, so the name may still be a formula answer of this data
                            // source.
                            refAnswer = FindAnswerByRef(answerRef, refQuestion);

                            // An empty column set means the data was not loaded. Only formula
                            // answers can still produce a value, and other references return 0 or
                            // the default.
                            if (questionNotFound)
                            {
                                if (refAnswer == null || !refAnswer.AnswerModel.DataField.EqualsIgnoreCase("[formula]"))
                                {
                                    // Question not found and column not set to formula - return no result
                                    if (answerRef.EqualsIgnoreCase("rowcount"))
                                    {
                                        return ProtectIfNecessary(0, thisExpression, protect, wizardFragment);
                                    }
                                    else
                                    {
                                        return ProtectIfNecessary(ExtractDefault(thisExpression, resultForEmptyRef), thisExpression, protect, wizardFragment);
                                    }
                                }
                            }

                            // A formula answer is read per row or once, by the same rule as
                            // columns.
                            if (refAnswer != null)
                            {
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                                {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder result = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                Question q;
                                                Answer a = null;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    q = wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);

                                                    if (q != null)
                                                        a = q.FindAnswer(refAnswer.AnswerGuid);
                                                }
                                                else
                                                {
                                                    q = (Question)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                    a = q.Answers.FindAnswer(refAnswer.AnswerGuid);
                                                }

                                                // Each row's answer output, unformatted and read for
                                                // referenceState, joined with '|'.
                                                result.Append(a.OutputValue(referenceState, false).ToString());
                                                result.Append('|');
                                            }
                                        );

                                        if (result.Length > 0)
                                            result.Length--;

                                        value = result.ToString();
                                        break;
                                    }
                                    
                                }
                                // Single read for the reference row, formatted when
                                // formatExpression is true.
                                value = refAnswer.OutputValue(referenceState, formatExpression);
                                break;
                            }
                            else if (answerRef.EqualsIgnoreCase("rowcount"))
                            {
                                value = thisQuestion2.DataSource.RowCount(true);
                                break;
                            }
                            else if (answerRef.EqualsIgnoreCase("rownumber"))
                            {
                                // rownumber is taken from the data source's "[rownumber]" column
                                // value.
                                value = thisQuestion2.DataSource.ColumnValue("[rownumber]");
                                break;
                            }

                            // Neither a column, an answer nor a row keyword matched this name.
                            if (forFormulaResolution)
                            {
                                ErrorDescription = string.Format(Resources.Strings.ReferenceError_Generic, expression.Trim(new char[] { '[', ']' }));
                                break;
                            }
                            else
                            {
                                // Outside formulas, an unresolved column reference stays in the
                                // text without the Protect prefix.
                                value = thisExpression;
                                break;
                            }
                        case QuestionType.QuestionTypeEnum.ContentLibrary:
                            // Upload references support filename, filesize, hex and base64.
                            // Text-restricted uploads return their text value for other
                            // references.
                            if (answerRef.EqualsIgnoreCase("filename"))
                            {
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                                {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                ContentLibraryQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                }

                                                // An empty file name still adds a separator, so row
                                                // positions stay aligned.
                                                if (string.IsNullOrEmpty(thisQuestion.UploadedFileName))
                                                {
                                                    stringResult.Append('|');
                                                    return;
                                                }

                                                stringResult.Append(thisQuestion.UploadedFileName);
                                                stringResult.Append('|');
                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();
                                        break;
                                    }
                                }

                                // A single upload's file name, with null turned into an empty
                                // string so the default is applied at the end.
                                value = ((ContentLibraryQuestion)refQuestion).UploadedFileName;

                                if (value == null)
                                    value = string.Empty;

                                break;
                            }
                            else if (answerRef.EqualsIgnoreCase("filesize"))
                            {
                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent)) {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                ContentLibraryQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                }

                                                // Each row's FileSize is appended as it stands,
                                                // followed by a separator.
                                                stringResult.Append(thisQuestion.FileSize);
                                                stringResult.Append('|');
                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();
                                        break;
                                    }
                                }

                                // The single upload's file size.
                                value = ((ContentLibraryQuestion)refQuestion).FileSize;
                                break;
                            }
                            else
                            {
                                // Flags for the two encoded forms. Any other suffix leaves both
                                // false and falls to the text check below.
                                bool exportHex = answerRef.EqualsIgnoreCase("hex");
                                bool exportBase64 = answerRef.EqualsIgnoreCase("base64");

                                if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent)) {
                                    if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                    {
                                        StringBuilder stringResult = new StringBuilder();

                                        refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                            {
                                                ContentLibraryQuestion thisQuestion;

                                                if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                                }
                                                else
                                                {
                                                    thisQuestion = (ContentLibraryQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                                }

                                                // For text-only uploads the text value is used
                                                // whatever the format suffix.
                                                if (((Design.ContentLibraryQuestion)refQuestion.QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
                                                {
                                                    stringResult.Append(thisQuestion.Value);
                                                    stringResult.Append("|");
                                                    return;
                                                }

                                                // A row without uploaded content keeps an empty slot
                                                // so positions still match the rows.
                                                if (!thisQuestion.HasContentData())
                                                {
                                                    stringResult.Append('|');
                                                    return;
                                                }

                                                // The row's raw bytes are base64-encoded.
                                                if (exportBase64)
                                                {
                                                    stringResult.Append(Convert.ToBase64String((byte[])thisQuestion.ContentData));
                                                    stringResult.Append('|');
                                                    return;
                                                }

                                                // Hex is tried last. When the suffix is neither
                                                // form, a row with content appends nothing, not even
                                                // a separator.
                                                if (exportHex)
                                                {
                                                    stringResult.Append(Functions.ToHex((byte[])thisQuestion.ContentData));
                                                    stringResult.Append('|');
                                                    return;
                                                }
                                            }
                                        );

                                        if (stringResult.Length > 0)
                                            stringResult.Length--;

                                        value = stringResult.ToString();
                                        break;
                                    }
                                }

                                // A missing upload gives an empty string instead of null. Non-text
                                // uploads with another suffix fall through with a null value,
                                // which becomes the default.
                                if (exportBase64 || exportHex)
                                {
                                    // ContentData is read as a byte array.
                                    byte[] contentData = (byte[])((ContentLibraryQuestion)refQuestion).ContentData;

                                    if (contentData == null)
                                    {
                                        value = "";
                                        break;
                                    }

                                    if (exportBase64)
                                    {
                                        value = Convert.ToBase64String(contentData);
                                        break;
                                    }

                                    if (exportHex)
                                    {
                                        value = Functions.ToHex(contentData);
                                        break;
                                    }
                                }
                                // A text-only upload with no encoding suffix returns its text
                                // value.
                                if (((Design.ContentLibraryQuestion)refQuestion.QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
                                {
                                    value = refQuestion.Value;
                                    break;
                                }
                            }
                            // The remaining combinations leave value null, so the final default
                            // applies.
                            break;
                        case QuestionType.QuestionTypeEnum.UserPrompt:
                        case QuestionType.QuestionTypeEnum.Numeric:
                        case QuestionType.QuestionTypeEnum.Barcode:
                        case QuestionType.QuestionTypeEnum.RichText:
                            // Repeated single-answer questions give one value per row under the
                            // usual row-collection rule.
                            if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                            {
                                if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                {
                                    StringBuilder stringResult = new StringBuilder();

                                    refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                        {
                                            Question thisQuestion;

                                            if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                            {
                                                thisQuestion = wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                            }
                                            else
                                            {
                                                thisQuestion = (Question)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                            }

                                            // These types expose a single answer whose output is
                                            // the chosen value. Answers[0] assumes at least one
                                            // answer exists.
                                            stringResult.Append(thisQuestion.Answers[0].OutputValue(false).ToString());
                                            stringResult.Append('|');
                                        }
                                    );

                                    if (stringResult.Length > 0)
                                        stringResult.Length--;

                                    value = stringResult.ToString();
                                    break;
                                }
                            }

                            // Answers[0] is the single answer that carries the value of these
                            // types.
                            value = refQuestion.Answers[0].OutputValue(formatExpression);
                            break;
                        case QuestionType.QuestionTypeEnum.SimpleLogic:
                            // A simple-logic reference names one checkbox item of the question.
                            refAnswer = FindAnswerByRef(answerRef, refQuestion);

                            // A missing item records the error in both text and formula mode, and
                            // value stays null.
                            if (refAnswer == null)
                            {
                                ErrorDescription = string.Format(Resources.Strings.ReferenceError_CannotFindAnswer, expression.Trim(new char[] { '[', ']' }));
                                break;
                            }

                            // The item is guarded like other answers against being evaluated while
                            // already on the stack.
                            if (wizardFragment.ReferenceCallStack.Contains(refAnswer))
                            {
                                ErrorDescription = CircularReferenceError(wizardFragment, expression);
                                return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
                            }
                            else
                            {
                                wizardFragment.ReferenceCallStack.Push(refAnswer);
                            }

                            try
                            {
                                // A checkbox list item reads as "1" when ticked and "0" otherwise.
                                value = refAnswer.Selected ? "1" : "0";
                            }
                            finally
                            {
                                wizardFragment.ReferenceCallStack.Pop();
                            }

                            break;
                        case QuestionType.QuestionTypeEnum.Ink:
                            // The suffix comparisons ignore case, so "[q4.BASE64]" counts as
                            // base64.
                            bool exportInkHex = answerRef.EqualsIgnoreCase("hex");
                            bool exportInkBase64 = answerRef.EqualsIgnoreCase("base64");

                            // Signatures only resolve as hex or base64. Any other suffix yields
                            // null, which then becomes the default.
                            if (!exportInkHex && !exportInkBase64)
                            {
                                value = null;
                                break;
                            }

                             if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                            {
                                if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                {
                                    StringBuilder stringResult = new StringBuilder();

                                    refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                        {
                                            InkQuestion thisQuestion;

                                            if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                            {
                                                thisQuestion = (InkQuestion)wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                            }
                                            else
                                            {
                                                thisQuestion = (InkQuestion)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                            }

                                            // FlattenedImage supplies each row's signature bytes;
                                            // null means nothing was signed.
                                            byte[] data = thisQuestion.FlattenedImage;

                                            if (data == null)
                                            {
                                                stringResult.Append('|');
                                                return;
                                            }

                                            if (exportInkBase64)
                                            {
                                                stringResult.Append(Convert.ToBase64String(data));
                                                stringResult.Append('|');
                                                return;
                                            }

                                            if (exportInkHex)
                                            {
                                                stringResult.Append(Functions.ToHex(data));
                                                stringResult.Append('|');
                                                return;
                                            }
                                        }
                                    );

                                    if (stringResult.Length > 0)
                                        stringResult.Length--;

                                    value = stringResult.ToString();
                                    break;
                                }
                            }

                            // An empty signature yields an empty string.
                            byte[] imageData = ((InkQuestion)refQuestion).FlattenedImage;

                            if (imageData == null)
                            {
                                value = "";
                                break;
                            }

                            // Base64 is checked before hex; exactly one of the two flags is true
                            // at this point.
                            if (exportInkBase64)
                            {
                                value = Convert.ToBase64String(imageData);
                                break;
                            }

                            if (exportInkHex)
                            {
                                value = Functions.ToHex(imageData);
                                break;
                            }
                            
                            break;
                        case QuestionType.QuestionTypeEnum.RunActionButton:
                            RunActionButtonQuestion buttonQuestion = (RunActionButtonQuestion)refQuestion;
                            // Skips the "[", the leading character before the question ref, the
                            // ref and the dot. For example, "[q7.Run.Out]" with questionRef "7"
                            // gives "[Run.Out]".
                            string remainingExpression = "[" + thisExpression.Substring(2 + questionRef.Length + 1);
                            // actionRef is the action name inside the button, such as "Run" in
                            // "[Run.Out]".
                            string actionRef = ExtractActionRef(remainingExpression);

                            if (actionRef.EqualsIgnoreCase("result"))
                            {
                                // The action result is returned directly, so it gets no default
                                // handling and no Protect wrapping.
                                return buttonQuestion.ActionResult.ToString();                                
                            }

                            // Any other output goes through ActionRefResult with the shortened
                            // expression, which handles repeated buttons.
                            value = ActionRefResult(buttonQuestion, remainingExpression, actionRef, wizardFragment, referenceState, currentAction, aggregation);
                            break;
                        default:
                            // Logic and other remaining types read tag values, once per row when
                            // repeated.
                            if (WizardFragment.IsRepeatedObject(refQuestion.LayoutRepeatParent))
                            {
                                if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(refQuestion.LayoutRepeatParent.RepeatRows)) | aggregation)
                                {
                                    StringBuilder stringResult = new StringBuilder();

                                    refQuestion.LayoutRepeatParent.ForEachPathPartial(referenceState, refQuestion.LayoutRepeatParent, aggregation, (currentRow) =>
                                        {
                                            Question thisQuestion;

                                            if (outputFragment != null && currentRow.RepeatRows.AssociatedQANode.WizardFragment.InstanceId != outputFragment.InstanceId)
                                            {
                                                thisQuestion = wizardFragment.FindFragmentOnPage(outputFragmentName, outputFragmentPage, currentRow).FindQuestion(refQuestion.QuestionGuid);
                                            }
                                            else
                                            {
                                                thisQuestion = (Question)currentRow.FindChildObject(refQuestion.QuestionGuid);
                                            }

                                            // The default case reads logic tag values. For a bare
                                            // numeric reference, the selected tags are combined.
                                            stringResult.Append(GetTagValue(foundSelected, thisQuestion, answerRef));
                                            stringResult.Append('|');
                                        }
                                    );

                                    if (stringResult.Length > 0)
                                        stringResult.Length--;

                                    value = stringResult.ToString();
                                    break;
                                }

                            }

                            // A single question's tag value, or null when no answer matches, which
                            // becomes the default.
                            value = GetTagValue(foundSelected, refQuestion, answerRef);
                            break;
                    }
                }

                // Pops the question pushed by the first switch; the case list must match that
                // switch exactly.
                switch (refQuestion.QuestionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.Variable:
                    case QuestionType.QuestionTypeEnum.Custom:
                    case QuestionType.QuestionTypeEnum.Numeric:
                    case QuestionType.QuestionTypeEnum.AutoLogic:
                    case QuestionType.QuestionTypeEnum.Barcode:
                    case QuestionType.QuestionTypeEnum.RichText:
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                        wizardFragment.ReferenceCallStack.Pop();
                        break;
                }
            }

            // Null, empty and [SkipWithoutValue] results all become the expression's "|default",
            // or else resultForEmptyRef. A non-string value such as 0 is kept.
            if (value == null || value is string && (string.IsNullOrEmpty(value.ToString()) || value.ToString() == "[SkipWithoutValue]"))
            {
                // The default comes from the "|…" part of the normalised expression; for example
                // "[q1.Name|n/a]" gives "n/a".
                value = ExtractDefault(thisExpression, resultForEmptyRef);
            }

            // Wraps the final value when protect is set, using the normalised expression as the
            // reference.
            return ProtectIfNecessary(value, thisExpression, protect, wizardFragment);
        }

        /// <summary>
        /// Wraps the value in a non-editable span that carries the reference, so editors can show
        /// it without letting it be changed. Fragments other than the session prefix their instance
        /// id.
        /// </summary>
        private object ProtectIfNecessary(object value, string expression, bool protect, WizardFragment currentFragment)
        {
            if (protect)
            {
                string fragmentInstanceId = "";
                // The session's own references carry no instance prefix, while embedded fragments
                // prefix their InstanceId.
                if (currentFragment.WizardSession != currentFragment)
                    fragmentInstanceId = currentFragment.InstanceId.ToString();

                // The expression is HTML-encoded, but the value is inserted as is.
                return "<span class=\"mceNonEditable\" data-qref=\"" + fragmentInstanceId + Functions.HtmlEncode(expression) + "\">" + value + "</span>";
            }

            return value;
        }

        /// <summary>
        /// Depth-first search of nested child actions. It stops at the first match or the first
        /// non-empty result.
        /// </summary>
        private string FindActionReferenceInChildren(WizardFragment wizardFragment, Action child, string actionRef, string expression, Action currentAction, out bool found)
        {
            found = false;

            // The child itself is tested before its descendants.
            var actionReference = DetermineActionReference(wizardFragment, child, actionRef, expression, currentAction, out found);
            if (found) return actionReference;
                // Depth-first: each nested child and all of its descendants are searched before
                // the next sibling.
                foreach (Action nestedChild in child.Children)
                    {
                        var nestedActionReference = FindActionReferenceInChildren(wizardFragment, nestedChild, actionRef, expression, currentAction, out found);
                        // '|' evaluates both sides; the first non-empty value or set found flag
                        // ends the search.
                        if (nestedActionReference != string.Empty | found) return nestedActionReference;
                    }                        
            // Nothing matched in this subtree, so found is left as the last recursive call set it.
            return string.Empty;
        }

        /// <summary>
        /// Combines the tag values of the chosen answers. Numeric tags are summed, and other tags
        /// are joined with '|'. For example, tags "2","3" give "5", and "a","b" give "a|b".
        /// </summary>
        internal static string GetTagValue(bool foundSelected, Question refQuestion, string answerRef)
        {
            var returnValue = "";
            List<Answer> foundAnswers;

            // Selected mode combines every selected answer; otherwise only the named answer is
            // used.
            if (foundSelected)
            {
                foundAnswers = refQuestion.FindSelectedAnswers();
            }
            else
            {
                // The named answer may be null, which the check below turns into a null result.
                var answer = FindAnswerByRef(answerRef, refQuestion);
                var list = new List<Answer>(1);
                list.Add(answer);
                foundAnswers = list;
            }

            // Returns null when no answer matches, so the caller applies the default.
            if (foundAnswers == null
                || foundAnswers.Count == 0
                || (foundAnswers.Count == 1 && foundAnswers[0] == null))
            {
                return null;
            }

            foreach (Answer chosenAnswer in foundAnswers)
            {
                // Only logic answers contribute. If none do, the result is "" and the caller
                // applies the default.
                if (chosenAnswer is LogicAnswer)
                {
                    // Tags are trimmed before the numeric test, so " 2 " counts as numeric.
                    var currentVal = ((Design.LogicAnswer)chosenAnswer.AnswerModel).TagValue.Trim();

                    // A numeric tag after a non-numeric result is appended. For example, "a","2"
                    // gives "a|2".
                    if (Functions.IsNumeric(currentVal) && Functions.IsNumeric(returnValue))
                    {
                        // The sum is computed in single precision and written back as text, so
                        // tags "2" and "3" give "5".
                        returnValue = Convert.ToString(Convert.ToSingle(returnValue) + Convert.ToSingle(currentVal));
                    }
                    else if (string.IsNullOrEmpty(returnValue))
                    {
                        returnValue = currentVal;
                    }
                    else
                    {
                        returnValue = returnValue + "|" + currentVal;
                    }
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Returns every output row of a data-source column or answer, joined with '|'. It returns
        /// null, with ErrorDescription set, when neither a column nor an answer matches.
        /// </summary>
        private string GetMultiRowDataSourceValues(DatasourceQuestion refQuestion, string answerRef, string expression)
        {
            string value = null;

            // rowcount returns the row count as text without any column lookup.
            if (answerRef.EqualsIgnoreCase("rowcount"))
            {
                value = refQuestion.DataSource.RowCount(true).ToString();
            }
            else
            {
                bool questionNotFound = false;
                // Columns are tried first; questionNotFound reports an empty column list rather
                // than a missing name.
                int colIndex = FindDataColByRef(refQuestion, answerRef, ref questionNotFound);

                // Empty column metadata means the data is not loaded, so the default is used
                // instead of an error.
                if (questionNotFound)
                {
                    // Question not found - return no result
                    return answerRef.EqualsIgnoreCase("rowcount") ? "0" : ExtractDefault(expression, "");
                }
                else if (colIndex > -1)
                {
                    StringBuilder stringResult = new StringBuilder();

                    // OutputValues gives one value per output row. Nulls leave empty slots so
                    // positions match the rows.
                    foreach (object columnValue in refQuestion.OutputValues(answerRef, true))
                    {
                        if (columnValue != null)
                            stringResult.Append(columnValue.ToString());
                        stringResult.Append('|');
                    }

                    if (stringResult.Length > 0)
                        stringResult.Length--;

                    value = stringResult.ToString();
                }
                else
                {
                    // Not a column, so the name may be a formula answer of this data source.
                    var answerFromDataSource = (DatasourceAnswer)FindAnswerByRef(answerRef, refQuestion);

                    if (answerFromDataSource != null)
                    {
                        StringBuilder stringResult = new StringBuilder();

                        // Each output row's value of that answer, joined in the same way as column
                        // values.
                        foreach (object output in answerFromDataSource.OutputValues(false))
                        {
                            if (output != null)
                                stringResult.Append(output.ToString());
                            stringResult.Append('|');
                        }

                        if (stringResult.Length > 0)
                            stringResult.Length--;

                        value = stringResult.ToString();
                    }
                    else
                    {
                        // Neither a column nor an answer matched; value stays null and the error
                        // is recorded.
                        ErrorDescription = string.Format(Resources.Strings.ReferenceError_CannotFindAnswer, expression.Trim(new char[] { '[', ']' }));
                    }
                }
            }

            return value;
        }

        /// <summary>
        /// Resolves an output of an action owned by a run-action button. It gives one value per row
        /// when the button repeats, and uses repeated results when the named action has its own
        /// repeater.
        /// </summary>
        private string ActionRefResult(RunActionButtonQuestion rabq, string expression, string actionRef, WizardFragment wizardFragment, RepeatRow referenceState, Action currentAction, bool aggregation)
        {
            bool hasRefRepeater = false;
            // The button's actions, with nested children flattened into one list used by every
            // lookup below.
            var flatActions = rabq.AllActions(rabq.Actions);

            foreach (var action in flatActions)
            {
                // Only a top-level name match counts as repeated, and the check uses the flattened
                // action list.
                if (action.ActionModel.Name.Equals(actionRef, StringComparison.OrdinalIgnoreCase) 
                    && action.Repeater != null)
                {
                    hasRefRepeater = true;
                    break;
                }
            }
            
            // A repeated button yields one value per row when there is no row context, when the
            // row has a child repeat, or when aggregating.
            if (WizardFragment.IsRepeatedObject(rabq.LayoutRepeatParent))
            {
                if (referenceState == null || (referenceState.RepeatRows.HasChildRepeatState(rabq.LayoutRepeatParent.RepeatRows)) | aggregation)
                {
                    StringBuilder stringResult = new StringBuilder();

                    rabq.LayoutRepeatParent.ForEachPathPartial(referenceState, rabq.LayoutRepeatParent, aggregation, (currentRow) =>
                        {
                            // Each row holds its own copy of the button, found by guid.
                            RunActionButtonQuestion thisQuestion = (RunActionButtonQuestion)currentRow.FindChildObject(rabq.QuestionGuid);

                            if (hasRefRepeater)
                            {
                                // A repeated action supplies its repeated results from this row's
                                // copy of the button.
                                AppendAnswerOutputValue(stringResult, RepeatedActionOutput(wizardFragment, actionRef, expression, thisQuestion.Actions));
                            }
                            else
                            {
                                bool foundInputOrAction;
                                // Otherwise the action's result or output is read from this row's
                                // copy.
                                Object value = FindInputOrAction(wizardFragment, thisQuestion.Actions, currentAction, actionRef, expression, out foundInputOrAction);

                                AppendAnswerOutputValue(stringResult, value);
                            }
                        }
                    );

                    if (stringResult.Length > 0)
                        stringResult.Length--;

                    return stringResult.ToString();
                }
            }

            // Without a repeated button, an action with its own repeater returns its repeated
            // results.
            if (hasRefRepeater)
            {
                return RepeatedActionOutput(wizardFragment, actionRef, expression, flatActions);
            }

            bool foundInputOrActionButton;
            // A plain lookup across the flattened list; a missing action gives "".
            var result = FindInputOrAction(wizardFragment, flatActions, currentAction, actionRef, expression, out foundInputOrActionButton);
            
            return result == null ? string.Empty : result.ToString();
        }

        /// <summary>
        /// Looks the question up in the given row first, then without a row. The unscoped match is
        /// dropped if the question's repeat is the same repeat as the current row or one of its
        /// ancestors. That stops a different row's copy being used.
        /// </summary>
        private static Question FindQuestionByRef(string refString, WizardFragment wizardFragment, Answer currentAnswer, RepeatRow state)
        {
            // The row-scoped lookup goes first, so a copy in the current row wins.
            Question refQuestion = wizardFragment.FindQuestion(refString, state, currentAnswer);

            if (refQuestion == null)
            {
                // Second attempt without a row.
                refQuestion = wizardFragment.FindQuestion(refString, null, currentAnswer);

                // Only a scoped call that found a repeated question needs the sibling-row check.
                if (state != null && refQuestion != null && refQuestion.LayoutRepeatParent != null)
                {
                    var rowStack = state.RepeatRows;
                    var parentRow = refQuestion.LayoutRepeatParent;

                    // Walks from the question's repeat up through its parents. If any of them is
                    // the current row's repeat, the match belongs to a sibling row and is
                    // discarded.
                    do
                    {
                        if (rowStack == parentRow.RepeatRows)
                        {
                            refQuestion = null;
                            break;
                        }

                        // Moves one level up; the loop ends when there is no parent repeat.
                        parentRow = parentRow.RepeatRows.ParentState;
                    } while (parentRow != null);   
                }
            }

            return refQuestion;
        }

        /// <summary>
        /// Design-level lookup by reference, with no guid or row. It separates a reference the
        /// design does not know from one that simply has no runtime instance.
        /// </summary>
        private static Design.Question FindQuestionModelByRef(string refString, WizardFragment wizardFragment)
        {
            return wizardFragment.WizardModel.FindQuestion(refString, Guid.Empty, null);
        }

        /// <summary>
        /// A numeric ref is tried as an answer id first, then as a case-insensitive answer name. An
        /// id that matches nothing falls back to the name lookup.
        /// </summary>
        public static Answer FindAnswerByRef(string answerRef, Question parentQuestion)
        {
            if (answerRef == null)
                return null;

            int qAnswerId;

            if (int.TryParse(answerRef, out qAnswerId))
            {
                Answer anAnswer = parentQuestion.Answers.FindAnswer(qAnswerId);

                if (anAnswer != null)
                    return anAnswer;
            }

            // Name matching returns the first answer in order whose name matches ignoring case.
            foreach (Answer a in parentQuestion.Answers)
            {
                if (a.AnswerModel.Name.EqualsIgnoreCase(answerRef))
                {
                    return a;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the text after the first '|' up to the closing bracket. For example,
        /// "[q1.Name|n/a]" gives "n/a". It returns the fallback when there is no '|' and no closing
        /// bracket, or when the default is empty and no closing bracket is present.
        /// </summary>
        private static string ExtractDefault(string refString, string fallbackDefault)
        {
            // The first '|' starts the default, so "[x|a|b]" gives "a|b".
            int defPos = refString.IndexOf('|');
            string result = string.Empty;

            if (defPos > -1)
            {
                // Trace: "[q1.Name|n/a]" has length 13 and '|' at 8, so the substring starts at 9
                // with length 13 - 8 - 2 = 3, giving "n/a".
                if (refString.EndsWith(']'))
                {
                    // With a closing bracket, an empty default such as "[x|]" returns "" and not
                    // the fallback.
                    return refString.Substring(defPos + 1, refString.Length - defPos - 2);
                }

                // Without a closing bracket, everything after '|' is the default, so "q1|x" gives
                // "x".
                result = refString.Substring(defPos + 1);
            }

            // With no '|' at all, result stays empty and the fallback is returned.
            if (string.IsNullOrEmpty(result))
                return fallbackDefault;

            return result;
        }

        /// <summary>
        /// Returns the zero-based index of the named column, or -1. The flag is set when the source
        /// reports no columns at all.
        /// </summary>
        private int FindDataColByRef(DatasourceQuestion thisQuestion, string answerRef, ref bool isRequiredFieldMissing)
        {
            int colIndex = -1;
            // GetData(false) supplies the column list of the data source.
            var actualDataCols = thisQuestion.DataSource.GetData(false).Columns;

            foreach (IDataColumn column in actualDataCols)
            {
                // Incremented before the comparison, so the first column has index 0.
                colIndex++;

                if (column.ColumnName.EqualsIgnoreCase(answerRef))
                    return colIndex;
            }

            // No columns at all, as opposed to columns without a matching name.
            if (actualDataCols.Count == 0)
            {
                isRequiredFieldMissing = true;
            }

            return -1;
        }

        /// <summary>
        /// Substitutes every reference with a calc-engine variable, then evaluates the formula. On
        /// a reference error it returns the original formula text, and on an exception it logs the
        /// error and returns the formula.
        /// </summary>
        public object ResolveFormula(string formulaString, WizardFragment wizardFragment, Answer currentAnswer,
            RepeatRow state, IDataRow currentDataRow = null, bool aggregation = false, bool protectAll = false)
        {
            string calcString;
            // A fresh engine per call holds only the variables of this formula.
            CalcEngine.CalcEngine ce = new CalcEngine.CalcEngine();
            Object value = null;

            try
            {
                // The session's time zone is given to the engine before any variable is added.
                ce.LocalTimezone = wizardFragment.WizardSession.LocalTimezone;
                // calcString starts as the formula and has each reference replaced by an engine
                // variable token.
                calcString = formulaString;
                foreach (string expression in ParseExpressions(formulaString))
                {
                    // The whole text must be resolved first. Each reference is replaced by a
                    // variable token so that text values cannot inject operators into the formula.
                    value = EvaluateExpression(expression, wizardFragment, currentAnswer, false, currentDataRow, state, true, "{NULL}", aggregation, null, null, protectAll);
                    // Formula mode: unknown references record ErrorDescription instead of staying
                    // as text, values are not formatted, and missing references come back as
                    // "{NULL}" only through the default.
                    if (string.IsNullOrEmpty(ErrorDescription))
                    {
                        // ContainsFunction on the partly substituted text decides whether a null
                        // reference is tolerated.
                        if (value != null || ce.ContainsFunction(calcString, false))
                        {
                            // A null reference is allowed only when the formula uses a function.
                            // The value is then zero.
                            if (value == null)
                                value = decimal.Zero;

                            // String values are sorted into numeric, date or text before they
                            // become variables.
                            string valueString = value as string;

                            if (valueString != null)
                            {
                                string valueAsString = valueString;
                                // Numeric strings skip the date and text handling and reach the
                                // generic AddVariable below.
                                if (!Functions.IsNumeric(valueAsString))
                                {
                                    if (Functions.IsDate(valueAsString))
                                    {
                                        // Five-character values with ':' at index 2, such as
                                        // "12:30", are kept as strings and not converted to dates.
                                        if (valueAsString.Length != 5 || valueAsString[2] != ':')
                                        {
                                            // A date string becomes a DateTime variable, and the
                                            // loop moves to the next reference.
                                            calcString = calcString.Replace(expression, ce.AddVariable(Convert.ToDateTime(value)));
                                            continue;
                                        }
                                    }

                                    // Any other non-numeric string becomes a string variable.
                                    calcString = calcString.Replace(expression, ce.AddVariableString(valueAsString));
                                    continue;
                                }
                            }

                            // Numbers, numeric strings and other objects go to the engine as they
                            // are.
                            calcString = calcString.Replace(expression, ce.AddVariable(value));
                        }
                        else
                        {
                            //Exit as the rule isn't valid -- attempting to use the new value without calcengine would lead to infinite loop
                            ErrorDescription = "@@RESULT INVALID@@";
                        }
                    }
                    else
                    {
                        //Exit as the rule isn't valid -- attempting to use the new value without calcengine would lead to infinite loop
                        return formulaString;
                    }
                }

                // The substituted formula is evaluated only when every reference succeeded.
                if (string.IsNullOrEmpty(ErrorDescription))
                {
                    // ErrorDescription is taken from the engine, so a formula error replaces any
                    // previous empty state.
                    value = ce.Evaluate(calcString.Trim(), true);
                    // The engine's error replaces ErrorDescription, so an empty engine error
                    // leaves the result valid.
                    ErrorDescription = ce.CalcError;
                }

                // If a null reference invalidated the last expression, value is null here and
                // ErrorDescription holds the marker text.
                return value;
            }
            catch
            {
                // Any exception adds an error message to the session, naming the question when an
                // answer's formula was being resolved.
                if (currentAnswer == null)
                    wizardFragment.WizardSession.AddMessage(new Message("Invalid formula", MessageLevel.Error));
                else
                    wizardFragment.WizardSession.AddMessage(new Message("Invalid formula (q" + currentAnswer.Question.ID + ": " + currentAnswer.Question.QuestionModel.Text + ")", MessageLevel.Error));

                return formulaString;
            }
        }

        /// <summary>
        /// A leading '=' marks a formula. If the formula fails, the error is cleared and the text
        /// is resolved by plain substitution with empty strings for missing references.
        /// </summary>
        private object CheckForAndResolveFormula(string checkString, WizardFragment wizardFragment, RepeatRow state, bool protectAll)
        {
            string result;

            // Only the first character decides; an empty string goes to Evaluate.
            if (!string.IsNullOrEmpty(checkString) && checkString[0] == '=')
            {
                // TrimStart removes every leading '=', so "==1+1" is resolved as "1+1".
                result = Convert.ToString(ResolveFormula(checkString.TrimStart(new char[] { '=' }), wizardFragment, null, state, null, false, protectAll));

                if (!string.IsNullOrEmpty(ErrorDescription))
                {
                    ErrorDescription = "";
                    // Reset is needed before falling back, otherwise the error would be reported
                    // to the caller.
                    result = Convert.ToString(Evaluate(checkString.TrimStart(new char[] { '=' }), wizardFragment, null, false, state, protectAll, ""));
                }
            }
            else
                result = Convert.ToString(Evaluate(checkString, wizardFragment, null, false, state, protectAll, ""));

            // Either the engine result as text or the text with references substituted.
            return result;
        }

        /// <summary>
        /// Walks the fragment's pages in order up to and including thisPage, wiring references to
        /// earlier pages. Each reference is dropped once it has been wired.
        /// </summary>
        internal static void WireAllParentReferences(string formula, WizardFragment wizardFragment, Page thisPage, RepeatRow layoutRepeatParent,
            ValueChangedEventHandler valueChangedHandler, RowsModifiedEventHandler rowsModifiedHandler, RowMovedEventHandler rowMovedHandler, object stopObject)
        {
            // Empty formulas have nothing to wire.
            if (string.IsNullOrEmpty(formula))
                return;

            // A mutable list; references are removed as soon as they are wired.
            var expresions = ParseExpressions(formula);

            if (expresions.Count == 0)
                return;

            // Pages are visited in fragment order.
            foreach (Page page in wizardFragment.Children)
            {
                // Iterates backwards so that RemoveAt does not skip elements.
                for (int i = expresions.Count - 1; i >= 0; i--)
                {
                    // Each page acts as the container, and cross-page references are allowed.
                    if (WireParentReference(expresions[i], thisPage, layoutRepeatParent, valueChangedHandler, 
                                rowsModifiedHandler, rowMovedHandler, page, false, stopObject, wizardFragment))
                    {
                        expresions.RemoveAt(i);

                        if (expresions.Count == 0)
                            return;
                    }
                }

                // Stops after thisPage; references still unwired at that point are left unwired.
                if (page == thisPage)
                    return;
            }
        }

        /// <summary>
        /// Wires every reference of the formula against one container, without removing any and
        /// ignoring each return value.
        /// </summary>
        internal static void WireParentReferences(string formula, Page currentPage, RepeatRow layoutRepeatParent,
            ValueChangedEventHandler valueChangedHandler, RowsModifiedEventHandler rowsModifiedHandler, 
            RowMovedEventHandler rowMovedHandler, object container, bool onlySamePageReferences, object stopObject, WizardFragment wizardFragment)
        {
            if (string.IsNullOrEmpty(formula))
                return;

            var expresions = ParseExpressions(formula);

            if (expresions.Count == 0)
                return;

            foreach (string exp in expresions)
            {
                WireParentReference(exp, currentPage, layoutRepeatParent, valueChangedHandler, rowsModifiedHandler, 
                    rowMovedHandler, container, onlySamePageReferences, stopObject, wizardFragment);
            }
        }


        /// <summary>
        /// Subscribes the handlers to the objects a single reference depends on. It returns true
        /// when at least one subscription, or a deliberate skip, was made.
        /// </summary>
        private static bool WireParentReference(string reference, Page currentPage, RepeatRow layoutRepeatParent,
            ValueChangedEventHandler valueChangedHandler, RowsModifiedEventHandler rowsModifiedHandler,
            RowMovedEventHandler rowMovedHandler, object container, bool onlySamePageReferences, object stopObject, WizardFragment wizardFragment)
        {
            RepeatRow containerRow = null;
            Page containerPage = null;
            string questionRef;
            bool wired = false;
            string thisReference = reference;
            // The row whose events get subscribed; it changes only when a Previous prefix moves it
            // back one row.
            RepeatRow wiredRow = layoutRepeatParent;

            if (reference.StartsWith("[Protect.", StringComparison.OrdinalIgnoreCase))
            {
                // The Protect prefix is stripped for parsing; the rest of the wiring uses
                // thisReference.
                thisReference = "[" + thisReference.Substring("Protect".Length + 2);
            }

            bool requiredFieldMissing;

            // A null container means the current page.
            if (container == null)
            {
                containerPage = currentPage;
            }
            else if (container is RepeatRow)
            {
                containerRow = (RepeatRow)container;

                // Previous is stripped only with a row container; with a page container it stays
                // in the reference.
                if (reference.StartsWith("[Previous.", StringComparison.OrdinalIgnoreCase))
                {
                    int index = containerRow.RepeatRows.IndexOf(containerRow);

                    if (index == 0)
                    {
                        // The first row has no previous row, so there is nothing to wire.
                        return false;
                    }

                    containerRow = containerRow.RepeatRows[index - 1];
                    // Events are wired against the previous row, because that is the row whose
                    // changes matter.
                    wiredRow = containerRow;
                    thisReference = "[" + thisReference.Substring("Previous".Length + 2);
                }
            }
            else
            {
                containerPage = (Page)container;
            }

            // Input references wire the first declared input whose description matches ignoring
            // case.
            if (IsInputReference(thisReference))
            {
                string refInput = ExtractAnswerRef(thisReference);

                foreach (var input in wizardFragment.WizardModel.AvailableInputs)
                {
                    if (input.Description.EqualsIgnoreCase(refInput))
                    {
                        RoutingOption retInputModel;

                        wizardFragment.WireInput(input.RoutingElementTypeId, wiredRow, valueChangedHandler,
                            rowsModifiedHandler, rowMovedHandler, containerRow, out retInputModel);

                        // Returns as soon as the input is wired.
                        return true;
                    }
                }
            }
            else if (IsFragmentReference(thisReference))
            {
                bool found = false;
                var fragmentName = ExtractFragmentRef(thisReference);

                if (containerRow != null)
                {
                    found = WireFragmentReference(fragmentName, wizardFragment, containerRow, containerRow, wiredRow,
                        thisReference, currentPage, valueChangedHandler, rowsModifiedHandler, rowMovedHandler);
                }

                // The fragment is searched within the container row first, then within the wired
                // row.
                if (!found)
                {
                    found = WireFragmentReference(fragmentName, wizardFragment, wiredRow, containerRow, wiredRow,
                        thisReference, currentPage, valueChangedHandler, rowsModifiedHandler, rowMovedHandler);
                }

                return found;
            }

            questionRef = ExtractQuestionRef(thisReference, out requiredFieldMissing);

            // A numeric question part identifies a question model by id on the container's page.
            if (Functions.IsUInt(questionRef))
            {
                //Change in a child control (assume any - current page or others)

                int questionId = Functions.FastStringToInt(questionRef);
                Design.Question searchQuestion;

                // With a row container, the model is looked up on the page that holds the row's
                // repeat.
                if (containerRow != null)
                {
                    searchQuestion = ((IContainer)containerRow.RepeatRows.AssociatedQANode).FindPage().PageModel.Questions.ItemById(questionId);                    

                    if (searchQuestion == null)
                    {
                        // A question that is not on that page is not wired from here.
                        return false;
                    }
                }
                else
                {
                    searchQuestion = containerPage.PageModel.Questions.ItemById(questionId);

                    if (searchQuestion == null)
                    {
                        return false;
                    }
                }

                IEnumerable<ILayoutNode> nodes;

                if (containerRow != null)
                {
                    // All layout nodes under the container, including repeated copies.
                    nodes = WizardFragment.GetAllChildNodes(containerRow);
                }
                else
                {
                    nodes = WizardFragment.GetAllChildNodes(containerPage);
                }
                

                foreach (ILayoutNode childNode in nodes)
                {
                    if (childNode is Question)
                    {
                        Question childQuestion = (Question)childNode;

                        // Runtime questions are matched by their design model.
                        if (childQuestion.QuestionModel == searchQuestion)
                        {
                            // Wired when the question is on the wired row's path or, with
                            // cross-page references allowed, on another page.
                            if (WizardFragment.IsInRepeatPath(childQuestion.LayoutRepeatParent, wiredRow) ||
                                    (onlySamePageReferences == false && childQuestion.FindPage() != currentPage))
                            {
                                Answer restrictAFromWiring = null;

                                if (requiredFieldMissing)
                                {
                                    string impliedAnswerRef = ExtractAnswerRef(thisReference);

                                    // An explicit answer part restricts wiring to that answer. A
                                    // part equal to "q" plus the question id means the whole
                                    // question.
                                    if (!string.IsNullOrEmpty(impliedAnswerRef) && !string.Equals(impliedAnswerRef, "q" + questionRef, StringComparison.OrdinalIgnoreCase))
                                    {
                                        if (childQuestion is DatasourceQuestion)
                                        {
                                            // A data-source question wiring its own answers is
                                            // skipped, to avoid self-notification.
                                            if (stopObject is Answer && ((Answer)stopObject).Question == childQuestion)
                                            {
                                                // Marked as wired without subscribing, and the scan
                                                // goes on to later nodes.
                                                wired = true;
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            foreach (Answer childAnswer in childQuestion.Answers)
                                            {
                                                // Locate the answer in the current question we're trying to restrict wiring to.
                                                if (!(stopObject is Answer && childAnswer == stopObject))
                                                {
                                                    // Matches the answer by its ID text exactly or by
                                                    // name ignoring case.
                                                    if (childAnswer.ID.ToString() == impliedAnswerRef ||
                                                        string.Equals(childAnswer.AnswerModel.Name, impliedAnswerRef, StringComparison.OrdinalIgnoreCase))
                                                    {
                                                        restrictAFromWiring = childAnswer;
                                                        break;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                                // A null restrictAFromWiring subscribes to the whole question.
                                WizardFragment.SubscribeToChangedEvents(childQuestion, valueChangedHandler, currentPage, restrictAFromWiring, stopObject, wiredRow, rowsModifiedHandler, rowMovedHandler);

                                wired = true;

                                // A non-repeated question has a single instance, so the search can
                                // stop. Repeated instances are all wired.
                                if (childQuestion.LayoutRepeatParent == null)
                                {
                                    break;
                                }
                            }
                        }
                    }
                    else if (childNode is Section)
                    {
                        Section childSection = (Section)childNode;

                        // Sections with rows are repeats whose instances are visited as child
                        // nodes. Only non-repeated sections subscribe to row changes.
                        if (childSection.Rows.Count > 0)
                            continue;

                        // A non-repeated section that contains the question subscribes to row
                        // changes.
                        if (childSection.SectionModel.HasChild(searchQuestion.QuestionGuid))
                        {
                            WizardFragment.SubscribeToRowChangedEvents(childSection, wiredRow, rowsModifiedHandler, rowMovedHandler);

                            wired = true;

                            // A non-repeated section ends the search.
                            if (childSection.LayoutRepeatParent == null)
                            {
                                return true;
                            }
                        }
                    }
                    else if (childNode is Page)
                    {
                        Page childPage = (Page)childNode;

                        // A non-repeated page containing the question gets the same row
                        // subscription and ends the search.
                        if (childPage.Rows.Count == 0 && childPage.PageModel.HasChild(searchQuestion.QuestionGuid))
                        {
                            WizardFragment.SubscribeToRowChangedEvents(childPage, wiredRow, rowsModifiedHandler, rowMovedHandler);
                            return true;
                        }
                    }
                }
            }
            else
            {
                //Change in a child control where answer isn't unique
                string refAnswer = ExtractAnswerRef(thisReference);

                if (wiredRow != null)
                {
                    // Row keywords depend on rows being added or removed. The comparison is
                    // case-sensitive, unlike in evaluation.
                    if (refAnswer == "rowcount" || 
                        refAnswer == "rownumber")
                    {
                        // Subscribes to added or removed rows. wired is still false here, so
                        // WireAllParentReferences keeps this reference for later pages.
                        wiredRow.RepeatRows.ModifiedRows += rowsModifiedHandler;
                        return wired;
                    }
                }

                // Named answer references scan every node under the container.
                if (!string.IsNullOrEmpty(refAnswer))
                {
                    IEnumerable<ILayoutNode> nodes;

                    if (containerRow != null)
                    {
                        nodes = WizardFragment.GetAllChildNodes(containerRow);
                    }
                    else
                    {
                        nodes = WizardFragment.GetAllChildNodes(containerPage);
                    }

                    foreach (ILayoutNode childNode in nodes)
                    {
                        if (childNode is Question)
                        {
                            Question childQuestion = (Question)childNode;

                            foreach (Answer childAnswer in childQuestion.Answers)
                            {
                                // The stop object itself is skipped so an answer is not wired to
                                // its own changes.
                                if (!(stopObject is Answer && childAnswer == stopObject))
                                {
                                    if (String.Equals(childAnswer.AnswerModel.Name, refAnswer, StringComparison.OrdinalIgnoreCase))
                                    {
                                        if (WizardFragment.IsInRepeatPath(childQuestion.LayoutRepeatParent, wiredRow) ||
                                            onlySamePageReferences == false && childQuestion.FindPage() != currentPage)
                                        {
                                            // Non-formula columns of the same data source as the
                                            // stop object are marked as wired without subscribing,
                                            // which avoids a feedback loop.
                                            if (stopObject is DatasourceAnswer && ((DatasourceAnswer)stopObject).Question == childQuestion &&
                                                !((DatasourceAnswer)childAnswer).AnswerModel.DataField.Equals("[formula]", StringComparison.OrdinalIgnoreCase))
                                            {
                                                // Marked as wired without subscribing.
                                                wired = true;
                                            }
                                            else
                                            {
                                                WizardFragment.SubscribeToChangedEvents(childQuestion, valueChangedHandler, currentPage, childAnswer, stopObject, wiredRow, rowsModifiedHandler, rowMovedHandler);
                                                wired = true;
                                            }

                                            // Only the first matching answer per question is
                                            // wired.
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        else if (childNode is Section)
                        {
                            Section childSection = (Section)childNode;

                            if (childSection.Rows.Count == 0) //Only do when not in a repeat
                            {
                                if (WizardFragment.IsInRepeatPath(childSection.LayoutRepeatParent, wiredRow) ||
                                            onlySamePageReferences == false && childSection.FindPage() != currentPage)
                                {
                                    // Design questions of the section are scanned for the answer
                                    // name.
                                    foreach (Design.Question q in childSection.SectionModel.Questions())
                                    {
                                        foreach (Design.Answer a in q.Answers)
                                        {
                                            if (String.Equals(a.Name, refAnswer, StringComparison.OrdinalIgnoreCase))
                                            {
                                                // A section subscription ends the search.
                                                WizardFragment.SubscribeToRowChangedEvents(childSection, wiredRow, rowsModifiedHandler, rowMovedHandler);
                                                return true;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else if (childNode is Page)
                        {
                            Page childPage = (Page)childNode;

                            if (childPage.Rows.Count == 0)
                            {
                                if (WizardFragment.IsInRepeatPath(childPage.LayoutRepeatParent, wiredRow) ||
                                            onlySamePageReferences == false && childPage != currentPage)
                                {
                                    // The page model's questions are scanned, and a match ends the
                                    // search.
                                    foreach (Design.Question q in childPage.PageModel.Questions)
                                    {
                                        foreach (Design.Answer a in q.Answers)
                                        {
                                            if (String.Equals(a.Name, refAnswer, StringComparison.OrdinalIgnoreCase))
                                            {
                                                WizardFragment.SubscribeToRowChangedEvents(childPage, wiredRow, rowsModifiedHandler, rowMovedHandler);
                                                return true;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // True if anything was wired or deliberately skipped.
            return wired;
        }

        /// <summary>
        /// Resolves the value, then formats it through the IDataService instance obtained from the
        /// service locator.
        /// </summary>
        public static string RoutingOptionValueAsString(RoutingOption route, WizardFragment wiz, RepeatRow state, StateTransition trans,
                ProjectLink projectLink = null, string comments = null, string projectName = null,
                string stateName = null, string assigneeFullName = null, Action currentAction = null, string accessCode = null, Guid? taskListStateId = null)
        {
            object value = RoutingOptionValue(route, wiz, state, trans, projectLink, comments, projectName, stateName, assigneeFullName, currentAction, accessCode, taskListStateId);

            return Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<IDataService>().RoutingOptionValueToString(value);
        }

        /// <summary>
        /// Follows chained inputs and outputs to the final route. The value comes from the first
        /// set source: fixed value, type value, answer, data-source field, then a group logic tag.
        /// Lookup failures leave the value empty.
        /// </summary>
        public static Object RoutingOptionValue(RoutingOption route, WizardFragment wiz, RepeatRow state, StateTransition trans = null,
                ProjectLink projectLink = null, string comments = null, string projectName = null, 
                string stateName = null, string assigneeFullName = null, Action currentAction = null, string accessCode = null, Guid? taskListStateId = null)
        {
            string qref;

            // Replaces both route and wiz with the end of the chain; qref receives the chain's
            // question reference.
            route = wiz.ChaseInputOutput(route, out wiz, out qref);

            if (route == null)
            {
                // When there is no route, the chain's unresolved question ref is returned.
                return qref;
            }

            // Empty unless one of the sources below supplies text.
            string result = "";

            //If there is a fixedvalue, easy to resolve
            if (!string.IsNullOrEmpty(route.FixedValue))
            {
                // FixedValue wins over every other source and may contain references, which are
                // evaluated below.
                result = route.FixedValue;
            }
            //is there a type value (input only)
            else if (!string.IsNullOrEmpty(route.TypeValue))
            {
                result = route.TypeValue;
            }
            //Attempt to resolve via an answerid
            else if (route.AnswerGuid != Guid.Empty)
            {
                try
                {
                    // The current action's repeater is passed so a data source being repeated
                    // gives its per-row value instead of all rows.
                    var value = GetAnswerValue(route.QuestionGuid, route.AnswerGuid, wiz, state, currentAction == null ? null : currentAction.Repeater);

                    // string[] results bypass the evaluation and constant replacement below.
                    string[] multiValueAsArray = value as string[];

                    // Multi-value results such as image lists are returned unchanged, without
                    // reference or constant processing.
                    if (multiValueAsArray != null)
                        return multiValueAsArray;

                    // The value is turned into text; exceptions leave result empty.
                    result = value.ToString();
                }
                catch
                {
                }
            }
            //not a datasource answer, must be a question that has a datasource
            else if (route.QuestionGuid != Guid.Empty && !string.IsNullOrEmpty(route.FieldName))
            {
                // The data-source column is read by field name from the question found in this
                // row.
                Question selectedQuestion = wiz.FindQuestion(route.QuestionGuid, state);

                if (selectedQuestion != null)
                {
                    try
                    {
                        result = ((DatasourceQuestion)selectedQuestion).DataSource.ColumnValue(route.FieldName).ToString();
                    }
                    catch
                    {
                    }
                }
            }
            // Is a groupLogicQuestion answered by question output
            else if (route.QuestionGuid != Guid.Empty)
            {
                Question selectedQuestion = wiz.FindQuestion(route.QuestionGuid, state);

                // Group logic reads the tag of the first selected answer.
                if (selectedQuestion != null && selectedQuestion is GroupLogicQuestion)
                {
                    try
                    {
                        foreach (GroupLogicAnswer answer in selectedQuestion.Answers)
                        {
                            if (answer.Selected)
                            {
                                result = ((Design.GroupLogicAnswer)answer.AnswerModel).TagValue;
                                break;
                            }
                        }
                    }
                    catch
                    {
                    }

                }
            }

            // A fresh builder keeps errors from this evaluation out of any caller's builder.
            var expression = new AnswerExpressionBuilder();
            // The chosen text may itself contain references. They are evaluated here and missing
            // ones become empty.
            result = expression.Evaluate(result, wiz, null, true, state, false, "", trans, currentAction).ToString();

            // Constants are filled last, after references have been resolved.
            return ReplaceConstants(result, projectLink, comments, projectName, assigneeFullName, accessCode, wiz.WizardSession);
        }

        /// <summary>
        /// Replaces workflow constants only when the text contains '['. Each constant is replaced
        /// only when its value was supplied.
        /// </summary>
        public static string ReplaceConstants(string source, ProjectLink projectLink, string comments, string projectName, string assigneeFullName, string accessCode, WizardSession wiz)
        {
            var result = source;

            // Null text, or text without '[', is returned as is.
            if (result != null && result.IndexOf('[') > -1)
            {
                // string.Replace is ordinal and case-sensitive, so only the exact spelling is
                // replaced, unlike the case-insensitive IsKeyword.
                if (comments != null)
                    result = result.Replace("[Comments]", comments);

                if (projectName != null)
                    result = result.Replace("[ProjectName]", projectName);

                if (assigneeFullName != null)
                    result = result.Replace("[AssigneeFullName]", assigneeFullName);

                if (accessCode != null)
                    result = result.Replace("[AccessCode]", accessCode);

                // Link, URL, state-name, workflow-id and choice tags need a project link.
                if (projectLink != null)
                {
                    //[ProjectLink]
                    int insertPosition = result.IndexOf("[ProjectLink", StringComparison.Ordinal);
                    while (insertPosition > -1)
                    {
                        int closeSqBracket = result.IndexOf(']', insertPosition);
                        // Options run from the '|' up to the closing bracket. For example,
                        // "[ProjectLink|x]" passes "|x".
                        int overridePos = result.IndexOf('|', insertPosition, closeSqBracket - insertPosition);
                        string options = "";

                        if (overridePos > -1)
                        {
                            // options keeps the leading '|', for example "|x" from
                            // "[ProjectLink|x]".
                            options = result.Substring(overridePos, closeSqBracket - overridePos);
                        }

                        //Remove the tag and insert encoded url
                        result = result.Remove(insertPosition, closeSqBracket - insertPosition + 1);
                        result = result.Insert(insertPosition, projectLink.ToString(options));

                        // Searching again from the insert point skips the inserted link text.
                        insertPosition = result.IndexOf("[ProjectLink", insertPosition, StringComparison.Ordinal);
                    }

                    //[ProjectUrl]
                    insertPosition = result.IndexOf("[ProjectUrl", StringComparison.Ordinal);
                    // Same loop as above, for URL tags.
                    while (insertPosition > -1)
                    {
                        int closeSqBracket = result.IndexOf(']', insertPosition);
                        int overridePos = result.IndexOf('|', insertPosition, closeSqBracket - insertPosition);
                        string options = "";

                        if (overridePos > -1)
                        {
                            // options keeps the leading '|'.
                            options = result.Substring(overridePos, closeSqBracket - overridePos);
                        }

                        //Add the link text to the end of options
                        options += "|LinkText=";

                        //Remove the tag and insert encoded url
                        result = result.Remove(insertPosition, closeSqBracket - insertPosition + 1);
                        // The removed length runs through the ']'; "[ProjectUrl]" at 0 with ']' at
                        // 11 removes 12 characters.
                        result = result.Insert(insertPosition, projectLink.ToString(options));

                        insertPosition = result.IndexOf("[ProjectUrl", insertPosition, StringComparison.Ordinal);
                    }

                    // Only when the link carries a state name.
                    if (projectLink.StateName != null)
                        result = result.Replace("[StateName]", projectLink.StateName);

                    // Choice tags are processed only when the link carries a workflow id.
                    if (projectLink.WorkflowId.HasValue)
                    {
                        result = result.Replace("[WorkflowId]", projectLink.WorkflowId.ToString());

                        // resolve any [Choice.*]
                        if (wiz != null)
                        {
                            try
                            {
                                // Choices are processed from left to right.
                                int choiceIndex = result.IndexOf("[Choice.");
                                while (choiceIndex > -1)
                                {
                                    // Defaults: button presentation, no explicit text, commenting
                                    // on.
                                    string presentationType = "button";
                                    string displayText = "";
                                    bool workflowCommenting = true;
                                    // Example: "[Choice.q5.Yes|type=link|text=Approve]" gives
                                    // linkParameters "q5.Yes", "type=link" and "text=Approve".
                                    int startIndex = choiceIndex + "[Choice.".Length;
                                    int closeSquare = result.IndexOf("]", startIndex);
                                    // removeLength stops before ']', hence the + 1 in every
                                    // Remove.
                                    int removeLength = closeSquare - choiceIndex;
                                    // The part before the first '|' is the question and answer
                                    // ref. type=, text= and commenting= parameters follow.
                                    string[] linkParameters = result.Substring(startIndex, closeSquare - startIndex).Split('|');

                                    // Read parameters
                                    for (int j = 1; j < linkParameters.Length; j++)
                                    {
                                        string param = linkParameters[j];

                                        if (param.IndexOf("type=", StringComparison.OrdinalIgnoreCase) == 0)
                                        {
                                            // Unknown type values keep the button default.
                                            switch (param.Substring("type".Length + 1).ToLower())
                                            {
                                                case "link":
                                                    presentationType = "link";
                                                    break;
                                                case "urlonly":
                                                    presentationType = "urlonly";
                                                    break;
                                            }
                                        }
                                        else if (param.IndexOf("text=", StringComparison.OrdinalIgnoreCase) == 0)
                                        {
                                            displayText = param.Substring("text".Length + 1);
                                        }
                                        else if (param.IndexOf("commenting=", StringComparison.OrdinalIgnoreCase) == 0)
                                        {
                                            // bool.TryParse sets the flag to false when the text
                                            // is not a valid boolean, so "commenting=maybe" turns
                                            // commenting off.
                                            bool.TryParse(param.Substring("commenting".Length + 1), out workflowCommenting);
                                        }
                                    }


                                    // Locate the question
                                    string[] choiceSplit = linkParameters[0].Split('.');
                                    // String.Split always returns at least one element, so this
                                    // error branch never runs.
                                    if (choiceSplit.Length < 1)
                                    {
                                        // Error
                                        if (wiz.Troubleshooting.HasTroubleshooting)
                                        {
                                            result = result.Remove(choiceIndex, removeLength + 1);
                                            result = result.Insert(choiceIndex, string.Format(Resources.Strings.ChoiceQuestionNotFound, linkParameters[0]));

                                        }

                                        // Without troubleshooting, the tag is left in place and
                                        // the search moves past it.
                                        choiceIndex = result.IndexOf("[Choice.", startIndex);
                                        continue;
                                    }

                                    // The first character of the question ref is dropped before
                                    // lookup.
                                    var choiceQ = wiz.FindQuestion(choiceSplit[0].Substring(1), null);
                                    // Question missing: with troubleshooting the tag is replaced
                                    // by a message; otherwise it is left in place.
                                    if (choiceQ == null)
                                    {
                                        // Error
                                        if (wiz.Troubleshooting.HasTroubleshooting)
                                        {
                                            result = result.Remove(choiceIndex, removeLength + 1);
                                            result = result.Insert(choiceIndex, string.Format(Resources.Strings.ChoiceQuestionNotFound, linkParameters[0]));

                                        }

                                        choiceIndex = result.IndexOf("[Choice.", startIndex);
                                        continue;
                                    }

                                    // Check the question type
                                    if (choiceQ.QuestionModel.QuestionTypeID != QuestionType.QuestionTypeEnum.GroupLogic &&
                                        (choiceQ.QuestionModel.QuestionTypeID != QuestionType.QuestionTypeEnum.Button ||
                                         ((Design.ButtonQuestion)choiceQ.QuestionModel).ButtonType != ButtonType.Toggle))
                                    {
                                        if (wiz.Troubleshooting.HasTroubleshooting)
                                        {
                                            result = result.Remove(choiceIndex, removeLength + 1);
                                            result = result.Insert(choiceIndex, string.Format(Resources.Strings.ChoiceMustReferenceCorrectAnswerType, linkParameters[0]));
                                        }

                                        choiceIndex = result.IndexOf("[Choice.", startIndex);
                                        continue;
                                    }

                                    // Determine display text
                                    if (String.IsNullOrEmpty(displayText))
                                    {
                                        // Group logic needs an answer part after the dot, whose
                                        // display text is used.
                                        if (choiceQ.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic)
                                        {
                                            // Read text from button answer
                                            if (choiceSplit.Length < 2)
                                            {
                                                // Error
                                                if (wiz.Troubleshooting.HasTroubleshooting)
                                                {
                                                    result = result.Remove(choiceIndex, removeLength + 1);
                                                    result = result.Insert(choiceIndex, string.Format(Resources.Strings.ChoiceQuestionNotFound, linkParameters[0]));

                                                }

                                                choiceIndex = result.IndexOf("[Choice.", startIndex);
                                                continue;
                                            }

                                            // For example "q5.Yes" looks up the answer "Yes" by ID
                                            // or by name.
                                            var choiceA = FindAnswerByRef(choiceSplit[1], choiceQ);
                                            if (choiceA == null)
                                            {
                                                // Error
                                                if (wiz.Troubleshooting.HasTroubleshooting)
                                                {
                                                    result = result.Remove(choiceIndex, removeLength + 1);
                                                    result = result.Insert(choiceIndex, string.Format(Resources.Strings.ChoiceAnswerNotFound, linkParameters[0]));
                                                }

                                                choiceIndex = result.IndexOf("[Choice.", startIndex);
                                                continue;
                                            }

                                            displayText = ((GroupLogicAnswer)choiceA).DisplayTextFormatted;
                                        }
                                        else
                                        {
                                            // Read text from run button
                                            displayText = ((ButtonQuestion)choiceQ).TitleFormatted;
                                        }
                                    }

                                    // Each choice link creates its own pending workflow. Opening
                                    // the link sets the referenced answer to "true".
                                    PendingWorkflow workflow = new PendingWorkflow();
                                    // A new guid per choice link identifies its pending workflow.
                                    workflow.PendingWorkflowTransitionId = Guid.NewGuid();
                                    workflow.BusinessUnitGuid = wiz.BusinessUnitGuid;
                                    workflow.TaskListStateId = wiz.Workflow.NextTaskListStateGuid;
                                    // Applies the commenting= parameter.
                                    workflow.AllowCommenting = workflowCommenting;

                                    // The whole reference, for example "q5.Yes", is the answer
                                    // key.
                                    workflow.AnswersToUpdate.Add(new KeyValuePair<string, string>(linkParameters[0], "true"));
                                    
                                    // Every Choice tag processed adds one pending workflow to the
                                    // session.
                                    wiz.PendingWorkflows.Add(workflow);

                                    // The tag is removed before the link is inserted in its place.
                                    result = result.Remove(choiceIndex, removeLength + 1);
                                    
                                    switch (presentationType)
                                    {
                                        case "urlonly":
                                            // URL only: the encoded base URL plus the
                                            // pendingworkflow query.
                                            result = result.Insert(choiceIndex, WebUtility.HtmlEncode(projectLink.ProduceUrlWithoutBU) + "pendingworkflow?id=" + workflow.PendingWorkflowTransitionId.ToString());
                                            break;
                                        case "link":
                                            // Display text is sanitised as HTML.
                                            result = result.Insert(choiceIndex, "<a href=\"" + WebUtility.HtmlEncode(projectLink.ProduceUrlWithoutBU) + "pendingworkflow?id=" + workflow.PendingWorkflowTransitionId.ToString() + "\">" + HtmlParsing.Sanitize(displayText) + "</a>");
                                            break;
                                        default:
                                            result = result.Insert(choiceIndex, "<a style=\"color: #ffffff; text-decoration: none; border-radius: 3px; -webkit-border-radius: 3px; -moz-border-radius: 3px; background-color: #c00; border-top: 12px solid #c00; border-bottom: 12px solid #c00; border-right: 18px solid #c00; border-left: 18px solid #c00; display: inline-block;\" href=\"" + WebUtility.HtmlEncode(projectLink.ProduceUrlWithoutBU) + "pendingworkflow?id=" + workflow.PendingWorkflowTransitionId.ToString() + "\">" + HtmlParsing.Sanitize(displayText) + "</a></div>");
                                            break;
                                    }

                                    // Continue processing after the insertion
                                    choiceIndex = result.IndexOf("[Choice.", choiceIndex);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Failed to process workflow choice
                                int failPos = result.IndexOf("[Choice.");
                                // On an exception, the first remaining Choice tag is replaced by
                                // the message under troubleshooting; all later tags are left as
                                // text.
                                int faildLength = result.IndexOf("]", failPos) - failPos;

                                if (wiz.Troubleshooting.HasTroubleshooting)
                                {
                                    result = result.Remove(failPos, faildLength + 1);
                                    result = result.Insert(failPos, ex.Message);
                                }
                            }
                        }
                    }
                }
            }


            return result;
        }

        /// <summary>
        /// The action name is the text between "[" and the first '.', '|' or ']'. For example,
        /// "[Send.Status]" gives "Send".
        /// </summary>
        private string ExtractActionRef(string refString)
        {
            // Input that does not start with '[' returns "".
            if (refString != null && refString.StartsWith('['))
            {
                // The first dot anywhere in the text ends the action name.
                int actionRefEnd = refString.IndexOf('.');

                if (actionRefEnd > 0)
                {
                    return refString.Substring(1, actionRefEnd - 1);
                }

                actionRefEnd = refString.IndexOf('|');
                if (actionRefEnd > 0)
                {
                    return refString.Substring(1, actionRefEnd - 1);
                }

                // With no dot or bar, the name runs up to ']'.
                return refString.Substring(1, refString.IndexOf(']') - 1);
            }

            return "";
        }

        /// <summary>
        /// Returns the routing value of an answer. For group logic it is the selected tag. Per-row
        /// data sources give joined values. Ink with background gives an image list, and uploads
        /// give base64. Errors yield an empty string.
        /// </summary>
        private static object GetAnswerValue(Guid questionGuid, Guid answerGuid, WizardFragment wiz, RepeatRow referenceRow, IRepeatSource currentRepeater)
        {
            //Scenario -- unable to just take answer events as a row may change after
            //e.g. [GuidQuestion.AnswerGuid]=UpperCase([GuidQuestion1])&LowerCase([GuidQuestion2])
            // This routing option will initially be evaluated when GuidQuestion.AnswerGuid changes, but GuidQuestion2 will not yet have a value
            // Like PerRow, just subscribe to the question rather than the Answer.

            string result = "";
            
            try
            {
                // The question is found in the reference row.
                Question myQuestion = wiz.FindQuestion(questionGuid, referenceRow);

                if (myQuestion != null)
                {
                    Answer myAnswer = myQuestion.FindAnswer(answerGuid);

                    if (myAnswer != null)
                    {
                        // Output the tag value where question is a group logic
                        if (myQuestion is GroupLogicQuestion)
                        {
                            // Takes the first answer whose output reads as true.
                            foreach (GroupLogicAnswer a in myQuestion.Answers)
                            {
                                if (GeneralFunctions.ToBool(a.OutputValue(true)))
                                {
                                    result = ((Design.GroupLogicAnswer)a.AnswerModel).TagValue;
                                    break;
                                }
                            }
                        }
                        else if (myQuestion is DatasourceQuestion && myQuestion.QuestionModel.SelectionType == SelectionType.Multiple && currentRepeater != myQuestion)
                        {
                            // Gets answer for a selected repeat element, following through the layout chain if near
                            // But exclude questions from routing options with repeat targets, as each row outputs its own value
                            DatasourceQuestion thisQuestion;

                            // In a row of this data source's own repeat, only that row's value is
                            // used.
                            if (referenceRow != null && referenceRow.RepeatRows.AssociatedQANode.ParentRepeatSource == myQuestion &&
                                referenceRow.DataIndex != -1)
                            {
                                //Specific repeat in a datasource - return properly
                                result = myAnswer.OutputValue(referenceRow, true).ToString();
                            }
                            else if (WizardFragment.IsRepeatedObject(myQuestion.LayoutRepeatParent) && referenceRow != myQuestion.LayoutRepeatParent)
                            {
                                // A repeated question outside its own row gives one joined list
                                // per row.
                                StringBuilder stringResult = new StringBuilder();

                                myQuestion.LayoutRepeatParent.ForEachPathPartial(referenceRow, myQuestion.LayoutRepeatParent, false, (currentRow) =>
                                    {
                                        thisQuestion = (DatasourceQuestion)currentRow.FindChildObject(myQuestion.QuestionGuid);

                                        // The "qid.aid" expression only supplies default and error
                                        // text.
                                        stringResult.Append(new AnswerExpressionBuilder().GetMultiRowDataSourceValues(thisQuestion,
                                                                myAnswer.ID.ToString(), myQuestion.ID.ToString() + "." + myAnswer.ID.ToString()));
                                        stringResult.Append('|');
                                    }
                                );

                                if (stringResult.Length > 0)
                                    stringResult.Length--;

                                result = stringResult.ToString();

                            }
                            else
                            {
                                // Otherwise, no row context, return the values of all rows

                                result = new AnswerExpressionBuilder().GetMultiRowDataSourceValues((DatasourceQuestion)myQuestion,
                                            myAnswer.ID.ToString(), myQuestion.ID.ToString() + "." + myAnswer.ID.ToString());
                            }
                        }
                        else if (myQuestion is InkQuestion && ((Design.InkQuestion)myQuestion.QuestionModel).IncludeBackground)
                        {
                            // Ink with background returns its image list unchanged.
                            return ((InkQuestion)myQuestion).ImageList;
                        }
                        else if (myQuestion is ContentLibraryQuestion &&
                                 ((ContentLibraryQuestion)myQuestion).HasContentData())
                        {
                            //Return a base64 string of the uploaded file
                            return Convert.ToBase64String((byte[])((ContentLibraryQuestion)myQuestion).ContentData);
                        }
                        else
                        {
                            // Other questions give their formatted output.
                            result = myAnswer.OutputValue(true).ToString();
                        }
                    }
                }
            }
            catch
            {
                //Silently swallow any excepetions as it's not critical and can have subscribed references be successfully wired
            }

            // Empty on errors.
            return result;
        }


        /// <summary>
        /// Answer variant: appends the unformatted output.
        /// </summary>
        private void AppendAnswerOutputValue(StringBuilder answers, Answer a)
        {
            AppendAnswerValue(answers, a.OutputValue(false).ToString());
        }

        /// <summary>
        /// Object variant: appends the value's ToString.
        /// </summary>
        private void AppendAnswerOutputValue(StringBuilder answers, object output)
        {
            AppendAnswerValue(answers, output.ToString());
        }

        /// <summary>
        /// A circular-reference marker is recorded as the error and left out of the joined output.
        /// </summary>
        private void AppendAnswerValue(StringBuilder answers, string value)
        {
            // The marker is detected by an ordinal prefix test; it is recorded as the error and no
            // separator is appended, so the row is dropped from the joined output.
            if (value.StartsWith(Resources.Strings.CircularReferenceError, StringComparison.Ordinal))
            {
                ErrorDescription = value;
                return;
            }

            // Value then separator; the caller trims the last separator.
            answers.Append(value);
            answers.Append('|');
        }

        /// <summary>
        /// Returns an action's result or named output when the action name matches, otherwise an
        /// empty string. An action with no result yet reports ActionAlreadyProcessed.
        /// </summary>
        private string DetermineActionReference(WizardFragment wiz, Action a, string qReference, string expression, Action currentAction, out bool found)
        {
            found = false;

            // Sets the action's index relative to currentAction before any result is read.
            a.SetIndexByChildAction(currentAction);

            // The name comparison ignores case.
            if (a.ActionModel.Name.EqualsIgnoreCase(qReference))
            {
                found = true;
                // The part after the dot names the output.
                string answerRef = ExtractAnswerRef(expression);

                if (answerRef.EqualsIgnoreCase("result"))
                {
                    // "result" gives the action result's text, or the enum name NotRun when there
                    // is no result.
                    if (a.Result != null)
                        return a.Result.Result.ToString();
                    else
                        return ActionResultType.NotRun.ToString();
                }

                if (a.Result != null)
                {
                    // Outputs are scanned in order; the first with a matching name and non-empty
                    // value wins.
                    foreach (ActionOutput o in a.Result.Outputs)
                    {
                        // Under this compatibility level, outputs of an inactive action read as
                        // empty.
                        if (wiz.IsCompatible(CompatibilityLevel.Version2001) && !a.IsActive)
                        {
                            return string.Empty;
                        }

                        // Empty outputs do not match, so the default applies.
                        if (o != null && o.Name.EqualsIgnoreCase(answerRef) && !String.IsNullOrEmpty(o.Value.ToString()))
                        {
                            return o.Value.ToString();
                        }
                    }
                }

                // Default from the "|…" part, or "".
                return ExtractDefault(expression, "");
            }

            // Not this action: empty text, and found stays false.
            return "";
        }

        /// <summary>
        /// Wires a routing option's dependencies. A fixed value wires each reference in its text. A
        /// question binding subscribes to that question, or to its rows when no instance exists in
        /// this row. It returns the value, the question, or null.
        /// </summary>
        public static object WireRoutingOption(RoutingOption inputModel, Page currentPage, RepeatRow layoutRepeatParent,
            ValueChangedEventHandler valueChangedHandler, RowsModifiedEventHandler rowsModifiedHandler, 
            RowMovedEventHandler rowMovedHandler, RepeatRow changedRow, WizardFragment wiz, object stopObject, bool outputNeeded)
        {
            // A fixed value wires each of its references.
            if (!string.IsNullOrEmpty(inputModel.FixedValue))
            {
                WireAllParentReferences(inputModel.FixedValue, wiz, currentPage, layoutRepeatParent,
                    valueChangedHandler, rowsModifiedHandler, rowMovedHandler, stopObject);

                if (outputNeeded)
                {
                    // The value is computed only when requested.
                    return RoutingOptionValue(inputModel, wiz, layoutRepeatParent, null);
                }
            }
            else if (inputModel.QuestionGuid != Guid.Empty)
            {
                try
                {
                    Question rt;
                    // changedRow, when given, scopes the lookup instead of layoutRepeatParent.
                    if (changedRow == null)
                    {
                        rt = wiz.FindQuestion(inputModel.QuestionGuid, layoutRepeatParent);
                    }
                    else
                    {
                        rt = wiz.FindQuestion(inputModel.QuestionGuid, changedRow);
                    }

                    // No instance: subscribes to row changes by question model, so rows added
                    // later are noticed.
                    if (rt == null)
                    {
                        //Couldn't find question by repeat, so wire the row
                        wiz.SubscribeToRowChangedEventsByChildQuestionModel(inputModel.QuestionGuid, changedRow, rowsModifiedHandler, rowMovedHandler);
                    }
                    else
                    {
                        //Found question by repeat, so wire the subscribe to row change
                        WizardFragment.SubscribeToChangedEvents(rt, valueChangedHandler, currentPage, rt.FindAnswer(inputModel.AnswerGuid), stopObject,
                                    layoutRepeatParent, rowsModifiedHandler, rowMovedHandler);
                        // The question is returned whatever outputNeeded says.
                        return rt;
                    }
                }
                catch
                {
                    //Fail silently -- can still work without eventhandlers attached
                }
            }

            // Nothing was found or an error was swallowed.
            return null;
        }

        /// <summary>
        /// Subscribes to a named fragment's output, or to row changes of a non-repeated section or
        /// page that contains the fragment. Every match is wired, not only the first.
        /// </summary>
        private static bool WireFragmentReference(string fragmentName, WizardFragment currentFragment, RepeatRow compareRow, RepeatRow changedRow,
            RepeatRow referencedParent, string expression, Page currentPage, ValueChangedEventHandler valueChangedHandler, RowsModifiedEventHandler rowsModifiedHandler,
            RowMovedEventHandler rowMovedHandler)
        {
            bool found = false;

            // All layout nodes are scanned; every match is wired.
            foreach (ILayoutNode node in WizardFragment.GetAllChildNodes(currentFragment))
            {
                WizardFragment frag = null;
                
                if (node is SubFragmentNode)
                {
                    var subFragment = (SubFragmentNode)node;

                    // Sub-fragments must lie on compareRow's path.
                    if (subFragment.SubFragmentNodeModel.Name.EqualsIgnoreCase(fragmentName) && subFragment.IsInRepeatPath(compareRow))
                    {
                        frag = subFragment.ProjectFragment;
                    }

                }
                else if (node is FragmentPage)
                {
                    var fragmentPage = (FragmentPage)node;
                    
                    // Fragment pages are matched by name only.
                    if (fragmentPage.PageModel.Name.EqualsIgnoreCase(fragmentName))
                    {
                        frag = fragmentPage.ProjectFragment;
                    }
                }
                else if (node is Section)
                {
                    Section fragmentSection = (Section)node;

                    // A non-repeated section on the row path whose design contains the fragment.
                    if (fragmentSection.Rows.Count == 0 && WizardFragment.IsInRepeatPath(fragmentSection.LayoutRepeatParent, compareRow))
                    {
                        if (currentFragment.WizardModel.FindFragmentRecursive(fragmentName, Guid.Empty, fragmentSection.SectionModel) != null)
                        {
                            //Found the fragment, subscribe to update the row when the row is updated
                            WizardFragment.SubscribeToRowChangedEvents(fragmentSection, referencedParent, rowsModifiedHandler, rowMovedHandler);
                            found = true;
                        }
                    }
                }
                else if (node is Page)
                {
                    Page fragmentPage = (Page)node;

                    if (fragmentPage.Rows.Count == 0)
                    {
                        if (currentFragment.WizardModel.FindFragmentRecursive(fragmentName, Guid.Empty, fragmentPage.PageModel) != null)
                        {
                            //Found the fragment, subscribe to update the row when the row is updated
                            WizardFragment.SubscribeToRowChangedEvents(fragmentPage, referencedParent, rowsModifiedHandler, rowMovedHandler);
                            found = true;
                        }
                    }
                }

                // Fragment found: its named output is wired.
                if (frag != null)
                {
                    string outputName = ExtractOutputNameRef(expression);

                    RoutingOption retInputModel;

                    frag.WireOutput(outputName, currentPage, referencedParent,
                        valueChangedHandler, rowsModifiedHandler, rowMovedHandler, changedRow, out retInputModel);
                    found = true;
                }
            }

            return found;
        }

        /// <summary>
        /// Clears ErrorDescription so the same builder can be reused.
        /// </summary>
        public void Reset()
        {
            ErrorDescription = "";
        }

        /// <summary>
        /// With troubleshooting on, the message includes the expression and every entry on the
        /// stack.
        /// </summary>
        private string CircularReferenceError(WizardFragment wizFragment, string expression)
        {
            string callStack = "";

            // Without troubleshooting, only the plain message is returned.
            if (wizFragment.WizardSession.Troubleshooting.HasTroubleshooting)
            {
                callStack = " " + expression;

                // Each stack entry is formatted as [qN] or [qN.M].
                foreach (Object i in wizFragment.ReferenceCallStack)
                {
                    if (i is Question)
                    {
                        callStack += ", [q" + ((Question)i).QuestionModel.ID + "]"; 
                    }
                    else if (i is Answer)
                    {
                        callStack += ", [q" + ((Answer)i).Question.ID + "." + ((Answer)i).AnswerModel.ID + "]"; 
                    }
                }
            }

            return Resources.Strings.CircularReferenceError + callStack;
        }

        /// <summary>
        /// Used while parsing reference strings to detect reserved
        /// keywords that are replaced as constants
        /// </summary>
        public static bool IsKeyword(string word)
        {
            // StartsWith is used for ProjectUrl, ProjectLink and Choice, so names such as
            // "ProjectLinkFull" or "Choices" count too.
            if (word.EqualsIgnoreCase("Comments")
                    || word.EqualsIgnoreCase("ProjectName")
                    || word.EqualsIgnoreCase("AssigneeFullName")
                    || word.EqualsIgnoreCase("AccessCode")
                    || word.EqualsIgnoreCase("StateName")
                    || word.EqualsIgnoreCase("WorkflowId")
                    || word.StartsWith("ProjectUrl", StringComparison.OrdinalIgnoreCase)
                    || word.StartsWith("ProjectLink", StringComparison.OrdinalIgnoreCase)
                    || word.StartsWith("Choice", StringComparison.OrdinalIgnoreCase)
                    )
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Searches the session's run-action-button questions for the action. The first button in
        /// scope wins and is reported.
        /// </summary>
        private object FindInputOrActionButtonQuestion(WizardFragment wizardFragment, RepeatRow referenceState, Action currentAction,
            string actionRef, string expression, out bool foundInputOrAction, out bool foundChildAction, out RunActionButtonQuestion actionButtonQuestion)
        {
            foundChildAction = false;
           
            // Only the first matching button in scope is used. Without a row context, every button
            // is in scope.
            foreach (Question childQuestion in wizardFragment.WizardSession.Questions)
            {

                if (childQuestion is RunActionButtonQuestion)
                {
                    RunActionButtonQuestion childActionButtonQuestion = (RunActionButtonQuestion)childQuestion;

                    // In scope means there is no row context, or the button lies on the row's
                    // path.
                    if (referenceState == null || WizardFragment.IsInRepeatPath(childQuestion.LayoutRepeatParent, referenceState))
                    {
                        var input = FindInputOrAction(wizardFragment, childActionButtonQuestion.Actions, currentAction,
                                actionRef, expression, out foundInputOrAction);

                        // Either a value or a set found flag counts as a match.
                        if ((input != null || foundInputOrAction))
                        {
                            actionButtonQuestion = childActionButtonQuestion;
                            return input;
                        }
                    }
                }
            }

            // No button matched; the out values are cleared.
            foundInputOrAction = false;
            actionButtonQuestion = null;
            return null;
        }

        /// <summary>
        /// Finds an action by name in the list and in nested children. A non-empty result from a
        /// child also counts as found.
        /// </summary>
        private object FindInputOrAction(WizardFragment wizardFragment, List<Action> actionCollection, Action currentAction, string actionRef, string expression, out bool foundInputOrAction)
        {
            // Top-level actions are checked in order, each before its children.
            foreach (Action actionToCheck in actionCollection)
            {
                var a = DetermineActionReference(wizardFragment, actionToCheck, actionRef, expression, currentAction, out foundInputOrAction);
                if (foundInputOrAction) return a;

                foreach (Action child in actionToCheck.Children)
                {
                    var childActionReference = FindActionReferenceInChildren(wizardFragment, child, actionRef, expression, currentAction, out foundInputOrAction);
                    // A non-empty value or a set found flag counts as a match.
                    if (childActionReference != string.Empty | foundInputOrAction)
                    {
                        foundInputOrAction = true;
                        return childActionReference;
                    }
                }
            }
            // Nothing matched.
            foundInputOrAction = false;

            return null;
        }

        /// <summary>
        /// Repeated results of the first top-level action with this name, or empty when none
        /// matches.
        /// </summary>
        private string RepeatedActionOutput(WizardFragment wizardFragment, string actionRef, string expression, List<Action> abqActions)
        {
            // The output name comes from the part after the dot.
            string qreference = ExtractAnswerRef(expression);

            foreach (var action in abqActions)
            {
                if (action.ActionModel.Name.Equals(actionRef, StringComparison.OrdinalIgnoreCase))
                {
                    // The first top-level action with that name supplies RepeatedResults.
                    return action.RepeatedResults(qreference);
                }
            }
            return string.Empty;
        }
    }
}
