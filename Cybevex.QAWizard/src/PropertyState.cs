/*
 * Declares the abstract store for state that can differ per object: values, selections, validation
 * errors, defaults, active and visible flags, condition results and action results. Each Get/Set
 * pair reads and writes one value keyed by the object passed in, overloaded per node type, so a
 * single store can serve a whole layout. A node keeps a reference to its store and calls these
 * methods instead of keeping the values in fields, as Group does for its six active and visible
 * flags. The virtual ForEach methods and IsRepeatedState supply a single-pass default that a
 * repeating store can override.
 */
using System;
using System.Collections.Generic;


//Add all properties of objects that could be repeated into this class
namespace Cybevex.QAWizard
{
    /// <summary>
    /// Group creates an InternalPropertyState by default and casts to RepeatingPropertyState when
    /// repeated, so both derive from this class.
    /// </summary>
    [Serializable()]
    public abstract class PropertyState
    {
        public abstract bool GetSelected(Answer currentAnswer);
        public abstract void SetSelected(Answer currentAnswer, bool value);
        public abstract object GetValue(Question currentQuestion);
        public abstract void SetValue(Question currentQuestion, object value);
        public abstract int GetSelectedIndex(Question currentQuestion);
        public abstract void SetSelectedIndex(Question currentQuestion, int value);
        public abstract string GetLastValidationError(Question currentQuestion);
        public abstract void SetLastValidationError(Question currentQuestion, string value);
        public abstract bool GetIsValueSet(Question currentQuestion);
        public abstract void SetIsValueSet(Question currentQuestion, bool value);
        public abstract object GetCalculatedDefault(Question currentQuestion);
        public abstract void SetCalculatedDefault(Question currentQuestion, object value);
        public abstract object GetEvaluatedDefault(Question currentQuestion);
        public abstract void SetEvaluatedDefault(Question currentQuestion, object value);
        public abstract List<string> GetSelectedIndices(Question currentQuestion);
        public abstract void SetSelectedIndices(Question currentQuestion, List<string> value);
        public abstract string GetFilterValue(Filter currentFilter);
        public abstract void SetFilterValue(Filter currentFilter, string value);

        /// <summary>
        /// Effective active flag per node type. For a group, SetActive and the tunnel methods write
        /// it as IsActiveSelf AND HasActiveDesiredChildren, and Group.IsVisible reads it back.
        /// </summary>
        public abstract bool GetIsActive(Answer currentAnswer);
        public abstract void SetIsActive(Answer currentAnswer, bool value);
        public abstract bool GetIsActive(Question currentQuestion);
        public abstract void SetIsActive(Question currentQuestion, bool value);
        public abstract bool GetIsActive(Group currentGroup);
        public abstract void SetIsActive(Group currentGroup, bool value);
        public abstract bool GetIsActive(Section currentSection);
        public abstract void SetIsActive(Section currentSection, bool value);
        public abstract bool GetIsActive(Column currentColumn);
        public abstract void SetIsActive(Column currentColumn, bool value);
        public abstract bool GetIsActive(TabGroup currentTabGroup);
        public abstract void SetIsActive(TabGroup currentTabGroup, bool value);
        public abstract bool GetIsActive(TabPage currentTagPage);
        public abstract void SetIsActive(TabPage currentTagPage, bool value);

        /// <summary>
        /// Active state from a node's own condition alone; Group combines it with
        /// HasActiveDesiredChildren before writing IsActive.
        /// </summary>
        public abstract bool GetIsActiveSelf(Answer currentAnswer);
        public abstract void SetIsActiveSelf(Answer currentAnswer, bool value);
        public abstract bool GetIsActiveSelf(Group currentGroup);
        public abstract void SetIsActiveSelf(Group currentGroup, bool value);
        public abstract bool GetIsActiveSelf(Question currentQuestion);
        public abstract void SetIsActiveSelf(Question currentQuestion, bool value);
        public abstract bool GetIsActiveSelf(TabGroup currentTabGroup);
        public abstract void SetIsActiveSelf(TabGroup currentTabGroup, bool value);
        public abstract bool GetIsActiveSelf(TabPage currentTabPage);
        public abstract void SetIsActiveSelf(TabPage currentTabPage, bool value);
        public abstract bool GetIsActiveSelf(Section currentSection);
        public abstract void SetIsActiveSelf(Section currentSection, bool value);
        public abstract bool GetIsActiveSelf(Column currentColumn);
        public abstract void SetIsActiveSelf(Column currentColumn, bool value);

