using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Section returned from the api
    /// </summary>
    [Serializable()]
    public class Section : ILayoutNode, IContainer, IRepeatSource
    {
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
        /// Repeat conditions
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Condition RepeatConditions { get; set; }
        /// <summary>
        /// Section title
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public String Title { get; set; }
        /// <summary>
        /// Section description
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public String Description { get; set; }
        /// <summary>
        /// Indicates if the section is a repeat
        /// </summary>
        /// <value></value>
        /// <returns>Boolean</returns>
        public Boolean IsRepeated { get; set; }
        /// <summary>
        /// What drives the repeat (None when it repeats on its own), and the item and attribute
        /// of that driver.
        /// </summary>
        public RepeatSourceType RepeatSourceType { get; set; }
        public Guid RepeatSourceGuid { get; set; }
        public Guid RepeatSourceAttributeGuid { get; set; }
        /// <summary>
        /// Display import options
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public bool DisplayImportOptions { get; set; }
        /// <summary>
        /// Maximum repeats
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public string MaximumRepeats { get; set; }
        /// <summary>
        /// Minimum repeats
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public string MinimumRepeats { get; set; }
        /// <summary>
        /// Create minimum repeats
        /// </summary>
        /// <value></value>
        /// <returns>Boolean</returns>
        public bool CreateMinimumRepeats { get; set; }
        /// <summary>
        /// Show fill down button
        /// </summary>
        /// <value></value>
        /// <returns>Boolean</returns>
        public bool ShowFillDownButton { get; set; }
        /// <summary>
        /// Whether the user may reorder the repeats
        /// </summary>
        public bool AllowSorting { get; set; }
        /// <summary>
        /// Repeat placeholders used
        /// </summary>
        /// <value></value>
        /// <returns>List(Of Cybevex.Model.PlaceholderReference)</returns>
        public List<Cybevex.Model.PlaceholderReference> RepeatPlaceholders { get; set; }
        /// <summary>
        /// Child question Columns. Post 3.0.2.5 - use Children collection
        /// </summary>
        /// <value></value>
        /// <returns>List(Of Data.Column)</returns>
        [Obsolete]
        public List<Column> Columns
        {
            // Builds a new list on every read, so items added to the returned list never reach the
            // section. The cast throws if any child is not a Column.
            get { return m_Columns.Cast<Column>().ToList(); }
        }

        /// <summary>
        /// Single backing store shared by Columns and Children; Children hands out this list
        /// itself, so callers edit the section's own children.
        /// </summary>
        private List<ILayoutNode> m_Columns = new List<ILayoutNode>();

        /// <summary>
        /// Repeat source matches driver page
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public bool IsDocumentRepeatSource { get; set; }
        /// <summary>
        /// Section guid
        /// </summary>
        /// <value></value>
        /// <returns>Guid</returns>
        public Guid SectionGuid { get; set; }
        /// <summary>
        /// Default datasource selection row identifier
        /// </summary>
        /// <returns></returns>
        public Guid DatasourceQuestionDefaultGuid { get; set; }

        /// <summary>
        /// Indicates if this repeat section is driven by the parent section edit conditions
        /// </summary>
        /// <returns></returns>
        public bool IsEditableDrivenRepeat { get; set; }

        /// <summary>
        /// The name of the repeat
        /// </summary>
        /// <returns></returns>
        public string RepeatName { get; set; }

        /// <summary>
        /// Stores custom CSS to apply to the control during rendering
        /// </summary>
        /// <returns></returns>
        public string CssStyle { get; set; }

        Guid ILayoutNode.ObjectId
        {
            // ObjectId and SectionGuid are the same value, so setting either one changes the
            // identifier used by HasChild.
            get { return SectionGuid; }
            set { SectionGuid = value; }
        }

        public Section()
        {
            // Re-creates the list the field initializer already made, so a new section always
            // starts with no children.
            m_Columns = new List<ILayoutNode>();
            Title = "";
            Description = "";
            DisplayImportOptions = true;
            RepeatPlaceholders = new List<Cybevex.Model.PlaceholderReference>();
            // Each new section gets a fresh identifier, so a clone never shares its SectionGuid
            // with the source.
            SectionGuid = System.Guid.NewGuid();
            ShowFillDownButton = true;
            IsEditableDrivenRepeat = true;
            RepeatName = "";
            CssStyle = "";
        }

        /// <summary>
        /// Gets the Children collection (ILayoutNode)
        /// </summary>
        /// <returns></returns>
        public IList<ILayoutNode> Children
        {
            get { return m_Columns; }
        }

        /// <summary>
        /// Gets a value indicating whether [is document enabled].
        /// </summary>
        /// <returns></returns>
        public bool IsDocumentEnabled
        {
            get { return IsDocumentRepeatSource; }
            set { IsDocumentRepeatSource = value; }
        }

        /// <summary>
        /// Gets a value indicating whether [is content enabled].
        /// </summary>
        /// <returns></returns>
        public bool IsContentEnabled
        {
            // Content options apply only to a repeating section that is not driven by the
            // document, e.g. IsRepeated true and IsDocumentRepeatSource false gives true.
            get { return IsRepeated && !IsDocumentRepeatSource; }
        }

        /// <summary>
        /// Clone the specified layout item
        /// </summary>
        /// <returns>A clone of the current item</returns>
        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            // SectionGuid and RepeatPlaceholders are not copied: the clone keeps the new
            // identifier and empty placeholder list from the constructor.
            Section sectionClone = new Section();
            sectionClone.Title = Title;
            sectionClone.Description = Description;
            sectionClone.IsRepeated = IsRepeated;
            sectionClone.IsDocumentRepeatSource = IsDocumentRepeatSource;
            sectionClone.DisplayImportOptions = DisplayImportOptions;
            sectionClone.MaximumRepeats = MaximumRepeats;
            sectionClone.MinimumRepeats = MinimumRepeats;
            sectionClone.ShowFillDownButton = ShowFillDownButton;
            sectionClone.AllowSorting = AllowSorting;
            sectionClone.CreateMinimumRepeats = CreateMinimumRepeats;

            sectionClone.DatasourceQuestionDefaultGuid = DatasourceQuestionDefaultGuid;
            sectionClone.IsEditableDrivenRepeat = IsEditableDrivenRepeat;
            sectionClone.RepeatName = RepeatName;
            sectionClone.CssStyle = CssStyle;

            // Conditions are cloned rather than shared, so editing the clone's conditions leaves
            // the source unchanged. A null condition stays null.
            if (ActiveConditions != null)
                sectionClone.ActiveConditions = (Condition)ActiveConditions.Clone();
            if (VisibleConditions != null)
                sectionClone.VisibleConditions = (Condition)VisibleConditions.Clone();
            if (EditableConditions != null)
                sectionClone.EditableConditions = (Condition)EditableConditions.Clone();
            if (RepeatConditions != null)
                sectionClone.RepeatConditions = (Condition)RepeatConditions.Clone();

            // Copy any question Columns
            foreach (Column child in Children)
            {
                // Every child is cast to Column, so a child of any other node type throws
                // InvalidCastException. The ref counters run through each child in order, so
                // question and answer ids keep rising across the whole subtree.
                sectionClone.Children.Add((Column)child.Clone(ref nextQuestionId, ref nextAnswerId, addQuestionsToPage));
            }
            return sectionClone;
        }

        /// <summary>
        /// Recurses the Children looking for a Guid match
        /// </summary>
        /// <param name="childGuid"></param>
        /// <returns></returns>
        public bool HasChild(Guid childGuid)
        {
            // An empty Guid never matches, even when some node in the tree holds Guid.Empty as its
            // identifier.
            if (childGuid == Guid.Empty)
                return false;

            // See if we are the guid
            if (SectionGuid == childGuid)
                return true;

            // Otherwise recurse through the child layout nodes
            foreach (ILayoutNode child in Children)
            {
                // Delegate the responsibility
                if (child.HasChild(childGuid))
                    return true;
            }

            // Nothing found
            return false;
        }

        /// <summary>
        /// Depth-first walk in document order over this section and every nested container,
        /// repeating ones included. The stack replaces recursion, so deep nesting cannot overflow
        /// the call stack. Questions are yielded lazily, so changing Children while the result is
        /// being enumerated affects what is returned.
        /// </summary>
        public IEnumerable<Question> Questions()
        {
            // Use a stack to track the children/questions to iterate
            Stack<Object> processStack = new Stack<object>(8);

            // Add the section children to process
            processStack.Push(this);

            Object process;
            while (processStack.Count > 0)
            {
                process = processStack.Pop();

                // A Question is checked before IContainer, so a question that is also a container
                // is yielded and its children are not walked.
                if (process is Question)
                {
                    yield return (Question)process;
                }
                else if (process is IContainer)
                {
                    // Children are pushed in reverse so the first child is popped first. For
                    // children A, B, C the pop order is A, B, C.
                    foreach (ILayoutNode child in ((IContainer)process).Children.Reverse())
                    {
                        processStack.Push(child);
                    }
                }
            }
        }

        /// <summary>
        /// Same walk as Questions, except nested repeating sections and everything under them are
        /// left out.
        /// </summary>
        public IEnumerable<Question> NonRepeatingQuestions()
        {
            // Use a stack to track the children/questions to iterate
            Stack<Object> processStack = new Stack<object>(8);

            // Add the section children to process
            processStack.Push(this);

            Object process;
            while (processStack.Count > 0)
            {
                process = processStack.Pop();

                if (process is Question)
                {
                    yield return (Question)process;
                }
                else if (process is IContainer)
                {
                    // The root is walked even when it repeats itself; only repeating sections
                    // below it are skipped.
                    if (process is Section && process != this && ((Section)process).IsRepeated)
                    {
                        // A repeating section other than this one
                        continue;
                    }

                    foreach (ILayoutNode child in ((IContainer)process).Children.Reverse())
                    {
                        processStack.Push(child);
                    }
                }
            }
        }
    }
}
