using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class RepeatRow
    {
        public RepeatRows RepeatRows { get; set; }
        public IList<ILayoutNode> Children { get; set; }
        public List<RepeatRows> ChildRepeats { get; set; }
        public bool IsDataRow { get; set; }
        public int DataIndex { get; set; }

        public object DataValue { get; set; }

        public Guid InstanceId { get; set; }

        public RepeatRow(int capacity)
        {
            DataValue = null;
            InstanceId = Guid.NewGuid();
            Children = new List<ILayoutNode>(capacity);
            ChildRepeats = new List<RepeatRows>();
        }

        public void AddChildRepeat(RepeatRows state)
        {
            ChildRepeats.Add(state);
            state.ParentState = this;
        }

        public ILayoutNode FindChildObject(Guid objectId)
        {
            foreach(var child in Children)
            {
                // Guid.Empty with isInCorrectFragment true means every id match counts, since
                // sub-fragments are never entered here.
                var result = FindChildObjectInternal(Guid.Empty, objectId, child, false, true);
                if (result != null)
                {
                    return result;
                }
            }
            return null;
        }

        public ILayoutNode FindChildObjectDeep(Guid fragmentGuid, Guid objectId)
        {
            // Ids can repeat across fragment instances, so a match is only accepted once the walk
            // is inside the fragment whose InstanceId equals fragmentGuid.
            bool isInCorrectFragment = RepeatRows.AssociatedQANode.WizardFragment.InstanceId == fragmentGuid;
            foreach(var child in Children)
            {
                var result = FindChildObjectInternal(fragmentGuid, objectId, child, true, isInCorrectFragment);
                if (result != null)
                {
                    return result;
                }
            }
            return null;
        }

        /// <summary>
        /// Finds a repeated row for the question.
        /// </summary>
        /// <param name="objectId">Object id to find.</param>
        /// <param name="isDeep">Whether to specifically look in subfragments.</param>
        /// <returns>ILayoutNode that matches the id or null.</returns>
        private ILayoutNode FindChildObjectInternal(Guid fragmentGuid, Guid objectId, ILayoutNode currentNode, bool isDeep, bool isInCorrectFragment)
        {
            if (currentNode.ObjectId == objectId && isInCorrectFragment)
            {
                return currentNode;
            }

            // Sub-fragments are only entered in a deep search; a shallow search stays within this
            // row's own fragment.
            if (currentNode is IContainer && (isDeep || !(currentNode is SubFragmentNode)))
            {
                if (currentNode is SubFragmentNode)
                {
                    // Once inside the wanted fragment, a nested sub-fragment belongs to another
                    // fragment, so the search stops on this branch instead of matching ids there.
                    if (isInCorrectFragment)
                    {
                        return null;
                    }

                    // Entering a sub-fragment resets the flag: matches inside it count only if
                    // that sub-fragment's instance is the one sought, and a match found earlier
                    // outside it is ignored from here down.
                    isInCorrectFragment = ((SubFragmentNode)currentNode).ProjectFragment.InstanceId == fragmentGuid;
                }

                foreach (ILayoutNode node in ((IContainer)currentNode).Children)
                {
                    ILayoutNode result = FindChildObjectInternal(fragmentGuid, objectId, node, isDeep, isInCorrectFragment);
                    if (result != null)
                    {
                        return result;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Builds a path to this row through repeats.
        /// </summary>
        /// <returns>A string like 1,1,0. Each int represents the index of the state.</returns>
        public string RepeatPath()
        {
            var state = this;
            var fragment = RepeatRows.AssociatedQANode.WizardFragment;
            string path = "";
            do
            {
                // Indices are prepended, so the outermost repeat comes first; a row at index 2
                // under a parent row at index 0 gives "0,2,".
                path = state.RepeatRows.IndexOf(state).ToString() + "," + path;
                state = state.RepeatRows.ParentState;
            } while(state != null && (object)state.RepeatRows.AssociatedQANode.WizardFragment == (object)fragment);

            if (path.Length > 0)
            {
                // Drops the trailing comma left by the first prepend; the loop always runs once,
                // so the path is never empty here.
                path = path.Substring(0, path.Length -1);
            }

            return path;
        }

        /// <summary>
        /// Walks the repeat path.
        /// stopping at the parent state for the question.
        /// </summary>
        /// <param name="includeParent">Should the parent state be included as well.</param>
        /// <param name="parent">Parent state.</param>
        /// <param name="child">Child state.</param>
        /// <param name="func">Function to execute.</param>
        public void ForEachPathPartial(RepeatRow parent, RepeatRow child, bool includeParent, Action<RepeatRow> func)
        {
            // If we are at the correct row and are not to include it or we 
            // are in the path of the child question at this row stop traversing.
            if ((this == parent && !includeParent) || HasChildRepeatState(parent))
            {
                func(this);
                return;
            }

            RepeatRows.ForEachPathPartial(parent, child, includeParent, func);
        }

        internal bool HasChildRepeatState(RepeatRow state)
        {
            // A null row is never inside a child repeat, which also ends the recursion.
            if (state == null) return false;

            foreach (var childState in ChildRepeats)
            {
                // Recurses through the nested RepeatRows, comparing against the target row's
                // owning RepeatRows rather than the row itself.
                if (childState == state.RepeatRows || childState.HasChildRepeatState(state.RepeatRows))
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Walks the entire repeat tree from this row.
        /// Yields all the questions on every subsequent row.
        /// </summary>
        /// <returns>An enumerable list of questions.</returns>
        public IEnumerable<Question> GetAllChildQuestions()
        {
            // An explicit stack replaces recursion so deep layouts cannot overflow the call stack;
            // children are pushed in reverse so they pop in document order.
            var nodes = new Stack<object>();
            nodes.Push(this);

            while (nodes.Count > 0)
            {
                var node = nodes.Pop();

                if (node is Question)
                {
                    yield return (Question)node;
                }
                else
                {
                    if (node is RepeatRow)
                    {
                        foreach (var child in ((RepeatRow)node).Children.Reverse())
                        {
                            nodes.Push(child);
                        }
                    }
                    else if (node is IContainer && !(node is SubFragmentNode))
                    {
                        IEnumerable<ILayoutNode> children = ((IContainer)node).Children;
                        var list = children as IList<ILayoutNode>;
                        if (list != null)
                        {
                            // Use the IList indexer instead of creating an enumerator.
                            for (int i = list.Count - 1; i >= 0; i--)
                                nodes.Push(list[i]);
                        }
                        else
                        {
                            foreach (var child in children.Reverse())
                                nodes.Push(child);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Iterates the tree looking for non-repeating questions.
        /// Returns questions as long as they are not in a repeat section (nested sections work).
        /// </summary>
        /// <returns>An enumerable list of questions.</returns>
        public IEnumerable<Question> GetAllNonRepeatingQuestions()
        {
            var nodes = new Stack<object>();
            nodes.Push(this);

            while (nodes.Count > 0)
            {
                var node = nodes.Pop();

                if (node is Question)
                {
                    yield return (Question)node;
                }
                else
                {
                    if (node is RepeatRow)
                    {
                        foreach (var child in ((RepeatRow)node).Children.Reverse())
                        {
                            nodes.Push(child);
                        }
                    }
                    else if (node is IContainer && !(node is SubFragmentNode))
                    {
                        // Repeated sections are skipped entirely, including any nested questions;
                        // non-repeated sections are still entered, so nesting of plain sections
                        // works.
                        if (!(node is Section) || !((Section)node).SectionModel.IsRepeated)
                        {
                            IEnumerable<ILayoutNode> children = ((IContainer)node).Children;
                            var list = children as IList<ILayoutNode>;
                            if (list != null)
                            {
                                // Use the IList indexer instead of creating an enumerator.
                                for (int i = list.Count - 1; i >= 0; i--)
                                    nodes.Push(list[i]);
                            }
                            else
                            {
                                foreach (var child in children.Reverse())
                                    nodes.Push(child);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Virtual so derived rows can release more state; the base only forwards to each child.
        /// </summary>
        public virtual void Cleanup()
        {
            foreach(var node in Children)
            {
                node.Cleanup();
            }
        }
    }
}