        /// <summary>
        /// Whether any child still wants to be active. Group sets it as soon as a child reports
        /// active and clears it only after no child returns true from IsActiveDesiredAny. Question
        /// has an overload here but Answer does not.
        /// </summary>
        public abstract bool GetHasActiveDesiredChildren(Question currentQuestion);
        public abstract void SetHasActiveDesiredChildren(Question currentQuestion, bool value);
        public abstract bool GetHasActiveDesiredChildren(Group currentGroup);
        public abstract void SetHasActiveDesiredChildren(Group currentGroup, bool value);
        public abstract bool GetHasActiveDesiredChildren(Section currentSection);
        public abstract void SetHasActiveDesiredChildren(Section currentSection, bool value);
        public abstract bool GetHasActiveDesiredChildren(Column currentColumn);
        public abstract void SetHasActiveDesiredChildren(Column currentColumn, bool value);
        public abstract bool GetHasActiveDesiredChildren(TabGroup currentTabGroup);
        public abstract void SetHasActiveDesiredChildren(TabGroup currentTabGroup, bool value);
        public abstract bool GetHasActiveDesiredChildren(TabPage currentTabPage);
        public abstract void SetHasActiveDesiredChildren(TabPage currentTabPage, bool value);

        /// <summary>
        /// Visibility counterpart, kept for containers only, with no Question or Answer overload.
        /// </summary>
        public abstract bool GetHasVisibleDesiredChildren(Group currentGroup);
        public abstract void SetHasVisibleDesiredChildren(Group currentGroup, bool value);
        public abstract bool GetHasVisibleDesiredChildren(Section currentSection);
        public abstract void SetHasVisibleDesiredChildren(Section currentSection, bool value);
        public abstract bool GetHasVisibleDesiredChildren(Column currentColumn);
        public abstract void SetHasVisibleDesiredChildren(Column currentColumn, bool value);
        public abstract bool GetHasVisibleDesiredChildren(TabGroup currentTabGroup);
        public abstract void SetHasVisibleDesiredChildren(TabGroup currentTabGroup, bool value);
        public abstract bool GetHasVisibleDesiredChildren(TabPage currentTabPage);
        public abstract void SetHasVisibleDesiredChildren(TabPage currentTabPage, bool value);

        /// <summary>
        /// Keyed by Condition. Group assigns its own store to both of its conditions, so a group
        /// and its conditions share one store object.
        /// </summary>
        public abstract bool GetConditionResult(Condition currentCondition);
        public abstract void SetConditionResult(Condition currentCondition, bool value);
        public abstract bool GetQuestionIsActive(Condition currentCondition);
        public abstract void SetQuestionIsActive(Condition currentCondition, bool value);
        public abstract bool GetAnswerIsActive(Condition currentCondition);
        public abstract void SetAnswerIsActive(Condition currentCondition, bool value);

        public abstract string GetLastCacheKey(Question currentQuestion);
        public abstract void SetLastCacheKey(Question currentQuestion, string value);

        /// <summary>
        /// Stored visible flag. Group.IsVisible ANDs it with IsActive, so the stored value can stay
        /// true while the group reports hidden.
        /// </summary>
        public abstract bool GetIsVisible(Group currentGroup);
        public abstract void SetIsVisible(Group currentGroup, bool value);
        public abstract bool GetIsVisible(Question currentQuestion);
        public abstract void SetIsVisible(Question currentQuestion, bool value);
        public abstract bool GetIsVisible(Section currentSection);
        public abstract void SetIsVisible(Section currentSection, bool value);
        public abstract bool GetIsVisible(Column currentColumn);
        public abstract void SetIsVisible(Column currentColumn, bool value);
        public abstract bool GetIsVisible(TabGroup currentTabGroup);
        public abstract void SetIsVisible(TabGroup currentTabGroup, bool value);
        public abstract bool GetIsVisible(TabPage currentTabPage);
        public abstract void SetIsVisible(TabPage currentTabPage, bool value);

