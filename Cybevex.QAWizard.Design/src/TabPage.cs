using System;
using System.Collections;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Tab page for a document
    /// </summary>
    [Serializable()]
    public class TabPage : IContainer, IQAContainer, ILayoutNode
    {
        /// <summary>
        /// Tab page title
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public String Title { get; set; }

        /// <summary>
        /// Active conditions
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Condition ActiveConditions { get; set; }
        /// <summary>
        /// Visible condtions
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Condition VisibleConditions { get; set; }
        /// <summary>
        /// Edit conditions
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Condition EditableConditions { get; set; }
        /// <summary>
        /// Tabpage guid. Internal use only
        /// </summary>
        /// <value></value>
        /// <returns>Guid</returns>
        public Guid TabPageGuid { get; set; }

        /// <summary>
        /// Stores custom CSS to apply to the control during rendering
        /// </summary>
        /// <returns></returns>
        public string CssStyle { get; set; }

        Guid ILayoutNode.ObjectId
        {
            // ObjectId is TabPageGuid; both names set the same value.
            get { return TabPageGuid; }
            set { TabPageGuid = value; }
        }
        /// <summary>
        /// Children returns this list itself, so callers add and remove this page's nodes directly.
        /// </summary>
        private List<ILayoutNode> m_LayoutNodes = new List<ILayoutNode>();

        public TabPage()
        {
            Title = "";
            TabPageGuid = System.Guid.NewGuid();
            CssStyle = "";
        }

        /// <summary>
        /// Gets the Children collection (ILayoutNode)
        /// </summary>
        /// <returns></returns>
        public IList<ILayoutNode> Children
        {
            get { return m_LayoutNodes; }
        }

        /// <summary>
        /// Clone the specified layout item
        /// </summary>
        /// <returns>A clone of the current item</returns>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            // TabPageGuid is not copied; the clone keeps its own new identifier.
            TabPage tabPageClone = new TabPage();
            tabPageClone.Title = Title;
            tabPageClone.CssStyle = CssStyle;

            // Conditions
            if (ActiveConditions != null)
                tabPageClone.ActiveConditions = (Condition)ActiveConditions.Clone();
            if (VisibleConditions != null)
                tabPageClone.VisibleConditions = (Condition)VisibleConditions.Clone();
            if (EditableConditions != null)
                tabPageClone.EditableConditions = (Condition)EditableConditions.Clone();

            // Clone any questions
            foreach (ILayoutNode q in Children)
            {
                // Each child is cloned through ILayoutNode, so any layout node type is accepted,
                // unlike TabGroup and Section.
                tabPageClone.Children.Add(q.Clone(ref nextQuestionId, ref nextAnswerId, addQuestionsToPage));
            }

            return tabPageClone;
        }

        /// <summary>
        /// Selects all child nodes of the type specified
        /// </summary>
        /// <returns></returns>
        public List<T> SelectNodesByType<T>()
        {
            // This page itself is never included, only its descendants. Nodes appear in
            // depth-first order, each parent before its children.
            List<T> nodes = new List<T>();

            foreach (ILayoutNode node in Children)
            {
                SelectNodes<T>(node, nodes);
            }

            return nodes;
        }

        /// <summary>
        /// Selects all child nodes of the type specified and adds them to the provided foundItems collection
        /// </summary>
        /// <param name="item">The current item</param>
        /// <param name="foundItems">The known found items</param>
        private void SelectNodes<T>(ILayoutNode item, List<T> foundItems)
        {
            // A matching container is added and then searched further, so nested matches are
            // returned as well.
            if (item is T)
                foundItems.Add((T)item);

            // Recurse child containers
            if (item is IContainer)
            {
                foreach (ILayoutNode child in ((IContainer)item).Children)
                {
                    SelectNodes<T>(child, foundItems);
                }
            }
        }

        /// <summary>
        /// Recurses the Children looking for a Guid match
        /// </summary>
        /// <param name="childGuid"></param>
        /// <returns></returns>
        public bool HasChild(Guid childGuid)
        {
            // See if we are the guid
            if (TabPageGuid == childGuid)
                return true;

            // Otherwise recurse through our child items
            foreach (ILayoutNode child in Children)
            {
                // Delegate the responsibility
                if (child.HasChild(childGuid))
                    return true;
            }

            // Nothing found
            return false;
        }
    }
}
