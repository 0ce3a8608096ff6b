/*
 * Models one wizard page: a tree of layout nodes held in Children, plus its Questions collection,
 * its conditions and its repeat settings. Clone copies the settings through CloneWithoutChildren
 * and then clones each child against the new page. The search methods walk the node tree
 * depth-first. They return the first node with a given id, a yes or no for containment, the chain
 * of repeating containers above a question, or the questions outside repeated sections.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using Cybevex.Model;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Provides a structure to hold pages
    /// </summary>
    [Serializable()]
    public class Page : IContainer, IQAContainer, ILayoutNode, IRepeatSource
	{
		/// <summary>
		/// Each condition may be null; CloneWithoutChildren clones only the non-null ones.
		/// </summary>
		public Condition ActiveConditions;
		public Condition VisibleConditions;
		public Condition EditableConditions;
		public Condition RepeatConditions;

		public Questions Questions { get; private set; }
		public string Name { get; set; }

		private List<ILayoutNode> m_LayoutNodes = new List<ILayoutNode>();

		public Page(Guid pageGuid)
		{
			PageGuid = pageGuid;
			Questions = new Questions();
			// Links the collection back to this page, which DatasourceQuestion.IsValidParent reads
			// through parent.Page.Questions.
			Questions.Page = this;
			IsRepeated = false;
			RepeatPlaceholders = new List<PlaceholderReference>();
			RepeatTitle = "";
			RepeatName = "";
			IsEditableDrivenRepeat = true;
            CssStyle = "";
		}

		/// <summary>
		/// Creates a copy of the current page
		/// </summary>
		public virtual ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
		{
			// The copy gets a new Guid, and newPage is passed to each child's Clone so the cloned
			// children are built against the new page.
			Page newPage = new Page(Guid.NewGuid());
			CloneWithoutChildren(newPage);

            foreach (ILayoutNode topChild in Children)
			{
                if (topChild is Question)
                {
                    Question clone = (Question)((Question)topChild).Clone(ref nextQuestionId, ref nextAnswerId, newPage);
                    ((ICollection<ILayoutNode>)newPage.Children).Add(clone);
                }
                else
                {
                    ((ICollection<ILayoutNode>)newPage.Children).Add(((ILayoutNode)topChild).Clone(ref nextQuestionId, ref nextAnswerId, newPage));
                }
			}

			return newPage;
		}

		/// <summary>
		/// Copies names, repeat settings, CSS style and cloned conditions onto result. It leaves
		/// Children, Questions and PageGuid untouched, so the caller adds the children afterwards.
		/// </summary>
		internal Page CloneWithoutChildren(Page result)
		{
			result.Name = Name;
			result.IsRepeated = IsRepeated;
			result.RepeatTitle = RepeatTitle;
			result.IsDocumentRepeatSource = IsDocumentRepeatSource;
			result.MaximumRepeats = MaximumRepeats;
			result.MinimumRepeats = MinimumRepeats;
			result.CreateMinimumRepeats = CreateMinimumRepeats;
			result.DatasourceQuestionDefaultGuid = DatasourceQuestionDefaultGuid;
			result.IsEditableDrivenRepeat = IsEditableDrivenRepeat;
            result.ShowFillDownButton = ShowFillDownButton;
            result.AllowSorting = AllowSorting;
			result.RepeatName = RepeatName;
            result.CssStyle = CssStyle;

			if (ActiveConditions != null)
			{
				result.ActiveConditions = (Cybevex.QAWizard.Design.Condition)ActiveConditions.Clone();
			}
			if (VisibleConditions != null)
			{
				result.VisibleConditions = (Cybevex.QAWizard.Design.Condition)VisibleConditions.Clone();
			}
			if (EditableConditions != null)
			{
				result.EditableConditions = (Cybevex.QAWizard.Design.Condition)EditableConditions.Clone();
			}
			if (RepeatConditions != null)
			{
				result.RepeatConditions = (Cybevex.QAWizard.Design.Condition)RepeatConditions.Clone();
			}

			return result;
		}

        public IList<ILayoutNode> Children
        {
            get { return m_LayoutNodes; }
        }

        public Guid PageGuid { get; set; }

        /// <summary>
        /// The ILayoutNode identity is the page Guid, so tree searches by ObjectId find the page by
        /// its PageGuid.
        /// </summary>
        Guid ILayoutNode.ObjectId
        {
            get
            {
                return PageGuid;
            }
            set
            {
                PageGuid = value;
            }
        }



		public bool IsRepeated { get; set; }
		/// <summary>
		/// What drives the repeat (None when it repeats on its own), and the item and attribute
		/// of that driver.
		/// </summary>
		public RepeatSourceType RepeatSourceType { get; set; }
		public Guid RepeatSourceGuid { get; set; }
		public Guid RepeatSourceAttributeGuid { get; set; }

		public List<PlaceholderReference> RepeatPlaceholders { get; set; }

		public string RepeatTitle { get; set; }

		/// <summary>
		/// Per-page summary settings; null keeps the form-level settings.
		/// </summary>
		public Summary.PageSummarySettings Summary { get; set; }

        public string MaximumRepeats { get; set; }

        public string MinimumRepeats { get; set; }

        public bool CreateMinimumRepeats { get; set; }

		public bool IsDocumentRepeatSource { get; set; }

		public Guid DatasourceQuestionDefaultGuid { get; set; }

        public bool IsEditableDrivenRepeat { get; set; }

		public int ID { get; set; }

        public bool ShowFillDownButton { get; set; }

        /// <summary>
        /// Whether the user may reorder the repeats.
        /// </summary>
        public bool AllowSorting { get; set; }

        public string RepeatName { get; set; }

        public string CssStyle { get; set; }

        public ILayoutNode FindChildObject(Guid objectId, ILayoutNode parentNode = null)
        {
            // A null parentNode starts the search at this page. The search is depth-first and
            // pre-order and returns the first node whose ObjectId matches; an exception inside a
            // subtree makes that subtree report null.
            if (parentNode == null) parentNode = this;
            try
            {
                if (parentNode.ObjectId == objectId)
                    return parentNode;

                if (parentNode is IContainer)
                {
                    foreach (ILayoutNode child in ((IContainer)parentNode).Children)
                    {
                        var ql = FindChildObject(objectId, child);
                        if (ql != null)
                            return ql;
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// The repeating sources (pages, sections, data source questions) that enclose question,
        /// outermost first, searching from parentNode down. Empty when none repeats or the
        /// question is not found.
        /// </summary>
        public Queue<IRepeatSource> FindRepeatPathToQuestion(Question question, ILayoutNode parentNode)
        {
            var path = new Stack<IRepeatSource>();
            if (!FindRepeatPath(question, parentNode, path))
            {
                path.Clear();
            }
            // The stack enumerates innermost first, so reversing it gives outermost first. For a
            // repeated page holding a repeated section that holds the question, the queue yields
            // the page and then the section.
            return new Queue<IRepeatSource>(path.Reverse());
        }

        private static bool FindRepeatPath(Question question, ILayoutNode node, Stack<IRepeatSource> path)
        {
            // Matching is by reference and is tested before any push, so the question itself is
            // never on the path even when it is a repeating source.
            if (node == question)
                return true;

            var repeater = node as IRepeatSource;
            bool repeats = repeater != null && repeater.IsRepeated;
            if (repeats)
                path.Push(repeater);

            if (node is IContainer)
            {
                foreach (ILayoutNode child in ((IContainer)node).Children)
                {
                    if (FindRepeatPath(question, child, path))
                        return true;
                }
            }

            // Popping after a failed subtree leaves only the enclosing repeaters of the successful
            // branch on the stack.
            if (repeats)
                path.Pop();
            return false;
        }

		public bool IsDocumentEnabled
		{
			get { return IsDocumentRepeatSource; }
			set { IsDocumentRepeatSource = value; }
		}

		public bool IsContentEnabled
		{
			// A repeated page counts as content-driven only when it is not a document repeat
			// source.
			get { return IsRepeated && !IsDocumentRepeatSource; }
		}

		public bool HasChild(Guid childGuid)
		{
			// An empty Guid never matches. Otherwise the page itself is checked first, then each
			// child's HasChild.
			if (childGuid == Guid.Empty)
			{
				return false;
			}
			else if (PageGuid == childGuid)
			{
				return true;
			}
			foreach (ILayoutNode child in Children)
			{
				if (child.HasChild(childGuid))
					return true;
			}
			return false;
			
		}

		public IEnumerable<Question> NonRepeatingQuestions()
		{
			// Uses an explicit stack instead of recursion; 8 is only the starting capacity.
			Stack<Object> nodeStack = new Stack<object>(8);
			nodeStack.Push(this);
			
			while (nodeStack.Count > 0)
			{
				Object topItem = nodeStack.Pop();
				if (topItem is Question)
				{
					yield return (Question)topItem;
				}
				else if (topItem is IContainer)
				{
					// Only repeated Sections are skipped, together with everything under them. The
					// page itself is expanded whatever its own IsRepeated says, and a Question is
					// yielded without its children being visited.
					if (!(topItem is Section && ((Section)topItem).IsRepeated))
					{
						// Children are pushed in reverse so that they pop, and are yielded, in
						// their stored order.
						foreach (ILayoutNode child in ((IContainer)topItem).Children.Reverse())
						{
							nodeStack.Push(child);
						}
					}
				}
				
			}
		}
	}
}