        /// <summary>
        /// Visibility from a node's own condition; Group writes it in SetVisible from its
        /// visibility condition.
        /// </summary>
        public abstract bool GetIsVisibleSelf(Group currentGroup);
        public abstract void SetIsVisibleSelf(Group currentGroup, bool value);
        public abstract bool GetIsVisibleSelf(Question currentQuestion);
        public abstract void SetIsVisibleSelf(Question currentQuestion, bool value);
        public abstract bool GetIsVisibleSelf(Section currentSection);
        public abstract void SetIsVisibleSelf(Section currentSection, bool value);
        public abstract bool GetIsVisibleSelf(Column currentColumn);
        public abstract void SetIsVisibleSelf(Column currentColumn, bool value);
        public abstract bool GetIsVisibleSelf(TabGroup currentTabGroup);
        public abstract void SetIsVisibleSelf(TabGroup currentTabGroup, bool value);
        public abstract bool GetIsVisibleSelf(TabPage currentTabPage);
        public abstract void SetIsVisibleSelf(TabPage currentTabPage, bool value);

        /// <summary>
        /// Address book and content library choices are kept per question here, alongside the
        /// answer values above.
        /// </summary>
        public abstract Cybevex.Model.AddressBookItem GetSelectedAddress(Question currentQuestion);
        public abstract void SetSelectedAddress(Question currentQuestion, Cybevex.Model.AddressBookItem value);
        public abstract bool GetAddToAddressBook(Question currentQuestion);
        public abstract void SetAddToAddressBook(Question currentQuestion, bool value);
        public abstract int GetSelectedAddressBookItem(Question currentQuestion);
        public abstract void SetSelectedAddressBookItem(Question currentQuestion, int value);
        public abstract object GetContentData(Question currentQuestion);
        public abstract void SetContentData(Question currentQuestion, object value);
        public abstract bool GetAddToContentLibrary(Question currentQuestion);
        public abstract void SetAddToContentLibrary(Question currentQuestion, bool value);
        public abstract string GetNewContentName(Question currentQuestion);
        public abstract void SetNewContentName(Question currentQuestion, string value);
        public abstract int GetActivePage(TabGroup currentTabGroup);
        public abstract void SetActivePage(TabGroup currentTabGroup, int value);
        public abstract List<UserFilter> GetUserFilters(Question currentQuestion);
        public abstract void SetUserFilters(Question currentQuestion, List<UserFilter> value);
        public abstract Guid GetContentItemGuid(Question currentQuestion);
        public abstract void SetContentItemGuid(Question currentQuestion, Guid value);
        public abstract string GetUploadedFileName(Question currentQuestion);
        public abstract void SetUploadedFileName(Question currentQuestion, string value);
        public abstract bool GetCheckedDataParent(Question currentQuestion);
        public abstract void SetCheckedDataParent(Question currentQuestion, bool value);
        /// <summary>
        /// Action inputs and action results are also keyed by their objects, so a separate store
        /// holds its own copies of them.
        /// </summary>
        public abstract string GetOutputValue(ActionInput currentActionInput);
        public abstract void SetOutputValue(ActionInput currentActionInput, string value);
        public abstract ActionResult GetResult(Action currentAction);
        public abstract void SetResult(Action currentAction, ActionResult value);
        /// <summary>
        /// Returns the copy typed as PropertyState; how deep the copy goes depends on each
        /// subclass. Group.Clone does not call this and gives its copy a fresh
        /// InternalPropertyState instead.
        /// </summary>
        public abstract PropertyState Clone();

        public abstract string GetTempValue(Question currentQuestion);
        public abstract void SetTempValue(Question currentQuestion, string value);

        /// <summary>
        /// False in the base; a store that holds repeated instances can override it.
        /// </summary>
        public virtual bool IsRepeatedState
        {
            get { return false; }
        }

        /// <summary>
        /// The base calls func exactly once, so callers such as Group.ForEach also work on a plain
        /// store as a single pass; a repeating store can override it to run func per instance.
        /// </summary>
        public virtual void ForEach(System.Action func)
        {
            func.Invoke();
        }

        /// <summary>
        /// Also a single call in the base.
        /// </summary>
        public virtual void ForEachPathFull(System.Action func)
        {
            func.Invoke();
        }
        /// <summary>
        /// The base ignores parent and includeParent and calls func once.
        /// </summary>
        public virtual void ForEachPathPartial(PropertyState parent, bool includeParent, System.Action func)
        {
            func.Invoke();
        }
    }
}
