/*
 * Keeps answer state for a repeating layout node, one row per repetition, and reads and writes
 * whichever row CurrentIndex selects. The rows are not held here: GetList asks ParentState for the
 * list stored under this object, and a repeating parent answers from the child lists kept in its
 * own current row, so each level's CurrentIndex steers every level beneath it. Nearly every
 * Get/Set accessor forwards to the selected row. Row operations add, insert, remove, move and copy
 * rows, giving new rows their own nested-repeat rows. The ForEach family walks rows by moving
 * CurrentIndex and then restoring it.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Serves as a PropertyState for the items inside the repeat and as an
    /// IWizardPropertyStateAccess for nested repeats, which call back into GetChildRepeatState to
    /// find their rows.
    /// </summary>
    [Serializable()]
    public class RepeatingPropertyState : PropertyState, IWizardPropertyStateAccess
    {
        /// <summary>
        /// Row used by GetState and by nested repeats' list lookups. The property setter accepts
        /// any int. An index outside 0..Count-1 makes the forwarding accessors throw from the List
        /// indexer, except the validation-error pair, which tolerate negative values.
        /// </summary>
        private int m_CurrentIndex;
        public bool IsRepeatSource { get; set; }
        /// <summary>
        /// Must be set before any row access, since GetList resolves through it. AddChildRepeat
        /// sets it for nested repeats; both constructors leave it null.
        /// </summary>
        public IWizardPropertyStateAccess ParentState { get; set; }
        /// <summary>
        /// Nested repeats added through AddChildRepeat. Each row inserted later gets rows for them
        /// through InsertChildRepeats, and HasChildRepeatState searches this tree.
        /// </summary>
        public List<RepeatingPropertyState> ChildRepeats { get; set; }
        /// <summary>
        /// Passed on to the copy by Clone; the parameterless constructor leaves it null.
        /// </summary>
        public ILayoutNode AssociatedQANode { get; set; }

        public delegate void AddedRowEventHandler(int index);
        public delegate void RemovedRowEventHandler(int index);

        /// <summary>
        /// Raised by the Count setter and by InsertAt with the new row's index, after the nested
        /// rows are created. MoveState and CopyState raise neither event.
        /// </summary>
        public event AddedRowEventHandler AddedRow;
        /// <summary>
        /// Raised by RemoveAt with the removed index, after the row is gone.
        /// </summary>
        public event RemovedRowEventHandler RemovedRow;

        /// <summary>
        /// Only the child-repeat list is created; AssociatedQANode and ParentState stay null.
        /// </summary>
        public RepeatingPropertyState()
        {
            ChildRepeats = new List<RepeatingPropertyState>();
        }

        public RepeatingPropertyState(ILayoutNode associatedQANode)
        {
            AssociatedQANode = associatedQANode;
            ChildRepeats = new List<RepeatingPropertyState>();
        }

        public int CurrentIndex
        {
            get { return m_CurrentIndex; }
            set { m_CurrentIndex = value; }
        }

        /// <summary>
        /// Row count of the list resolved through ParentState, so it changes whenever an enclosing
        /// repeat's CurrentIndex moves.
        /// </summary>
        public int Count
        {
            get { return GetList().Count; }
            // Grows by at most one row per assignment and ignores values at or below the current
            // count, so it never removes rows. With 2 rows, setting 5 leaves 3 and setting 1
            // leaves 2. Clone relies on this by adding rows with repeated += 1.
            set
            {
                var currentChildList = GetList();
                if (value > currentChildList.Count)
                {
                    InternalPropertyState newRepeat = new InternalPropertyState();
                    // The row is appended before InsertChildRepeats runs, so that method can
                    // address it at the last index.
                    currentChildList.Add(newRepeat);
                    InsertChildRepeats(newRepeat, currentChildList.Count - 1);

                    // The handler receives the appended row's index, as InsertAt passes its own.
                    if (AddedRow != null) AddedRow(currentChildList.Count - 1);
                }
            }
        }

        /// <summary>
        /// Puts an empty row at index, shifting later rows up by one. An index equal to Count
        /// appends, and anything outside 0..Count makes List.Insert throw before any event fires.
        /// </summary>
        public void InsertAt(int index)
        {
            InternalPropertyState newRepeat = new InternalPropertyState();
            var list = GetList();
            list.Insert(index, newRepeat);
            InsertChildRepeats(newRepeat, index);

            if (AddedRow != null) AddedRow(index);
        }

        /// <summary>
        /// Gives the new row rows for each nested repeat. A child's list resolves through this
        /// object's CurrentIndex, so the index points at the new row while child.Count = 1 runs,
        /// and the child adds a row there if it has none. The child's setter then recurses into its
        /// own children the same way. The caller's CurrentIndex is restored afterwards.
        /// </summary>
        private void InsertChildRepeats(InternalPropertyState newRow, int index)
        {
            int origIndex = CurrentIndex;
            CurrentIndex = index;
            foreach (RepeatingPropertyState child in ChildRepeats)
            {
                // The child is registered with the new row before its Count setter looks up its
                // list in that row.
                newRow.AddChildRepeat(child);
                child.Count = 1;
            }
            CurrentIndex = origIndex;
        }

        /// <summary>
        /// Drops the row with List.RemoveAt, which throws for an index outside 0..Count-1. Nested
        /// rows go with it because they are stored in the row.
        /// </summary>
        public void RemoveAt(int index)
        {
            GetList().RemoveAt(index);

            if (RemovedRow != null) RemovedRow(index);
        }

        /// <summary>
        /// Replaces the row at pasteIndex with the object returned by the copyIndex row's Clone.
        /// Both indices must already exist, since the List indexer does not append. No event is
        /// raised.
        /// </summary>
        public void CopyState(int copyIndex, int pasteIndex)
        {
            GetList()[pasteIndex] = (InternalPropertyState)GetList()[copyIndex].Clone();
        }

        /// <summary>
        /// Calls func once per row with CurrentIndex set to that row, so accessors inside func read
        /// and write that row. Count is re-read on each pass, so rows added or removed by func
        /// change how many calls follow. With no rows, func never runs. CurrentIndex returns to its
        /// entry value once the loop ends.
        /// </summary>
        public override void ForEach(System.Action func)
        {
            //Inner loop, do the action for each index
            int origIndex = CurrentIndex;
            for (int i = 0; i <= Count - 1; i++)
            {
                CurrentIndex = i;
                func();
            }
            CurrentIndex = origIndex;
        }

        /// <summary>
        /// Calls func for every combination of row indices, from the outermost repeating ancestor
        /// down to this repeat. Each level wraps its own loop in a lambda and hands it up, so the
        /// topmost repeat's ForEach becomes the outer loop. This repeat's rows depend on the
        /// parent's CurrentIndex, so the inner count varies: a parent with 2 rows holding 3 and 1
        /// child rows gives 4 calls.
        /// </summary>
        public override void ForEachPathFull(System.Action func)
        {
            System.Action nextLevel = null;

            if (ParentState is RepeatingPropertyState)
            {
                var parentRpt = (RepeatingPropertyState)ParentState;
                nextLevel = () =>
                {
                    ForEach(func);
                };

                //Outer loop, for each index apply the outer loop
                parentRpt.ForEachPathFull(nextLevel);
            }
            else
            {
                //We've reached the top, just apply the action
                ForEach(func);
            }
        }

        /// <summary>
        /// Climbs like ForEachPathFull, but stops at the first level that is parent itself or has
        /// parent among its nested repeats; levels above that keep their current index. At that
        /// level, includeParent chooses between looping over all its rows and using only its
        /// current row. If the top is reached with no match, the top repeat loops over all its
        /// rows.
        /// </summary>
        public override void ForEachPathPartial(PropertyState parent, bool includeParent, System.Action func)
        {
            System.Action nextLevel = null;

            // With Top > Mid > this and parent = Mid: this does not match, so Mid receives a
            // lambda running this.ForEach. Mid matches and, with includeParent true, runs that
            // lambda for each Mid row, giving every pair of Mid row and this row while Top's index
            // stays put. With false, only Mid's current row is used.
            if (object.ReferenceEquals(parent, this) || HasChildRepeatState(parent))
            {
                if (includeParent)
                {
                    //We are at the parent level and we're including the first parent
                    ForEach(func);
                }
                else
                {
                    // Without includeParent the matched level keeps its current row, so func, or
                    // the wrapped inner loop, runs once.
                    func();
                }
            }
            else if (ParentState is RepeatingPropertyState)
            {
                var parentRpt = (RepeatingPropertyState)ParentState;
                nextLevel = () =>
                {
                    ForEach(func);
                };

                //Outer loop, for each index apply the outer loop
                parentRpt.ForEachPathPartial(parent, includeParent, nextLevel);
            }
            else
            {
                //We've reached the top, no repeat, just do it
                ForEach(func);
            }
        }

        /// <summary>
        /// Takes out the row at moveFromIndex, slides the rows in between one place toward the gap,
        /// then puts it at moveToIndex. Moving 0 to 2 in [A, B, C] gives [B, C, A], and 2 to 0
        /// gives [C, A, B]. Equal indices leave the list unchanged. Nested rows travel with their
        /// row, and no event is raised.
        /// </summary>
        public void MoveState(int moveFromIndex, int moveToIndex)
        {
            InternalPropertyState moveItem = null;
            List<InternalPropertyState> currentChildList = null;
            {
                currentChildList = GetList();
                moveItem = currentChildList[moveFromIndex];
                if (moveFromIndex < moveToIndex)
                {
                    for (int index = moveFromIndex; index <= moveToIndex - 1; index++)
                    {
                        currentChildList[index] = currentChildList[index + 1];
                    }
                }
                else
                {
                    for (int index = moveFromIndex; index >= moveToIndex + 1; index += -1)
                    {
                        currentChildList[index] = currentChildList[index - 1];
                    }
                }
                currentChildList[moveToIndex] = moveItem;
            }
        }

        /// <summary>
        /// Builds a new repeat for the same layout node and parent and sizes its row list to match
        /// this one. It then replaces each of the copy's rows with a Clone of the row at the same
        /// index. The copy's ChildRepeats list starts empty, and no event handlers are carried
        /// over.
        /// </summary>
        public override PropertyState Clone()
        {
            RepeatingPropertyState clonedState = new RepeatingPropertyState(AssociatedQANode);
            clonedState.ParentState = ParentState;
            List<InternalPropertyState> clonedList = null;
            List<InternalPropertyState> currentChildList = null;
            {
                currentChildList = GetList();
                clonedList = clonedState.GetList();
                // The Count setter adds only one row per assignment, so this loop steps from the
                // copy's starting count up to the source count. Starting at 0 with 3 source rows,
                // it assigns three times.
                for (int i = clonedState.Count; i < currentChildList.Count; i++)
                {
                    clonedState.Count += 1;
                }
                for (int i = 0; i <= clonedState.Count - 1; i++)
                {
                    clonedList[i] = (InternalPropertyState)currentChildList[i].Clone();
                }
            }

            return clonedState;
        }

        /// <summary>
        /// Lists the CurrentIndex of this repeat and of each repeating ancestor, outermost first,
        /// separated by commas. The walk stops at the first ParentState that is not a
        /// RepeatingPropertyState. For Top at 1, Mid at 0 and this at 2 it returns "1,0,2", or
        /// "1,0" when includeThisLevel is false.
        /// </summary>
        public string RepeatPath(bool includeThisLevel = true)
        {
            IWizardPropertyStateAccess currentState = this;
            string stateRepeat = "";

            do
            {
                if (currentState is RepeatingPropertyState)
                {
                    // Each index is prepended with a trailing comma, which builds outermost-first
                    // order and leaves one extra comma at the end.
                    if (includeThisLevel) { stateRepeat = ((RepeatingPropertyState)currentState).CurrentIndex + "," + stateRepeat; }
                    currentState = ((RepeatingPropertyState)currentState).ParentState;
                    // Only this level can be skipped; every ancestor's index is always included.
                    includeThisLevel = true;
                }
                else
                {
                    currentState = null;
                }

            } while (currentState != null);

            // Trims the final comma. When nothing was added, such as a top-level repeat called
            // with includeThisLevel false, the empty string is returned unchanged.
            if (stateRepeat.Length > 0) { stateRepeat = stateRepeat.Substring(0, stateRepeat.Length - 1); }

            return stateRepeat;
        }

        /// <summary>
        /// This and the accessors that follow forward to the row chosen by CurrentIndex. Their
        /// result therefore depends on where every enclosing repeat's index currently points.
        /// </summary>
        public override object GetValue(Question currentQuestion)
        {
            return GetState().GetValue(currentQuestion);
        }
        public override void SetValue(Question currentQuestion, object value)
        {
            GetState().SetValue(currentQuestion, value);
        }

        public override bool GetSelected(Answer currentAnswer)
        {
            return GetState().GetSelected(currentAnswer);
        }
        public override void SetSelected(Answer currentAnswer, bool value)
        {
            GetState().SetSelected(currentAnswer, value);
        }

        public override int GetSelectedIndex(Question currentQuestion)
        {
            return GetState().GetSelectedIndex(currentQuestion);
        }
        public override void SetSelectedIndex(Question currentQuestion, int value)
        {
            GetState().SetSelectedIndex(currentQuestion, value);
        }

        /// <summary>
        /// Only this pair checks the index: a negative CurrentIndex yields an empty error here
        /// instead of reaching the List indexer.
        /// </summary>
        public override string GetLastValidationError(Question currentQuestion)
        {
            if (CurrentIndex >= 0)
            {
                return GetState().GetLastValidationError(currentQuestion);
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Writes are dropped while CurrentIndex is negative.
        /// </summary>
        public override void SetLastValidationError(Question currentQuestion, string value)
        {
            if (CurrentIndex >= 0)
            {
                GetState().SetLastValidationError(currentQuestion, value);
            }
        }

        public override bool GetIsValueSet(Question currentQuestion)
        {
            return GetState().GetIsValueSet(currentQuestion);
        }
        public override void SetIsValueSet(Question currentQuestion, bool value)
        {
            GetState().SetIsValueSet(currentQuestion, value);
        }

        public override object GetCalculatedDefault(Question currentQuestion)
        {
            return GetState().GetCalculatedDefault(currentQuestion);
        }
        public override void SetCalculatedDefault(Question currentQuestion, object value)
        {
            GetState().SetCalculatedDefault(currentQuestion, value);
        }

        public override object GetEvaluatedDefault(Question currentQuestion)
        {
            return GetState().GetEvaluatedDefault(currentQuestion);
        }
        public override void SetEvaluatedDefault(Question currentQuestion, object value)
        {
            GetState().SetEvaluatedDefault(currentQuestion, value);
        }


        public override List<string> GetSelectedIndices(Question currentQuestion)
        {
            return GetState().GetSelectedIndices(currentQuestion);
        }
        public override void SetSelectedIndices(Question currentQuestion, List<string> value)
        {
            GetState().SetSelectedIndices(currentQuestion, value);
        }

        public override string GetFilterValue(Filter currentFilter)
        {
            return GetState().GetFilterValue(currentFilter);
        }
        public override void SetFilterValue(Filter currentFilter, string value)
        {
            GetState().SetFilterValue(currentFilter, value);
        }

        public override bool GetIsActive(Answer currentAnswer)
        {
            return GetState().GetIsActive(currentAnswer);
        }
        public override void SetIsActive(Answer currentAnswer, bool value)
        {
            GetState().SetIsActive(currentAnswer, value);
        }

        public override bool GetIsActive(Question currentQuestion)
        {
            return GetState().GetIsActive(currentQuestion);
        }
        public override void SetIsActive(Question currentQuestion, bool value)
        {
            GetState().SetIsActive(currentQuestion, value);
        }

        public override bool GetIsActive(Group currentGroup)
        {
            return GetState().GetIsActive(currentGroup);
        }
        public override void SetIsActive(Group currentGroup, bool value)
        {
            GetState().SetIsActive(currentGroup, value);
        }

        public override bool GetAnswerIsActive(Condition currentCondition)
        {
            return GetState().GetAnswerIsActive(currentCondition);
        }
        public override void SetAnswerIsActive(Condition currentCondition, bool value)
        {
            GetState().SetAnswerIsActive(currentCondition, value);
        }

        public override bool GetConditionResult(Condition currentCondition)
        {
            return GetState().GetConditionResult(currentCondition);
        }
        public override void SetConditionResult(Condition currentCondition, bool value)
        {
            GetState().SetConditionResult(currentCondition, value);
        }

        public override bool GetQuestionIsActive(Condition currentCondition)
        {
            return GetState().GetQuestionIsActive(currentCondition);
        }
        public override void SetQuestionIsActive(Condition currentCondition, bool value)
        {
            GetState().SetQuestionIsActive(currentCondition, value);
        }

        public override string GetLastCacheKey(Question currentQuestion)
        {
            return GetState().GetLastCacheKey(currentQuestion);
        }
        public override void SetLastCacheKey(Question currentQuestion, string value)
        {
            GetState().SetLastCacheKey(currentQuestion, value);
        }

        public override bool GetIsVisible(Group currentGroup)
        {
            return GetState().GetIsVisible(currentGroup);
        }
        public override void SetIsVisible(Group currentGroup, bool value)
        {
            GetState().SetIsVisible(currentGroup, value);
        }

        public override bool GetIsVisible(Question currentQuestion)
        {
            return GetState().GetIsVisible(currentQuestion);
        }
        public override void SetIsVisible(Question currentQuestion, bool value)
        {
            GetState().SetIsVisible(currentQuestion, value);
        }

        public override bool GetHasVisibleDesiredChildren(Group currentGroup)
        {
            return GetState().GetHasVisibleDesiredChildren(currentGroup);
        }
        public override void SetHasVisibleDesiredChildren(Group currentGroup, bool value)
        {
            GetState().SetHasVisibleDesiredChildren(currentGroup, value);
        }

        public override Cybevex.Model.AddressBookItem GetSelectedAddress(Question currentQuestion)
        {
            return GetState().GetSelectedAddress(currentQuestion);
        }
        public override void SetSelectedAddress(Question currentQuestion, Cybevex.Model.AddressBookItem value)
        {
            GetState().SetSelectedAddress(currentQuestion, value);
        }

        public override bool GetAddToAddressBook(Question currentQuestion)
        {
            return GetState().GetAddToAddressBook(currentQuestion);
        }
        public override void SetAddToAddressBook(Question currentQuestion, bool value)
        {
            GetState().SetAddToAddressBook(currentQuestion, value);
        }

        public override int GetSelectedAddressBookItem(Question currentQuestion)
        {
            return GetState().GetSelectedAddressBookItem(currentQuestion);
        }
        public override void SetSelectedAddressBookItem(Question currentQuestion, int value)
        {
            GetState().SetSelectedAddressBookItem(currentQuestion, value);
        }

        public override object GetContentData(Question currentQuestion)
        {
            return GetState().GetContentData(currentQuestion);
        }
        public override void SetContentData(Question currentQuestion, object value)
        {
            GetState().SetContentData(currentQuestion, value);
        }

        public override bool GetAddToContentLibrary(Question currentQuestion)
        {
            return GetState().GetAddToContentLibrary(currentQuestion);
        }
        public override void SetAddToContentLibrary(Question currentQuestion, bool value)
        {
            GetState().SetAddToContentLibrary(currentQuestion, value);
        }

        public override string GetNewContentName(Question currentQuestion)
        {
            return GetState().GetNewContentName(currentQuestion);
        }
        public override void SetNewContentName(Question currentQuestion, string value)
        {
            GetState().SetNewContentName(currentQuestion, value);
        }

        public override int GetActivePage(TabGroup currentTabGroup)
        {
            return GetState().GetActivePage(currentTabGroup);
        }
        public override void SetActivePage(TabGroup currentTabGroup, int value)
        {
            GetState().SetActivePage(currentTabGroup, value);
        }

        public override List<UserFilter> GetUserFilters(Question currentQuestion)
        {
            return GetState().GetUserFilters(currentQuestion);
        }
        public override void SetUserFilters(Question currentQuestion, List<UserFilter> value)
        {
            GetState().SetUserFilters(currentQuestion, value);
        }

        public override Guid GetContentItemGuid(Question currentQuestion)
        {
            return GetState().GetContentItemGuid(currentQuestion);
        }
        public override void SetContentItemGuid(Question currentQuestion, Guid value)
        {
            GetState().SetContentItemGuid(currentQuestion, value);
        }

        public override string GetUploadedFileName(Question currentQuestion)
        {
            return GetState().GetUploadedFileName(currentQuestion);
        }
        public override void SetUploadedFileName(Question currentQuestion, string value)
        {
            GetState().SetUploadedFileName(currentQuestion, value);
        }

        public override bool GetCheckedDataParent(Question currentQuestion)
        {
            return GetState().GetCheckedDataParent(currentQuestion);
        }
        public override void SetCheckedDataParent(Question currentQuestion, bool value)
        {
            GetState().SetCheckedDataParent(currentQuestion, value);
        }

        public override bool GetHasActiveDesiredChildren(Group currentGroup)
        {
            return GetState().GetHasActiveDesiredChildren(currentGroup);
        }
        public override void SetHasActiveDesiredChildren(Group currentGroup, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentGroup, value);
        }

        public override bool GetHasActiveDesiredChildren(Question currentQuestion)
        {
            return GetState().GetHasActiveDesiredChildren(currentQuestion);
        }
        public override void SetHasActiveDesiredChildren(Question currentQuestion, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentQuestion, value);
        }

        public override bool GetIsActiveSelf(Answer currentAnswer)
        {
            return GetState().GetIsActiveSelf(currentAnswer);
        }
        public override void SetIsActiveSelf(Answer currentAnswer, bool value)
        {
            GetState().SetIsActiveSelf(currentAnswer, value);
        }

        public override bool GetIsActiveSelf(Group currentGroup)
        {
            return GetState().GetIsActiveSelf(currentGroup);
        }
        public override void SetIsActiveSelf(Group currentGroup, bool value)
        {
            GetState().SetIsActiveSelf(currentGroup, value);
        }

        public override bool GetIsActiveSelf(Question currentQuestion)
        {
            return GetState().GetIsActiveSelf(currentQuestion);
        }
        public override void SetIsActiveSelf(Question currentQuestion, bool value)
        {
            GetState().SetIsActiveSelf(currentQuestion, value);
        }

        public override bool GetIsVisibleSelf(Group currentGroup)
        {
            return GetState().GetIsVisibleSelf(currentGroup);
        }
        public override void SetIsVisibleSelf(Group currentGroup, bool value)
        {
            GetState().SetIsVisibleSelf(currentGroup, value);
        }

        public override bool GetIsVisibleSelf(Question currentQuestion)
        {
            return GetState().GetIsVisibleSelf(currentQuestion);
        }
        public override void SetIsVisibleSelf(Question currentQuestion, bool value)
        {
            GetState().SetIsVisibleSelf(currentQuestion, value);
        }

        public override bool GetHasActiveDesiredChildren(Column currentColumn)
        {
            return GetState().GetHasActiveDesiredChildren(currentColumn);
        }
        public override void SetHasActiveDesiredChildren(Column currentColumn, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentColumn, value);
        }

        public override bool GetHasActiveDesiredChildren(Section currentSection)
        {
            return GetState().GetHasActiveDesiredChildren(currentSection);
        }
        public override void SetHasActiveDesiredChildren(Section currentSection, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentSection, value);
        }

        public override bool GetHasActiveDesiredChildren(TabGroup currentTabGroup)
        {
            return GetState().GetHasActiveDesiredChildren(currentTabGroup);
        }
        public override void SetHasActiveDesiredChildren(TabGroup currentTabGroup, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentTabGroup, value);
        }

        public override bool GetHasActiveDesiredChildren(TabPage currentTabPage)
        {
            return GetState().GetHasActiveDesiredChildren(currentTabPage);
        }
        public override void SetHasActiveDesiredChildren(TabPage currentTabPage, bool value)
        {
            GetState().SetHasActiveDesiredChildren(currentTabPage, value);
        }


        public override bool GetHasVisibleDesiredChildren(Column currentColumn)
        {
            return GetState().GetHasVisibleDesiredChildren(currentColumn);
        }
        public override void SetHasVisibleDesiredChildren(Column currentColumn, bool value)
        {
            GetState().SetHasVisibleDesiredChildren(currentColumn, value);
        }

        public override bool GetHasVisibleDesiredChildren(Section currentSection)
        {
            return GetState().GetHasVisibleDesiredChildren(currentSection);
        }
        public override void SetHasVisibleDesiredChildren(Section currentSection, bool value)
        {
            GetState().SetHasVisibleDesiredChildren(currentSection, value);
        }
        public override bool GetHasVisibleDesiredChildren(TabGroup currentTabGroup)
        {
            return GetState().GetHasVisibleDesiredChildren(currentTabGroup);
        }
        public override void SetHasVisibleDesiredChildren(TabGroup currentTabGroup, bool value)
        {
            GetState().SetHasVisibleDesiredChildren(currentTabGroup, value);
        }
        public override bool GetHasVisibleDesiredChildren(TabPage currentTabPage)
        {
            return GetState().GetHasVisibleDesiredChildren(currentTabPage);
        }
        public override void SetHasVisibleDesiredChildren(TabPage currentTabPage, bool value)
        {
            GetState().SetHasVisibleDesiredChildren(currentTabPage, value);
        }


        public override bool GetIsActive(Column currentColumn)
        {
            return GetState().GetIsActive(currentColumn);
        }
        public override void SetIsActive(Column currentColumn, bool value)
        {
            GetState().SetIsActive(currentColumn, value);
        }

        public override bool GetIsActive(Section currentSection)
        {
            return GetState().GetIsActive(currentSection);
        }
        public override void SetIsActive(Section currentSection, bool value)
        {
            GetState().SetIsActive(currentSection, value);
        }

        public override bool GetIsActive(TabGroup currentTabGroup)
        {
            return GetState().GetIsActive(currentTabGroup);
        }
        public override void SetIsActive(TabGroup currentTabGroup, bool value)
        {
            GetState().SetIsActive(currentTabGroup, value);
        }

        public override bool GetIsActive(TabPage currentTabPage)
        {
            return GetState().GetIsActive(currentTabPage);
        }
        public override void SetIsActive(TabPage currentTabPage, bool value)
        {
            GetState().SetIsActive(currentTabPage, value);
        }


        public override bool GetIsVisible(Column currentColumn)
        {
            return GetState().GetIsVisible(currentColumn);
        }
        public override void SetIsVisible(Column currentColumn, bool value)
        {
            GetState().SetIsVisible(currentColumn, value);
        }

        public override bool GetIsVisible(Section currentSection)
        {
            return GetState().GetIsVisible(currentSection);
        }
        public override void SetIsVisible(Section currentSection, bool value)
        {
            GetState().SetIsVisible(currentSection, value);
        }

        public override bool GetIsVisible(TabGroup currentTabGroup)
        {
            return GetState().GetIsVisible(currentTabGroup);
        }
        public override void SetIsVisible(TabGroup currentTabGroup, bool value)
        {
            GetState().SetIsVisible(currentTabGroup, value);
        }

        public override bool GetIsVisible(TabPage currentTabPage)
        {
            return GetState().GetIsVisible(currentTabPage);
        }
        public override void SetIsVisible(TabPage currentTabPage, bool value)
        {
            GetState().SetIsVisible(currentTabPage, value);
        }

        public override string GetOutputValue(ActionInput currentActionInput)
        {
            return GetState().GetOutputValue(currentActionInput);
        }
        public override void SetOutputValue(ActionInput currentActionInput, string value)
        {
            GetState().SetOutputValue(currentActionInput, value);
        }

        public override ActionResult GetResult(Action currentAction)
        {
            return GetState().GetResult(currentAction);
        }
        public override void SetResult(Action currentAction, ActionResult value)
        {
            GetState().SetResult(currentAction, value);
        }
        /// <summary>
        /// Resolves the current row afresh on every call and caches no row reference. Moves,
        /// inserts and changes to a parent's index therefore take effect at once.
        /// </summary>
        private InternalPropertyState GetState()
        {
            return GetList()[CurrentIndex];
        }

        /// <summary>
        /// Asks the parent for the list kept under this object as key. For a nested repeat, the
        /// parent answers from the child lists of its own current row, so with Top on row 1, Mid's
        /// list is the one stored in Top's row 1.
        /// </summary>
        internal List<InternalPropertyState> GetList()
        {
            return ParentState.GetChildRepeatState(this);
        }

        /// <summary>
        /// Attaches state as a nested repeat in four steps: it is recorded in ChildRepeats,
        /// registered with row 0 of this repeat, given this object as parent, then given one row.
        /// ParentState must be set before the Count assignment because the child's Count reads its
        /// list through it. This repeat needs a row 0, or the List indexer throws.
        /// </summary>
        public void AddChildRepeat(RepeatingPropertyState state)
        {
            ChildRepeats.Add(state);
            GetList()[0].AddChildRepeat(state);
            state.ParentState = this;
            state.Count = 1;
        }

        /// <summary>
        /// Answers a nested repeat's GetList by looking up state in the ChildStates of this
        /// repeat's current row. Switching CurrentIndex here therefore switches which rows every
        /// nested repeat sees.
        /// </summary>
        public List<InternalPropertyState> GetChildRepeatState(RepeatingPropertyState state)
        {
            return ParentState.GetChildRepeatState(this)[CurrentIndex].ChildStates[state];
        }

        public override bool IsRepeatedState
        {
            get { return true; }
        }

        public override string GetTempValue(Question currentQuestion)
        {
            return GetState().GetTempValue(currentQuestion);
        }
        public override void SetTempValue(Question currentQuestion, string value)
        {
            GetState().SetTempValue(currentQuestion, value);
        }

        public override bool GetIsVisibleSelf(Column currentColumn)
        {
            return GetState().GetIsVisibleSelf(currentColumn);
        }
        public override void SetIsVisibleSelf(Column currentColumn, bool value)
        {
            GetState().SetIsVisibleSelf(currentColumn, value);
        }

        public override bool GetIsVisibleSelf(Section currentSection)
        {
            return GetState().GetIsVisibleSelf(currentSection);
        }
        public override void SetIsVisibleSelf(Section currentSection, bool value)
        {
            GetState().SetIsVisibleSelf(currentSection, value);
        }

        public override bool GetIsVisibleSelf(TabGroup currentTabGroup)
        {
            return GetState().GetIsVisibleSelf(currentTabGroup);
        }
        public override void SetIsVisibleSelf(TabGroup currentTabGroup, bool value)
        {
            GetState().SetIsVisibleSelf(currentTabGroup, value);
        }

        public override bool GetIsVisibleSelf(TabPage currentTabPage)
        {
            return GetState().GetIsVisibleSelf(currentTabPage);
        }
        public override void SetIsVisibleSelf(TabPage currentTabPage, bool value)
        {
            GetState().SetIsVisibleSelf(currentTabPage, value);
        }

        public override bool GetIsActiveSelf(Column currentColumn)
        {
            return GetState().GetIsActiveSelf(currentColumn);
        }
        public override void SetIsActiveSelf(Column currentColumn, bool value)
        {
            GetState().SetIsActiveSelf(currentColumn, value);
        }

        public override bool GetIsActiveSelf(Section currentSection)
        {
            return GetState().GetIsActiveSelf(currentSection);
        }
        public override void SetIsActiveSelf(Section currentSection, bool value)
        {
            GetState().SetIsActiveSelf(currentSection, value);
        }

        public override bool GetIsActiveSelf(TabGroup currentTabGroup)
        {
            return GetState().GetIsActiveSelf(currentTabGroup);
        }
        public override void SetIsActiveSelf(TabGroup currentTabGroup, bool value)
        {
            GetState().SetIsActiveSelf(currentTabGroup, value);
        }

        public override bool GetIsActiveSelf(TabPage currentTabPage)
        {
            return GetState().GetIsActiveSelf(currentTabPage);
        }
        public override void SetIsActiveSelf(TabPage currentTabPage, bool value)
        {
            GetState().SetIsActiveSelf(currentTabPage, value);
        }

        /// <summary>
        /// Depth-first search, by reference, of the nested-repeat tree below this object. This
        /// object itself is not counted, and an empty ChildRepeats gives false. ForEachPathPartial
        /// uses it to stop climbing at a level that contains its target.
        /// </summary>
        public bool HasChildRepeatState(PropertyState state)
        {
            foreach (PropertyState child in ChildRepeats)
            {
                if (object.ReferenceEquals(child, state))
                {
                    return true;
                }
                else if (child is RepeatingPropertyState && ((RepeatingPropertyState)child).HasChildRepeatState(state))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
