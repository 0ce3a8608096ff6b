using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Grouping for TabPages within a group
    /// </summary>
    [Serializable()]
    public class TabGroup : ILayoutNode, IContainer
    {
        /// <summary>
        /// Gets or sets the tab pages.
        /// This exists for backwards compatibility and may be obsoleted in future versions. Post 3.0.2.5 - use Children collection.
        /// </summary>
        /// <value>The tab pages.</value>
        [Obsolete]
        public List<TabPage> TabPages
        {
            // Returns a new list on each read, so adding to it does not change the group. The cast
            // throws if any child is not a TabPage.
            get { return m_TabPages.Cast<TabPage>().ToList(); }
        }

        private List<ILayoutNode> m_TabPages = new List<ILayoutNode>();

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
        /// Tab Group Guid
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Guid TabGroupGuid { get; set; }

        /// <summary>
        /// Tab group display type
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public TabGroupDisplayType DisplayType { get; set; }

        /// <summary>
        /// Stores custom CSS to apply to the control during rendering
        /// </summary>
        /// <returns></returns>
        public string CssStyle { get; set; }

        Guid ILayoutNode.ObjectId
        {
            // ObjectId is TabGroupGuid, so assigning ObjectId changes the identifier HasChild
            // compares against.
            get { return TabGroupGuid; }
            set { TabGroupGuid = value; }
        }
        public TabGroup()
        {
            // Each group gets a new identifier, and Clone relies on this, so a cloned group never
            // reuses the source's Guid.
            TabGroupGuid = System.Guid.NewGuid();
            m_TabPages = new List<ILayoutNode>();
            CssStyle = "";
        }

        /// <summary>
        /// Gets the Children collection (ILayoutNode)
        /// </summary>
        /// <returns></returns>
        public IList<ILayoutNode> Children
        {
            get { return m_TabPages; }
        }

        /// <summary>
        /// Clone the specified layout item
        /// </summary>
        /// <returns>A clone of the current item</returns>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            // TabGroupGuid is not copied; the clone keeps the new identifier from the constructor.
            TabGroup tabGroupClone = new TabGroup();
            tabGroupClone.DisplayType = DisplayType;
            tabGroupClone.CssStyle = CssStyle;

            // Conditions
            if (ActiveConditions != null)
                tabGroupClone.ActiveConditions = (Condition)ActiveConditions.Clone();
            if (VisibleConditions != null)
                tabGroupClone.VisibleConditions = (Condition)VisibleConditions.Clone();
            if (EditableConditions != null)
                tabGroupClone.EditableConditions = (Condition)EditableConditions.Clone();

            // Every child is cast to TabPage, so any other node type in Children throws
            // InvalidCastException.
            foreach (TabPage tab in Children)
            {
                // The ref counters go through each tab in order, so ids stay unique across all
                // pages of the cloned group.
                tabGroupClone.Children.Add((TabPage)tab.Clone(ref nextQuestionId,ref nextAnswerId,addQuestionsToPage));
            }

            return tabGroupClone;
        }

        /// <summary>
        /// Recurses the children looking for a match
        /// </summary>
        /// <param name="childGuid"></param>
        /// <returns></returns>
        public bool HasChild(Guid childGuid)
        {
            // See if we are the guid
            if (TabGroupGuid == childGuid)
                return true;

            // Otherwise recurse through the tabs looking for any child match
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
