/*
 * Validates and builds the bracketed references used in answer formulas: question, answer, input,
 * fragment output and action references. ValidateReferences splits a formula into references and
 * checks each one against the wizard through ValidateReference and IsValidReference. It replaces
 * each accepted reference with a quoted placeholder, and IsValidFormula hands that rewritten text
 * to the calculation engine. Failures are reported through the instance's ErrorDescription, which
 * IsValidFormula clears before each run. The static helpers work the other way, turning questions,
 * answers and actions into reference strings and resolving a reference back to its question and
 * answer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Common.Extensions;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Summary description for AnswerExpressionBuilder.
    /// </summary>
    [Serializable]
    public class AnswerExpressionBuilder
    {
        /// <summary>
        /// Message for the most recent reference failure; the validation methods set it but only
        /// IsValidFormula resets it, so clear it before calling ValidateReferences directly.
        /// </summary>
        private string m_ErrorDescription;

        /// <summary>
        /// Constructor
        /// </summary>
        public AnswerExpressionBuilder()
        {
            m_ErrorDescription = "";
        }

        /// <summary>
        /// Set or get the expression error description
        /// </summary>
        public string ErrorDescription
        {
            set { m_ErrorDescription = value; }
            get { return m_ErrorDescription; }
        }

        /// <summary>
        /// Parse answer expressions for individual references.  Remove any escape characters.
        /// </summary>
        /// <param name="content">The full expression to parse.</param>
        /// <returns>A collection of references.</returns>
        public static List<string> ParseExpressions(string content)
        {
            return Cybevex.Common.Functions.ParseExpressions(content);
        }

        /// <summary>
        /// Extract question reference.
        /// [q1] or [1] to 1
        /// [q1.1] to 1
        /// </summary>
        /// <param name="refString">The reference string</param>
        /// <param name="hasAnswerRef">Reference was in the format [q1.1]</param>
        /// <returns>String value for the question reference value (ie: 1) without [q].</returns>
        protected static string ExtractQuestionRef(string refString, out bool hasAnswerRef)
        {
            return Cybevex.Common.Functions.ExtractQuestionReference(refString, out hasAnswerRef);
        }

        /// <summary>
        /// Find the question depending on the expression format.
        /// </summary>
        /// <remarks>
        /// Handles [q18.2], [1.2] and 18.  If just a number or just a reference to an answer,
        /// the answer is ignored and the question returned.
        /// </remarks>
        /// <param name="expression">The expression or reference to parse.</param>
        /// <param name="wizard">The wizard to search within.</param>
        /// <param name="stopQuestionGuid">Question to stop when searching answers in groups.</param>
        /// <param name="currentAnswer">The current answer if the reference is to the current question.</param>
        /// <param name="hasAnswerRef">Reference was in the format [q1.1]</param>
        /// <returns>The matching question.</returns>
        public static Question FindQuestionByRef(string expression, Wizard wizard, Guid stopQuestionGuid, Answer currentAnswer, out bool hasAnswerRef)
        {
            // The helper also reports whether the reference had an answer part, which decides the
            // lookup path below.
            string questionRef = ExtractQuestionRef(expression, out hasAnswerRef);

            // A reference with an answer part, or whose question part is an unsigned number, is
            // looked up in the wizard, with stopQuestionGuid passed through to FindQuestion.
            if (hasAnswerRef)
            {
                return wizard.FindQuestion(questionRef, stopQuestionGuid, null);
            }
            if (Cybevex.Common.Functions.IsUInt(questionRef))
            {
                return wizard.FindQuestion(questionRef, stopQuestionGuid, null); //assume 'just a question'
            }
            // Any other reference is taken to mean the current answer's question; with no current
            // answer the result is null.
            if (currentAnswer != null)
            {
                return currentAnswer.Question;
            }

            return null;
        }

        /// <summary>
        /// Extract only the answer from the reference
        /// [q1] or [1] to ?
        /// [q1.1] to 1
        /// </summary>
        /// <param name="refString"></param>
        /// <returns></returns>
        public static string ExtractAnswerRef(string refString)
        {
            // The answer part starts after the first dot, but only when that dot comes before any
            // pipe, since text after a pipe is an alias. For example, [q1.Name|Alias] gives Name,
            // while [q1|a.b] has its dot after the pipe and falls through to the pipe case.
            int startIndex = refString.IndexOf('.');
            int pipeIndex = refString.IndexOf('|');
            if (startIndex > -1 && (pipeIndex == -1 || startIndex < pipeIndex))
            {
                // cut off the pipe if provided
                if (pipeIndex > -1)
                {
                    return refString.Substring(startIndex + 1, pipeIndex - 1 - startIndex);
                }
                else
                {
                    // answer may contain a dot so make sure not ].
                    if (refString.EndsWith(']'))
                    {
                        // Only the trailing bracket is dropped: [q1.2] has length 6 and its dot at
                        // 3, so Substring(4, 6 - 3 - 2) gives 2, and a dotted answer such as
                        // [q1.a.b] gives a.b.
                        return refString.Substring(startIndex + 1, refString.Length - startIndex - 2);
                    }

                    return refString.Substring(startIndex + 1);
                }
            }

            // Strings are in the format [Question|Answer] or [Question]
            if (pipeIndex > -1)
            {
                // With no usable dot, the text before the pipe is returned, so [q1|Alias] gives
                // q1. Without a pipe the brackets are trimmed, so [q1] also gives q1, meaning a
                // question-only reference yields question text rather than an answer.
                return refString.Substring(1, pipeIndex - 1);
            }

            return refString.Trim('[', ']');
        }

        /// <summary>
        /// Tries an ID match first when the text parses as an int, then an exact, case-sensitive
        /// Name match. So 3 finds the answer with ID 3 or, failing that, one named 3. A null
        /// reference gives null, and parentQuestion must not be null.
        /// </summary>
        private static Answer FindAnswerByRef(string answerRef, Question parentQuestion)
        {
            int intId;

            if (answerRef == null)
            {
                return null;
            }

            if (int.TryParse(answerRef, out intId))
            {
                var match = parentQuestion.Answers.FirstOrDefault(a => a.ID == intId);
                if (match != null)
                {
                    return match;
                }
            }

            return parentQuestion.Answers.FirstOrDefault(a => a.Name == answerRef);
        }

        /// <summary>
        /// Check if the formula is valid.
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="wizard"></param>
        /// <param name="currentAnswer"></param>
        /// <param name="stopQuestionGuid"></param>
        /// <param name="dataFields"></param>
        /// <param name="checkActionRef"></param>
        /// <returns><see langword="true"/>True if formula is valid in the context of the wizard and question otherwise <see langword="false"/></returns>
        public bool IsValidFormula(string formula, Wizard wizard, Answer currentAnswer, Guid stopQuestionGuid, Dictionary<Guid, List<SchemaField>> dataFields, bool checkActionRef, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            // The result is ignored when ValidateReferences has set an error. The error field is
            // cleared first, so an error from an earlier call does not affect this formula.
            m_ErrorDescription = "";
            // For an invalid reference, ValidateReferences returns an empty string and sets the
            // error, so the error field is checked instead of the returned text.
            string newFormula = ValidateReferences(formula, wizard, currentAnswer, stopQuestionGuid, dataFields, checkActionRef, fragmentOutputs);
            if (!string.IsNullOrEmpty(m_ErrorDescription))
            {
                return false;
            }

            // At this point every reference has become a quoted string literal, so the engine
            // judges only the formula's structure and not what the references point to.
            var engine = new Cybevex.CalcEngine.Design.CalcEngine();
            return engine.IsValidFormula(newFormula, false);
        }

        /// <summary>
        /// Check the is valid for the formula and make sure that all references are valid.
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="wizard"></param>
        /// <param name="currentAnswer"></param>
        /// <param name="stopQuestionGuid"></param>
        /// <param name="dataFields"></param>
        /// <param name="checkActionRef"></param>
        /// <returns></returns>
        public string ValidateReferences(string formula, Wizard wizard, Answer currentAnswer, Guid stopQuestionGuid, Dictionary<Guid, List<SchemaField>> dataFields, bool checkActionRef, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            string newFormula = formula;

            // References come from the shared parser; when there are none, the formula is returned
            // unchanged.
            List<string> references = Common.Functions.ParseExpressions(formula);

            foreach (string reference in references)
            {
                // Stops at the first invalid reference and returns an empty result;
                // ValidateReference has already set ErrorDescription, and later references are not
                // checked.
                if (!ValidateReference(reference, wizard, currentAnswer, stopQuestionGuid, dataFields, checkActionRef, fragmentOutputs))
                {
                    return "";
                }

                // Replace swaps every occurrence, so [q1.2] + [q3] becomes "VALIDATED" +
                // "VALIDATED"; a reference listed twice is still validated twice.
                newFormula = newFormula.Replace(reference, "\"VALIDATED\"");
            }

            return newFormula;
        }

        /// <summary>
        /// Checks one reference by its prefix, in a fixed order where the first matching branch
        /// decides. The order is the Previous, Protect and Choice wrappers, then question
        /// references, inputs, fragments, and finally any other bracketed dotted reference, which
        /// is treated as an action output. A reference that matches no branch is accepted, and so
        /// is an action reference when checkActionRef is false. On failure it sets ErrorDescription
        /// and returns false.
        /// </summary>
        private bool ValidateReference(string reference, Wizard wizard, Answer currentAnswer, Guid stopQuestionGuid, Dictionary<Guid, List<SchemaField>> dataFields, bool checkActionRef, Dictionary<Guid, List<AvailableOutput>> fragmentOutputs)
        {
            if (reference.StartsWith("[Previous.", StringComparison.OrdinalIgnoreCase))
            {
                // chop off the previous        
                string tempRef = reference;
                // Strips the wrapper but keeps the bracket: for [Previous.q3.1], Previous.Length +
                // 2 = 10, so Substring(10) is q3.1], giving [q3.1]. The inner check runs with
                // Guid.Empty as the stop question, and its error text is replaced by one that
                // names the full wrapped reference.
                tempRef = "[" + reference.Substring("Previous".Length + 2);
                if (!ValidateReference(tempRef, wizard, currentAnswer, Guid.Empty, dataFields, checkActionRef, fragmentOutputs))
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (reference.StartsWith("[Protect.", StringComparison.OrdinalIgnoreCase))
            {
                // chop off the protect prefix
                string tempRef = reference;
                // Same stripping as Previous, except that the caller's stopQuestionGuid is kept
                // for the inner check.
                tempRef = "[" + reference.Substring("Protect".Length + 2);
                if (!ValidateReference(tempRef, wizard, currentAnswer, stopQuestionGuid, dataFields, checkActionRef, fragmentOutputs))
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (reference.StartsWith("[Choice.", StringComparison.OrdinalIgnoreCase) && reference.EndsWith(']'))
            {
                // chop off the choice prefix
                string tempRef = reference;
                // Choice is only unwrapped when the reference ends with a bracket; like Previous,
                // the inner check runs with Guid.Empty.
                tempRef = "[" + reference.Substring("Choice".Length + 2);
                if (!ValidateReference(tempRef, wizard, currentAnswer, Guid.Empty, dataFields, checkActionRef, fragmentOutputs))
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (reference.StartsWith("[q", StringComparison.OrdinalIgnoreCase) && reference.EndsWith(']'))
            {
                // Whatever message IsValidReference set, including its @@ERROR@@ for a missing
                // answer, is replaced here by a reference error naming this reference.
                if (!IsValidReference(reference, wizard, currentAnswer, stopQuestionGuid, dataFields))
                {
                    // fancy error message indicating which expression is invalid
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (IsInputReference(reference))
            {
                // The input name is the text after the first dot, so [Input.Name] gives Name. It
                // must equal an input's Description, ignoring case, and each entry in
                // AvailableInputs is cast to AvailableInput.
                var answerRef = ExtractAnswerRef(reference);
                var foundMatch = false;

                foreach (var questionInput in wizard.AvailableInputs)
                {
                    if (((AvailableInput)questionInput).Description.EqualsIgnoreCase(answerRef))
                    {
                        foundMatch = true;
                        break;
                    }
                }

                if (!foundMatch)
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (IsFragmentReference(reference))
            {
                // For [Fragment.A.B.Out|X], the path is A.B and the output name is Out, both taken
                // from the dots that come before the pipe.
                var fragmentPath = ExtractFragmentRef(reference);

                var fragment = wizard.FindFragment(fragmentPath, stopQuestionGuid);
                if (fragment == null)
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }

                var outputName = ExtractOutputNameRef(reference);
                bool foundMatch = false;
                // fragmentOutputs is indexed directly, so it needs an entry for every fragment the
                // wizard finds; a missing key throws KeyNotFoundException.
                foreach (var output in fragmentOutputs[((ILayoutNode)fragment).ObjectId])
                {
                    if (output.Name.EqualsIgnoreCase(outputName))
                    {
                        foundMatch = true;
                        break;
                    }
                }

                if (!foundMatch)
                {
                    m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                    return false;
                }
            }
            else if (reference.StartsWith('[') && reference.EndsWith(']') && reference.IndexOf('.') > -1)
            {
                if (checkActionRef)
                {
                    // The action name is the text between the opening bracket and the first dot,
                    // so [Send.Result] checks for an action named Send, ignoring case; the output
                    // name itself is not checked.
                    var actionName = reference.Substring(1, reference.IndexOf('.') - 1);
                    var foundMatch = false;

                    foreach (var action in wizard.Actions)
                    {
                        if (action.Name.EqualsIgnoreCase(actionName))
                        {
                            foundMatch = true;
                            break;
                        }
                    }

                    if (!foundMatch)
                    {
                        m_ErrorDescription = "@@REFERENCE ERROR: " + reference.Trim('[', ']') + "@@";
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Check if the question and answer references are valid.
        /// </summary>
        /// <param name="expression">
        /// Parse expressions into both formats:
        /// [q12]|[11] - q is optional if just the question reference.
        /// [q12.1]|[12.1]
        /// </param>
        /// <param name="wizard"></param>
        /// <param name="currentAnswer"></param>
        /// <param name="stopQuestionGuid"></param>
        /// <param name="dataFields"></param>
        /// <returns>True if references are valid otherwise false.</returns>
        private bool IsValidReference(string expression, Wizard wizard, Answer currentAnswer, Guid stopQuestionGuid, Dictionary<Guid, List<SchemaField>> dataFields)
        {
            bool hasAnswerRef;

            // The question is resolved first, then a type-specific rule is applied to the answer
            // part from ExtractAnswerRef. For a question-only reference that part is the question
            // text itself, for example q5 for [q5].
            var question = FindQuestionByRef(expression, wizard, stopQuestionGuid, currentAnswer, out hasAnswerRef);
            if (question == null)
            {
                m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                return false;
            }

            string answerRef = ExtractAnswerRef(expression);

            switch (question.QuestionTypeID)
            {
                // Address, variable and geolocation questions need the answer part to name an
                // existing answer by ID or name; their failure text is @@ERROR@@ rather than a
                // reference error.
                case QuestionType.QuestionTypeEnum.AddressPrompt:
                case QuestionType.QuestionTypeEnum.Variable:
                case QuestionType.QuestionTypeEnum.Geolocation:
                    var answer = FindAnswerByRef(answerRef, question);
                    if (answer == null)
                    {
                        m_ErrorDescription = "@@ERROR@@";
                        return false;
                    }
                    break;
                case QuestionType.QuestionTypeEnum.Datasource:
                    SchemaField answerFound = null;
                    // A QA repeater question accepts any answer part without further checks.
                    if (((DatasourceQuestion)question).IsQARepeater)
                    {
                        return true;
                    }

                    // Without a hierarchy, the answer part must equal a field name of the
                    // question's own data object exactly and case-sensitively; a data object
                    // missing from dataFields leaves nothing found.
                    if (((DatasourceQuestion)question).DataSourceHierarchyGuid == Guid.Empty)
                    {
                        if (dataFields.ContainsKey(((DatasourceQuestion)question).DataObjectGuid))
                        {
                            answerFound = dataFields[((DatasourceQuestion)question).DataObjectGuid].Where(field => field.Name == answerRef).FirstOrDefault();
                        }
                    }
                    else
                    {
                        var dropQuestion = (DatasourceQuestion)question;
                        // Inside a hierarchy, the fields belong to the root question's data
                        // object. A field matches when it starts with this question's repeat
                        // XPath, is not the XPath itself, and equals the whole answer part
                        // ignoring case, so the answer part has to include the XPath prefix.
                        var root = dropQuestion.GetRootDatasourceQuestion(wizard);
                        if (dataFields.ContainsKey(root.DataObjectGuid))
                        {
                            var xpath = string.Empty;
                            if (dropQuestion.DataSourceRepeatXPath != null)
                            {
                                xpath = dropQuestion.DataSourceRepeatXPath;
                            }

                            foreach (var field in dataFields[root.DataObjectGuid])
                            {
                                // subtable naming
                                if (field.Name.StartsWith(xpath) && field.Name.NotEqualsIgnoreCase(xpath) && field.Name.EqualsIgnoreCase(answerRef))
                                {
                                    answerFound = field;
                                    break;
                                }

                                // A RowNumber or RowCount field satisfies an answer reference of
                                // the same name and ends the search.
                                if ((field.Name.EqualsIgnoreCase("[RowNumber]") || field.Name.EqualsIgnoreCase("[RowCount]")) && field.Name.Trim('[', ']').EqualsIgnoreCase(answerRef))
                                {
                                    answerFound = field;
                                    break;
                                }
                            }
                        }
                    }

                    // Fallback when no schema field matched: rowcount and rownumber are accepted
                    // by name, and otherwise an existing answer must have that name, ignoring
                    // case, or that ID as text.
                    if (answerFound == null)
                    {
                        var foundMatch = false;
                        // may have been in the repeat container when the expression was written? or maybe it is in the Answer list?
                        if (answerRef.EqualsIgnoreCase("rowcount") || answerRef.EqualsIgnoreCase("rownumber"))
                        {
                            foundMatch = true;
                        }
                        else
                        {
                            foreach (var ans in question.Answers)
                            {
                                if (ans.Name.EqualsIgnoreCase(answerRef) || ans.ID.ToString() == answerRef)
                                {
                                    foundMatch = true;
                                    break;
                                }
                            }
                        }

                        if (foundMatch == false)
                        {
                            m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                            return false;
                        }
                    }
                    break;
                case QuestionType.QuestionTypeEnum.ContentLibrary:
                    // Content library references accept only filename, hex or base64 as the answer
                    // part, ignoring case.
                    if (answerRef.NotEqualsIgnoreCase("filename") &&
                        answerRef.NotEqualsIgnoreCase("hex") &&
                        answerRef.NotEqualsIgnoreCase("base64"))
                    {
                        m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                        return false;
                    }
                    break;
                case QuestionType.QuestionTypeEnum.UserPrompt:               
                case QuestionType.QuestionTypeEnum.Label:
                case QuestionType.QuestionTypeEnum.RichText:
                case QuestionType.QuestionTypeEnum.Numeric:
                    // These types only need at least one answer; the answer part is not examined.
                    if (question.Answers.Count == 0)
                    {
                        m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                        return false;
                    }

                    break;
                default:
                    // With an answer part, any question with at least one answer passes. Without
                    // one, the combined test in effect fails only when the question has no
                    // answers, since an empty list cannot yield a match.
                    if (hasAnswerRef)
                    {
                        if (question.Answers.Count == 0)
                        {
                            m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                            return false;
                        }
                    }
                    else if (FindAnswerByRef(answerRef, question) == null && question.Answers.Count == 0)
                    {
                        m_ErrorDescription = "@@REFERENCE ERROR: " + expression.Trim('[', ']') + "@@";
                        return false;
                    }
                    break;
            }

            return true;
        }

        /// <summary>
        /// Create a valid reference from just a Question.
        /// </summary>
        /// <param name="refQuestion"></param>
        /// <returns></returns>
        public static string CreateReference(Question refQuestion)
        {
            return CreateReference(refQuestion, null);
        }

        /// <summary>
        /// Create a valid reference object.
        /// </summary>
        /// <param name="refQuestion">Question of reference.</param>
        /// <param name="refAnswer">Answer of reference.</param>
        /// <returns>Valid reference string e.g. [q17] or [q17.1]</returns>
        public static string CreateReference(Question refQuestion, Answer refAnswer)
        {
            // Without an answer, the listed types are referenced as a whole, as in [q7]; every
            // other type gets [q7.], which ends in a dot with an empty answer part.
            string sReference = "";

            if (refAnswer == null)
            {
                switch (refQuestion.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.GroupLogic:
                    case QuestionType.QuestionTypeEnum.SimpleLogic:
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                    case QuestionType.QuestionTypeEnum.Label:
                    case QuestionType.QuestionTypeEnum.RichText:
                    case QuestionType.QuestionTypeEnum.Numeric:
                        sReference = "[q" + refQuestion.ID.ToString() + "]";
                        break;
                    default:
                        sReference = "[q" + refQuestion.ID.ToString() + ".]";
                        break;
                }
            }
            else
            {
                switch (refQuestion.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.Datasource:
                        //build with index (works for single answers)
                        // or [q<id>.<datafield>] for known
                        switch (refAnswer.DataField)
                        {
                            // A datasource answer with an empty or special DataField is referenced
                            // by its answer ID, as in [q7.3].
                            case "": //contains no question property
                            case "[Formula]":
                            case "[Aggregate]":
                            case "[RowCount]":
                            case "[RowNumber]":
                            case "[RowId]":
                                sReference = "[q" + refQuestion.ID.ToString() + "." + refAnswer.ID.ToString() + "]";
                                break;
                            default:
                                // A plain field name, with no conversion and none of the
                                // characters [ ] . | that references use as delimiters, becomes
                                // the answer part, as in [q7.City]; otherwise the answer ID is
                                // used. refAnswer must be a DatasourceAnswer here, or the cast
                                // throws.
                                if (((DatasourceAnswer)refAnswer).DataConvertType == DataConvertType.None && !refAnswer.DataField.Contains('[') && !refAnswer.DataField.Contains(']') && !refAnswer.DataField.Contains('.') && !refAnswer.DataField.Contains('|'))
                                {
                                    sReference = "[q" + refQuestion.ID.ToString() + "." + refAnswer.DataField + "]";
                                }
                                else
                                {
                                    sReference = "[q" + refQuestion.ID.ToString() + "." + refAnswer.ID.ToString() + "]";
                                }
                                break;
                        }
                        break;
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                    case QuestionType.QuestionTypeEnum.Label:
                    case QuestionType.QuestionTypeEnum.RichText:
                    case QuestionType.QuestionTypeEnum.Numeric:
                        // These types ignore refAnswer and reference the whole question.
                        sReference = "[q" + refQuestion.ID.ToString() + "]";
                        break;
                    default:
                        //use answer id
                        sReference = "[q" + refQuestion.ID.ToString() + "." + refAnswer.ID.ToString() + "]";
                        break;
                }
            }
            return sReference;
        }

        public static string CreateActionReference(Action refAction, ActionOutput refActionOutput)
        {
            // Produces the [Action.Output] shape that ValidateReference reads back when
            // checkActionRef is set.
            return "[" + refAction.Name + "." + refActionOutput.Name + "]";
        }

        /// <summary>
        /// Takes a reference and returns an actual question and answer
        /// </summary>
        /// <param name="wizard"></param>
        /// <param name="reference"></param>
        /// <param name="parentQuestion"></param>
        /// <param name="parentAnswer"></param>
        public static void DeReference(Wizard wizard, string reference, ref Question parentQuestion, ref Answer parentAnswer)
        {
            bool hasAnswerRef;

            string questionRef = ExtractQuestionRef(reference, out hasAnswerRef);

            // return true question
            parentQuestion = wizard.FindQuestion(questionRef, Guid.Empty, null);
            // The question is looked up without a stop question, and parentAnswer is reset before
            // any further lookup, so a missing question returns with both outputs null.
            parentAnswer = null;

            if (parentQuestion == null)
            {
                return;
            }

            // The answer is only resolved when the reference has an answer part, by ID first and
            // then by name; an unmatched part leaves parentAnswer null.
            if (hasAnswerRef)
            {
                string answerRef = ExtractAnswerRef(reference);
                // return true answer
                parentAnswer = FindAnswerByRef(answerRef, parentQuestion);
            }
        }

        protected static bool IsInputReference(string expression)
        {
            // The prefix test ignores case, so [input.x] also counts as an input reference.
            return expression.StartsWith("[Input.", StringComparison.OrdinalIgnoreCase);
        }

        protected static bool IsFragmentReference(string expression)
        {
            return expression.StartsWith("[Fragment.", StringComparison.OrdinalIgnoreCase);
        }

        protected static string ExtractFragmentRef(string refString)
        {
            // Unlike IsFragmentReference, this prefix test is case-sensitive, so a differently
            // cased prefix yields an empty path. The path lies between the first dot and the last
            // dot before any pipe. A reference with only the prefix dot, such as [Fragment.Out],
            // gives a length of 9 - 9 - 1 = -1, and Substring throws ArgumentOutOfRangeException.
            if (refString != null && refString.StartsWith("[Fragment."))
            {
                var firstdotIndex = refString.IndexOf('.');
                var pipeIndex = refString.LastIndexOf('|');
                int lastdotIndex;

                if (pipeIndex > -1)
                {
                    lastdotIndex = refString.LastIndexOf('.', pipeIndex);
                }
                else
                {
                    lastdotIndex = refString.LastIndexOf('.');
                }
                if (lastdotIndex > -1)
                {
                    return refString.Substring(firstdotIndex+1, lastdotIndex - firstdotIndex - 1);
                }
            }

            return "";
        }

        protected static string ExtractOutputNameRef(string refString)
        {
            if (refString != null && refString.StartsWith("[Fragment."))
            {
                // if has alias, use it
                int aliasPos = refString.LastIndexOf('|');
                int lastDotPos = -1;

                // The output name is the segment after the last dot before the alias pipe:
                // [Fragment.A.B.Out|X] has its pipe at 17 and that dot at 13, so Substring(14, 3)
                // gives Out.
                if (aliasPos > -1)
                {
                    lastDotPos = refString.LastIndexOf('.', aliasPos);
                    return refString.Substring(lastDotPos + 1, aliasPos - 1 - lastDotPos);
                }

                // Without an alias, the text after the last dot is taken and the trailing bracket
                // dropped, so [Fragment.A.Out] gives Out.
                lastDotPos = refString.LastIndexOf('.');
                if (refString.EndsWith(']'))
                {
                    return refString.Substring(lastDotPos + 1, refString.Length - lastDotPos - 2);
                }

                return refString.Substring(lastDotPos + 1);
            }

            return "";
        }
    }
}
