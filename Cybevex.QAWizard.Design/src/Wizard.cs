/*
 * Holds the design of a wizard: its pages, documents, actions, workflow, finish conditions and the
 * texts shown around generation and download. Display texts are kept in backing fields and fall
 * back to localized Strings values while unset, and several collections are created on first read.
 * The lookup methods scan Pages in order and descend through IContainer children to find
 * questions, actions, repeaters, layout nodes and fragments, some of them stopping at a given
 * question. MergeWizards prepares an attached LayoutWizard by renumbering clashing page IDs and
 * unlinking placeholders from the layout's first document.
 */
using Cybevex.Common;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Common.Extensions;
using System;
using Cybevex.Model;
using Cybevex.QAWizard.Design.Resources;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class Wizard
    {
        public Pages Pages { get; private set; }
        public int ProjectGroupId { get; set; }
        private string m_ProjectGroupName;
        public System.Guid ProjectGroupGuid { get; set; }
        public PlaceholderReference ContentPlaceholder { get; set; }
        public bool MergeToSingleDoc { get; set; }
        public System.Guid BusinessUnitGuid { get; set; }
        public string Name { get; set; }
        public ProjectType TypeId { get; set; }
        public System.Guid ProjectGuid { get; set; }
        public bool LayoutQuestionsFirst { get; set; }
        public bool AllowPreview { get; set; }
        public bool EnforceValidation { get; set; }
        public bool HideNavigationPane { get; set; }

        public IList<DocumentTemplate> Documents { get; set; }
        public string DefaultAnswerFileName { get; set; }
        public string DefaultInProgressFileName { get; set; }

        private MetadataElementCollection m_MetadataElements;

        private string m_FinishTitle;
        public string FinishTitle
        {
            get
            {
                // Only null falls back to the default; an empty string set by the caller is
                // returned as it is, and setting null restores the default.
                if (m_FinishTitle == null)
                {
                    return Strings.DefaultFinishTitle;
                }
                return m_FinishTitle;
            }
            set { m_FinishTitle = value; }
        }
        public bool FinishPageVisible { get; set; }

        private string m_GenerateButtonText;
        public string GenerateButtonText
        {
            get
            {
                if (m_GenerateButtonText == null)
                {
                    return Strings.FormDefaultGenerateButtonText;
                }
                return m_GenerateButtonText;
            }
            set { m_GenerateButtonText = value; }
        }

        private string m_GeneratingText;
        public string GeneratingText
        {
            get
            {
                if (m_GeneratingText == null)
                {
                    // With no documents the form wording is used, otherwise the document wording;
                    // the check runs on every read, so adding a document changes the default text,
                    // and Documents must not be null while this text is unset.
                    if (Documents.Count == 0)
                    {
                        return Strings.FormDefaultGeneratingText;
                    }

                    return Strings.DefaultGeneratingText;
                }
                return m_GeneratingText;
            }
            set { m_GeneratingText = value; }
        }
        
        private string m_DownloadPageTitle;
        public string DownloadPageTitle
        {
            get
            {
                if (m_DownloadPageTitle == null)
                {
                    // Chosen the same way as GeneratingText: the form title when Documents is
                    // empty, and the document title otherwise.
                    if (Documents.Count == 0)
                    {
                        return Strings.FormDefaultDownloadPageTitle;
                    }

                    return Strings.DefaultDownloadPageTitle;
                }
                return m_DownloadPageTitle;
            }
            set { m_DownloadPageTitle = value; }
        }
        public bool AllowDocumentDownload { get; set; }
        public bool RedirectToHome { get; set; }

        private string m_OnlineRedirectMessage;
        public string OnlineRedirectMessage
        {
            get
            {
                if (m_OnlineRedirectMessage == null)
                {
                    return Strings.DefaultOnlineRedirectMessage;
                }
                return m_OnlineRedirectMessage;
            }
            set { m_OnlineRedirectMessage = value; }
        }

        private string m_OfflineRedirectMessage;
        public string OfflineRedirectMessage
        {
            get
            {
                // Unset offline text falls back to the form queue message, following the same
                // null-only rule as the other texts.
                if (m_OfflineRedirectMessage == null)
                {
                    return Strings.FormQueueMessage;
                }
                return m_OfflineRedirectMessage;
            }
            set { m_OfflineRedirectMessage = value; }
        }

        private string m_InvalidProjectText;
        public string InvalidProjectText
        {
            get
            {
                if (m_InvalidProjectText == null)
                {
                    return Strings.DefaultInvalidProjectText;
                }
                return m_InvalidProjectText;
            }
            set { m_InvalidProjectText = value; }
        }

        public List<Action> Actions { get; set; }
        public Workflow Workflow { get; set; }

        public Condition FinishPageConditions { get; set; }
        public GenerateButtonLocation GenerateButtonLocation { get; set; }

        public DateTime PublishedBy { get; set; }

        public CompatibilityLevel Compatibility {get;set;}

        public Wizard LayoutWizard { get; set; }
        public string Version { get; set; }

        public bool EnableCommentsPurge { get; set; }

        public List<ProtectedField> ProtectedFields { get; set; }

        /// <summary>
        /// Project properties whose values actions and workflow transitions may change.
        /// </summary>
        public List<ProjectProperty> Properties { get; set; } = new List<ProjectProperty>();

        /// <summary>
        /// Whether submission waits for the project's processing to finish.
        /// </summary>
        public bool WaitForProject { get; set; }

        public List<LanguageTranslation> LanguageTranslations { get; set; }

        public bool AllowSave { get; set; }
        public TemporarysUserSave TemporaryUserSaveSettings { get; set; }

        public bool LiveRefresh { get; set; }

        public int RefreshPeriod { get; set; }

        public string DownloadableDocuments { get; set; }

        public Wizard()
        {
            Compatibility = CompatibilityLevel.Version2001;
            GenerateButtonLocation = GenerateButtonLocation.BottomMiddle_Default;
            MergeToSingleDoc = false;
            Pages = new Pages();
            Documents = new List<DocumentTemplate>();
            Actions = new List<Action>();
            // FinishPageConditions starts as a Basic condition, so the first Add on it turns it
            // into the added condition instead of nesting it.
            FinishPageConditions = new Condition();
            FinishPageVisible = true;
            AllowDocumentDownload = true;
            RedirectToHome = false;
            Workflow = new Workflow();
            Workflow.ParallelSectionGuid = System.Guid.Empty;
            PublishedBy = DateTime.MaxValue;
            ProtectedFields = new List<ProtectedField>();
            LanguageTranslations = new List<LanguageTranslation>();
            AllowSave = true;
            TemporaryUserSaveSettings = new TemporarysUserSave();
            DownloadableDocuments = "ALL";
        }

        public List<Question> Questions
        {
            get
            {
                // A new list is built on each read from every page's Questions in page order, so
                // adding to the returned list does not change the wizard.
                var allQuestions = new List<Question>();
                foreach (var page in Pages)
                {
                    foreach (var question in page.Questions)
                    {
                        allQuestions.Add(question);
                    }
                }
                return allQuestions;
            }
        }

        internal void SetProjectGroupId(int value)
        {
            this.ProjectGroupId = value;
        }

        public string ProjectGroupName
        {
            // Null and empty both read as an empty string, so callers never get null.
            get { return string.IsNullOrEmpty(m_ProjectGroupName) ? "" : m_ProjectGroupName; }
            set { m_ProjectGroupName = value; }
        }

        public MetadataElementCollection MetadataElements
        {
            get
            {
                // Created on first read and exposed without a setter, so every caller sees the
                // same collection.
                if (m_MetadataElements == null)
                {
                    m_MetadataElements = new MetadataElementCollection();
                }
                return m_MetadataElements;
            }
        }

        private RoutingElementTypeCollection m_AvailableInputs;
        public RoutingElementTypeCollection AvailableInputs
        {
            get
            {
                // Created on first read like MetadataElements, so callers never get null.
                if (m_AvailableInputs == null)
                {
                    m_AvailableInputs = new RoutingElementTypeCollection();
                }
                return m_AvailableInputs;
            }
        }

        private List<AvailableOutput> m_AvailableOutputs;
        public List<AvailableOutput> AvailableOutputs
        {
            get
            {
                // Created on first read like the other input and metadata collections.
                if (m_AvailableOutputs == null)
                {
                    m_AvailableOutputs = new List<AvailableOutput>();
                }
                return m_AvailableOutputs;
            }
        }

        internal void MergeWizards()
        {
            // Does nothing without a LayoutWizard. When one is set it must have at least one
            // document, since the first document's guid is read. All changes are made in place on
            // the layout wizard's pages, and nothing is added to Pages here.
            if (LayoutWizard != null)
            {
                System.Guid docGuid = LayoutWizard.Documents[0].DocumentGuid;
                // Page IDs are only renumbered when the layout wizard uses Version2001
                // compatibility.
                bool layoutIsPageBased = LayoutWizard.Compatibility == CompatibilityLevel.Version2001;
                foreach (Page page in LayoutWizard.Pages)
                {
                    if (layoutIsPageBased)
                    {
                        //Adjust page numbers so they don't clash
                        foreach (Page thisPage in Pages)
                        {
                            if (thisPage.ID == page.ID)
                            {
                                // A layout page whose ID equals one of this wizard's page IDs is
                                // moved up by 100000, so ID 4 becomes 100004; the break means each
                                // layout page is shifted at most once.
                                page.ID = page.ID + 100000;
                                break;
                            }
                        }
                    }

                    foreach (Question question in page.Questions)
                    {
                        foreach (Answer answer in question.Answers)
                        {
                            if (answer.HasPlaceholders)
                            {
                                foreach (Placeholder placeholder in answer.Placeholders)
                                {
                                    // Placeholders that point at the layout's first document are
                                    // unlinked by setting DocumentGuid to Guid.Empty, and links to
                                    // any other document are left alone.
                                    if (placeholder.DocumentGuid == docGuid)
                                    {
                                        placeholder.DocumentGuid = System.Guid.Empty;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        public Question FindQuestion(System.Guid questionGuid)
        {
            // Guid.Empty always returns null, so an unset guid never matches a question.
            if (questionGuid == System.Guid.Empty)
            {
                return null;
            }
            // Pages are scanned in order, and the first question with the guid is returned.
            foreach (var page in Pages)
            {
                foreach (var question in page.Questions)
                {
                    if (question.QuestionGuid == questionGuid)
                    {
                        return question;
                    }
                }
            }

            return null;
        }

        public Question FindQuestion(string id)
        {
            // Searches the whole wizard with no stop question and no current answer.
            return this.FindQuestion(id, Guid.Empty);
        }

        public Question FindQuestion(string id, Guid stopQuestionGuid, Answer currentAnswer = null)
        {
            Question foundQuestion = null;

            // When Functions.IsUInt rejects the id, null is returned before any search.
            if (!Functions.IsUInt(id))
            {
                return null;
            }

            int questionId = Functions.FastStringToInt(id);

            // With a current answer, its own question is checked first; when no stop question is
            // given, the rest of its page is then searched before the whole wizard.
            if (currentAnswer != null)
            {
                if (currentAnswer.Question.ID == questionId)
                {
                    return currentAnswer.Question;
                }
                if (stopQuestionGuid == System.Guid.Empty)
                {
                    //Search current page
                    foreach (var question in currentAnswer.Question.Page.Questions)
                    {
                        if (question.ID == questionId)
                        {
                            return question;
                        }
                    }
                }
            }

            foreach (var page in Pages)
            {
                foreach (Question question in page.Questions)
                {
                    // Example: with questions 1, 2 and 3 and question 2 as the stop question, id 3
                    // returns null. Id 2 also returns null unless question 2 is a datasource or
                    // variable question, whose own ID may still match before the search stops.
                    bool isStopQuestion = stopQuestionGuid != Guid.Empty && stopQuestionGuid == question.QuestionGuid;
                    if (isStopQuestion && question.QuestionTypeID != QuestionType.QuestionTypeEnum.Datasource && question.QuestionTypeID != QuestionType.QuestionTypeEnum.Variable)
                    {
                        //Don't search questions beyond the current question
                        return null;
                    }
                    if (question.ID == questionId)
                    {
                        foundQuestion = question;
                        break;
                    }
                    if (isStopQuestion)
                    {
                        return null;
                    }
                }

                // The inner break only leaves the loop over one page's questions, so this second
                // break ends the scan of pages once a match is found.
                if (foundQuestion != null)
                {
                    break;
                }
            }

            return foundQuestion;
        }

        public DocumentTemplate FindDocumentByGuid(System.Guid docGuid)
        {
           // Returns null when no document has the guid.
           return Documents.FirstOrDefault(doc => doc.DocumentGuid == docGuid);
        }

        public Action FindAction(System.Guid actionGuid)
        {
            if (actionGuid == System.Guid.Empty)
            {
                return null;
            }

            // Any exception thrown while scanning actions or workflow states is caught and
            // reported as not found.
            try
            {
                // Project-level actions are searched first, so a guid found there is never looked
                // up in the workflow.
                foreach (Action action in Actions)
                {
                    if (action.ActionGuid == actionGuid)
                    {
                        return action;
                    }
                } 

                //Not found as a Project action - Check workflow
                if (Workflow != null && Workflow.HasWorkflow)
                {
                    // Every transition of every state in FullStateList is searched, and the first
                    // action with the guid is returned.
                    foreach (WorkflowState state in Workflow.FullStateList)
                    {
                        foreach (StateTransition transition in state.Transitions)
                        {
                            foreach (Action action in transition.Actions)
                            {
                                if (action.ActionGuid == actionGuid)
                                {
                                    return action;
                                }
                            }
                        }
                    }
                }

            }
            catch
            {
                return null;
            }

            return null;
        }

        public IRepeatSource FindRepeater(Guid repeatGuid)
        {
            foreach (var page in Pages)
            {
                if (((ILayoutNode)page).ObjectId == repeatGuid)
                {
                    return page;
                }

                // Each page is checked first by its own ObjectId, then through FindChildObject for
                // its descendants. The explicit cast throws InvalidCastException if the node found
                // is not an IRepeatSource, and no match in any page gives null.
                var node = page.FindChildObject(repeatGuid);
                if (node != null)
                {
                    return (IRepeatSource)node;
                }
            }
            return null;
        }

        public List<Question> GetNonRepeatedQuestions(Guid currentNodeGuid)
        {
            var result = new List<Question>();
            foreach (var page in Pages)
            {
                // A repeated page is only searched when it contains the current node, so questions
                // from other repeats are left out while those in the current node's own repeat are
                // kept.
                if (!page.IsRepeated || page.HasChild(currentNodeGuid))
                {
                    GetNonRepeatedQuestions(page, result, currentNodeGuid);
                }
            }
            return result;
        }

        /// <summary>
        /// Appends to the shared result list and also returns it, so the public overload collects
        /// every question in one list.
        /// </summary>
        private List<Question> GetNonRepeatedQuestions(IContainer node, List<Question> result, Guid currentNodeGuid)
        {
            foreach (var child in node.Children)
            {
                // Sections follow the same rule as pages. Questions are added in walk order, and
                // any other container is always searched.
                if (child is Section)
                {
                    if (!((Section)child).IsRepeated || ((Section)child).HasChild(currentNodeGuid))
                    {
                        GetNonRepeatedQuestions((IContainer)child, result, currentNodeGuid);
                    }
                }
                else if (child is Question)
                {
                    result.Add((Question)child);
                }
                else if (child is IContainer)
                {
                    GetNonRepeatedQuestions((IContainer)child, result, currentNodeGuid);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns every descendant of type T in depth-first pre-order, descending into matching
        /// containers too; the node passed in is not included.
        /// </summary>
        public IEnumerable<T> GetChildrenOfType<T>(IContainer node) where T : ILayoutNode
        {
            var childList = new List<T>();
            foreach (var child in node.Children)
            {
                if (child is T)
                {
                    childList.Add((T)child);
                }
                if (child is IContainer)
                {
                    childList.AddRange(GetChildrenOfType<T>((IContainer)child));
                }
            }

            return childList;
        }

        /// <summary>
        /// Uses the same search as FindRepeater without the cast: a page's own ObjectId first, then
        /// its descendants, with the first match across pages in order.
        /// </summary>
        public ILayoutNode FindLayoutNode(Guid nodeGuid)
        {
            foreach (var page in Pages)
            {
                if (((ILayoutNode)page).ObjectId == nodeGuid)
                {
                    return page;
                }

                var node = page.FindChildObject(nodeGuid);
                if (node != null)
                {
                    return node;
                }
            }
            return null;
        }

        public Page FindPageOfLayout(ILayoutNode node)
        {
            foreach (var page in Pages)
            {
                // Relies on Page.HasChild to say whether the node's ObjectId lies within the page,
                // and returns the first such page.
                if (page.HasChild(node.ObjectId))
                {
                    return page;
                }
            }
            return null;
        }

        public IFragment FindFragment(string fragmentName, Guid stopQuestionGuid)
        {
            foreach (var page in Pages)
            {

                // A fragment page matches on its Name, compared ignoring case, before the page's
                // contents are searched for fragment references.
                if (page is FragmentPage && page.Name.EqualsIgnoreCase(fragmentName))
                {
                    return (IFragment)page;
                }

                var fragment = this.FindFragmentRecursive(fragmentName, stopQuestionGuid, page);
                if (fragment != null)
                {
                    return fragment;
                }
            }
            return null;
        }

        internal IFragment FindFragmentRecursive(string fragmentName, Guid stopQuestionGuid, IContainer currentNode)
        {
            foreach (var node in currentNode.Children)
            {
                // Reaching the stop question returns null for the container that holds it, which
                // ends the scan of that container's later children.
                if (node is Question && ((Question)node).QuestionGuid == stopQuestionGuid)
                {
                    return null;
                }

                // Only FragmentReference nodes match here, again by name ignoring case.
                if (node is FragmentReference && ((FragmentReference)node).Name.EqualsIgnoreCase(fragmentName))
                {
                    return (IFragment)node;
                }

                if (node is IContainer)
                {
                    var fragment = this.FindFragmentRecursive(fragmentName, stopQuestionGuid, (IContainer)node);
                    if (fragment != null)
                    {
                        return fragment;
                    }
                }
            }
            return null;
        }

        public bool IsUniqueFragmentName(string fragmentName, Guid currentFragmentGuid)
        {
            // A name counts as taken by any fragment page or fragment reference whose guid differs
            // from currentFragmentGuid, so a fragment may keep its own name; names are compared
            // ignoring case.
            foreach (var page in Pages)
            {
                if (page is FragmentPage && page.Name.EqualsIgnoreCase(fragmentName) && page.PageGuid != currentFragmentGuid)
                {
                    return false;
                }

                // GetChildrenOfType finds references nested at any depth within the page, so no
                // reference escapes the check.
                foreach (var fragment in GetChildrenOfType<FragmentReference>(page))
                {
                    if (fragment.Name.EqualsIgnoreCase(fragmentName) && ((ILayoutNode)fragment).ObjectId != currentFragmentGuid)
                    {
                        return false;
                    }
                }
            }

            return true;
        }
    }
}
