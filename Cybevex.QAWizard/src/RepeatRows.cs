/*
 * Holds the repeated rows of one repeat source (a page or section node) in a tree, where each row
 * can own child row collections and each collection can point back to the row that contains it.
 * The walkers climb to a shared ancestor through ParentState, then descend through ChildRepeats to
 * the collection whose node matches a target, and run a callback on every row there. The Action
 * variants set RepeatSourceCurrentRow on the Page or Section of each enclosing row while the
 * callback runs, then clear it. Add, Insert and Clear raise no events, so callers announce changes
 * through OnRowAdded, OnRowsAdded or OnInsertRow.
 */
using Cybevex.Model;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class RepeatRows : IList<RepeatRow>, INotifyPropertyChanged
    {
        /// <summary>
        /// Backing store for the IList members; rows keep their order here, and MoveState reorders
        /// them in place.
        /// </summary>
        private List<RepeatRow> m_RepeatRows = new List<RepeatRow>();

        /// <summary>
        /// Row of the enclosing collection that owns this collection; null at the top of the tree,
        /// which is where the upward walks in the path methods stop.
        /// </summary>
        public RepeatRow ParentState { get; set; }

        /// <summary>
        /// Node this collection repeats; its ObjectId is what ForEachUntil and ForEachUntilAction
        /// compare to find the target level.
        /// </summary>
        public IRepeatSource AssociatedQANode { get; set; }

        public RepeatRows()
        {
        }

        public RepeatRows(IRepeatSource associatedQANode)
        {
            AssociatedQANode = associatedQANode;
        }

        public int Count
        {
            get { return m_RepeatRows.Count; }
        }

        public void ForEach(Action<RepeatRow> func)
        {
            // Count is read again on each pass, so rows that func adds are visited as well.
            for (int i = 0; i < Count; i++)
            {
                func(m_RepeatRows[i]);
            }
        }

        /// <summary>
        /// Climbs from this collection to the one that is parent's own collection or contains it,
        /// then descends from there to child's level and calls func on each row at that level.
        /// </summary>
        public void ForEachPathPartial(RepeatRow parent, RepeatRow child, bool includeParent, Action<RepeatRow> func)
        {
            // When this collection is parent's direct child and the parent itself is not wanted,
            // descending from here skips the parent level.
            if (ParentState != null && ParentState == parent && !includeParent)
            {
                ForEachUntil(child, func);
                return;
            }

            if (parent != null)
            {
                // A match here means the walk is already high enough: this collection is parent's
                // own, or parent's collection sits somewhere below it.
                if (parent.RepeatRows == this || HasChildRepeatState(parent.RepeatRows))
                {
                    ForEachUntil(child, func);
                    return;
                }
            }

            if (ParentState != null)
            {
                // Not high enough yet, so recurse one level up through the row that owns this
                // collection.
                if (parent == null || !HasChildRepeatState(parent.RepeatRows))
                {
                    ParentState.RepeatRows.ForEachPathPartial(parent, child, includeParent, func);
                    return;
                }
            }

            // Reached with no ParentState, i.e. at the root, or when parent's collection lies
            // below this one; the descent starts here.
            ForEachUntil(child, func);
        }

        /// <summary>
        /// Finds the target level by comparing node ids, not collection references, so every
        /// collection of the same node is visited. With rows A and B, each holding a child
        /// collection of node X, and child in X, func runs on the rows of both.
        /// </summary>
        public void ForEachUntil(RepeatRow child, Action<RepeatRow> func)
        {
            // child.RepeatRows must be set, which Add and Insert do, or this line fails.
            if (child.RepeatRows.AssociatedQANode.ObjectId == AssociatedQANode.ObjectId)
            {
                ForEach(func);
                return;
            }

            foreach (var row in m_RepeatRows)
            {
                foreach (var childReapeatRow in row.ChildRepeats)
                {
                    childReapeatRow.ForEachUntil(child, func);
                }
            }
        }

        /// <summary>
        /// For the duration of each func call, the Page or Section of the row's owning collection
        /// has RepeatSourceCurrentRow pointing at that row, so code run by func can read the
        /// current repeat row from the node.
        /// </summary>
        public void ForEachAction(Action<RepeatRow> func)
        {
            for (int i = 0; i < Count; i++)
            {
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = m_RepeatRows[i];
                }
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = m_RepeatRows[i];
                }
                // The current row is cleared after func returns, so no node points at a row once
                // the loop moves on.
                func(m_RepeatRows[i]);
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }

                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }
            }
        }

        /// <summary>
        /// Same as ForEachAction, but each func call is awaited before the next row's current row
        /// is set; rows are processed one at a time, never concurrently, which the shared
        /// RepeatSourceCurrentRow needs.
        /// </summary>
        public async Task ForEachActionAsync(Func<RepeatRow, Task> func)
        {
            for (int i = 0; i < Count; i++)
            {
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = m_RepeatRows[i];
                }
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = m_RepeatRows[i];
                }
                await func(m_RepeatRows[i]);
                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }

                if (m_RepeatRows[i].RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)m_RepeatRows[i].RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }
            }
        }

        /// <summary>
        /// Unlike ForEachPathPartial, starts the descent here as soon as there is no ParentState,
        /// and has no includeParent choice; the target level is given by stopId instead of a row.
        /// </summary>
        public void ForEachPathPartialAction(RepeatRow parent, Guid stopId, Action<RepeatRow> func)
        {
            if (ParentState == null)
            {
                ForEachUntilAction(stopId, func);
                return;
            }
            if (parent != null)
            {
                if (parent.RepeatRows == this || HasChildRepeatState(parent.RepeatRows))
                {
                    ForEachUntilAction(stopId, func);
                    return;
                }
            }

            // Neither this collection nor any below it holds parent's collection, so try one level
            // up.
            ParentState.RepeatRows.ForEachPathPartialAction(parent, stopId, func);
        }

        /// <summary>
        /// Async form of ForEachPathPartialAction with the same climb; each level's work is awaited
        /// before the method returns.
        /// </summary>
        public async Task ForEachPathPartialActionAsync(RepeatRow parent, Guid stopId, Func<RepeatRow, Task> func)
        {
            if (ParentState == null)
            {
                await ForEachUntilActionAsync(stopId, func);
                return;
            }

            if (parent != null)
            {
                if (parent.RepeatRows == this || HasChildRepeatState(parent.RepeatRows))
                {
                    await ForEachUntilActionAsync(stopId, func);
                    return;
                }
            }

            await ParentState.RepeatRows.ForEachPathPartialActionAsync(parent, stopId, func);
        }

        /// <summary>
        /// Descends the tree until the collection whose node id equals stopId, then runs
        /// ForEachAction there. On the way down, each ancestor row is set as its node's current row
        /// while its children are walked, so by the time func runs every enclosing Page and Section
        /// points at the row being traversed.
        /// </summary>
        public void ForEachUntilAction(Guid stopId, Action<RepeatRow> func)
        {
            if (stopId == AssociatedQANode.ObjectId)
            {
                ForEachAction(func);
                return;
            }

            foreach (var row in m_RepeatRows)
            {
                if (row.RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = row;
                }
                if (row.RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = row;
                }
                // The outer row stays current while all its child collections are walked, and is
                // cleared only after they finish.
                foreach (var childReapeatRow in row.ChildRepeats)
                {
                    childReapeatRow.ForEachUntilAction(stopId, func);
                }
                if (row.RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }

                if (row.RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }
            }
        }

        /// <summary>
        /// Async form of ForEachUntilAction; each child walk is awaited in order, so the ancestor's
        /// current row stays set until that row's whole subtree is done.
        /// </summary>
        public async Task ForEachUntilActionAsync(Guid stopId, Func<RepeatRow, Task> func)
        {
            if (stopId == AssociatedQANode.ObjectId)
            {
                await ForEachActionAsync(func);
                return;
            }

            foreach (var row in m_RepeatRows)
            {
                if (row.RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = row;
                }
                if (row.RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = row;
                }
                foreach (var childReapeatRow in row.ChildRepeats)
                {
                    await childReapeatRow.ForEachUntilActionAsync(stopId, func);
                }
                if (row.RepeatRows.AssociatedQANode is Page)
                {
                    ((Page)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }

                if (row.RepeatRows.AssociatedQANode is Section)
                {
                    ((Section)row.RepeatRows.AssociatedQANode).RepeatSourceCurrentRow = null;
                }
            }
        }

        /// <summary>
        /// Shifts the rows between the two indexes by one and drops the moved row into the gap,
        /// then raises RowMoved. With [A,B,C,D], moving 1 to 3 gives [A,C,D,B]; moving 3 to 1 gives
        /// [A,D,B,C]. Both indexes must be in range.
        /// </summary>
        public void MoveState(int moveFromIndex, int moveToIndex)
        {
            var state = m_RepeatRows[moveFromIndex];

            if (moveFromIndex < moveToIndex)
            {
                // Moving down: each row between the two positions slides up one slot, overwriting
                // the moved row's old place first.
                for (var i = moveFromIndex; i <= moveToIndex - 1; i++)
                {
                    m_RepeatRows[i] = m_RepeatRows[i + 1];
                }
            }
            else
            {
                // Moving up: rows slide down one slot, working from moveFromIndex back towards
                // moveToIndex.
                for (var i = moveFromIndex; i >= moveToIndex + 1; i += -1)
                {
                    m_RepeatRows[i] = m_RepeatRows[i - 1];
                }
            }

            m_RepeatRows[moveToIndex] = state;

            OnRowMoved();
        }

        public RepeatRows Clone()
        {
            return null;
        }

        /// <summary>
        /// Searches the child collections below this one, at any depth, for the exact collection
        /// instance given; used by the path walks to decide whether to climb further.
        /// </summary>
        internal bool HasChildRepeatState(RepeatRows state)
        {
            if (state == null)
            {
                return false;
            }

            foreach (var row in m_RepeatRows)
            {
                // Returns false at the first row found with no child collections, without looking
                // at later rows.
                if (row.ChildRepeats.Count == 0)
                {
                    return false;
                }

                foreach (var childRow in row.ChildRepeats)
                {
                    if (childRow == state)
                    {
                        return true;
                    }

                    if (childRow.HasChildRepeatState(state))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        public int IndexOf(RepeatRow item)
        {
            return m_RepeatRows.IndexOf(item);
        }

        /// <summary>
        /// Stamping the owner is what lets the walkers read row.RepeatRows.AssociatedQANode; no
        /// event is raised, so call OnInsertRow afterwards.
        /// </summary>
        public void Insert(int index, RepeatRow item)
        {
            item.RepeatRows = this;
            m_RepeatRows.Insert(index, item);
        }

        /// <summary>
        /// Announces a row already placed at index; the row is read from the list, so the Insert
        /// must come first.
        /// </summary>
        public void OnInsertRow(int index)
        {
            // Event args are built only when someone listens to either event.
            if (m_RowsModified != null || m_PropertyChanged != null)
            {
                var args = new RepeatModifiedEventArgs(this, index, m_RepeatRows[index]);
                args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Add;

                m_RowsModified?.Invoke(args);
                OnCountPropertyChanged("Count", args);
            }
        }

        /// <summary>
        /// The setter stores the row as given and raises no event.
        /// </summary>
        public RepeatRow this[int index]
        {
            get
            {
                return m_RepeatRows[index];
            }
            set
            {
                m_RepeatRows[index] = value;
            }
        }

        /// <summary>
        /// Sets the owner as Insert does; call OnRowAdded afterwards to notify listeners.
        /// </summary>
        public void Add(RepeatRow item)
        {
            item.RepeatRows = this;
            m_RepeatRows.Add(item);
        }

        /// <summary>
        /// Assumes the row being announced is the last one, so it belongs right after Add.
        /// </summary>
        public void OnRowAdded()
        {
            OnRowAdded(m_RepeatRows.Count - 1);
        }

        public void OnRowAdded(int rowIndex)
        {
            RepeatModifiedEventArgs args = null;
            // Each notification raises ModifiedRows first and then PropertyChanged for Count
            // carrying the same args.
            if (m_RowsModified != null || m_PropertyChanged != null)
            {
                args = new RepeatModifiedEventArgs(this, rowIndex, m_RepeatRows[rowIndex]);
                args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Add;

                m_RowsModified?.Invoke(args);
                OnCountPropertyChanged("Count", args);
            }
        }

        /// <summary>
        /// One notification for a batch; an empty list raises nothing. The indexes are resolved
        /// into rows only when RepeatModifiedEventArgs.Rows is enumerated.
        /// </summary>
        public void OnRowsAdded(List<int> addedRowIndexes)
        {
            RepeatModifiedEventArgs args = null;

            if (m_RowsModified != null || m_PropertyChanged != null)
            {
                if (addedRowIndexes.Count > 0)
                {
                    args = new RepeatModifiedEventArgs(this, addedRowIndexes);
                    args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Add;

                    m_RowsModified?.Invoke(args);
                    OnCountPropertyChanged("Count", args);
                }
            }
        }

        /// <summary>
        /// Batch notification that carries the row objects themselves, so listeners do not depend
        /// on the indexes staying valid.
        /// </summary>
        public void OnRowsAdded(List<RepeatRow> addedRows)
        {
            RepeatModifiedEventArgs args = null;

            if (m_RowsModified != null || m_PropertyChanged != null)
            {
                if (addedRows.Count > 0)
                {
                    args = new RepeatModifiedEventArgs(this, addedRows);
                    args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Add;

                    m_RowsModified?.Invoke(args);
                    OnCountPropertyChanged("Count", args);
                }
            }
        }

        /// <summary>
        /// Empties the list without Cleanup on the rows and without any event.
        /// </summary>
        public void Clear()
        {
            m_RepeatRows.Clear();
        }

        public bool Contains(RepeatRow item)
        {
            return m_RepeatRows.Contains(item);
        }

        public void CopyTo(RepeatRow[] array, int arrayIndex)
        {
            m_RepeatRows.CopyTo(array, arrayIndex);
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        /// <summary>
        /// The index is taken before removal so the Delete event can report where the row was; the
        /// finally block raises the events after Remove has run.
        /// </summary>
        public bool Remove(RepeatRow item)
        {
            int index = m_RepeatRows.IndexOf(item);

            try
            {
                return m_RepeatRows.Remove(item);
            }
            finally
            {
                if (m_RowsModified != null || m_PropertyChanged != null)
                {
                    var args = new RepeatModifiedEventArgs(this, index, item);
                    args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Delete;

                    m_RowsModified?.Invoke(args);
                    OnCountPropertyChanged("Count", args);
                }
            }
        }

        /// <summary>
        /// Unlike Remove, calls Cleanup on the row before taking it out, detaching its own
        /// subscribers and those of its child collections.
        /// </summary>
        public void RemoveAt(int index)
        {
            var state = m_RepeatRows[index];
            state.Cleanup();
            m_RepeatRows.RemoveAt(index);

            if (m_RowsModified != null || m_PropertyChanged != null)
            {
                var args = new RepeatModifiedEventArgs(this, index, state);
                args.ModificationType = RepeatModifiedEventArgs.RepeatModificationType.Delete;

                m_RowsModified?.Invoke(args);
                OnCountPropertyChanged("Count", args);
            }
        }

        public System.Collections.Generic.IEnumerator<RepeatRow> GetEnumerator()
        {
            return m_RepeatRows.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_RepeatRows.GetEnumerator();
        }

        /// <summary>
        /// Backing delegate behind ModifiedRows, kept private so the add accessor can refuse
        /// duplicates.
        /// </summary>
        private event RowsModifiedEventHandler m_RowsModified;

        public event RowsModifiedEventHandler ModifiedRows
        {
            add
            {
                // A handler that equals one already present, same method on the same target, is
                // not added again, so a repeated subscribe still gives one call per event.
                if (m_RowsModified == null || !m_RowsModified.GetInvocationList().Contains(value))
                {
                    m_RowsModified += value;
                }
            }
            remove
            {
                m_RowsModified -= value;
            }
        }

        /// <summary>
        /// Wraps the row-level args in CountChangedEventArgs so PropertyChanged listeners can see
        /// which rows changed.
        /// </summary>
        protected void OnCountPropertyChanged(string name, RepeatModifiedEventArgs repeatArgs)
        {
            m_PropertyChanged?.Invoke(this, new CountChangedEventArgs(name, repeatArgs));
        }

        private event PropertyChangedEventHandler m_PropertyChanged;

        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                {
                    m_PropertyChanged += value;
                }
            }
            remove
            {
                m_PropertyChanged -= value;
            }
        }

        private event RowMovedEventHandler m_RowMoved;

        public event RowMovedEventHandler RowMoved
        {
            add
            {
                if (m_RowMoved == null || !m_RowMoved.GetInvocationList().Contains(value))
                {
                    m_RowMoved += value;
                }
            }
            remove
            {
                m_RowMoved -= value;
            }
        }

        /// <summary>
        /// Raises RowMoved; the event carries no arguments, so listeners re-read the list.
        /// </summary>
        public void OnRowMoved()
        {
            if (m_RowMoved != null)
                m_RowMoved();
        }

        /// <summary>
        /// Cascades Cleanup through every row and then drops all subscribers of the three events;
        /// rows stay in the list.
        /// </summary>
        public void Cleanup()
        {
            foreach (var row in m_RepeatRows)
            {
                row.Cleanup();
            }
            m_RowsModified = null;
            m_PropertyChanged = null;
            m_RowMoved = null;
        }
    }

    /// <summary>
    /// PropertyChanged args for Count that carry the row-level change behind it.
    /// </summary>
    public class CountChangedEventArgs : PropertyChangedEventArgs
    {
        public RepeatModifiedEventArgs RowEvents { get; set; }

        public CountChangedEventArgs(string name, RepeatModifiedEventArgs repeatArgs) : base(name)
        {
            RowEvents = repeatArgs;
        }
    }

    /// <summary>
    /// Describes one add or delete on a RepeatRows: either a single row with its index, a list of
    /// row indexes, or a list of rows.
    /// </summary>
    public class RepeatModifiedEventArgs : EventArgs
    {
        public enum RepeatModificationType
        {
            /// <summary>
            /// Values start at 1, so a default of 0 is not a named type.
            /// </summary>
            Add = 1,
            Delete = 2
        }

        public RepeatModificationType ModificationType { get; set; }

        public RepeatRows Source { get; private set; }

        int _index;
        RepeatRow _repeatRow;

        List<int> _addedRowIndexes;
        List<RepeatRow> _addedRows;

        /// <summary>
        /// Yields the single row when one was given; otherwise the stored row list, or else the
        /// stored indexes looked up in Source at the time of enumeration, so index-based args
        /// reflect the list as it is then.
        /// </summary>
        public IEnumerable<RepeatRow> Rows
        {
            get
            {
                if (_repeatRow != null)
                {
                    yield return _repeatRow;
                    yield break;
                }

                if (_addedRows != null)
                {
                    foreach (RepeatRow row in _addedRows)
                    {
                        yield return row;
                    }
                }
                else
                {
                    foreach (int index in _addedRowIndexes)
                    {
                        yield return Source[index];
                    }
                }
            }
        }

        /// <summary>
        /// Used for single-row add and delete; the index is kept alongside the row.
        /// </summary>
        public RepeatModifiedEventArgs(RepeatRows source, int index, RepeatRow row)
        {
            Source = source;
            _index = index;
            _repeatRow = row;
        }

        /// <summary>
        /// Batch form by index; the rows are looked up later through Source.
        /// </summary>
        public RepeatModifiedEventArgs(RepeatRows source, List<int> addedRowIndexes)
        {
            Source = source;
            _addedRowIndexes = addedRowIndexes;
        }

        /// <summary>
        /// Batch form holding the rows directly.
        /// </summary>
        public RepeatModifiedEventArgs(RepeatRows source, List<RepeatRow> addedRows)
        {
            Source = source;
            _addedRows = addedRows;
        }
    }
}
