/*
 * Keeps the run-time state of a questionnaire model in memory: selections, values, defaults,
 * validation messages, filters, address and content choices, action results, and active/visible
 * flags for answers, questions, groups, columns, sections, tab groups, tab pages and conditions.
 * Each kind of fact lives in its own Hashtable keyed by the element's identifier, and each
 * overridden Get/Set pair of PropertyState reads or writes that one table; the class computes none
 * of these facts itself. Getters tolerate missing keys and return false, 0, -1, null, an empty
 * string or Guid.Empty, depending on the member. Clone copies the tables, deep-copies user filter
 * lists and recursively copies the ChildStates tree.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;
using System.Collections;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The attribute opts the class into .NET runtime serialization, so the tables, ChildStates and
    /// everything stored in them travel together; every value put into a table must itself be
    /// serializable for that to succeed.
    /// </summary>
    [Serializable()]
    public class InternalPropertyState : PropertyState
    {
        /// <summary>
        /// Nested states grouped under a RepeatingPropertyState key. The dictionary stays null
        /// until AddChildRepeat first runs, so any reader has to test for null, as Clone does. The
        /// public setter lets callers replace the whole dictionary or set it back to null.
        /// </summary>
        public Dictionary<RepeatingPropertyState, List<InternalPropertyState>> ChildStates { get; set; }

        /// <summary>
        /// Answer selection flags keyed by AnswerGuid, stored as boxed bools. Every table starts as
        /// an empty Hashtable from its field initializer, so a state built with the parameterless
        /// constructor answers every getter with its default.
        /// </summary>
        private Hashtable m_Selected = new Hashtable();
        /// <summary>
        /// Question values of any type keyed by QuestionGuid; reference values are stored as the
        /// caller's own instances, not copies.
        /// </summary>
        private Hashtable m_Value = new Hashtable();
        /// <summary>
        /// Single selected index per question as a boxed int; an absent key means nothing is
        /// selected, read back as -1.
        /// </summary>
        private Hashtable m_SelectedIndex = new Hashtable();
        /// <summary>
        /// Validation message per question; absent or null entries read back as an empty string.
        /// </summary>
        private Hashtable m_LastValidationError = new Hashtable();
        /// <summary>
        /// Per-question flag recording whether a value was set; this table is written independently
        /// of m_Value, and the class does not keep the two in agreement.
        /// </summary>
        private Hashtable m_IsValueSet = new Hashtable();
        /// <summary>
        /// Calculated and evaluated defaults are two separate tables keyed by QuestionGuid; neither
        /// is derived from the other here.
        /// </summary>
        private Hashtable m_CalculatedDefault = new Hashtable();
        private Hashtable m_EvaluatedDefault = new Hashtable();
        /// <summary>
        /// Multi-selection lists per question; the lists are shared, not copied, when the state is
        /// cloned.
        /// </summary>
        private Hashtable m_SelectedIndices = new Hashtable();
        /// <summary>
        /// Keyed by filter ID rather than by a question identifier.
        /// </summary>
        private Hashtable m_FilterValue = new Hashtable();
        /// <summary>
        /// Each element kind has an IsActive table and an IsActiveSelf table; they are written by
        /// separate setters and never combined by this class.
        /// </summary>
        private Hashtable m_AnswerIsActive = new Hashtable();
        private Hashtable m_AnswerIsActiveSelf = new Hashtable();
        private Hashtable m_QuestionIsActive = new Hashtable();
        private Hashtable m_QuestionIsActiveSelf = new Hashtable();
        /// <summary>
        /// The question visibility tables follow the same split: m_QuestionIsVisible (below) and
        /// this Self table are set independently.
        /// </summary>
        private Hashtable m_QuestionIsVisibleSelf = new Hashtable();
        private Hashtable m_GroupIsActive = new Hashtable();
        private Hashtable m_GroupIsActiveSelf = new Hashtable();
        private Hashtable m_SectionIsActive = new Hashtable();
        private Hashtable m_SectionIsActiveSelf = new Hashtable();
        private Hashtable m_ColumnIsActive = new Hashtable();
        private Hashtable m_ColumnIsActiveSelf = new Hashtable();
        private Hashtable m_TabGroupIsActive = new Hashtable();
        private Hashtable m_TabGroupIsActiveSelf = new Hashtable();
        private Hashtable m_TabPageIsActive = new Hashtable();
        private Hashtable m_TabPageIsActiveSelf = new Hashtable();
        /// <summary>
        /// The three condition tables are keyed by the value of Condition.GetObjectId(), not by a
        /// Guid property.
        /// </summary>
        private Hashtable m_ConditionResult = new Hashtable();
        private Hashtable m_ConditionAnswerIsActive = new Hashtable();
        private Hashtable m_ConditionQuestionIsActive = new Hashtable();
        /// <summary>
        /// Last cache key per question; null and absent both read back as null.
        /// </summary>
        private Hashtable m_LastCacheKey = new Hashtable();
        private Hashtable m_GroupIsVisible = new Hashtable();
        private Hashtable m_GroupIsVisibleSelf = new Hashtable();
        private Hashtable m_QuestionIsVisible = new Hashtable();
        private Hashtable m_SectionIsVisible = new Hashtable();
        private Hashtable m_SectionIsVisibleSelf = new Hashtable();
        private Hashtable m_ColumnIsVisible = new Hashtable();
        private Hashtable m_ColumnIsVisibleSelf = new Hashtable();
        private Hashtable m_TabGroupIsVisible = new Hashtable();
        private Hashtable m_TabGroupIsVisibleSelf = new Hashtable();
        private Hashtable m_TabPageIsVisible = new Hashtable();
        private Hashtable m_TabPageIsVisibleSelf = new Hashtable();
        /// <summary>
        /// HasVisibleDesiredChildren flags for groups, sections, columns, tab groups and tab pages,
        /// each in its own table keyed by that element's Guid.
        /// </summary>
        private Hashtable m_GroupHasVisibleDesiredChildren = new Hashtable();
        private Hashtable m_SectionHasVisibleDesiredChildren = new Hashtable();
        private Hashtable m_ColumnHasVisibleDesiredChildren = new Hashtable();
        private Hashtable m_TabGroupHasVisibleDesiredChildren = new Hashtable();
        private Hashtable m_TabPageHasVisibleDesiredChildren = new Hashtable();
        /// <summary>
        /// HasActiveDesiredChildren flags cover the same kinds plus questions, again one table per
        /// kind.
        /// </summary>
        private Hashtable m_GroupHasActiveDesiredChildren = new Hashtable();
        private Hashtable m_QuestionHasActiveDesiredChildren = new Hashtable();
        private Hashtable m_SectionHasActiveDesiredChildren = new Hashtable();
        private Hashtable m_ColumnHasActiveDesiredChildren = new Hashtable();
        private Hashtable m_TabGroupHasActiveDesiredChildren = new Hashtable();
        private Hashtable m_TabPageHasActiveDesiredChildren = new Hashtable();
        /// <summary>
        /// Selected address per question; GetSelectedAddress fills a missing entry with a new
        /// AddressBookItem on first read.
        /// </summary>
        private Hashtable m_SelectedAddress = new Hashtable();
        /// <summary>
        /// Address book flags and the selected address book item index, both keyed by QuestionGuid.
        /// </summary>
        private Hashtable m_AddToAddressBook = new Hashtable();
        private Hashtable m_SelectedAddressBookItem = new Hashtable();
        /// <summary>
        /// Content data, the add-to-library flag and the new content name are three separate
        /// per-question tables.
        /// </summary>
        private Hashtable m_ContentData = new Hashtable();
        private Hashtable m_AddToContentLibrary = new Hashtable();
        private Hashtable m_NewContentName = new Hashtable();
        /// <summary>
        /// Active page per tab group, keyed by TabGroupGuid.
        /// </summary>
        private Hashtable m_ActivePage = new Hashtable();
        /// <summary>
        /// User filter lists per question; the only table whose values Clone copies element by
        /// element rather than by reference.
        /// </summary>
        private Hashtable m_UserFilters = new Hashtable();
        /// <summary>
        /// Content item Guid per question, stored boxed; an absent entry reads as Guid.Empty.
        /// </summary>
        private Hashtable m_ContentItemGuid = new Hashtable();
        /// <summary>
        /// Uploaded file name and checked-data-parent flag per question.
        /// </summary>
        private Hashtable m_UploadedFileName = new Hashtable();
        private Hashtable m_CheckedDataParent = new Hashtable();
        /// <summary>
        /// Output values are keyed by an action input's RoutingOptionGuid; action results are keyed
        /// by the action's ID.
        /// </summary>
        private Hashtable m_OutputValue = new Hashtable();
        private Hashtable m_ActionResult = new Hashtable();
        /// <summary>
        /// The internal constructor has no parameter for this table, so a state created through it,
        /// including every clone, starts with the empty table from this initializer.
        /// </summary>
        private Hashtable m_TempValue = new Hashtable();

        /// <summary>
        /// Leaves every table empty and ChildStates null.
        /// </summary>
        public InternalPropertyState()
        {
        }

        /// <summary>
        /// Adopts the given tables by reference instead of copying them; Clone hands in freshly
        /// cloned tables so the two states do not share tables. All parameters are Hashtable and
        /// their order differs from the field declaration order, so arguments passed in the wrong
        /// order still compile and silently land in the wrong fields; Clone's argument list has to
        /// follow this exact order.
        /// </summary>
        internal InternalPropertyState(Hashtable selected, Hashtable value, Hashtable selectedIndex, Hashtable lastValidationError, Hashtable isValueSet, Hashtable calculatedDefault, Hashtable evaluatedDefault, Hashtable selectedIndices, Hashtable filterValues, Hashtable answerIsActive, Hashtable questionIsActive, Hashtable groupIsActive, Hashtable conditionResult, Hashtable conditionAnswerIsActive, Hashtable conditionQuestionIsActive, Hashtable lastCacheKey, Hashtable groupIsVisible, Hashtable groupHasVisibleDesiredChildren, Hashtable sectionHasVisibleDesiredChildren, Hashtable columnHasVisibleDesiredChildren, Hashtable tabGroupHasVisibleDesiredChildren, Hashtable tabPageHasVisibleDesiredChildren, Hashtable questionIsVisible, Hashtable selectedAddress, Hashtable addToAddressBook, Hashtable selectedAddressBookItem, Hashtable contentData, Hashtable addToContentLibrary, Hashtable newContentName, Hashtable activePage, Hashtable userFilters, Hashtable contentItemGuid, Hashtable uploadedFileName, Hashtable checkedDataParent, Hashtable answerIsActiveSelf, Hashtable questionIsActiveSelf, Hashtable questionIsVisibleSelf, Hashtable groupIsActiveSelf, Hashtable groupIsVisibleSelf, Hashtable groupHasActiveDesiredChildren, Hashtable questionHasActiveDesiredChildren, Hashtable sectionHasActiveDesiredChildren, Hashtable columnHasActiveDesiredChildren, Hashtable tabGroupHasActiveDesiredChildren, Hashtable tabPageHasActiveDesiredChildren, Hashtable sectionIsActive, Hashtable columnIsActive, Hashtable tabGroupIsActive, Hashtable tabPageIsActive, Hashtable sectionIsVisible, Hashtable columnIsVisible, Hashtable tabGroupIsVisible, Hashtable tabPageIsVisible, Hashtable outputValue, Hashtable result, Hashtable sectionIsActiveSelf, Hashtable columnIsActiveSelf, Hashtable tabGroupIsActiveSelf, Hashtable tabPageIsActiveSelf, Hashtable sectionIsVisibleSelf, Hashtable columnIsVisibleSelf, Hashtable tabGroupIsVisibleSelf, Hashtable tabPageIsVisibleSelf)
        {
            // Field initializers have already run, so each assignment replaces an empty table with
            // the caller's. A null argument leaves that field null, and any later get or set on it
            // throws NullReferenceException.
            m_Selected = selected;
            m_Value = value;
            m_SelectedIndex = selectedIndex;
            m_LastValidationError = lastValidationError;
            m_IsValueSet = isValueSet;
            m_CalculatedDefault = calculatedDefault;
            m_EvaluatedDefault = evaluatedDefault;
            m_SelectedIndices = selectedIndices;
            m_FilterValue = filterValues;
            m_AnswerIsActive = answerIsActive;
            m_QuestionIsActive = questionIsActive;
            m_GroupIsActive = groupIsActive;
            m_ConditionResult = conditionResult;
            m_ConditionAnswerIsActive = conditionAnswerIsActive;
            m_ConditionQuestionIsActive = conditionQuestionIsActive;
            m_LastCacheKey = lastCacheKey;
            m_GroupIsVisible = groupIsVisible;
            m_GroupHasVisibleDesiredChildren = groupHasVisibleDesiredChildren;
            m_SectionHasVisibleDesiredChildren = sectionHasVisibleDesiredChildren;
            m_ColumnHasVisibleDesiredChildren = columnHasVisibleDesiredChildren;
            m_TabGroupHasVisibleDesiredChildren = tabGroupHasVisibleDesiredChildren;
            m_TabPageHasVisibleDesiredChildren = tabPageHasVisibleDesiredChildren;
            m_QuestionIsVisible = questionIsVisible;
            m_SelectedAddress = selectedAddress;
            m_AddToAddressBook = addToAddressBook;
            m_SelectedAddressBookItem = selectedAddressBookItem;
            m_ContentData = contentData;
            m_AddToContentLibrary = addToContentLibrary;
            m_NewContentName = newContentName;
            m_ActivePage = activePage;
            m_UserFilters = userFilters;
            m_ContentItemGuid = contentItemGuid;
            m_UploadedFileName = uploadedFileName;
            m_CheckedDataParent = checkedDataParent;
            m_AnswerIsActiveSelf = answerIsActiveSelf;
            m_QuestionIsActiveSelf = questionIsActiveSelf;
            m_QuestionIsVisibleSelf = questionIsVisibleSelf;
            m_GroupIsActiveSelf = groupIsActiveSelf;
            m_GroupIsVisibleSelf = groupIsVisibleSelf;
            m_GroupHasActiveDesiredChildren = groupHasActiveDesiredChildren;
            m_QuestionHasActiveDesiredChildren = questionHasActiveDesiredChildren;
            m_SectionHasActiveDesiredChildren = sectionHasActiveDesiredChildren;
            m_ColumnHasActiveDesiredChildren = columnHasActiveDesiredChildren;
            m_TabGroupHasActiveDesiredChildren = tabGroupHasActiveDesiredChildren;
            m_TabPageHasActiveDesiredChildren = tabPageHasActiveDesiredChildren;
            m_SectionIsActive = sectionIsActive;
            m_ColumnIsActive = columnIsActive;
            m_TabGroupIsActive = tabGroupIsActive;
            m_TabPageIsActive = tabPageIsActive;
            m_SectionIsVisible = sectionIsVisible;
            m_ColumnIsVisible = columnIsVisible;
            m_TabGroupIsVisible = tabGroupIsVisible;
            m_TabPageIsVisible = tabPageIsVisible;
            m_OutputValue = outputValue;
            // The parameter named result fills m_ActionResult, the table behind GetResult and
            // SetResult.
            m_ActionResult = result;
            m_SectionIsActiveSelf = sectionIsActiveSelf;
            m_ColumnIsActiveSelf = columnIsActiveSelf;
            m_TabGroupIsActiveSelf = tabGroupIsActiveSelf;
            m_TabPageIsActiveSelf = tabPageIsActiveSelf;
            m_SectionIsVisibleSelf = sectionIsVisibleSelf;
            m_ColumnIsVisibleSelf = columnIsVisibleSelf;
            m_TabGroupIsVisibleSelf = tabGroupIsVisibleSelf;
            m_TabPageIsVisibleSelf = tabPageIsVisibleSelf;
        }

        /// <summary>
        /// Hashtable's indexer returns null for a missing key and Convert.ToBoolean(null) is false,
        /// so an answer never set reads as not selected instead of throwing.
        /// </summary>
        public override bool GetSelected(Answer currentAnswer)
        {
            return Convert.ToBoolean(m_Selected[currentAnswer.AnswerGuid]);
        }

        /// <summary>
        /// Overwrites when the key exists, otherwise adds it. Add is reached only for an absent
        /// key, so it cannot throw for a duplicate, and each key has at most one entry.
        /// </summary>
        public override void SetSelected(Answer currentAnswer, bool value)
        {
            if (m_Selected.ContainsKey(currentAnswer.AnswerGuid))
                m_Selected[currentAnswer.AnswerGuid] = value;
            else
                m_Selected.Add(currentAnswer.AnswerGuid, value);
        }

        /// <summary>
        /// Returns the stored object itself, or null when the question was never set; changes made
        /// to a returned reference object are changes to this state.
        /// </summary>
        public override object GetValue(Question currentQuestion)
        {
            return m_Value[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// A stored null keeps the key present, yet GetValue then returns null exactly as for an
        /// unset question.
        /// </summary>
        public override void SetValue(Question currentQuestion, object value)
        {
            if (m_Value.ContainsKey(currentQuestion.QuestionGuid))
                m_Value[currentQuestion.QuestionGuid] = value;
            else
                m_Value.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// The explicit null test is needed because Convert.ToInt32(null) returns 0, which is a
        /// valid index; returning -1 lets callers tell "nothing selected" from the first item.
        /// Unset gives -1; after SetSelectedIndex(q, 0) it gives 0.
        /// </summary>
        public override int GetSelectedIndex(Question currentQuestion)
        {
            if (m_SelectedIndex[currentQuestion.QuestionGuid] == null)
                return -1;
            else
                return Convert.ToInt32(m_SelectedIndex[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Stored as a boxed int; storing -1 reads back the same as never having set a value.
        /// </summary>
        public override void SetSelectedIndex(Question currentQuestion, int value)
        {
            if (m_SelectedIndex.ContainsKey(currentQuestion.QuestionGuid))
                m_SelectedIndex[currentQuestion.QuestionGuid] = value;
            else
                m_SelectedIndex.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Both a missing key and a stored null give "", never null, so callers can use the result
        /// without a null test.
        /// </summary>
        public override string GetLastValidationError(Question currentQuestion)
        {
            if (m_LastValidationError[currentQuestion.QuestionGuid] == null)
                return "";
            else
                return Convert.ToString(m_LastValidationError[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Passing null stores null, which GetLastValidationError reports as "".
        /// </summary>
        public override void SetLastValidationError(Question currentQuestion, string value)
        {
            if (m_LastValidationError.ContainsKey(currentQuestion.QuestionGuid))
                m_LastValidationError[currentQuestion.QuestionGuid] = value;
            else
                m_LastValidationError.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Missing entries read false, so a question counts as not set until SetIsValueSet(q,
        /// true), whatever GetValue returns.
        /// </summary>
        public override bool GetIsValueSet(Question currentQuestion)
        {
            return Convert.ToBoolean(m_IsValueSet[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Same overwrite-or-add pattern as the other setters.
        /// </summary>
        public override void SetIsValueSet(Question currentQuestion, bool value)
        {
            if (m_IsValueSet.ContainsKey(currentQuestion.QuestionGuid))
                m_IsValueSet[currentQuestion.QuestionGuid] = value;
            else
                m_IsValueSet.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Returns the stored default or null; no fallback to the evaluated default happens here.
        /// </summary>
        public override object GetCalculatedDefault(Question currentQuestion)
        {
            return m_CalculatedDefault[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Stores any object, including null.
        /// </summary>
        public override void SetCalculatedDefault(Question currentQuestion, object value)
        {
            if (m_CalculatedDefault.ContainsKey(currentQuestion.QuestionGuid))
                m_CalculatedDefault[currentQuestion.QuestionGuid] = value;
            else
                m_CalculatedDefault.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Returns the evaluated default or null when absent.
        /// </summary>
        public override object GetEvaluatedDefault(Question currentQuestion)
        {
            return m_EvaluatedDefault[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Writes only the evaluated table; the calculated default is left untouched.
        /// </summary>
        public override void SetEvaluatedDefault(Question currentQuestion, object value)
        {
            if (m_EvaluatedDefault.ContainsKey(currentQuestion.QuestionGuid))
                m_EvaluatedDefault[currentQuestion.QuestionGuid] = value;
            else
                m_EvaluatedDefault.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Casting null to List&lt;string&gt; yields null, so an unset question returns null rather
        /// than an empty list. The returned list is the stored instance, and because Clone copies
        /// only the table, a state and its clone share the same lists.
        /// </summary>
        public override List<string> GetSelectedIndices(Question currentQuestion)
        {
            return (List<string>)m_SelectedIndices[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Keeps a reference to the caller's list, so later edits to that list by the caller show
        /// up through GetSelectedIndices.
        /// </summary>
        public override void SetSelectedIndices(Question currentQuestion, List<string> value)
        {
            if (m_SelectedIndices.ContainsKey(currentQuestion.QuestionGuid))
                m_SelectedIndices[currentQuestion.QuestionGuid] = value;
            else
                m_SelectedIndices.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// The null test matters because Convert.ToString(null) returns an empty string; returning
        /// null here lets callers tell an unset filter from one set to "".
        /// </summary>
        public override string GetFilterValue(Filter currentFilter)
        {
            if (m_FilterValue[currentFilter.ID] == null)
            {
                return null;
            }
            else
            {
                return Convert.ToString(m_FilterValue[currentFilter.ID]);
            }
        }

        /// <summary>
        /// Keyed by currentFilter.ID, so two Filter objects with the same ID share one entry.
        /// </summary>
        public override void SetFilterValue(Filter currentFilter, string value)
        {
            if (m_FilterValue.ContainsKey(currentFilter.ID))
            {
                m_FilterValue[currentFilter.ID] = value;
            }
            else
            {
                m_FilterValue.Add(currentFilter.ID, value);
            }
        }

        /// <summary>
        /// Returns the stored list or null. Unlike selected indices, these lists are copied filter
        /// by filter in Clone, so a clone's filters can be changed without touching the source.
        /// </summary>
        public override List<UserFilter> GetUserFilters(Question currentQuestion)
        {
            return (List<UserFilter>)m_UserFilters[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// CloneUserFiltersHashtable enumerates these keys with a Guid loop variable, so every key
        /// written here has to be a Guid or Clone throws InvalidCastException.
        /// </summary>
        public override void SetUserFilters(Question currentQuestion, List<UserFilter> value)
        {
            if (m_UserFilters.ContainsKey(currentQuestion.QuestionGuid))
                m_UserFilters[currentQuestion.QuestionGuid] = value;
            else
                m_UserFilters.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Answer overload; an answer never marked reads as inactive. This is independent of
        /// GetIsActiveSelf(Answer).
        /// </summary>
        public override bool GetIsActive(Answer currentAnswer)
        {
            return Convert.ToBoolean(m_AnswerIsActive[currentAnswer.AnswerGuid]);
        }

        /// <summary>
        /// Stores the answer's combined active flag; the Self flag lives in m_AnswerIsActiveSelf.
        /// </summary>
        public override void SetIsActive(Answer currentAnswer, bool value)
        {
            if (m_AnswerIsActive.ContainsKey(currentAnswer.AnswerGuid))
                m_AnswerIsActive[currentAnswer.AnswerGuid] = value;
            else
                m_AnswerIsActive.Add(currentAnswer.AnswerGuid, value);
        }

        /// <summary>
        /// Question overload; unset reads false.
        /// </summary>
        public override bool GetIsActive(Question currentQuestion)
        {
            return Convert.ToBoolean(m_QuestionIsActive[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Writes only m_QuestionIsActive.
        /// </summary>
        public override void SetIsActive(Question currentQuestion, bool value)
        {
            if (m_QuestionIsActive.ContainsKey(currentQuestion.QuestionGuid))
                m_QuestionIsActive[currentQuestion.QuestionGuid] = value;
            else
                m_QuestionIsActive.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Group overload, keyed by Group.Guid; unset reads false.
        /// </summary>
        public override bool GetIsActive(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupIsActive[currentGroup.Guid]);
        }

        /// <summary>
        /// Writes only m_GroupIsActive.
        /// </summary>
        public override void SetIsActive(Group currentGroup, bool value)
        {
            if (m_GroupIsActive.ContainsKey(currentGroup.Guid))
                m_GroupIsActive[currentGroup.Guid] = value;
            else
                m_GroupIsActive.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Keyed by GetObjectId(), so condition objects that return the same id read and write one
        /// shared entry; unset reads false.
        /// </summary>
        public override bool GetQuestionIsActive(Condition currentCondition)
        {
            return Convert.ToBoolean(m_ConditionQuestionIsActive[currentCondition.GetObjectId()]);
        }

        /// <summary>
        /// GetObjectId() is called once for the lookup and again for the write, so both calls need
        /// to return the same id.
        /// </summary>
        public override void SetQuestionIsActive(Condition currentCondition, bool value)
        {
            if (m_ConditionQuestionIsActive.ContainsKey(currentCondition.GetObjectId()))
                m_ConditionQuestionIsActive[currentCondition.GetObjectId()] = value;
            else
                m_ConditionQuestionIsActive.Add(currentCondition.GetObjectId(), value);
        }

        /// <summary>
        /// Same keying as GetQuestionIsActive but a separate table; unset reads false.
        /// </summary>
        public override bool GetAnswerIsActive(Condition currentCondition)
        {
            return Convert.ToBoolean(m_ConditionAnswerIsActive[currentCondition.GetObjectId()]);
        }

        /// <summary>
        /// Overwrite-or-add on m_ConditionAnswerIsActive.
        /// </summary>
        public override void SetAnswerIsActive(Condition currentCondition, bool value)
        {
            if (m_ConditionAnswerIsActive.ContainsKey(currentCondition.GetObjectId()))
                m_ConditionAnswerIsActive[currentCondition.GetObjectId()] = value;
            else
                m_ConditionAnswerIsActive.Add(currentCondition.GetObjectId(), value);
        }

        /// <summary>
        /// Stored evaluation result of a condition; a condition never evaluated reads false.
        /// </summary>
        public override bool GetConditionResult(Condition currentCondition)
        {
            return Convert.ToBoolean(m_ConditionResult[currentCondition.GetObjectId()]);
        }

        /// <summary>
        /// Records the result under GetObjectId(); nothing here re-evaluates the condition.
        /// </summary>
        public override void SetConditionResult(Condition currentCondition, bool value)
        {
            if (m_ConditionResult.ContainsKey(currentCondition.GetObjectId()))
                m_ConditionResult[currentCondition.GetObjectId()] = value;
            else
                m_ConditionResult.Add(currentCondition.GetObjectId(), value);
        }

        /// <summary>
        /// Returns null when unset or set to null; without the test, Convert.ToString would turn a
        /// missing key into "", which could not be told apart from a stored empty key.
        /// </summary>
        public override string GetLastCacheKey(Question currentQuestion)
        {
            if (m_LastCacheKey[currentQuestion.QuestionGuid] == null)
            {
                return null;
            }
            else
            {
                return Convert.ToString(m_LastCacheKey[currentQuestion.QuestionGuid]);
            }
        }

        /// <summary>
        /// Overwrite-or-add; a stored null reads back as null.
        /// </summary>
        public override void SetLastCacheKey(Question currentQuestion, string value)
        {
            if (m_LastCacheKey.ContainsKey(currentQuestion.QuestionGuid))
            {
                m_LastCacheKey[currentQuestion.QuestionGuid] = value;
            }
            else
            {
                m_LastCacheKey.Add(currentQuestion.QuestionGuid, value);
            }
        }

        /// <summary>
        /// Group overload; unset reads false.
        /// </summary>
        public override bool GetHasVisibleDesiredChildren(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupHasVisibleDesiredChildren[currentGroup.Guid]);
        }

        /// <summary>
        /// Writes only the group's visible-children table.
        /// </summary>
        public override void SetHasVisibleDesiredChildren(Group currentGroup, bool value)
        {
            if (m_GroupHasVisibleDesiredChildren.ContainsKey(currentGroup.Guid))
                m_GroupHasVisibleDesiredChildren[currentGroup.Guid] = value;
            else
                m_GroupHasVisibleDesiredChildren.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Group visibility; unset reads false, independent of GetIsVisibleSelf(Group).
        /// </summary>
        public override bool GetIsVisible(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupIsVisible[currentGroup.Guid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_GroupIsVisible.
        /// </summary>
        public override void SetIsVisible(Group currentGroup, bool value)
        {
            if (m_GroupIsVisible.ContainsKey(currentGroup.Guid))
                m_GroupIsVisible[currentGroup.Guid] = value;
            else
                m_GroupIsVisible.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Question visibility; unset reads false.
        /// </summary>
        public override bool GetIsVisible(Question currentQuestion)
        {
            return Convert.ToBoolean(m_QuestionIsVisible[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_QuestionIsVisible.
        /// </summary>
        public override void SetIsVisible(Question currentQuestion, bool value)
        {
            if (m_QuestionIsVisible.ContainsKey(currentQuestion.QuestionGuid))
                m_QuestionIsVisible[currentQuestion.QuestionGuid] = value;
            else
                m_QuestionIsVisible.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// This getter writes: a missing or null entry is replaced by a new AddressBookItem stored
        /// in the table, so it never returns null and later calls return the same instance. Edits
        /// to that instance persist without calling SetSelectedAddress, and clones made after the
        /// first read share it, since Hashtable.Clone copies references.
        /// </summary>
        public override AddressBookItem GetSelectedAddress(Question currentQuestion)
        {
            if (m_SelectedAddress[currentQuestion.QuestionGuid] == null)
                m_SelectedAddress[currentQuestion.QuestionGuid] = new AddressBookItem();

            return (AddressBookItem)m_SelectedAddress[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Storing null is allowed; the next GetSelectedAddress swaps it for a fresh empty item.
        /// </summary>
        public override void SetSelectedAddress(Question currentQuestion, AddressBookItem value)
        {
            if (m_SelectedAddress.ContainsKey(currentQuestion.QuestionGuid))
                m_SelectedAddress[currentQuestion.QuestionGuid] = value;
            else
                m_SelectedAddress.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Unset reads false.
        /// </summary>
        public override bool GetAddToAddressBook(Question currentQuestion)
        {
            return Convert.ToBoolean(m_AddToAddressBook[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_AddToAddressBook.
        /// </summary>
        public override void SetAddToAddressBook(Question currentQuestion, bool value)
        {
            if (m_AddToAddressBook.ContainsKey(currentQuestion.QuestionGuid))
                m_AddToAddressBook[currentQuestion.QuestionGuid] = value;
            else
                m_AddToAddressBook.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Unlike GetSelectedIndex there is no null test, so a missing entry gives 0 from
        /// Convert.ToInt32(null), the same as a stored 0.
        /// </summary>
        public override int GetSelectedAddressBookItem(Question currentQuestion)
        {
            return Convert.ToInt32(m_SelectedAddressBookItem[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Stored as a boxed int.
        /// </summary>
        public override void SetSelectedAddressBookItem(Question currentQuestion, int value)
        {
            if (m_SelectedAddressBookItem.ContainsKey(currentQuestion.QuestionGuid))
                m_SelectedAddressBookItem[currentQuestion.QuestionGuid] = value;
            else
                m_SelectedAddressBookItem.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Returns the stored object or null; reference values are shared with any clone.
        /// </summary>
        public override object GetContentData(Question currentQuestion)
        {
            return m_ContentData[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Stores any object, including null.
        /// </summary>
        public override void SetContentData(Question currentQuestion, object value)
        {
            if (m_ContentData.ContainsKey(currentQuestion.QuestionGuid))
                m_ContentData[currentQuestion.QuestionGuid] = value;
            else
                m_ContentData.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Unset reads false.
        /// </summary>
        public override bool GetAddToContentLibrary(Question currentQuestion)
        {
            return Convert.ToBoolean(m_AddToContentLibrary[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_AddToContentLibrary.
        /// </summary>
        public override void SetAddToContentLibrary(Question currentQuestion, bool value)
        {
            if (m_AddToContentLibrary.ContainsKey(currentQuestion.QuestionGuid))
                m_AddToContentLibrary[currentQuestion.QuestionGuid] = value;
            else
                m_AddToContentLibrary.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Returns null when unset, keeping it distinct from a stored "".
        /// </summary>
        public override string GetNewContentName(Question currentQuestion)
        {
            if (m_NewContentName[currentQuestion.QuestionGuid] == null)
            {
                return null;
            }
            else
            {
                return Convert.ToString(m_NewContentName[currentQuestion.QuestionGuid]);
            }
        }

        /// <summary>
        /// Overwrite-or-add; null is stored as given.
        /// </summary>
        public override void SetNewContentName(Question currentQuestion, string value)
        {
            if (m_NewContentName.ContainsKey(currentQuestion.QuestionGuid))
                m_NewContentName[currentQuestion.QuestionGuid] = value;
            else
                m_NewContentName.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Unboxing null to Guid throws NullReferenceException, so a missing entry returns
        /// Guid.Empty instead.
        /// </summary>
        public override Guid GetContentItemGuid(Question currentQuestion)
        {
            if (m_ContentItemGuid[currentQuestion.QuestionGuid] == null)
                return Guid.Empty;
            else
                return (Guid)m_ContentItemGuid[currentQuestion.QuestionGuid];
        }

        /// <summary>
        /// Storing Guid.Empty reads back the same as never having set a value.
        /// </summary>
        public override void SetContentItemGuid(Question currentQuestion, Guid value)
        {
            if (m_ContentItemGuid.ContainsKey(currentQuestion.QuestionGuid))
                m_ContentItemGuid[currentQuestion.QuestionGuid] = value;
            else
                m_ContentItemGuid.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Returns null when unset rather than the "" that Convert.ToString(null) would produce.
        /// </summary>
        public override string GetUploadedFileName(Question currentQuestion)
        {
            if (m_UploadedFileName[currentQuestion.QuestionGuid] == null)
            {
                return null;
            }
            else
            {
                return Convert.ToString(m_UploadedFileName[currentQuestion.QuestionGuid]);
            }
        }

        /// <summary>
        /// Overwrite-or-add on m_UploadedFileName.
        /// </summary>
        public override void SetUploadedFileName(Question currentQuestion, string value)
        {
            if (m_UploadedFileName.ContainsKey(currentQuestion.QuestionGuid))
                m_UploadedFileName[currentQuestion.QuestionGuid] = value;
            else
                m_UploadedFileName.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Unset reads false.
        /// </summary>
        public override bool GetCheckedDataParent(Question currentQuestion)
        {
            return Convert.ToBoolean(m_CheckedDataParent[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_CheckedDataParent.
        /// </summary>
        public override void SetCheckedDataParent(Question currentQuestion, bool value)
        {
            if (m_CheckedDataParent.ContainsKey(currentQuestion.QuestionGuid))
                m_CheckedDataParent[currentQuestion.QuestionGuid] = value;
            else
                m_CheckedDataParent.Add(currentQuestion.QuestionGuid, value);
        }
        
        /// <summary>
        /// Builds an independent copy of the tables, the user filter lists and the ChildStates
        /// tree, so the copy can be changed without altering this state, apart from shared value
        /// objects and the temp values, which the copy starts without.
        /// </summary>
        public override PropertyState Clone()
        {
            // Hashtable.Clone is shallow: a new table with the same keys and value references.
            // Bools, ints, strings and Guids are immutable, so those entries behave independently,
            // but object values such as question values, selected-index lists, address items,
            // content data and action results are the same instances in both states. User filters
            // go through CloneUserFiltersHashtable instead.
            InternalPropertyState state = new InternalPropertyState((Hashtable)m_Selected.Clone(), (Hashtable)m_Value.Clone(),
                    (Hashtable)m_SelectedIndex.Clone(), (Hashtable)m_LastValidationError.Clone(),
                    (Hashtable)m_IsValueSet.Clone(), (Hashtable)m_CalculatedDefault.Clone(),
                    (Hashtable)m_EvaluatedDefault.Clone(), (Hashtable)m_SelectedIndices.Clone(),
                    (Hashtable)m_FilterValue.Clone(), (Hashtable)m_AnswerIsActive.Clone(),
                    (Hashtable)m_QuestionIsActive.Clone(), (Hashtable)m_GroupIsActive.Clone(),
                    (Hashtable)m_ConditionResult.Clone(), (Hashtable)m_ConditionAnswerIsActive.Clone(),
                    (Hashtable)m_ConditionQuestionIsActive.Clone(), (Hashtable)m_LastCacheKey.Clone(),
                    (Hashtable)m_GroupIsVisible.Clone(), (Hashtable)m_GroupHasVisibleDesiredChildren.Clone(),
                    (Hashtable)m_SectionHasVisibleDesiredChildren.Clone(),
                    (Hashtable)m_ColumnHasVisibleDesiredChildren.Clone(),
                    (Hashtable)m_TabGroupHasVisibleDesiredChildren.Clone(),
                    (Hashtable)m_TabPageHasVisibleDesiredChildren.Clone(),
                    (Hashtable)m_QuestionIsVisible.Clone(), (Hashtable)m_SelectedAddress.Clone(),
                    (Hashtable)m_AddToAddressBook.Clone(), (Hashtable)m_SelectedAddressBookItem.Clone(),
                    (Hashtable)m_ContentData.Clone(), (Hashtable)m_AddToContentLibrary.Clone(),
                    (Hashtable)m_NewContentName.Clone(), (Hashtable)m_ActivePage.Clone(),
                    CloneUserFiltersHashtable(true), (Hashtable)m_ContentItemGuid.Clone(),
                    (Hashtable)m_UploadedFileName.Clone(), (Hashtable)m_CheckedDataParent.Clone(),
                    (Hashtable)m_AnswerIsActiveSelf.Clone(), (Hashtable)m_QuestionIsActiveSelf.Clone(), (Hashtable)m_QuestionIsVisibleSelf.Clone(),
                    (Hashtable)m_GroupIsActiveSelf.Clone(),
                    (Hashtable)m_GroupIsVisibleSelf.Clone(),
                    (Hashtable)m_GroupHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_QuestionHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_SectionHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_ColumnHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_TabGroupHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_TabPageHasActiveDesiredChildren.Clone(),
                    (Hashtable)m_SectionIsActive.Clone(),
                    (Hashtable)m_ColumnIsActive.Clone(),
                    (Hashtable)m_TabGroupIsActive.Clone(),
                    (Hashtable)m_TabPageIsActive.Clone(),
                    (Hashtable)m_SectionIsVisible.Clone(),
                    (Hashtable)m_ColumnIsVisible.Clone(),
                    (Hashtable)m_TabGroupIsVisible.Clone(),
                    (Hashtable)m_TabPageIsVisible.Clone(),
                    (Hashtable)m_OutputValue.Clone(),
                    (Hashtable)m_ActionResult.Clone(),
                    (Hashtable)m_SectionIsActiveSelf.Clone(),
                    (Hashtable)m_ColumnIsActiveSelf.Clone(),
                    (Hashtable)m_TabGroupIsActiveSelf.Clone(),
                    (Hashtable)m_TabPageIsActiveSelf.Clone(),
                    (Hashtable)m_SectionIsVisibleSelf.Clone(),
                    (Hashtable)m_ColumnIsVisibleSelf.Clone(),
                    (Hashtable)m_TabGroupIsVisibleSelf.Clone(),
                    (Hashtable)m_TabPageIsVisibleSelf.Clone());

            // When ChildStates is null or empty, AddChildRepeat never runs and the clone keeps
            // ChildStates null; a source with an empty dictionary therefore yields a clone with
            // null.
            if (this.ChildStates != null)
            {
                // The RepeatingPropertyState keys are reused, not cloned, so both dictionaries
                // point to the same key objects.
                foreach (RepeatingPropertyState groupState in ChildStates.Keys)
                {
                    // Must run before the loop below: it creates the dictionary on first use and
                    // the empty list for this key, without which ChildStates[groupState] would
                    // throw.
                    state.AddChildRepeat(groupState);

                    // Each child is copied through its own Clone, so repeats nested at any depth
                    // are copied and list order is kept; the cast succeeds because this override
                    // always builds an InternalPropertyState.
                    foreach (InternalPropertyState childGroupState in ChildStates[groupState])
                    {
                        state.ChildStates[groupState].Add((InternalPropertyState)childGroupState.Clone());
                    }
                }
            }
            return state;
        }

        /// <summary>
        /// Builds a new table with the same keys, holding for each key a new list of filters, each
        /// produced by UserFilter.Clone(keepAnswers); Clone always passes true.
        /// </summary>
        private Hashtable CloneUserFiltersHashtable(bool keepAnswers)
        {
            Hashtable tbl = new Hashtable();

            // Declared outside the loop and reset on every pass, as below.
            List<UserFilter> newList = null;
            List<UserFilter> currentList = null;

            foreach (Guid questionTemplateGuid in m_UserFilters.Keys)
            {
                // Reset for each key so that a null list under one key is stored as null instead
                // of the list built for the previous key.
                newList = null;
                currentList = (List<UserFilter>)m_UserFilters[questionTemplateGuid];

                // A null list stays a null entry in the copy; an empty list becomes a new empty
                // list.
                if (currentList != null)
                {

                    newList = new List<UserFilter>();

                    foreach (UserFilter filter in currentList)
                    {
                        newList.Add(filter.Clone(keepAnswers));
                    }

                }

                // Cannot collide, because the keys come from enumerating a Hashtable and are
                // therefore unique.
                tbl.Add(questionTemplateGuid, newList);
            }

            return tbl;
        }

        /// <summary>
        /// Keyed by TabGroupGuid; an unset tab group reads 0 from Convert.ToInt32(null), the same
        /// as a stored 0.
        /// </summary>
        public override int GetActivePage(TabGroup currentTabGroup)
        {
            return Convert.ToInt32(m_ActivePage[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Stored as a boxed int.
        /// </summary>
        public override void SetActivePage(TabGroup currentTabGroup, int value)
        {
            if (m_ActivePage.ContainsKey(currentTabGroup.TabGroupGuid))
                m_ActivePage[currentTabGroup.TabGroupGuid] = value;
            else
                m_ActivePage.Add(currentTabGroup.TabGroupGuid, value);
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException if the same key is already present, so each
        /// RepeatingPropertyState can be registered only once per state; child states are then
        /// appended to ChildStates[state].
        /// </summary>
        internal void AddChildRepeat(RepeatingPropertyState state)
        {
            if (ChildStates == null)
                ChildStates = new Dictionary<RepeatingPropertyState, List<InternalPropertyState>>();

            ChildStates.Add(state, new List<InternalPropertyState>());
        }

        /// <summary>
        /// Group overload; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupHasActiveDesiredChildren[currentGroup.Guid]);
        }

        /// <summary>
        /// Writes only m_GroupHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(Group currentGroup, bool value)
        {
            if (m_GroupHasActiveDesiredChildren.ContainsKey(currentGroup.Guid))
                m_GroupHasActiveDesiredChildren[currentGroup.Guid] = value;
            else
                m_GroupHasActiveDesiredChildren.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Question overload; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(Question currentQuestion)
        {
            return Convert.ToBoolean(m_QuestionHasActiveDesiredChildren[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Writes only m_QuestionHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(Question currentQuestion, bool value)
        {
            if (m_QuestionHasActiveDesiredChildren.ContainsKey(currentQuestion.QuestionGuid))
                m_QuestionHasActiveDesiredChildren[currentQuestion.QuestionGuid] = value;
            else
                m_QuestionHasActiveDesiredChildren.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Answer Self flag; unset reads false and is not derived from GetIsActive(Answer).
        /// </summary>
        public override bool GetIsActiveSelf(Answer currentAnswer)
        {
            return Convert.ToBoolean(m_AnswerIsActiveSelf[currentAnswer.AnswerGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_AnswerIsActiveSelf.
        /// </summary>
        public override void SetIsActiveSelf(Answer currentAnswer, bool value)
        {
            if (m_AnswerIsActiveSelf.ContainsKey(currentAnswer.AnswerGuid))
                m_AnswerIsActiveSelf[currentAnswer.AnswerGuid] = value;
            else
                m_AnswerIsActiveSelf.Add(currentAnswer.AnswerGuid, value);
        }

        /// <summary>
        /// Group Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupIsActiveSelf[currentGroup.Guid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_GroupIsActiveSelf.
        /// </summary>
        public override void SetIsActiveSelf(Group currentGroup, bool value)
        {
            if (m_GroupIsActiveSelf.ContainsKey(currentGroup.Guid))
                m_GroupIsActiveSelf[currentGroup.Guid] = value;
            else
                m_GroupIsActiveSelf.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Question Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(Question currentQuestion)
        {
            return Convert.ToBoolean(m_QuestionIsActiveSelf[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_QuestionIsActiveSelf.
        /// </summary>
        public override void SetIsActiveSelf(Question currentQuestion, bool value)
        {
            if (m_QuestionIsActiveSelf.ContainsKey(currentQuestion.QuestionGuid))
                m_QuestionIsActiveSelf[currentQuestion.QuestionGuid] = value;
            else
                m_QuestionIsActiveSelf.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Group visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(Group currentGroup)
        {
            return Convert.ToBoolean(m_GroupIsVisibleSelf[currentGroup.Guid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_GroupIsVisibleSelf.
        /// </summary>
        public override void SetIsVisibleSelf(Group currentGroup, bool value)
        {
            if (m_GroupIsVisibleSelf.ContainsKey(currentGroup.Guid))
                m_GroupIsVisibleSelf[currentGroup.Guid] = value;
            else
                m_GroupIsVisibleSelf.Add(currentGroup.Guid, value);
        }

        /// <summary>
        /// Question visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(Question currentQuestion)
        {
            return Convert.ToBoolean(m_QuestionIsVisibleSelf[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_QuestionIsVisibleSelf.
        /// </summary>
        public override void SetIsVisibleSelf(Question currentQuestion, bool value)
        {
            if (m_QuestionIsVisibleSelf.ContainsKey(currentQuestion.QuestionGuid))
                m_QuestionIsVisibleSelf[currentQuestion.QuestionGuid] = value;
            else
                m_QuestionIsVisibleSelf.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Column overload, keyed by ColumnGuid; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnHasActiveDesiredChildren[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_ColumnHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(Column currentColumn, bool value)
        {
            if (m_ColumnHasActiveDesiredChildren.ContainsKey(currentColumn.ColumnGuid))
                m_ColumnHasActiveDesiredChildren[currentColumn.ColumnGuid] = value;
            else
                m_ColumnHasActiveDesiredChildren.Add(currentColumn.ColumnGuid, value);
        }

        /// <summary>
        /// Section overload, keyed by SectionGuid; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionHasActiveDesiredChildren[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_SectionHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(Section currentSection, bool value)
        {
            if (m_SectionHasActiveDesiredChildren.ContainsKey(currentSection.SectionGuid))
                m_SectionHasActiveDesiredChildren[currentSection.SectionGuid] = value;
            else
                m_SectionHasActiveDesiredChildren.Add(currentSection.SectionGuid, value);
        }

        /// <summary>
        /// Tab group overload, keyed by TabGroupGuid; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupHasActiveDesiredChildren[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_TabGroupHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(TabGroup currentTabGroup, bool value)
        {
            if (m_TabGroupHasActiveDesiredChildren.ContainsKey(currentTabGroup.TabGroupGuid))
                m_TabGroupHasActiveDesiredChildren[currentTabGroup.TabGroupGuid] = value;
            else
                m_TabGroupHasActiveDesiredChildren.Add(currentTabGroup.TabGroupGuid, value);
        }

        /// <summary>
        /// Tab page overload, keyed by TabPageGuid; unset reads false.
        /// </summary>
        public override bool GetHasActiveDesiredChildren(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageHasActiveDesiredChildren[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_TabPageHasActiveDesiredChildren.
        /// </summary>
        public override void SetHasActiveDesiredChildren(TabPage currentTabPage, bool value)
        {
            if (m_TabPageHasActiveDesiredChildren.ContainsKey(currentTabPage.TabPageGuid))
                m_TabPageHasActiveDesiredChildren[currentTabPage.TabPageGuid] = value;
            else
                m_TabPageHasActiveDesiredChildren.Add(currentTabPage.TabPageGuid, value);
        }

        /// <summary>
        /// Column visible-children flag; unset reads false.
        /// </summary>
        public override bool GetHasVisibleDesiredChildren(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnHasVisibleDesiredChildren[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_ColumnHasVisibleDesiredChildren.
        /// </summary>
        public override void SetHasVisibleDesiredChildren(Column currentColumn, bool value)
        {
            if (m_ColumnHasVisibleDesiredChildren.ContainsKey(currentColumn.ColumnGuid))
                m_ColumnHasVisibleDesiredChildren[currentColumn.ColumnGuid] = value;
            else
                m_ColumnHasVisibleDesiredChildren.Add(currentColumn.ColumnGuid, value);
        }

        /// <summary>
        /// Section visible-children flag; unset reads false.
        /// </summary>
        public override bool GetHasVisibleDesiredChildren(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionHasVisibleDesiredChildren[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_SectionHasVisibleDesiredChildren.
        /// </summary>
        public override void SetHasVisibleDesiredChildren(Section currentSection, bool value)
        {
            if (m_SectionHasVisibleDesiredChildren.ContainsKey(currentSection.SectionGuid))
                m_SectionHasVisibleDesiredChildren[currentSection.SectionGuid] = value;
            else
                m_SectionHasVisibleDesiredChildren.Add(currentSection.SectionGuid, value);
        }

        /// <summary>
        /// Tab group visible-children flag; unset reads false.
        /// </summary>
        public override bool GetHasVisibleDesiredChildren(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupHasVisibleDesiredChildren[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_TabGroupHasVisibleDesiredChildren.
        /// </summary>
        public override void SetHasVisibleDesiredChildren(TabGroup currentTabGroup, bool value)
        {
            if (m_TabGroupHasVisibleDesiredChildren.ContainsKey(currentTabGroup.TabGroupGuid))
                m_TabGroupHasVisibleDesiredChildren[currentTabGroup.TabGroupGuid] = value;
            else
                m_TabGroupHasVisibleDesiredChildren.Add(currentTabGroup.TabGroupGuid, value);
        }

        /// <summary>
        /// Tab page visible-children flag; unset reads false.
        /// </summary>
        public override bool GetHasVisibleDesiredChildren(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageHasVisibleDesiredChildren[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_TabPageHasVisibleDesiredChildren.
        /// </summary>
        public override void SetHasVisibleDesiredChildren(TabPage currentTabPage, bool value)
        {
            if (m_TabPageHasVisibleDesiredChildren.ContainsKey(currentTabPage.TabPageGuid))
                m_TabPageHasVisibleDesiredChildren[currentTabPage.TabPageGuid] = value;
            else
                m_TabPageHasVisibleDesiredChildren.Add(currentTabPage.TabPageGuid, value);

        }

        /// <summary>
        /// Column active flag; unset reads false.
        /// </summary>
        public override bool GetIsActive(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnIsActive[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Writes only m_ColumnIsActive, not the Self table.
        /// </summary>
        public override void SetIsActive(Column currentColumn, bool value)
        {
            if (m_ColumnIsActive.ContainsKey(currentColumn.ColumnGuid))
                m_ColumnIsActive[currentColumn.ColumnGuid] = value;
            else
                m_ColumnIsActive.Add(currentColumn.ColumnGuid, value);
        }

        /// <summary>
        /// Section active flag; unset reads false.
        /// </summary>
        public override bool GetIsActive(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionIsActive[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Writes only m_SectionIsActive.
        /// </summary>
        public override void SetIsActive(Section currentSection, bool value)
        {
            if (m_SectionIsActive.ContainsKey(currentSection.SectionGuid))
                m_SectionIsActive[currentSection.SectionGuid] = value;
            else
                m_SectionIsActive.Add(currentSection.SectionGuid, value);
        }

        /// <summary>
        /// Tab group active flag; unset reads false.
        /// </summary>
        public override bool GetIsActive(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupIsActive[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Writes only m_TabGroupIsActive.
        /// </summary>
        public override void SetIsActive(TabGroup currentTabGroup, bool value)
        {
            if (m_TabGroupIsActive.ContainsKey(currentTabGroup.TabGroupGuid))
                m_TabGroupIsActive[currentTabGroup.TabGroupGuid] = value;
            else
                m_TabGroupIsActive.Add(currentTabGroup.TabGroupGuid, value);
        }

        /// <summary>
        /// Tab page active flag; unset reads false.
        /// </summary>
        public override bool GetIsActive(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageIsActive[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Writes only m_TabPageIsActive.
        /// </summary>
        public override void SetIsActive(TabPage currentTabPage, bool value)
        {
            if (m_TabPageIsActive.ContainsKey(currentTabPage.TabPageGuid))
                m_TabPageIsActive[currentTabPage.TabPageGuid] = value;
            else
                m_TabPageIsActive.Add(currentTabPage.TabPageGuid, value);
        }

        /// <summary>
        /// Column visibility; unset reads false.
        /// </summary>
        public override bool GetIsVisible(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnIsVisible[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Writes only m_ColumnIsVisible.
        /// </summary>
        public override void SetIsVisible(Column currentColumn, bool value)
        {
            if (m_ColumnIsVisible.ContainsKey(currentColumn.ColumnGuid))
                m_ColumnIsVisible[currentColumn.ColumnGuid] = value;
            else
                m_ColumnIsVisible.Add(currentColumn.ColumnGuid, value);
        }

        /// <summary>
        /// Section visibility; unset reads false.
        /// </summary>
        public override bool GetIsVisible(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionIsVisible[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Writes only m_SectionIsVisible.
        /// </summary>
        public override void SetIsVisible(Section currentSection, bool value)
        {
            if (m_SectionIsVisible.ContainsKey(currentSection.SectionGuid))
                m_SectionIsVisible[currentSection.SectionGuid] = value;
            else
                m_SectionIsVisible.Add(currentSection.SectionGuid, value);
        }

        /// <summary>
        /// Tab group visibility; unset reads false.
        /// </summary>
        public override bool GetIsVisible(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupIsVisible[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Writes only m_TabGroupIsVisible.
        /// </summary>
        public override void SetIsVisible(TabGroup currentTabGroup, bool value)
        {
            if (m_TabGroupIsVisible.ContainsKey(currentTabGroup.TabGroupGuid))
                m_TabGroupIsVisible[currentTabGroup.TabGroupGuid] = value;
            else
                m_TabGroupIsVisible.Add(currentTabGroup.TabGroupGuid, value);
        }

        /// <summary>
        /// Tab page visibility; unset reads false.
        /// </summary>
        public override bool GetIsVisible(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageIsVisible[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Writes only m_TabPageIsVisible.
        /// </summary>
        public override void SetIsVisible(TabPage currentTabPage, bool value)
        {
            if (m_TabPageIsVisible.ContainsKey(currentTabPage.TabPageGuid))
                m_TabPageIsVisible[currentTabPage.TabPageGuid] = value;
            else
                m_TabPageIsVisible.Add(currentTabPage.TabPageGuid, value);
        }

        /// <summary>
        /// Keyed by the input's RoutingOptionGuid, so inputs sharing a routing option share one
        /// output value; returns null when unset rather than "".
        /// </summary>
        public override string GetOutputValue(ActionInput currentActionInput)
        {
            if (m_OutputValue[currentActionInput.RoutingOptionGuid] == null)
                return null;
            else
                return Convert.ToString(m_OutputValue[currentActionInput.RoutingOptionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add; null is stored as given.
        /// </summary>
        public override void SetOutputValue(ActionInput currentActionInput, string value)
        {
            if (m_OutputValue.ContainsKey(currentActionInput.RoutingOptionGuid))
                m_OutputValue[currentActionInput.RoutingOptionGuid] = value;
            else
                m_OutputValue.Add(currentActionInput.RoutingOptionGuid, value);
        }

        /// <summary>
        /// A direct cast, so a missing entry returns null; a stored ActionResult is the same
        /// instance seen by any clone.
        /// </summary>
        public override ActionResult GetResult(Action currentAction)
        {
            return (ActionResult)m_ActionResult[currentAction.ID];
        }

        /// <summary>
        /// Keyed by currentAction.ID; overwrites any earlier result for that ID.
        /// </summary>
        public override void SetResult(Action currentAction, ActionResult value)
        {
            if (m_ActionResult.ContainsKey(currentAction.ID))
                m_ActionResult[currentAction.ID] = value;
            else
                m_ActionResult.Add(currentAction.ID, value);
        }

        /// <summary>
        /// Returns null when unset. These values are not carried into clones, so a cloned state
        /// reads null here until written again.
        /// </summary>
        public override string GetTempValue(Question currentQuestion)
        {
            if (m_TempValue[currentQuestion.QuestionGuid] == null)
                return null;
            else
                return Convert.ToString(m_TempValue[currentQuestion.QuestionGuid]);
        }

        /// <summary>
        /// Overwrite-or-add on m_TempValue.
        /// </summary>
        public override void SetTempValue(Question currentQuestion, string value)
        {
            if (m_TempValue.ContainsKey(currentQuestion.QuestionGuid))
                m_TempValue[currentQuestion.QuestionGuid] = value;
            else
                m_TempValue.Add(currentQuestion.QuestionGuid, value);
        }

        /// <summary>
        /// Column Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnIsActiveSelf[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Hashtable's indexer setter adds a missing key and overwrites an existing one, so this
        /// single assignment leaves the table as the ContainsKey/Add pattern would.
        /// </summary>
        public override void SetIsActiveSelf(Column currentColumn, bool value)
        {
            m_ColumnIsActiveSelf[currentColumn.ColumnGuid] = value;
        }

        /// <summary>
        /// Section Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionIsActiveSelf[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the section's entry.
        /// </summary>
        public override void SetIsActiveSelf(Section currentSection, bool value)
        {
            m_SectionIsActiveSelf[currentSection.SectionGuid] = value;
        }

        /// <summary>
        /// Tab group Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupIsActiveSelf[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the tab group's entry.
        /// </summary>
        public override void SetIsActiveSelf(TabGroup currentTabGroup, bool value)
        {
            m_TabGroupIsActiveSelf[currentTabGroup.TabGroupGuid] = value;
        }

        /// <summary>
        /// Tab page Self flag; unset reads false.
        /// </summary>
        public override bool GetIsActiveSelf(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageIsActiveSelf[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the tab page's entry.
        /// </summary>
        public override void SetIsActiveSelf(TabPage currentTabPage, bool value)
        {
            m_TabPageIsActiveSelf[currentTabPage.TabPageGuid] = value;
        }

        /// <summary>
        /// Column visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(Column currentColumn)
        {
            return Convert.ToBoolean(m_ColumnIsVisibleSelf[currentColumn.ColumnGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the column's entry.
        /// </summary>
        public override void SetIsVisibleSelf(Column currentColumn, bool value)
        {
            m_ColumnIsVisibleSelf[currentColumn.ColumnGuid] = value;
        }

        /// <summary>
        /// Section visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(Section currentSection)
        {
            return Convert.ToBoolean(m_SectionIsVisibleSelf[currentSection.SectionGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the section's entry.
        /// </summary>
        public override void SetIsVisibleSelf(Section currentSection, bool value)
        {
            m_SectionIsVisibleSelf[currentSection.SectionGuid] = value;
        }

        /// <summary>
        /// Tab group visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(TabGroup currentTabGroup)
        {
            return Convert.ToBoolean(m_TabGroupIsVisibleSelf[currentTabGroup.TabGroupGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the tab group's entry.
        /// </summary>
        public override void SetIsVisibleSelf(TabGroup currentTabGroup, bool value)
        {
            m_TabGroupIsVisibleSelf[currentTabGroup.TabGroupGuid] = value;
        }

        /// <summary>
        /// Tab page visible-Self flag; unset reads false.
        /// </summary>
        public override bool GetIsVisibleSelf(TabPage currentTabPage)
        {
            return Convert.ToBoolean(m_TabPageIsVisibleSelf[currentTabPage.TabPageGuid]);
        }

        /// <summary>
        /// Indexer assignment adds or overwrites the tab page's entry; like the other Self tables,
        /// it is copied into clones.
        /// </summary>
        public override void SetIsVisibleSelf(TabPage currentTabPage, bool value)
        {
            m_TabPageIsVisibleSelf[currentTabPage.TabPageGuid] = value;
        }
    }
}
