/*
 * Represents a layout column that holds child layout nodes along with its own active, visible and
 * editable conditions. Clone copies the column's settings, deep-copies each condition and clones
 * every child in order, passing the question and answer id counters through the children. The
 * helpers walk Children and any nested IContainer depth-first, either to collect nodes of one type
 * or to search for a guid.
 */
using System;
using System.Collections.Generic;
using Cybevex.Common;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class Column : IContainer, IQAContainer, ILayoutNode
    {
        /// <summary>
        /// Clone builds its copy through this constructor and never copies ColumnGuid, so a cloned
        /// column always gets a new guid.
        /// </summary>
        public Column()
        {
            ColumnGuid = Guid.NewGuid();
            Title = "";
            HelpText = "";
            WidthType = WidthType.Percentage;
            CssStyle = "";
        }

        public Condition ActiveConditions { get; set; }
        public Condition VisibleConditions { get; set; }
        public Condition EditableConditions { get; set; }

        public Guid ColumnGuid { get; set; }
        /// <summary>
        /// The explicit interface property maps ObjectId onto ColumnGuid, so setting either one
        /// changes both.
        /// </summary>
        Guid ILayoutNode.ObjectId { get { return this.ColumnGuid; } set { this.ColumnGuid = value; } }

        public string Title { get; set; }
        public string HelpText { get; set; }
        public WidthType WidthType { get; set; }
        public int Width { get; set; }
        public bool GroupBy { get; set; }
        public string CssStyle { get; set; }

        private List<ILayoutNode> m_LayoutNodes = new List<ILayoutNode>();

        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            var column = new Column();
            column.Title = this.Title;
            column.HelpText = this.HelpText;
            column.WidthType = this.WidthType;
            column.Width = this.Width;
            column.GroupBy = this.GroupBy;
            column.CssStyle = this.CssStyle;

            if (this.ActiveConditions != null)
            {
                // Each condition tree is cloned rather than shared, and a null condition stays
                // null on the copy.
                column.ActiveConditions = (Condition)this.ActiveConditions.Clone();
            }
            if (this.VisibleConditions != null)
            {
                column.VisibleConditions = (Condition)this.VisibleConditions.Clone();
            }
            if (this.EditableConditions != null)
            {
                column.EditableConditions = (Condition)this.EditableConditions.Clone();
            }

            foreach (var child in Children)
            {
                // The counters are passed by ref, so whatever one child's Clone does to them is
                // seen by the next child; the order of children therefore matters.
                column.Children.Add(child.Clone(ref nextQuestionId, ref nextAnswerId, addQuestionsToPage));
            }
            return column;
        }

        public IList<ILayoutNode> Children 
        {
            get { return m_LayoutNodes; }
        }

        // Function to return all children of the given type, continues 
        // recursion into child containers
        public List<T> SelectNodesByType<T>() 
        {
            // Matches come out in depth-first pre-order, and a node that is both a T and a
            // container is added and then searched as well; the column itself is never included
            // because the walk starts at its children.
            var foundItems = new List<T>();

            foreach (var item in Children)
            {
                SelectNodes<T>(item, foundItems);
            }

            return foundItems;
        }

        // Function to return all children and continue recursion
        private void SelectNodes<T>(ILayoutNode item, List<T> foundItems)
        {
            if (item is T)
            {
                foundItems.Add((T)item);
            }

            if (item is IContainer)
            {
                foreach (var child in ((IContainer)item).Children)
                {
                    SelectNodes<T>(child, foundItems);
                }
            }
        }

        public bool HasChild(Guid childGuid)
        {
            // Guid.Empty is rejected up front, so it never matches this column even if ColumnGuid
            // were empty.
            if (childGuid == Guid.Empty)
            {
                return false;
            }

            if (this.ColumnGuid == childGuid)
            {
                return true;
            }
            // Otherwise every child is asked in turn, and the first child that reports the guid
            // ends the search.
            foreach (var child in Children)
            {
                if (child.HasChild(childGuid))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
