using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Controller;
using Cybevex.Library;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Action = Cybevex.QAWizard.Action;
using AddressQuestion = Cybevex.QAWizard.AddressQuestion;
using Answer = Cybevex.QAWizard.Answer;
using AutoLogicQuestion = Cybevex.QAWizard.AutoLogicQuestion;
using BarcodeQuestion = Cybevex.QAWizard.BarcodeQuestion;
using ChartQuestion = Cybevex.QAWizard.ChartQuestion;
using Column = Cybevex.QAWizard.Column;
using ContentItem = Cybevex.QAWizard.Design.ContentItem;
using ContentLibraryQuestion = Cybevex.QAWizard.ContentLibraryQuestion;
using CustomAnswer = Cybevex.QAWizard.CustomAnswer;
using CustomQuestion = Cybevex.QAWizard.CustomQuestion;
using DatasourceAnswer = Cybevex.QAWizard.DatasourceAnswer;
using DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using FragmentPage = Cybevex.QAWizard.FragmentPage;
using GroupLogicAnswer = Cybevex.QAWizard.GroupLogicAnswer;
using GroupLogicQuestion = Cybevex.QAWizard.GroupLogicQuestion;
using InkQuestion = Cybevex.QAWizard.InkQuestion;
using LogicQuestion = Cybevex.QAWizard.LogicQuestion;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using Question = Cybevex.QAWizard.Question;
using Section = Cybevex.QAWizard.Section;
using SubFragmentNode = Cybevex.QAWizard.SubFragmentNode;
using Answers = Cybevex.QAWizard.Answers;
using ILayoutNode = Cybevex.QAWizard.ILayoutNode;
using IRepeatSource = Cybevex.QAWizard.IRepeatSource;
using Pages = Cybevex.QAWizard.Pages;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using IContainer = Cybevex.QAWizard.IContainer;

namespace Cybevex.Generation
{
    /// <summary>
    /// Generic over contentType, the node type a derived generator uses for document content.
    /// ExtractContent returns it as a list of lists and InsertFragment takes the same shape back,
    /// so repeated rows are copied without this class knowing the format. All working state lives
    /// in instance fields that GenerateFilesAsync and MergeFiles overwrite, so one instance serves
    /// one generation at a time.
    /// </summary>
    internal abstract class GenerationBase<contentType> : IFileGeneration, IDisposable
    {
        //Instance properties
        public bool MailMerge { get; set; }

        #region "Variables"

        /// <summary>
        /// The lazy .*? ends each match at the first closing braces, so the text {{a}} and {{b}}
        /// gives two matches rather than one match spanning both tags.
        /// </summary>
        protected const string MUSTACHE_PATTERN = @"\{\{.*?\}\}";
        protected const string MUSTACHE_START = "{{";
        /// <summary>
        /// Range tags open with {{# and close with {{/. Both also begin with MUSTACHE_START, so a
        /// test for the plain start matches them too.
        /// </summary>
        protected const string MUSTACHE_RANGESTART = "{{#";
        protected const string MUSTACHE_RANGEEND = "{{/";
        /// <summary>
        /// Glyphs written by InsertCheckbox logic placeholders: the unchecked box when the logic
        /// value is false, the checked box when it is true.
        /// </summary>
        protected const string UNCHECKED_CHECKBOX = "☐";
        protected const string CHECKED_CHECKBOX = "☑";

        /// <summary>
        /// Cache used by AddContentLibraryAsync: the content items of one answer, with
        /// m_ContentItemsAnswerGuid naming that answer. The list is reloaded from the answer model
        /// when it is null, empty or belongs to a different answer guid, so consecutive
        /// placeholders of the same answer reuse it.
        /// </summary>
        private List<ContentItem> m_ContentItems;
        private Guid m_ContentItemsAnswerGuid;
        /// <summary>
        /// Address book custom field definitions for the session's business unit. They are loaded
        /// on the first active AddressPrompt placeholder and then kept. GetImageValue iterates this
        /// collection and is only reached after that load.
        /// </summary>
        private CustomFieldCollection m_CustomFields;
        private GenerationType m_GenType;
        /// <summary>
        /// Format outputs keyed by document guid. DocumentFormatOutputs falls back to the
        /// Guid.Empty entry when a document has none of its own.
        /// </summary>
        private Dictionary<Guid, GroupOutputCollection> m_FormatOutputs;
        /// <summary>
        /// Guid of the document being generated. ShouldProcessPlaceholder skips any placeholder
        /// bound to a different, non-empty document guid.
        /// </summary>
        protected Guid m_CurrentDocument;
        /// <summary>
        /// Guids of datasource questions already expanded as data-table repeaters, together with
        /// their descendants. Outside repeats, ParseLayoutAsync expands a datasource repeater only
        /// when its guid is absent here, so a nested table met again at top level is not expanded
        /// twice.
        /// </summary>
        protected List<Guid> m_DataTableRepeaterQuestions;
        protected string m_DisplayName;
        /// <summary>
        /// The session's repeat source. A repeated page or section equal to it is parsed as
        /// ordinary layout instead of being expanded. A datasource answer whose question is this
        /// source is written as a single value rather than as a table.
        /// </summary>
        protected IRepeatSource m_MergeData;
        /// <summary>
        /// Names of placeholders already filled outside repeats; ParseRootAsync rebuilds it empty.
        /// ProcessPlaceholderAsync consults it to skip a second placeholder with the same name.
        /// RemoveDataTableCloseGaps and ProcessRepeatedDataRow add names to it, so the later
        /// top-level walk leaves those placeholders alone.
        /// </summary>
        protected HashSet<string> m_ParsedPlaceholders;
        protected bool m_UpdateDocumentFields;
        protected WizardFragment m_Wizard;
        protected List<Action> m_ActionList;
        /// <summary>
        /// Files generated for sub-fragments, keyed by the fragment's InstanceId.
        /// ParseProjectFragmentAsync inserts them into the placeholders of the fragment's
        /// documents.
        /// </summary>
        protected Dictionary<Guid, List<GeneratedFile>> m_FragmentResults;
        /// <summary>
        /// Files generated so far for each document template, keyed by document guid.
        /// ParseTemplates inserts the last file of a list into the matching template placeholders.
        /// </summary>
        protected Dictionary<Guid, List<GeneratedFile>> m_CreatedDocuments;
        /// <summary>
        /// References collected by RecordPlaceholderUsage for later deletion by
        /// RemoveUsedPlaceholders, which also empties it. It is created with the instance and
        /// ParseRootAsync does not reset it, so references recorded by one walk stay until
        /// RemoveUsedPlaceholders runs.
        /// </summary>
        protected List<PlaceholderReference> m_UsedPlaceholders = new List<PlaceholderReference>();

        #region Start Generation
        /// <summary>
        /// Copies the wizard, format outputs, options and result dictionaries into fields, then
        /// starts the derived generation. The merge data comes from the wizard session's repeat
        /// source and the current document guid from the template model, so wizardResponses and doc
        /// are both dereferenced before any work. jobGuid, mergeDocuments and downloadable are only
        /// passed on.
        /// </summary>
        public Task<List<GeneratedFile>> GenerateFilesAsync(WizardFragment wizardResponses, DocumentTemplate doc, Dictionary<Guid, GroupOutputCollection> formatOutputs, bool updateDocumentFields, string displayName, Guid jobGuid, List<Action> actionList, bool mergeDocuments, GenerationType genType, Dictionary<Guid, List<GeneratedFile>> fragmentResults, Dictionary<Guid, List<GeneratedFile>> createdDocuments, bool downloadable)
        {
            m_Wizard = wizardResponses;
            m_FormatOutputs = formatOutputs;
            m_UpdateDocumentFields = updateDocumentFields;
            m_DisplayName = displayName;
            m_MergeData = wizardResponses.WizardSession.RepeatSource;
            m_CurrentDocument = doc.DocumentTemplateModel.DocumentGuid;
            m_ActionList = actionList;
            m_GenType = genType;
            m_FragmentResults = fragmentResults;
            m_CreatedDocuments = createdDocuments;

            // The fields are set before this call because the parsing helpers run by the derived
            // class read them rather than taking parameters.
            return GenerateFilesInternalAsync(doc, jobGuid, mergeDocuments, downloadable);
        }

        protected abstract Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable);
        #endregion

        #region Merge Output Generation
        /// <summary>
        /// Sets only the wizard, format outputs and action list before calling the derived merge.
        /// Fields such as m_CurrentDocument, m_MergeData and the result dictionaries keep whatever
        /// an earlier GenerateFilesAsync on this instance left in them.
        /// </summary>
        public List<GeneratedFile> MergeFiles(WizardFragment fragment, List<GeneratedFile> saveFileNames, Dictionary<Guid, GroupOutputCollection> formatOutputs, List<Action> actionList, Guid fileGuid, bool downloadable)
        {
            m_Wizard = fragment;
            m_FormatOutputs = formatOutputs;
            m_ActionList = actionList;
            return MergeFilesInternal(fragment, saveFileNames, fileGuid, downloadable);
        }

        protected abstract List<GeneratedFile> MergeFilesInternal(WizardFragment fragment, List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable);
        #endregion
        #endregion

        #region "Methods"
        #region Parsing Functions
        /// <summary>
        /// Resets the parsed-name set and the repeater list, then walks the pages. With
        /// LayoutQuestionsFirst the layout fragment's pages are parsed before the wizard's own,
        /// otherwise after them. Outside repeats the first placeholder of a given name wins, so
        /// this order decides which question fills a name that both share. Embedded document
        /// templates are inserted last, once every question placeholder has been handled.
        /// </summary>
        protected async Task ParseRootAsync()
        {
            m_ParsedPlaceholders = new HashSet<string>();
            m_DataTableRepeaterQuestions = new List<Guid>();

            // Without a layout fragment only the wizard's own pages are parsed.
            if (m_Wizard.LayoutFragment != null && m_Wizard.LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                await ParsePagesAsync(m_Wizard.LayoutFragment.Children);
            }

            // The wizard's own pages. Their placeholders claim names first unless the layout pages
            // went first.
            await ParsePagesAsync(m_Wizard.Children);

            if (m_Wizard.LayoutFragment != null && !m_Wizard.LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                await ParsePagesAsync(m_Wizard.LayoutFragment.Children);
            }

            ParseTemplates();
        }

        #region Parse Fragment Document Templates
        /// <summary>
        /// For every template document of the wizard model that has placeholders, inserts the file
        /// already generated for that document into each placeholder that targets the current
        /// document.
        /// </summary>
        private void ParseTemplates()
        {
            foreach (var doc in m_Wizard.WizardModel.Documents)
            {
                if (doc.HasPlaceholders)
                {
                    foreach (var placeholder in doc.Placeholders)
                    {
                        // Placeholders bound to another document are skipped, and so are templates
                        // with no generated files yet.
                        if (!ShouldProcessPlaceholder(placeholder.DocumentGuid) || !m_CreatedDocuments.ContainsKey(doc.DocumentGuid))
                        {
                            continue;
                        }

                        var genDoc = m_CreatedDocuments[doc.DocumentGuid];
                        // && binds tighter than ||, so this reads genDoc == null || (m_MergeData
                        // == null && genDoc.Count != 1). Without merge data exactly one generated
                        // file is required, and two files means the placeholder is skipped. With
                        // merge data the last file in the list is used, for example index 2 of
                        // three.
                        if (genDoc == null || m_MergeData == null && genDoc.Count != 1)
                        {
                            continue;
                        }

                        var index = genDoc.Count - 1;
                        // The file is inserted as the last item, clearing the target placeholder
                        // and without keeping source formatting. The stream is closed once
                        // insertion returns.
                        using (var stream = File.OpenRead(genDoc[index].FileName))
                        {
                            InsertDocumentFragmentBinary(placeholder, stream, Functions.SafeGetExtension(genDoc[index].FileName), true, true, false);
                        }
                    }
                }
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Dispatches each top-level page. Fragment pages go through their project fragment's
        /// outputs and documents, repeated pages are expanded per row, and all other pages are
        /// walked as layout with no previous output value and outside any repeat.
        /// </summary>
        protected async Task ParsePagesAsync(Pages pages)
        {
            foreach (var page in pages)
            {
                if (page is FragmentPage)
                {
                    // A fragment page starts with a null last output value and outside any repeat,
                    // so no blanking of equal consecutive values carries over from earlier pages.
                    await ParseProjectFragmentAsync(
                        ((Cybevex.QAWizard.Design.FragmentPage)page.PageModel).Documents, ((FragmentPage) page).ProjectFragment, ((Cybevex.QAWizard.Design.FragmentPage)page.PageModel).Outputs, null, false);
                }
                else if (page.PageModel.IsRepeated && page != m_MergeData)
                {
                    // A repeated page that is itself the merge data source skips this branch and
                    // is parsed once as layout.
                    await ParseRepeatedPageAsync(page);
                }
                else
                {
                    await ParseLayoutAsync(page, null, false);
                }
            }
        }

        /// <summary>
        /// Handles a sub-fragment in three passes. First, each output is traced to the question and
        /// answer that supply it, and its placeholders are filled. Next, the files already
        /// generated for this fragment are inserted into the placeholders of their matching
        /// documents. Last, the placeholders of every remaining document are cleared, through the
        /// close gap where one exists. Returns the last output value from the first pass.
        /// </summary>
        private async Task<object> ParseProjectFragmentAsync(List<FragmentDocument> documents, WizardFragment fragment, List<FragmentOutput> outputs, object lastOutputValue, bool inRepeatedSection)
        {
            foreach (var outputModel in outputs)
            {
                // ChaseOutput resolves the output to a question and answer route and yields the
                // fragment that holds them. An output with no route fills none of its
                // placeholders.
                var outputRoute = fragment.ChaseOutput(outputModel.OutputGuid, out var outputFragment);

                if (outputRoute == null)
                {
                    continue;
                }
                foreach (var thisPlaceholder in outputModel.Placeholders)
                {
                    if (!ShouldProcessPlaceholder(thisPlaceholder.DocumentGuid))
                    {
                        continue;
                    }

                    // The question is looked up with no repeat parent, so it is found outside any
                    // repeat context.
                    var placeholderQuestion = outputFragment.FindQuestion(outputRoute.QuestionGuid, null);
                    if (placeholderQuestion == null)
                    {
                        continue;
                    }
                    Answer thisAnswer = null;
                    // When the routed answer guid is not found, the first answer is used. A
                    // question with no answers leaves thisAnswer null.
                    thisAnswer = placeholderQuestion.FindAnswer(outputRoute.AnswerGuid);
                    if (thisAnswer == null && placeholderQuestion.Answers.Count > 0)
                    {
                        thisAnswer = placeholderQuestion.Answers[0];
                    }

                    // The returned value is threaded into the next placeholder, so a following
                    // text placeholder whose value equals it is written empty.
                    lastOutputValue = await ProcessPlaceholderAsync(thisPlaceholder, placeholderQuestion, thisAnswer, lastOutputValue, inRepeatedSection);
                }
            }

            // Works on a copy so that removing documents that received a generated file leaves the
            // caller's list intact.
            var allDocs = new List<FragmentDocument>(documents);
            if (m_FragmentResults.ContainsKey(fragment.InstanceId))
            {
                foreach (var genDoc in m_FragmentResults[fragment.InstanceId])
                {
                    // If two generated files share a DocumentId, the first one removes its
                    // document from allDocs. The second then finds nothing and is not inserted.
                    var doc = allDocs.FirstOrDefault(item => item.DocumentGuid == genDoc.DocumentId);
                    if (doc != null && doc.HasPlaceholders)
                    {
                        if (allDocs.Contains(doc))
                        {
                            allDocs.Remove(doc);
                        }
                        foreach (var placeholder in doc.Placeholders)
                        {
                            if (!ShouldProcessPlaceholder(placeholder.DocumentGuid))
                            {
                                continue;
                            }

                            using (var stream = File.OpenRead(genDoc.FileName))
                            {
                                InsertDocumentFragmentBinary(placeholder, stream, Functions.SafeGetExtension(genDoc.FileName), true, true, false);
                            }
                        }
                    }
                }
            }

            // Documents that received no generated file: a placeholder with a close gap has the
            // close-gap region removed, and any other placeholder is deleted.
            foreach (var doc in allDocs)
            {
                if (doc.HasPlaceholders)
                {
                    foreach (var placeholder in doc.Placeholders)
                    {
                        if (ShouldProcessPlaceholder(placeholder.DocumentGuid))
                        {
                            if (placeholder.HasCloseGap)
                            {
                                RemoveClosegapContents(placeholder);
                            }
                            else
                            {
                                RemovePlaceholder(placeholder.Reference);
                            }
                        }
                    }
                }
            }

            return lastOutputValue;
        }

        /// <summary>
        /// Walks one layout node and returns an output value. Sub-fragments and repeated sections
        /// return null. A container returns its final child's result, and every child receives the
        /// same lastOutputValue. A question returns the value of its last processed placeholder, or
        /// null when none ran. ParseRepeatedSectionAsync uses this return value to decide group-by
        /// blanking.
        /// </summary>
        protected async Task<object> ParseLayoutAsync(ILayoutNode layoutItem, object lastOutputValue, bool inRepeatedSection)
        {
            object currentOutputValue = null;
            // The sub-fragment's own return value is discarded, so this branch yields null.
            if (layoutItem is SubFragmentNode)
            {
                await ParseProjectFragmentAsync(((SubFragmentNode)layoutItem).SubFragmentNodeModel.Documents, ((SubFragmentNode)layoutItem).ProjectFragment, ((SubFragmentNode)layoutItem).SubFragmentNodeModel.Outputs, lastOutputValue, inRepeatedSection);
            }
            else if (layoutItem is Section && ((Section)layoutItem).SectionModel.IsRepeated && layoutItem != m_MergeData)
            {
                // A repeated section equal to the merge data source falls through to the later
                // branches and is walked once.
                await ParseRepeatedSectionAsync((Section)layoutItem);
            }
            else if (layoutItem is IContainer)
            {
                foreach (var item in ((IContainer)layoutItem).Children)
                {
                    currentOutputValue = await ParseLayoutAsync(item, lastOutputValue, inRepeatedSection);
                }
            }
            else if (layoutItem is Question)
            {
                // Only datasource questions with repeat placeholders are expanded as tables. Every
                // other question fills each answer's placeholders directly.
                var question = (Question)layoutItem;
                // Table of contents content library questions are not parsed here
                if (!(question is ContentLibraryQuestion) || ((Cybevex.QAWizard.Design.ContentLibraryQuestion)((ContentLibraryQuestion)layoutItem).QuestionModel).ContentTypeRestriction != ContentType.TableOfContents)
                {
                    if (question is DatasourceQuestion && ((DatasourceQuestion)layoutItem).DatasourceQuestionModel.RepeatPlaceholders.Count > 0)
                    {
                        // Inside a repeat the table is expanded on every visit, regardless of
                        // m_DataTableRepeaterQuestions.
                        if (inRepeatedSection)
                        {
                            await ParseRepeatedDataTableAsync((DatasourceQuestion)layoutItem);
                        }
                        else if (m_DataTableRepeaterQuestions == null || !m_DataTableRepeaterQuestions.Contains(question.QuestionGuid))
                        {
                            // Outside a repeat every descendant is recorded first, so a descendant
                            // datasource repeater met later by this walk is skipped here.
                            // Descendants that are not datasource repeaters are not affected by
                            // the list and are still filled by the else branch.
                            var childQuestions = GetChildQuestions((Question)layoutItem, true);
                            foreach (var childQuestion in childQuestions)
                            {
                                if (!m_DataTableRepeaterQuestions.Contains(childQuestion.QuestionGuid))
                                {
                                    m_DataTableRepeaterQuestions.Add(childQuestion.QuestionGuid);
                                }
                            }
                            await ParseRepeatedDataTableAsync((DatasourceQuestion)layoutItem);
                        }
                    }
                    else
                    {
                        Question currentQuestion = ((Question)layoutItem);

                        // Every answer's placeholders for the current document are processed in
                        // order, and currentOutputValue ends as the last one's result.
                        foreach (Answer currentAnswer in currentQuestion.Answers)
                        {
                            if (currentAnswer.AnswerModel.HasPlaceholders)
                            {
                                foreach (Placeholder placeholder in currentAnswer.AnswerModel.Placeholders)
                                {
                                    if (ShouldProcessPlaceholder(placeholder.DocumentGuid))
                                    {
                                        currentOutputValue = await ProcessPlaceholderAsync(placeholder, currentQuestion, currentAnswer, lastOutputValue, inRepeatedSection);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return currentOutputValue;
        }

        /// <summary>
        /// Fills one placeholder according to its question type and returns the value written,
        /// which callers pass back as lastOutputValue; a text value equal to lastOutputValue is
        /// written as an empty string. Inactive questions mostly clear the placeholder's close gap
        /// or remove the placeholder. Any exception becomes a warning message on the session, and
        /// the value reached so far is returned.
        /// </summary>
        protected async Task<object> ProcessPlaceholderAsync(Placeholder thisPlaceholder, Question placeholderQuestion, Answer thisAnswer, object lastOutputValue, bool inRepeatedSection)
        {
            object outputValue = null;
            try
            {
                // Duplicate suppression applies only outside repeats. Bookmark placeholders of
                // logic questions are exempt and are processed every time.
                if (!inRepeatedSection)
                {
                    //If already parsed (ie not in a repeat)...
                    if (!(placeholderQuestion is LogicQuestion && thisPlaceholder.PlaceholderType == PlaceholderType.Bookmark))
                    {
                        // A name seen before is skipped and lastOutputValue is returned unchanged,
                        // unless the placeholder carries a ContentId, in which case it is
                        // processed again.
                        if (m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                        {
                            if (thisPlaceholder.ContentId == Guid.Empty)
                            {
                                return lastOutputValue;
                            }
                        }
                        else
                        {
                            // The first placeholder of a name claims it. Later ones with the same
                            // name and no ContentId are then skipped.
                            m_ParsedPlaceholders.Add(thisPlaceholder.Name);
                        }
                    }
                }

                switch (placeholderQuestion.QuestionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                    case QuestionType.QuestionTypeEnum.Numeric:
                    case QuestionType.QuestionTypeEnum.RichText:
                        if (placeholderQuestion.IsActive)
                        {
                            outputValue = thisAnswer.OutputValue(true);
                            // Group-by blanking: in a grouped column with rows A, A, B, the
                            // previous values passed are null, A, A, so the outputs are A, an
                            // empty string, then B. The unblanked value is still returned, so the
                            // comparison keeps working across rows.
                            SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            outputValue = "";
                            SetPlaceholderText(thisPlaceholder, outputValue);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.SimpleLogic:
                        if (placeholderQuestion.IsActive)
                        {
                            // Takes the logic value, flipped when ReverseHideValue is set. Without
                            // a ContentId, a false value removes the placeholder contents. With a
                            // ContentId, a true value inserts the linked content item. All
                            // remaining cases only record the placeholder for later removal. For
                            // example, a true answer with ReverseHideValue becomes false and, with
                            // no ContentId, its contents are removed.
                            outputValue = thisAnswer.Output<bool>();

                            if (thisPlaceholder.ReverseHideValue)
                            {
                                outputValue = !((bool)outputValue);
                            }

                            // HideValue logic is different to GroupLogic
                            if (thisPlaceholder.ContentId == Guid.Empty && !Convert.ToBoolean(outputValue))
                            {
                                // Remove placeholder because we have a hiden checkbox
                                RemovePlaceholderContents(thisPlaceholder);
                            }
                            else if (thisPlaceholder.ContentId != Guid.Empty && Convert.ToBoolean(outputValue))
                            {
                                // True with a ContentId inserts content instead of removing
                                // anything.
                                await AddContentLibraryAsync(thisPlaceholder, thisAnswer);
                            }
                            else
                            {
                                RecordPlaceholderUsage(thisPlaceholder);
                            }
                        }
                        else
                        {
                            // Inactive question: plain placeholders lose their contents,
                            // content-bound ones lose their close gap if they have one, and the
                            // rest are only recorded.
                            if (thisPlaceholder.ContentId == Guid.Empty)
                            {
                                RemovePlaceholderContents(thisPlaceholder);
                            }
                            else if (thisPlaceholder.HasCloseGap)
                            {
                                RemoveClosegapContents(thisPlaceholder);
                            }
                            else
                            {
                                RecordPlaceholderUsage(thisPlaceholder);
                            }
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.GroupLogic:
                    case QuestionType.QuestionTypeEnum.AutoLogic:
                        // An inactive group or auto logic question counts as false, so the false
                        // branches below apply to it.
                        if (placeholderQuestion.IsActive)
                        {
                            outputValue = thisAnswer.Output<bool>();

                            if (thisPlaceholder.ReverseHideValue)
                            {
                                outputValue = !((bool)outputValue);
                            }
                        }
                        else
                        {
                            outputValue = false;
                        }

                        // Content-bound placeholders take precedence over Behaviour. True inserts
                        // the content; false clears the close gap or only records the placeholder.
                        if (thisPlaceholder.ContentId != Guid.Empty)
                        {
                            if ((bool)outputValue)
                            {
                                await AddContentLibraryAsync(thisPlaceholder, thisAnswer);
                            }
                            else if (thisPlaceholder.HasCloseGap)
                            {
                                RemoveClosegapContents(thisPlaceholder);
                            }
                            else
                            {
                                RecordPlaceholderUsage(thisPlaceholder);
                            }
                        }
                        else if (thisPlaceholder.Behaviour == PlaceholderBehaviour.SetStyle)
                        {
                            // Removing the name lets a later placeholder with the same name, from
                            // another answer, be processed too instead of being suppressed as a
                            // duplicate. The tag-value and display-text behaviours below do the
                            // same.
                            if (m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                            {
                                m_ParsedPlaceholders.Remove(thisPlaceholder.Name);
                            }

                            if ((bool)outputValue)
                            {
                                ApplyStyle(thisPlaceholder.Reference, thisPlaceholder.StyleName);
                            }
                            RecordPlaceholderUsage(thisPlaceholder);
                        }
                        else if (thisPlaceholder.Behaviour == PlaceholderBehaviour.InsertTagValue)
                        {
                            if (m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                            {
                                m_ParsedPlaceholders.Remove(thisPlaceholder.Name);
                            }

                            if ((bool)outputValue)
                            {
                                // Inserts the tag value from the chosen answer's design model,
                                // with the same blanking of a value equal to the previous output.
                                outputValue = ((Cybevex.QAWizard.Design.LogicAnswer)thisAnswer.AnswerModel).TagValue;
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                            RecordPlaceholderUsage(thisPlaceholder);
                        }
                        else if (thisPlaceholder.Behaviour == PlaceholderBehaviour.InsertDisplayText)
                        {
                            if (m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                            {
                                m_ParsedPlaceholders.Remove(thisPlaceholder.Name);
                            }

                            if ((bool)outputValue)
                            {
                                // Inserts the formatted display text of the group logic answer.
                                outputValue = ((GroupLogicAnswer)thisAnswer).DisplayTextFormatted;
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                            RecordPlaceholderUsage(thisPlaceholder);
                        }
                        else if (!(bool)outputValue)
                        {
                            if (thisPlaceholder.Behaviour == PlaceholderBehaviour.InsertCheckbox)
                            {
                                outputValue = UNCHECKED_CHECKBOX;
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                            else
                            {
                                RemovePlaceholderContents(thisPlaceholder);
                            }
                        }
                        else
                        {
                            // When true, a checkbox placeholder shows the checked glyph. Other
                            // placeholders keep their contents and are only recorded.
                            if (thisPlaceholder.Behaviour == PlaceholderBehaviour.InsertCheckbox)
                            {
                                outputValue = CHECKED_CHECKBOX;
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                            else
                            {
                                RecordPlaceholderUsage(thisPlaceholder);
                            }
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.AddressPrompt:
                        if (placeholderQuestion.IsActive)
                        {
                            // The address book field definitions are loaded once per instance, on
                            // the first active address placeholder, and reused afterwards.
                            if (m_CustomFields == null)
                            {
                                // The definitions are read for the address book location of the
                                // session's business unit.
                                m_CustomFields = CustomFieldController.GetCustomFields(CustomFieldLocation.AddressBook, m_Wizard.WizardSession.BusinessUnitGuid);
                            }

                            var addressQuestion = (AddressQuestion)placeholderQuestion;
                            // Image-typed address fields hold a guid that points at stored binary
                            // data. When no bytes come back, the close gap is removed if present;
                            // otherwise the placeholder is left untouched and unrecorded.
                            if (addressQuestion.SelectedAddress.GetCustomFieldTypeId(thisAnswer.AnswerModel.DataField, m_CustomFields) == ValidationType.Image)
                            {
                                byte[] imgBytes = GetImageValue(addressQuestion.SelectedAddress, thisAnswer.AnswerModel.DataField);
                                if (imgBytes == null || imgBytes.Length == 0)
                                {
                                    if (thisPlaceholder.HasCloseGap)
                                    {
                                        RemoveClosegapContents(thisPlaceholder);
                                    }
                                    break;
                                }

                                // Image dimensions come from the answer's design model, and the
                                // target contents are cleared.
                                AddImageContent(thisPlaceholder, thisAnswer.AnswerModel, imgBytes, false, true, thisAnswer,
                                    thisAnswer.AnswerModel.ImageSettings.AlternativeText);
                            }
                            else
                            {
                                outputValue = thisAnswer.OutputValue(true);
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.Datasource:
                        if (placeholderQuestion.IsActive)
                        {
                            // A single-selection question, or one serving as the merge data
                            // source, writes one value. Any other datasource question writes its
                            // whole data set as a table.
                            if (thisAnswer.AnswerModel.Question.SelectionType == SelectionType.Single ||
                                thisAnswer.Question == m_MergeData)
                            {
                                outputValue = thisAnswer.OutputValue(true);

                                // Image values are tried in this order. A null or empty string
                                // sets null text. A byte array is inserted directly. A string that
                                // does not start with http or file and has no backslash is decoded
                                // as base64. Any other value for which Functions.IsNumeric is
                                // false is fetched through GetUrlData. A value for which it is
                                // true reaches no branch and inserts nothing.
                                if (((Cybevex.QAWizard.Design.DatasourceAnswer)thisAnswer.AnswerModel).DataConvertType == DataConvertType.Image)
                                {
                                    try
                                    {
                                        if (outputValue == null || outputValue is string && string.IsNullOrEmpty(outputValue.ToString()))
                                        {
                                            // Image is missing from db
                                            SetPlaceholderText(thisPlaceholder, null);
                                        }
                                        else if (outputValue is byte[])
                                        {
                                            AddDataFieldQuestionImage(thisPlaceholder,
                                                (byte[])outputValue,
                                                thisAnswer);
                                        }
                                        else if (outputValue is string && !outputValue.ToString().StartsWith("http", StringComparison.OrdinalIgnoreCase) && !outputValue.ToString().StartsWith("file", StringComparison.OrdinalIgnoreCase) && !outputValue.ToString().Contains('\\'))
                                        {
                                            //Try as base64
                                            AddDataFieldQuestionImage(thisPlaceholder,
                                                Convert.FromBase64String(outputValue.ToString()),
                                                thisAnswer);
                                        }
                                        else if (!Functions.IsNumeric(outputValue))
                                        {
                                            AddDataFieldQuestionImage(thisPlaceholder,
                                                GetUrlData(outputValue.ToString()),
                                                thisAnswer);
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // Bad base64, a failed fetch or an image that cannot be
                                        // decoded ends here as a warning naming the question, and
                                        // generation continues.
                                        var message = new Message($"{((DatasourceAnswer) thisAnswer).DatasourceQuestion.InvalidImageString} (q{thisAnswer.Question.ID}: {thisAnswer.AnswerModel.Question.Text})", MessageLevel.Warning);
                                        m_Wizard.WizardSession.AddMessage(message);
                                    }
                                }
                                else if (((Cybevex.QAWizard.Design.DatasourceAnswer)thisAnswer.AnswerModel).DataConvertType ==
                                         DataConvertType.Html)
                                {
                                    // HTML-typed data goes in as rich text, without blanking
                                    // against the previous value.
                                    SetPlaceholderRichText(thisPlaceholder, outputValue);
                                }
                                else
                                {
                                    SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                                }
                            }
                            else
                            {
                                // Retrieve the data to ensure we're correctly retrieving
                                IDataResult dbSet = ((DatasourceAnswer)thisAnswer).DatasourceQuestion.DataSource.GetData(true);
                                // The data set is fetched again here. When it is empty and a close
                                // gap exists, the gap is removed; otherwise FillDataTable writes
                                // the rows, including an empty set when there is no close gap.
                                if (dbSet.Count == 0 && thisPlaceholder.HasCloseGap)
                                {
                                    RemoveClosegapContents(thisPlaceholder);
                                }
                                else
                                {
                                    FillDataTable(thisPlaceholder, thisAnswer, dbSet);
                                }
                            }
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.ContentLibrary:
                        if (placeholderQuestion.IsActive)
                        {
                            // With a repeat parent, the content item is chosen from a value read
                            // from the parent question and looked up through
                            // ProjectGeneration.GetContentItem, rather than taken from the
                            // answer's own content list.
                            if (thisAnswer.AnswerModel.Question.RepeatParent != Guid.Empty)
                            {
                                string repeatParentValue = "";

                                Question repeatParentQuestion = thisAnswer.Question.WizardFragment.FindQuestion(thisAnswer.AnswerModel.Question.RepeatParent, thisAnswer.Question.LayoutRepeatParent);
                                if (repeatParentQuestion == null)
                                {
                                    // If the parent cannot be found, this break leaves the whole
                                    // question-type switch and nothing is inserted.
                                    break;
                                }

                                // Breaks inside this inner switch leave only the inner switch.
                                // Parent types not listed here insert nothing.
                                switch (repeatParentQuestion.QuestionModel.QuestionTypeID)
                                {
                                    case QuestionType.QuestionTypeEnum.GroupLogic:
                                        // The value of the parent answer named by
                                        // RepeatParentAnswer is used, and the break exits only
                                        // this loop.
                                        foreach (var pAnswer in repeatParentQuestion.Answers)
                                        {
                                            if (pAnswer.AnswerGuid == ((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentAnswer)
                                            {
                                                repeatParentValue = pAnswer.Output<string>();
                                                break;
                                            }
                                        }

                                        // A null result from the lookup inserts nothing.
                                        Model.ContentItem contentItem = ProjectGeneration.GetContentItem(repeatParentValue, m_Wizard.WizardSession);
                                        if (contentItem == null)
                                        {
                                            break;
                                        }

                                        await InsertContentItemAsync(thisPlaceholder, thisAnswer, contentItem,
                                            null, false, true, true);
                                        break;

                                    case QuestionType.QuestionTypeEnum.UserPrompt:
                                    case QuestionType.QuestionTypeEnum.RichText:
                                        // Text parents supply their first answer's value as a
                                        // string.
                                        repeatParentValue = repeatParentQuestion.Answers[0].Output<string>();

                                        Model.ContentItem contentLibraryItem = ProjectGeneration.GetContentItem(repeatParentValue, m_Wizard.WizardSession);
                                        if (contentLibraryItem == null)
                                        {
                                            break;
                                        }

                                        await InsertContentItemAsync(thisPlaceholder, thisAnswer, contentLibraryItem, null, false, true, true);
                                        break;

                                    case QuestionType.QuestionTypeEnum.Datasource:
                                        // A single-selection datasource parent supplies the
                                        // RepeatParentField column of its current row. Without a
                                        // field name nothing is inserted.
                                        if (repeatParentQuestion.QuestionModel.SelectionType == SelectionType.Single)
                                        {
                                            if (string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentField))
                                            {
                                                break;
                                            }

                                            repeatParentValue = ((DatasourceQuestion)repeatParentQuestion).DataSource.ColumnValue(((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentField).ToString();
                                            Model.ContentItem contentLibrary = ProjectGeneration.GetContentItem(repeatParentValue, m_Wizard.WizardSession);
                                            if (contentLibrary == null)
                                            {
                                                break;
                                            }

                                            await InsertContentItemAsync(thisPlaceholder, thisAnswer, contentLibrary, null, false, true, true);
                                        }
                                        else
                                        {
                                            if (string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentField))
                                            {
                                                break;
                                            }

                                            bool first = true;

                                            // When the parent has no repeat placeholders it is not
                                            // expanded per row, so one content item is inserted
                                            // for each row of the field. The first item clears the
                                            // target, later ones get a break before them, and only
                                            // the final row passes lastItem. For example, three
                                            // found rows give (break false, last false, clear
                                            // true), (true, false, false), (true, true, false).
                                            // Rows with no matching item are skipped.
                                            if (((DatasourceQuestion)repeatParentQuestion).DatasourceQuestionModel.RepeatPlaceholders.Count == 0)
                                            {
                                                List<object> row = ((DatasourceQuestion)repeatParentQuestion).OutputValues(((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentField, false);
                                                for (int rowIndex = 0; rowIndex <= row.Count - 1; rowIndex++)
                                                {
                                                    repeatParentValue = row[rowIndex].ToString();
                                                    Model.ContentItem contentItemRow = ProjectGeneration.GetContentItem(repeatParentValue, m_Wizard.WizardSession);

                                                    if (contentItemRow != null)
                                                    {
                                                        await InsertContentItemAsync(thisPlaceholder, thisAnswer, contentItemRow, null, !first, rowIndex == row.Count - 1, first
                                                        );
                                                        first = false;
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // When the parent is expanded per row, only its
                                                // selected row is used. With first still true, this
                                                // call passes breakBefore false, lastItem false and
                                                // clear true.
                                                repeatParentValue = ((DatasourceQuestion)repeatParentQuestion).OutputValue(((DatasourceQuestion)repeatParentQuestion).SelectedIndex, ((Cybevex.QAWizard.Design.ContentLibraryQuestion)thisAnswer.AnswerModel.Question).RepeatParentField, false).ToString();

                                                Model.ContentItem contentLibraryRow = ProjectGeneration.GetContentItem(repeatParentValue, m_Wizard.WizardSession);
                                                if (contentLibraryRow == null)
                                                {
                                                    break;
                                                }

                                                await InsertContentItemAsync(thisPlaceholder, thisAnswer, contentLibraryRow, null, !first, !first, first);
                                                first = false;
                                            }
                                        }
                                        break;
                                }
                            }
                            else
                            {
                                // Without a repeat parent, the content comes from the answer's own
                                // content items, or from the custom content of a visible question.
                                await AddContentLibraryAsync(thisPlaceholder, thisAnswer);
                            }
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.Chart:
                        if (placeholderQuestion.IsActive)
                        {
                            // Renders the chart from the data questions of its series and inserts
                            // it as an image.
                            AddChart(thisPlaceholder, thisAnswer);
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.Variable:
                        if (placeholderQuestion.IsActive)
                        {
                            // An empty DataField names no variable, so nothing is written and the
                            // placeholder stays untouched.
                            Cybevex.QAWizard.Design.Answer answerModel = thisAnswer.AnswerModel;
                            if (string.IsNullOrEmpty(answerModel.DataField))
                            {
                                break;
                            }

                            // Image variables store a guid that points to binary data in the
                            // library database. The data is read with the DefaultConnection
                            // connection string, taken from the configuration registered with the
                            // service locator. When no bytes come back, the close gap is cleared
                            // if there is one; otherwise the placeholder is left as it is.
                            if (m_Wizard.WizardSession.Variables.GetVariableTypeId(answerModel.DataField, m_Wizard.WizardSession.BusinessUnitGuid) == ValidationType.Image)
                            {
                                byte[] imgBytes = null;
                                Guid imgDataGuid = m_Wizard.WizardSession.Variables.GetImageDataGuid(answerModel.DataField,
                                    m_Wizard.WizardSession.BusinessUnitGuid);
                                // Guid.Empty means no stored image, which leaves imgBytes null and
                                // takes the empty-image path.
                                if (imgDataGuid != Guid.Empty)
                                {
                                    var bulkImport = new CybevexLibraryProvider();
                                    imgBytes = bulkImport.GetBinary(ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection"), imgDataGuid);
                                }

                                if (imgBytes == null || imgBytes.Length == 0)
                                {
                                    if (thisPlaceholder.HasCloseGap)
                                    {
                                        RemoveClosegapContents(thisPlaceholder);
                                    }
                                    break;
                                }

                                AddImageContent(thisPlaceholder, thisAnswer.AnswerModel,
                                    imgBytes, false, true, thisAnswer,
                                    thisAnswer.AnswerModel.ImageSettings.AlternativeText);
                            }
                            else
                            {
                                outputValue = thisAnswer.OutputValue(true);
                                SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.Validator:
                        // do nothing, not an output question
                        break;

                    case QuestionType.QuestionTypeEnum.Barcode:
                        {
                            if (placeholderQuestion.IsActive)
                            {
                                AddBarcode(thisPlaceholder, thisAnswer);
                            }
                            else if (thisPlaceholder.HasCloseGap)
                            {
                                RemoveClosegapContents(thisPlaceholder);
                            }
                            else
                            {
                                RemovePlaceholder(thisPlaceholder.Reference);
                            }
                            break;
                        }
                    case QuestionType.QuestionTypeEnum.Label:
                        {
                            // If the question is active then use the supplied text/HTML
                            if (placeholderQuestion.IsActive)
                            {
                                // Label text is inserted as HTML and blanked when it equals the
                                // previous output.
                                outputValue = placeholderQuestion.Value;
                                SetPlaceholderRichText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                            }
                            else if (thisPlaceholder.HasCloseGap)
                            {
                                outputValue = "";
                                SetPlaceholderRichText(thisPlaceholder, outputValue);
                            }
                            else
                            {
                                RemovePlaceholder(thisPlaceholder.Reference);
                            }
                            break;
                        }
                    case QuestionType.QuestionTypeEnum.Ink:
                        {
                            if (placeholderQuestion.IsActive)
                            {
                                AddInk(thisPlaceholder, thisAnswer);
                            }
                            else if (thisPlaceholder.HasCloseGap)
                            {
                                RemoveClosegapContents(thisPlaceholder);
                            }
                            else
                            {
                                RemovePlaceholder(thisPlaceholder.Reference);
                            }
                            break;
                        }

                    case QuestionType.QuestionTypeEnum.Custom:
                        if (placeholderQuestion.IsActive)
                        {
                            // The custom question type lists its outputs. The first output whose
                            // RoutingElementTypeId equals the answer's OutputTypeId decides how
                            // the value is written, and the loop stops there. Image output casts
                            // the raw value to bytes. An unlisted output type writes nothing, and
                            // so does an answer type with no matching output.
                            Guid customQuestionGuid = ((CustomQuestion)placeholderQuestion).CustomQuestionModel.CustomQuestionTypeId;
                            Guid answerQuestionTypeID = ((CustomAnswer)thisAnswer).CustomAnswerModel.OutputTypeId;

                            foreach (CustomQuestionOutput thisOutput in CustomQuestionController.GetCustomQuestionOutputTypeList(customQuestionGuid))
                            {
                                if (thisOutput.RoutingElementTypeId == answerQuestionTypeID)
                                {
                                    switch (thisOutput.OutputType)
                                    {
                                        case CustomQuestionOutputType.Text:
                                            outputValue = thisAnswer.OutputValue(true);
                                            SetPlaceholderText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                                            break;
                                        case CustomQuestionOutputType.Image:
                                            AddImageContent(thisPlaceholder, thisAnswer.AnswerModel, (byte[])thisAnswer.OutputValue(true), false, true, thisAnswer, thisAnswer.AnswerModel.ImageSettings.AlternativeText);
                                            break;

                                        case CustomQuestionOutputType.Html:
                                            outputValue = thisAnswer.OutputValue(true);
                                            SetPlaceholderRichText(thisPlaceholder, lastOutputValue != null && lastOutputValue.Equals(outputValue) ? "" : outputValue);
                                            break;
                                        default:
                                            break;
                                    }
                                    break;
                                }
                            }
                        }
                        else if (thisPlaceholder.HasCloseGap)
                        {
                            RemoveClosegapContents(thisPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholder(thisPlaceholder.Reference);
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                // Every exception from the switch becomes a warning naming the question id and
                // text. outputValue keeps whatever was assigned before the failure and is
                // returned.
                var message = new Message(
                    $"{ex.Message} (q{thisAnswer.Question.ID}: {thisAnswer.AnswerModel.Question.Text})",
                    MessageLevel.Warning);
                m_Wizard.WizardSession.AddMessage(message);
            }

            return outputValue;
        }

        #region Question extensions

        /// <summary>
        /// Returns direct dependants only.
        /// </summary>
        protected List<Question> GetChildQuestions(Question q)
        {
            return GetChildQuestions(q, false);
        }

        /// <summary>
        /// Scans every question on every page of q's fragment and keeps those that IsDependant
        /// reports as depending on q. With deep set, each child's own descendants are appended
        /// right after it: for q with children a and b, where a has child c, the list is a, c, b.
        /// The Contains check covers only direct children, before they are added.
        /// </summary>
        protected List<Question> GetChildQuestions(Question q, bool deep)
        {
            var childQuestions = new List<Question>();
            foreach (var page in q.WizardFragment.Children)
            {
                foreach (var childq in page.GetAllChildQuestions())
                {
                    if (childq.IsDependant(q) && !childQuestions.Contains(childq))
                    {
                        childQuestions.Add(childq);
                        if (deep)
                        {
                            childQuestions.AddRange(GetChildQuestions(childq, true));
                        }
                    }
                }
            }

            return childQuestions;
        }
        #endregion

        #region "Helper functions"

        /// <summary>
        /// Guid.Empty means the placeholder applies to any document; otherwise its document guid
        /// must match the document being generated.
        /// </summary>
        protected bool ShouldProcessPlaceholder(Guid placeholderDocGuid)
        {
            return placeholderDocGuid == Guid.Empty || m_CurrentDocument == placeholderDocGuid;
        }

        /// <summary>
        /// Removes the close-gap region, together with its containing paragraph when the close gap
        /// is the placeholder itself. Does nothing when there is no close gap.
        /// </summary>
        protected void RemoveClosegapContents(Placeholder p)
        {
            if (p.HasCloseGap)
            {
                RemovePlaceholderContents(p.CloseGapPlaceholder, p.Reference.Equals(p.CloseGapPlaceholder));
            }
        }

        /// <summary>
        /// Inserts the content linked to a placeholder. A visible content library question supplies
        /// its own custom content. Otherwise every cached content item whose ContentInstanceId
        /// equals the placeholder's ContentId is loaded and inserted, so several matches insert
        /// several items.
        /// </summary>
        private async Task AddContentLibraryAsync(Placeholder target, Answer thisAnswer)
        {
            try
            {
                if (thisAnswer.AnswerModel.Question.Visibility && thisAnswer.Question is ContentLibraryQuestion)
                {
                    //Insert custom content item
                    await InsertCustomContentItemAsync(target, thisAnswer);
                }
                else
                {
                    // Reloads when the cache is empty or belongs to another answer; otherwise the
                    // list from the previous call is reused.
                    if (m_ContentItems == null || m_ContentItems.Count == 0 || m_ContentItemsAnswerGuid != thisAnswer.AnswerModel.AnswerGuid)
                    {
                        m_ContentItems = thisAnswer.AnswerModel.ContentItems;
                        m_ContentItemsAnswerGuid = thisAnswer.AnswerModel.AnswerGuid;
                    }

                    foreach (var i in m_ContentItems)
                    {
                        if (i.ContentInstanceId == target.ContentId)
                        {
                            //get the source for the question
                            var contentItem = ContentItemController.GetContentItem(i.ContentItemGuid, true);

                            // A null item adds a warning, and the loop continues with the next
                            // match.
                            if (contentItem == null)
                            {
                                //asset file referenced in table but not located on file system
                                var message = new Message("Missing Content Item (q" + thisAnswer.Question.ID + ": " + thisAnswer.Question.QuestionModel.Text + ")", MessageLevel.Warning);
                                m_Wizard.WizardSession.AddMessage(message);
                            }
                            else
                            {
                                await InsertContentItemAsync(target, thisAnswer, contentItem, i, false, true, true);
                                if (contentItem.Approved == 1)
                                {
                                    m_Wizard.WizardSession.AddMessage(new ExpiredContentMessage(contentItem));
                                }
                            }
                        }
                    }
                }
            }
            catch (AssetNotFoundException)
            {
                // Asset file referenced in table but not located on file system
                var message = new Message(
                    "Missing Content Item (q" + thisAnswer.Question.ID + ": " + thisAnswer.Question.QuestionModel.Text + ")",
                    MessageLevel.Error);
                // A missing asset file is reported at error level. Any other exception ends the
                // method without a message.
                m_Wizard.WizardSession.AddMessage(message);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Contains relies on PlaceholderReference equality, so a reference is recorded once
        /// however many fills touch it.
        /// </summary>
        protected void RecordPlaceholderUsage(Placeholder thisPlaceholder)
        {
            if (!m_UsedPlaceholders.Contains(thisPlaceholder.Reference))
            {
                m_UsedPlaceholders.Add(thisPlaceholder.Reference);
            }
        }

        /// <summary>
        /// Wraps a close-gap reference in a new Placeholder that carries only its name and type,
        /// and records that placeholder's Reference. A null reference or an empty name records
        /// nothing.
        /// </summary>
        protected void RecordClosegapUsage(PlaceholderReference thisPlaceholder)
        {
            if (thisPlaceholder != null && !string.IsNullOrEmpty(thisPlaceholder.Name))
            {
                RecordPlaceholderUsage(new Placeholder()
                {
                    Name = thisPlaceholder.Name,
                    PlaceholderType = thisPlaceholder.Type
                });
            }
        }

        /// <summary>
        /// Returns the stored image bytes of an address field. The first custom field definition
        /// whose title matches the field name, ignoring case, is paired with the address's value
        /// for that field id. That value must be a non-blank guid string, because new Guid throws
        /// FormatException otherwise. With no match, null is returned and the library is not
        /// queried.
        /// </summary>
        private byte[] GetImageValue(AddressBookItem address, string addressFieldName)
        {
            var bulkImport = new CybevexLibraryProvider();

            var dataGuid = Guid.Empty;
            var foundCustomField = false;

            foreach (var customField in m_CustomFields)
            {
                if (customField.Title.EqualsIgnoreCase(addressFieldName))
                {
                    foreach (var addressCustomField in address.CustomFields)
                    {
                        if (customField.Id == addressCustomField.CustomFieldId &&
                            !string.IsNullOrWhiteSpace(addressCustomField.Value))
                        {
                            dataGuid = new Guid(addressCustomField.Value);
                            foundCustomField = true;
                            break;
                        }
                    }
                }

                // Stops at the first definition that produced a value; a later definition with the
                // same title is not examined.
                if (foundCustomField)
                {
                    break;
                }
            }

            return foundCustomField ? bulkImport.GetBinary(ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection"), dataGuid) : null;
        }

        /// <summary>
        /// An empty byte array inserts nothing. Dimensions come from the answer's own image
        /// settings, and the placeholder contents are not cleared first.
        /// </summary>
        private void AddDataFieldQuestionImage(Placeholder thisPlaceholder, byte[] imgBytes, Answer thisAnswer)
        {
            if (imgBytes.Length == 0)
            {
                return;
            }

            AddImageContent(thisPlaceholder, thisAnswer.AnswerModel,
                imgBytes, false, false, thisAnswer,
                thisAnswer.AnswerModel.ImageSettings.AlternativeText);
        }

        /// <summary>
        /// Reads a resource fully into memory. WebRequest.Create picks the handler from the URI
        /// scheme, and requests other than file requests send the process's default credentials.
        /// The response stream is copied into a MemoryStream and its bytes are returned. A failed
        /// request throws, and callers either turn that into a warning or swallow it.
        /// </summary>
        protected byte[] GetUrlData(string path)
        {
            var request = System.Net.WebRequest.Create(path);
            if (!(request is System.Net.FileWebRequest))
            {
                request.UseDefaultCredentials = true;
            }

            var response = request.GetResponse();
            var datStr = new MemoryStream();
            using (Stream strPhoto = response.GetResponseStream())
            {
                strPhoto.CopyTo(datStr);
                strPhoto.Close();
            }
            return datStr.ToArray();
        }

        /// <summary>
        /// Writes HTML into a placeholder. Null and DBNull become empty text, as does a ToString
        /// that throws. Blank text clears the close gap: the whole paragraph goes when the gap is
        /// the placeholder itself, and only the contents otherwise. Without a close gap, the
        /// placeholder is recorded and, when removePlaceholder is set, deleted at once. Non-blank
        /// text records the close gap before SetHTML writes it.
        /// </summary>
        private void SetPlaceholderRichText(Placeholder placeholder, object setText, bool removePlaceholder = false)
        {
            string text;
            try
            {
                text = (setText == DBNull.Value || setText == null) ? string.Empty : setText.ToString();
            }
            catch
            {
                text = string.Empty;
            }

            if (string.IsNullOrWhiteSpace(text))
            {
                if (placeholder.HasCloseGap)
                {
                    if (placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
                    {
                        RemoveParagraph(placeholder.CloseGapPlaceholder);
                    }
                    else
                    {
                        RemovePlaceholderContents(placeholder.CloseGapPlaceholder, false);
                    }
                }
                else
                {
                    RecordPlaceholderUsage(placeholder);
                    if (removePlaceholder)
                    {
                        RemovePlaceholder(placeholder.Reference);
                    }
                }
            }
            else
            {
                // Recording the close gap before writing lets RemoveUsedPlaceholders delete its
                // marker later.
                RecordClosegapUsage(placeholder.CloseGapPlaceholder);
                SetHTML(placeholder, text, removePlaceholder);
            }
        }

        /// <summary>
        /// Upper bounds in points for inserted images. They are unbounded by default, and a derived
        /// class can override them to fit its page.
        /// </summary>
        protected virtual double MaxAllowedImageWidthPoints => double.MaxValue;
        protected virtual double MaxAllowedImageHeightPoints => double.MaxValue;

        /// <summary>
        /// Builds a chart image from the chart design of the answer's question. Each design series
        /// becomes a chart series whose type, dash style and palette are cast from stored integers,
        /// so those numbers must match the charting enums. Data comes from a datasource question
        /// found in the fragment: one point per row for multiple selection, a single point
        /// otherwise.
        /// </summary>
        private void AddChart(Placeholder target, Answer thisAnswer)
        {
            System.Web.UI.DataVisualization.Charting.Chart C1 =
                new System.Web.UI.DataVisualization.Charting.Chart();

            Cybevex.QAWizard.Design.ChartQuestion chartQuestion = (Cybevex.QAWizard.Design.ChartQuestion)thisAnswer.AnswerModel.Question;

            MemoryStream stream = new MemoryStream();
            System.Drawing.Font font = new System.Drawing.Font("Calibri", 9F);
            System.Drawing.Color chartFontColor = System.Drawing.Color.FromArgb(89, 89, 89);
            bool areaIs3D = false;

            foreach (var series in chartQuestion.Chart.Series)
            {
                DatasourceAnswer categories = null, data = null;
                // A fresh guid gives each series a distinct name within the chart's named series
                // collection.
                System.Web.UI.DataVisualization.Charting.Series S1 = C1.Series.Add(Guid.NewGuid().ToString());
                S1.ChartType = (System.Web.UI.DataVisualization.Charting.SeriesChartType)Convert.ToInt32(series.ChartType);

                // Pie series show the axis label with its percentage in the legend, and mark the
                // chart so that 3D uses the pie viewing angles.
                if (S1.ChartType == System.Web.UI.DataVisualization.Charting.SeriesChartType.Pie)
                {
                    S1.LegendText = "#AXISLABEL (#PERCENT)";
                    areaIs3D = true;
                }
                else
                {
                    S1.LegendText = String.IsNullOrEmpty(series.Name) ? " " : series.Name;
                }

                if (series.DataPointLabel == ChartDataPointLabel.Value)
                {
                    S1.IsValueShownAsLabel = true;
                }
                else if (series.DataPointLabel == ChartDataPointLabel.Category)
                {
                    S1.Label = "#AXISLABEL";
                }
                else
                {
                    S1.Label = " ";
                }

                S1.Color = System.Drawing.Color.FromArgb(series.BackColour);
                S1.BorderColor = System.Drawing.Color.FromArgb(series.BorderlineColour);
                S1.BorderDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(series.BorderlineDashStyle);
                S1.BorderWidth = series.BorderlineWidth;
                S1.Palette = (System.Web.UI.DataVisualization.Charting.ChartColorPalette)Convert.ToInt32(series.ColourPalette);
                S1.Font = font;

                // The data question is looked up in the answer's repeat context and cast to
                // DatasourceQuestion, and its answers are matched by guid to the series' category
                // and value answers. Without the question or a value answer, the series stays
                // empty.
                var dataQuestion = (DatasourceQuestion)thisAnswer.Question.WizardFragment.FindQuestion(series.DataQuestionGuid, thisAnswer.Question.LayoutRepeatParent);
                if (dataQuestion != null)
                {
                    foreach (var a in dataQuestion.Answers)
                    {
                        if (a.AnswerGuid == series.CategoriesAnswer)
                        {
                            categories = (DatasourceAnswer)a;
                        }
                        if (a.AnswerGuid == series.ValueAnswer)
                        {
                            data = (DatasourceAnswer)a;
                        }
                    }
                }

                if (dataQuestion != null && data != null)
                {
                    // Multiple selection adds one point per row, labelled by the category value at
                    // the same index. Single selection adds one point from the selected row.
                    if (dataQuestion.QuestionModel.SelectionType == SelectionType.Multiple)
                    {
                        List<object> columnValues = data.OutputValues(false);
                        List<object> category = null;

                        if (categories != null)
                        {
                            category = categories.OutputValues(true);
                        }

                        for (int i = 0; i < columnValues.Count; i++)
                        {
                            // AddY returns the index of the new point, which is then used to label
                            // it.
                            int pointIndex = S1.Points.AddY(columnValues[i]);
                            if (category != null)
                            {
                                S1.Points[pointIndex].AxisLabel = category[i].ToString();
                            }
                        }
                    }
                    else
                    {
                        int pointIndex = S1.Points.AddY(data.OutputValue(false));
                        if (categories != null)
                        {
                            S1.Points[pointIndex].AxisLabel = categories.OutputValue(true).ToString();
                        }
                    }
                }
            }

            C1.BackColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.BackColour);
            C1.BorderlineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.BorderlineColour);
            C1.BorderlineDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(chartQuestion.Chart.BorderlineDashStyle);
            C1.BorderlineWidth = chartQuestion.Chart.BorderlineWidth;
            C1.Palette = (System.Web.UI.DataVisualization.Charting.ChartColorPalette)Convert.ToInt32(chartQuestion.Chart.ColourPalette);

            var chartArea = C1.ChartAreas.Add("Area 1");
            chartArea.BackColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.ChartArea.BackColour);
            chartArea.BorderColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.ChartArea.BorderlineColour);
            chartArea.BorderDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(chartQuestion.Chart.ChartArea.BorderlineDashStyle);
            chartArea.BorderWidth = chartQuestion.Chart.ChartArea.BorderlineWidth;

            // The 3D angles differ: a chart containing a pie uses inclination 60 and perspective
            // 15, and other charts use inclination 15 and rotation 20.
            if (chartQuestion.Chart.ChartArea.Is3D)
            {
                chartArea.Area3DStyle.Enable3D = true;
                chartArea.Area3DStyle.IsClustered = true;

                if (areaIs3D)
                {
                    chartArea.Area3DStyle.Inclination = 60;
                    chartArea.Area3DStyle.Perspective = 15;
                }
                else
                {
                    chartArea.Area3DStyle.Inclination = 15;
                    chartArea.Area3DStyle.Rotation = 20;
                }
            }

            // The legend is added only when visible, and it uses the shared font and grey text
            // colour.
            if (chartQuestion.Chart.Legend.IsVisible)
            {
                C1.Legends.Add("Legend 1");
                C1.Legends[0].Font = font;
                C1.Legends[0].ForeColor = chartFontColor;
                C1.Legends[0].Docking = (System.Web.UI.DataVisualization.Charting.Docking)Convert.ToInt32(chartQuestion.Chart.Legend.Docking);
                C1.Legends[0].Alignment = (System.Drawing.StringAlignment)Convert.ToInt32(chartQuestion.Chart.Legend.Alignment);
                C1.Legends[0].BackColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.Legend.BackColour);
                C1.Legends[0].BorderColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.Legend.BorderlineColour);
                C1.Legends[0].BorderDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(chartQuestion.Chart.Legend.BorderlineDashStyle);
                C1.Legends[0].BorderWidth = chartQuestion.Chart.Legend.BorderlineWidth;
            }

            // Axis titles use a 10-point font; hidden titles are set to empty text.
            if (chartQuestion.Chart.AxisX.HideTitle)
            {
                chartArea.AxisX.Title = "";
            }
            else
            {
                chartArea.AxisX.Title = chartQuestion.Chart.AxisX.Title;
                chartArea.AxisX.TitleAlignment = (System.Drawing.StringAlignment)Convert.ToInt32(chartQuestion.Chart.AxisX.Alignment);
                chartArea.AxisX.TitleFont = new System.Drawing.Font("Calibri", 10F);
                chartArea.AxisX.TitleForeColor = chartFontColor;
            }
            // Each axis uses the design's borderline colour for its line and for both grid levels.
            chartArea.AxisX.LabelStyle.Enabled = !chartQuestion.Chart.AxisX.HideLabels;
            chartArea.AxisX.LabelStyle.IsEndLabelVisible = !chartQuestion.Chart.AxisX.HideFirstAndLastLabels;
            chartArea.AxisX.LabelStyle.Font = font;
            chartArea.AxisX.LabelStyle.ForeColor = chartFontColor;
            chartArea.AxisX.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisX.BorderlineColour);
            chartArea.AxisX.MajorGrid.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisX.BorderlineColour);
            chartArea.AxisX.MinorGrid.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisX.BorderlineColour);
            chartArea.AxisX.LineDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(chartQuestion.Chart.AxisX.BorderlineDashStyle);
            chartArea.AxisX.LineWidth = chartQuestion.Chart.AxisX.BorderlineWidth;
            chartArea.AxisX.IsLabelAutoFit = true;

            if (chartQuestion.Chart.AxisY.HideTitle)
            {
                chartArea.AxisY.Title = "";
            }
            else
            {
                chartArea.AxisY.Title = chartQuestion.Chart.AxisY.Title;
                chartArea.AxisY.TitleAlignment = (System.Drawing.StringAlignment)Convert.ToInt32(chartQuestion.Chart.AxisY.Alignment);
                chartArea.AxisY.TitleFont = new System.Drawing.Font("Calibri", 10F);
                chartArea.AxisY.TitleForeColor = chartFontColor;
            }
            chartArea.AxisY.LabelStyle.Enabled = !chartQuestion.Chart.AxisY.HideLabels;
            chartArea.AxisY.LabelStyle.IsEndLabelVisible = !chartQuestion.Chart.AxisY.HideFirstAndLastLabels;
            chartArea.AxisY.LabelStyle.Font = font;
            chartArea.AxisY.LabelStyle.ForeColor = chartFontColor;
            chartArea.AxisY.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisY.BorderlineColour);
            chartArea.AxisY.MajorGrid.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisY.BorderlineColour);
            chartArea.AxisY.MinorGrid.LineColor = System.Drawing.Color.FromArgb(chartQuestion.Chart.AxisY.BorderlineColour);
            chartArea.AxisY.LineDashStyle = (System.Web.UI.DataVisualization.Charting.ChartDashStyle)Convert.ToInt32(chartQuestion.Chart.AxisY.BorderlineDashStyle);
            chartArea.AxisY.LineWidth = chartQuestion.Chart.AxisY.BorderlineWidth;
            chartArea.AxisY.IsLabelAutoFit = true;

            // A title is added only when the design has one, in a 14-point font.
            if (!String.IsNullOrEmpty(chartQuestion.Chart.Title))
            {
                C1.Titles.Add(chartQuestion.Chart.Title);
                C1.Titles[0].Font = new System.Drawing.Font("Calibri", 14F);
                C1.Titles[0].ForeColor = chartFontColor;
            }

            // Maximum sizes from the answer are converted to pixels for the chart. A zero leaves
            // the chart at its default size.
            if (thisAnswer.AnswerModel.ImageSettings.MaxHeight > 0)
            {
                C1.Height = new System.Web.UI.WebControls.Unit(MeasureConversionHelper.Convert(thisAnswer.AnswerModel.ImageSettings.MaxHeight, thisAnswer.AnswerModel.ImageSettings.UnitOfMeasure, UnitsOfMeasure.Pixels));
            }

            if (thisAnswer.AnswerModel.ImageSettings.MaxWidth > 0)
            {
                C1.Width = new System.Web.UI.WebControls.Unit(MeasureConversionHelper.Convert(thisAnswer.AnswerModel.ImageSettings.MaxWidth, thisAnswer.AnswerModel.ImageSettings.UnitOfMeasure, UnitsOfMeasure.Pixels));
            }

            // The chart and font are disposed after saving, and the rendered bytes stay in the
            // memory stream.
            C1.SaveImage(stream);
            stream.Position = 0;
            C1.Dispose();
            font.Dispose();

            // The literal 0 matches the double sizeScale parameter, so this call goes to the
            // ContentItem overload with a null content object. The image is then bounded only by
            // MaxAllowedImageWidthPoints and MaxAllowedImageHeightPoints.
            AddImageContent(target, null, stream.ToArray(), false, true, thisAnswer, thisAnswer.AnswerModel.ImageSettings.AlternativeText, 0);
        }

        /// <summary>
        /// Renders the answer's output as a barcode image and inserts it. A licence is loaded from
        /// an embedded resource on each call, before the image is built. The encode type is parsed
        /// from the stored barcode type name, and the code location from its enum name.
        /// </summary>
        private void AddBarcode(Placeholder target, Answer thisAnswer)
        {
            MemoryStream barcodeStream = new MemoryStream();
            var barcodeQuestion = (Cybevex.QAWizard.Design.BarcodeQuestion)thisAnswer.AnswerModel.Question;
            Aspose.BarCode.BarCodeBuilder generator = new Aspose.BarCode.BarCodeBuilder();

            using (Stream lic = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Cybevex.Generation.Aspose.Total.lic"))
            {
                Aspose.BarCode.License license = new Aspose.BarCode.License();
                license.SetLicense(lic);
            }

            generator.CodeText = Convert.ToString(thisAnswer.OutputValue(true));

            Aspose.BarCode.Generation.BaseEncodeType outEncodeType;
            Aspose.BarCode.Generation.EncodeTypes.Parse(barcodeQuestion.BarcodeType.ToString(), out outEncodeType);

            generator.EncodeType = outEncodeType;
            generator.CodeLocation = (Aspose.BarCode.CodeLocation)Enum.Parse(typeof(Aspose.BarCode.CodeLocation), barcodeQuestion.BarcodeCodeLocation.ToString());
            generator.RotationAngleF = barcodeQuestion.Rotation;

            // Australia Post barcodes get the sub type prefixed to the code text; PDF417 barcodes
            // take explicit columns and rows.
            if (generator.EncodeType == Aspose.BarCode.Generation.EncodeTypes.AustraliaPost)
            {
                generator.CodeText = barcodeQuestion.BarcodeSubType.ToString() + generator.CodeText;
            }
            else if (generator.EncodeType == Aspose.BarCode.Generation.EncodeTypes.Pdf417)
            {
                generator.Columns = barcodeQuestion.Columns;
                generator.Rows = barcodeQuestion.Rows;
            }

            // The barcode is saved as PNG, and the stream is rewound before its bytes are taken.
            generator.Save(barcodeStream, Aspose.BarCode.BarCodeImageFormat.Png);
            barcodeStream.Position = 0;

            // Sizes come from the answer, but StretchToFit is always on.
            var barcodeContentItem = new ContentItem();
            barcodeContentItem.ImageSettings.MaxHeight = thisAnswer.AnswerModel.ImageSettings.MaxHeight;
            barcodeContentItem.ImageSettings.MaxWidth = thisAnswer.AnswerModel.ImageSettings.MaxWidth;
            barcodeContentItem.ImageSettings.UnitOfMeasure = thisAnswer.AnswerModel.ImageSettings.UnitOfMeasure;
            barcodeContentItem.ImageSettings.StretchToFit = true;

            // Without alternative text on the answer, the code text is used, including any
            // Australia Post prefix. thisAnswer is passed as null below, so this text is not
            // evaluated for answer references.
            string altText = String.Empty;
            if (!String.IsNullOrEmpty(thisAnswer.AnswerModel.ImageSettings.AlternativeText))
            {
                altText = thisAnswer.AnswerModel.ImageSettings.AlternativeText;
            }
            else
            {
                altText = generator.CodeText;
            }

            AddImageContent(target, barcodeContentItem, barcodeStream.ToArray(), false, true, null, altText, thisAnswer.AnswerModel.ImageSettings.SizeScale);
        }

        /// <summary>
        /// Combines the ink question's images into one image and inserts it with the answer's
        /// maximum sizes, with StretchToFit always on.
        /// </summary>
        private void AddInk(Placeholder target, Answer thisAnswer)
        {
            var imageContentItem = new ContentItem();
            imageContentItem.ImageSettings.MaxHeight = thisAnswer.AnswerModel.ImageSettings.MaxHeight;
            imageContentItem.ImageSettings.MaxWidth = thisAnswer.AnswerModel.ImageSettings.MaxWidth;
            imageContentItem.ImageSettings.UnitOfMeasure = thisAnswer.AnswerModel.ImageSettings.UnitOfMeasure;
            imageContentItem.ImageSettings.StretchToFit = true;

            string altText = thisAnswer.AnswerModel.ImageSettings.AlternativeText;
            if (string.IsNullOrEmpty(altText))
            {
                altText = string.Empty;
            }

            var images = ((InkQuestion)thisAnswer.Question).ImageList;
            AddImageContent(target, imageContentItem, Cybevex.Common.Web.GeneralFunctions.CombineImages(images), false, true, thisAnswer, altText, thisAnswer.AnswerModel.ImageSettings.SizeScale);
        }

        /// <summary>
        /// Receives the final size in points, already computed by AddImageContent.
        /// </summary>
        protected abstract void AddImage(Cybevex.QAWizard.Design.Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false);
        /// <summary>
        /// Returns a decoded image, or null for an empty array. The caller owns the result and
        /// disposes it.
        /// </summary>
        protected System.Drawing.Image AddDataTableQuestionImage(byte[] imgBytes)
        {
            if (imgBytes.Length == 0)
            {
                return null;
            }

            return CreateImage(imgBytes);
        }

        /// <summary>
        /// Inserts one library content item by type. Images come from binary data; unformatted text
        /// has its answer references evaluated and line breaks converted; document fragments are
        /// inserted from a .docx stream. Other content types insert nothing.
        /// </summary>
        private async Task InsertContentItemAsync(Cybevex.QAWizard.Design.Placeholder target, Cybevex.QAWizard.Answer thisAnswer, Cybevex.Model.ContentItem sourceModel, Cybevex.QAWizard.Design.ContentItem source, bool breakBefore, bool lastItem, bool clearTargetPlaceholder)
        {
            switch (sourceModel.ContentTypeId)
            {
                case ContentType.Image:
                    // The image bytes come from the library provider named on the item, read on
                    // behalf of the wizard's publisher.
                    byte[] imgBytes = LibraryService.GetData(sourceModel.ProviderName, sourceModel.ContentItemGuid.ToString(), sourceModel.ReferenceId, m_Wizard.WizardModel.PublishedBy);
                    // Alternative text falls back in order: the answer's setting, then the source
                    // content item's setting when a source is given, then the library item's own
                    // text, then its description.
                    string altText = thisAnswer.AnswerModel.ImageSettings.AlternativeText;
                    if (source != null && string.IsNullOrEmpty(altText))
                    {
                        altText = source.ImageSettings.AlternativeText;
                    }

                    if (string.IsNullOrEmpty(altText))
                    {
                        altText = sourceModel.AlternativeText;
                    }

                    if (string.IsNullOrEmpty(altText))
                    {
                        altText = sourceModel.Description;
                    }

                    AddImageContent(target, source, imgBytes, breakBefore, clearTargetPlaceholder, thisAnswer, altText, sourceModel.SizeScale);
                    break;

                case ContentType.UnformattedText:
                    string body = LibraryService.GetText(sourceModel.ProviderName, sourceModel.ContentItemGuid.ToString(), m_Wizard.WizardModel.PublishedBy);
                    string contentText = AnswerExpressionBuilder.EvaluateValidReferences(body, thisAnswer.Question.WizardFragment, thisAnswer.Question.LayoutRepeatParent, false);
                    // Line breaks are converted, and the placeholder is kept for later removal.
                    SetPlaceholderText(target, contentText, true, breakBefore, false);
                    break;

                case ContentType.DocumentFragment:
                    bool keepSourceFormatting;
                    // Without a source content item, the setting comes from the question model,
                    // which requires the answer's question to be a ContentLibraryQuestion.
                    if (source == null )
                    {
                        var contentLibraryQuestion = (ContentLibraryQuestion)thisAnswer.Question;
                        keepSourceFormatting = ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentLibraryQuestion.QuestionModel).KeepSourceFormatting;
                    }
                    else
                    {
                        keepSourceFormatting = source.KeepSourceFormatting;
                    }

                    // The fragment stream is disposed when insertion returns.
                    using (var binaryStream = await LibraryService.GetDataStreamAsync(sourceModel.ProviderName, sourceModel.ContentItemGuid.ToString(), sourceModel.ReferenceId, m_Wizard.WizardModel.PublishedBy))
                    {
                        InsertDocumentFragmentBinary(target, binaryStream, ".docx", lastItem, clearTargetPlaceholder, keepSourceFormatting);
                    }
                    break;
            }
        }

        /// <summary>
        /// Inserts content held by a content library question itself, after recording its close
        /// gap. Content stored in the instance is written according to its content type. Otherwise
        /// a non-empty question value is written as text; failing that, the library item named by
        /// the question is reloaded and inserted; failing that, the placeholder's close gap or the
        /// placeholder itself is removed.
        /// </summary>
        private async Task InsertCustomContentItemAsync(Placeholder target, Answer thisAnswer)
        {
            var contentLibQuestion = (ContentLibraryQuestion)thisAnswer.Question;
            RecordClosegapUsage(target.CloseGapPlaceholder);
            // HasContentData separates content stored in the question instance from content
            // referenced elsewhere.
            if (contentLibQuestion.HasContentData())
            {
                // content is not in a file, it is part of the content instance
                switch (((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentLibQuestion.QuestionModel).ContentTypeRestriction)
                {
                    case ContentType.Image:
                        AddImageContent(target, thisAnswer.AnswerModel, (byte[])contentLibQuestion.ContentData, false, true, thisAnswer,
                            thisAnswer.AnswerModel.ImageSettings.AlternativeText);
                        break;

                    case ContentType.UnformattedText:
                        // Stored text is written with its line breaks converted.
                        SetPlaceholderText(target, Convert.ToString(contentLibQuestion.ContentData), true);
                        break;

                    case ContentType.DocumentFragment:
                        using (var stream = contentLibQuestion.ContentDataStream)
                        {
                            InsertDocumentFragmentBinary(target, stream, ".docx", true, true, ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentLibQuestion.QuestionModel).KeepSourceFormatting);
                        }
                        break;
                }
            }
            else
            {
                // this is an address type question or content has been taken from project/content library
                if (thisAnswer.Question.Value != null && !String.IsNullOrEmpty(thisAnswer.Question.Value.ToString()))
                {
                    // there is data in the question
                    SetPlaceholderText(target, Convert.ToString(thisAnswer.Question.Value), true);
                }
                else if (contentLibQuestion.ContentItemGuid != Guid.Empty || ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentLibQuestion.QuestionModel).ExistingContentItemGuid != Guid.Empty)
                {
                    // the content is comming from the library but the object needs to be refreshed from the asset
                    Model.ContentItem item;
                    // ExistingContentItem display uses the guid on the question model; other
                    // display types use the guid chosen on the question instance.
                    if (thisAnswer.AnswerModel.Question.DisplayType == QuestionDisplayType.ExistingContentItem)
                    {
                        item = ContentItemController.GetContentItem(((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentLibQuestion.QuestionModel).ExistingContentItemGuid, true);
                    }
                    else
                    {
                        item = ContentItemController.GetContentItem(contentLibQuestion.ContentItemGuid, true);
                    }
                    
                    await InsertContentItemAsync(target, thisAnswer, item, null, false, true, true);
                }
                else
                {
                    // content may not be from library
                    if (target.HasCloseGap)
                    {
                        RemoveClosegapContents(target);
                    }
                    else
                    {
                        RemovePlaceholder(target.Reference);
                    }
                }
            }
        }

        /// <summary>
        /// The MemoryStream is left open, because a Bitmap built from a stream needs that stream
        /// for its whole lifetime. Disposing the Bitmap is the caller's job.
        /// </summary>
        protected System.Drawing.Image CreateImage(byte[] imgBytes)
        {
            MemoryStream datStr = new MemoryStream(imgBytes);
            System.Drawing.Bitmap imgPhoto = new System.Drawing.Bitmap(datStr);

            return imgPhoto;
        }

        /// <summary>
        /// Deletes every recorded placeholder from the document and empties the list, so a second
        /// call does nothing until more placeholders are recorded.
        /// </summary>
        protected void RemoveUsedPlaceholders()
        {
            foreach (var item in m_UsedPlaceholders)
            {
                RemovePlaceholder(item);
            }
            m_UsedPlaceholders.Clear();
        }

        /// <summary>
        /// Copies the size limits and StretchToFit from the answer model into a fresh content item,
        /// and forwards the answer's SizeScale.
        /// </summary>
        protected void AddImageContent(Placeholder thisPlaceholder, Cybevex.QAWizard.Design.Answer dimensionsAnswer, byte[] imgBytes, bool breakBefore, bool clearTargetPlaceholder, Answer thisAnswer, string altText, bool removePlaceholder = false)
        {
            // Dimensions come from UI and not for Answer (since Answer can come from different sources and can be updated)
            var dimensionsItem = new ContentItem();
            dimensionsItem.ImageSettings.MaxHeight = dimensionsAnswer.ImageSettings.MaxHeight;
            dimensionsItem.ImageSettings.MaxWidth = dimensionsAnswer.ImageSettings.MaxWidth;
            dimensionsItem.ImageSettings.UnitOfMeasure = dimensionsAnswer.ImageSettings.UnitOfMeasure;
            dimensionsItem.ImageSettings.StretchToFit = dimensionsAnswer.ImageSettings.StretchToFit;

            AddImageContent(thisPlaceholder, dimensionsItem, imgBytes, breakBefore, clearTargetPlaceholder, thisAnswer, altText, dimensionsAnswer.ImageSettings.SizeScale, removePlaceholder);
        }

        /// <summary>
        /// Computes the inserted size in points and hands the bytes to AddImage. A set MaxHeight or
        /// MaxWidth is converted to points and capped by the derived limits; for example, 100
        /// points under a cap of 80 becomes 80. An unset height uses the cap and marks the width as
        /// ignorable, and if the width is also unset, clipping is turned off. ScaleDimensions then
        /// scales the image's pixel size, converted to points, by both scale factors within these
        /// bounds.
        /// </summary>
        protected void AddImageContent(Placeholder thisPlaceholder, ContentItem contentObj, byte[] imgBytes, bool breakBefore, bool clearTargetPlaceholder, Answer thisAnswer, string altText, double sizeScale, bool removePlaceholder = false)
        {
            System.Drawing.Image imgPhoto;

            double calculatedHeight = 0;
            double calculatedWidth = 0;
            double contentHeight = 0;
            double contentWidth = 0;
            var contentSize = UnitsOfMeasure.Pixels; //Default
            bool clipToBounds = false;
            Size calculatedSize;
            var ignoreWidth = false;

            // References in the alternative text are evaluated against the answer's fragment and
            // repeat context. With no answer, the text is used as given.
            if (thisAnswer != null)
            {
                altText = AnswerExpressionBuilder.EvaluateValidReferences(altText, thisAnswer.Question.WizardFragment, thisAnswer.Question.LayoutRepeatParent, false);
            }

            // Without a content object all bounds stay zero and the unit stays pixels.
            if (contentObj != null)
            {
                contentHeight = contentObj.ImageSettings.MaxHeight;
                contentWidth = contentObj.ImageSettings.MaxWidth;
                contentSize = contentObj.ImageSettings.UnitOfMeasure;
                clipToBounds = contentObj.ImageSettings.StretchToFit;
            }

            if (contentHeight > 0)
            {
                calculatedHeight = Math.Min(MeasureConversionHelper.Convert(contentHeight, contentSize, UnitsOfMeasure.Points), MaxAllowedImageHeightPoints);
            }
            else
            {
                calculatedHeight = MaxAllowedImageHeightPoints;
                ignoreWidth = true;
            }

            if (contentWidth > 0)
            {
                calculatedWidth = Math.Min(MeasureConversionHelper.Convert(contentWidth, contentSize, UnitsOfMeasure.Points), MaxAllowedImageWidthPoints);
            }
            else
            {
                calculatedWidth = MaxAllowedImageHeightPoints;
                if (ignoreWidth)
                {
                    clipToBounds = false;
                }
            }

            // The image is decoded only to read its pixel size and is disposed before insertion;
            // AddImage receives the original bytes.
            using (imgPhoto = CreateImage(imgBytes))
            {
                calculatedSize = MeasureConversionHelper.ScaleDimensions(MeasureConversionHelper.Convert(imgPhoto.Width, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points), MeasureConversionHelper.Convert(imgPhoto.Height, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points), sizeScale, thisPlaceholder.ContentImageScale, calculatedWidth, calculatedHeight, clipToBounds);
            }

            AddImage(thisPlaceholder, imgBytes, calculatedSize.Width, calculatedSize.Height, breakBefore, clearTargetPlaceholder, altText, removePlaceholder);

            // With removePlaceholder set, the placeholder is not recorded for later removal.
            if (!removePlaceholder)
            {
                RecordPlaceholderUsage(thisPlaceholder);
            }
        }

        /// <summary>
        /// Expands a repeated page. With no active rows, the contents of the repeat placeholders
        /// are removed. Otherwise each repeat placeholder's content is extracted once as a
        /// template. Row 0 fills the content already in the document, and each later row first
        /// inserts a fresh copy. The repeat markers are removed at the end.
        /// </summary>
        protected async Task ParseRepeatedPageAsync(Cybevex.QAWizard.Page repeatedPage)
        {
            List<PlaceholderReference> pageRepeatPlaceholders = repeatedPage.PageModel.RepeatPlaceholders;

            var pageRows = repeatedPage.ActiveRows;

            if (pageRows.Count == 0)
            {
                RemoveRepeatPlaceholders(pageRepeatPlaceholders);
            }
            else
            {
                // Keyed by repeat placeholder; the values are the extracted templates, reused for
                // every later row.
                Dictionary<PlaceholderReference, List<List<contentType>>> repeatingNodes = new Dictionary<PlaceholderReference, List<List<contentType>>>();
                foreach (PlaceholderReference placeholder in pageRepeatPlaceholders)
                {
                    List<List<contentType>> content = ExtractContent(placeholder);
                    if (content != null && content.Count > 0)
                    {
                        repeatingNodes.Add(placeholder, content);
                    }
                }

                // If no repeat placeholder yields content, nothing in the page's rows is parsed.
                if (repeatingNodes.Count > 0)
                {
                    for (int i = 0; i < pageRows.Count; i++)
                    {
                        // For example, with three rows, row 0 uses the original content, rows 1
                        // and 2 each insert a copy, and only row 2 passes lastItem true.
                        if (i > 0)
                        {
                            foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                            {
                                ClearDocumentPlaceholders(placeholder.Key);
                                InsertFragment(null, placeholder.Value, placeholder.Key, i == pageRows.Count - 1);
                            }
                        }

                        foreach (ILayoutNode item in pageRows[i].Children)
                        {
                            // Each row's children are parsed in repeat mode with no previous
                            // value, so duplicate names are filled again and no blanking applies
                            // across page rows.
                            await ParseLayoutAsync(item, null, true);
                        }
                    }
                    foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                    {
                        RemovePlaceholder(placeholder.Key);
                    }
                }
            }
        }

        /// <summary>
        /// Expands a repeated section like ParseRepeatedPageAsync, and adds group-by handling
        /// across columns. Each row's children are cast to Column. lastGroupValue holds the
        /// previous row's value for each column index and is sized by ColumnHeadings.
        /// </summary>
        private async Task ParseRepeatedSectionAsync(Section repeatedSection)
        {
            List<PlaceholderReference> sectionRepeatPlaceholders = repeatedSection.SectionModel.RepeatPlaceholders;

            var sectionRows = repeatedSection.ActiveRows;

            if (sectionRows.Count == 0)
            {
                RemoveRepeatPlaceholders(sectionRepeatPlaceholders);
            }
            else
            {
                Dictionary<PlaceholderReference, List<List<contentType>>> repeatingNodes = new Dictionary<PlaceholderReference, List<List<contentType>>>();
                foreach (PlaceholderReference placeholder in sectionRepeatPlaceholders)
                {
                    List<List<contentType>> content = ExtractContent(placeholder);
                    if (content != null && content.Count > 0)
                    {
                        repeatingNodes.Add(placeholder, content);
                    }
                }
                if (repeatingNodes.Count > 0)
                {
                    object[] lastGroupValue = new object[repeatedSection.ColumnHeadings.Count];

                    for (int i = 0; i < sectionRows.Count; i++)
                    {
                        if (i > 0)
                        {
                            foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                            {
                                ClearDocumentPlaceholders(placeholder.Key);
                                InsertFragment(null, placeholder.Value, placeholder.Key, i == sectionRows.Count - 1);
                            }
                        }
                        // colIndex follows the child's position within the row and indexes
                        // lastGroupValue.
                        var colIndex = -1;
                        foreach (var item in sectionRows[i].Children)
                            //Can contain columns only. Column headings are in ColumnHeadings
                        {
                            var col = (Column) item;
                            colIndex++;
                            // GroupBy columns receive the previous row's value, so an equal value
                            // is written empty. Other columns get null and are never blanked.
                            var tempValue = await ParseLayoutAsync(col, col.ColumnModel.GroupBy ? lastGroupValue[colIndex] : null, true);
                            // When a grouped column changes, its stored value and those of every
                            // later column are cleared, so later grouped columns print again. For
                            // example, with both columns grouped over rows (A, x), (A, x), (B, x),
                            // row 2 prints nothing, and row 3 prints B and, because column 1 was
                            // cleared, x again.
                            if (col.ColumnModel.GroupBy && lastGroupValue[colIndex] != null && !lastGroupValue[colIndex].Equals(tempValue))
                            {
                                // Clear remaining lastGroupValue if insufficient columns at end of row
                                for (int j = colIndex; j < lastGroupValue.Length; j++)
                                {
                                    lastGroupValue[j] = null;
                                }
                            }

                            // The unblanked value is stored, overwriting the clear for this
                            // column.
                            lastGroupValue[colIndex] = tempValue;
                        }
                    }
                    foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                    {
                        RemovePlaceholder(placeholder.Key);
                    }
                }
            }
        }

        /// <summary>
        /// Expands a datasource question as a data table and returns the placeholder references it
        /// handled. The question is recorded as a repeater, its filters are applied and its data is
        /// fetched; an empty set clears the close gaps of the question and its descendants.
        /// Otherwise each repeat placeholder's content is extracted as a template, and the
        /// placeholders inside it are collected for per-row cleanup. Any exception ends the
        /// expansion silently.
        /// </summary>
        private async Task<List<PlaceholderReference>> ParseRepeatedDataTableAsync(DatasourceQuestion dataTableQuestion)
        {
            Dictionary<PlaceholderReference, List<List<contentType>>> repeatingNodes = new Dictionary<PlaceholderReference, List<List<contentType>>>();
            List<PlaceholderReference> placeholdersWithinRepeaters = new List<PlaceholderReference>();
            List<PlaceholderReference> processedPlaceholders = new List<PlaceholderReference>();

            try
            {
                if (m_DataTableRepeaterQuestions == null)
                {
                    m_DataTableRepeaterQuestions = new List<Guid>();
                }

                if (!m_DataTableRepeaterQuestions.Contains(dataTableQuestion.QuestionGuid))
                {
                    m_DataTableRepeaterQuestions.Add(dataTableQuestion.QuestionGuid);
                }

                // Filters are applied before the data is read.
                dataTableQuestion.CheckFilters(true);
                IDataResult dbSet = dataTableQuestion.DataSource.GetData(true);

                if (dbSet.Count > 0)
                {
                    // Find placeholdes to repeat within a question, eg images
                    foreach (PlaceholderReference placeholder in dataTableQuestion.DatasourceQuestionModel.RepeatPlaceholders)
                    {
                        List<List<contentType>> content = ExtractContent(placeholder);
                        if (content != null)
                        {
                            if (content.Count > 0)
                            {
                                repeatingNodes.Add(placeholder, content);
                                    // Collects the placeholders inside the template, excluding the
                                    // repeat placeholder itself, so the ones a row leaves unfilled
                                    // can be removed.
                                    var placeholders = GetPlaceholdersFromContent(repeatingNodes[placeholder], placeholder.Name);
                                placeholdersWithinRepeaters.AddRange(placeholders);
                            }
                        }
                    }

                    if (repeatingNodes.Count > 0)
                    {
                        int rowIndex = 0;
                        // SelectedIndex starts at -1 and is incremented at the top of each row, so
                        // it equals the row index while that row's answers and child questions are
                        // processed.
                        dataTableQuestion.SelectedIndex = -1;
                        // Direct dependants only; deeper ones are reached through nested
                        // expansion.
                        var childQuestions = GetChildQuestions(dataTableQuestion);
                        var ignorePlaceholders = new List<PlaceholderReference>();
                        // The hint returned by each insertion is passed into the next insertion.
                        // It stays null for row 0.
                        HintLocation hintLocations = null;

                        foreach (IDataRow row in dbSet)
                        {
                            dataTableQuestion.SelectedIndex++;
                            if (rowIndex > 0)
                            {
                                foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                                {
                                    hintLocations = InsertFragment(hintLocations, placeholder.Value, placeholder.Key, rowIndex == dbSet.Count - 1);
                                }
                            }

                            // processedPlaceholders is replaced for every row, so the list
                            // returned at the end holds the last row's references plus the repeat
                            // placeholders.
                            processedPlaceholders = ProcessRepeatedDataRow(hintLocations, dataTableQuestion.Answers, dbSet, rowIndex, ignorePlaceholders);

                            if (childQuestions != null && childQuestions.Count > 0)
                            {
                                foreach (Question childQuestion in childQuestions)
                                {
                                    // Only children with no repeat parent, or with this question
                                    // as repeat parent, are handled. Setting RepeatParent writes
                                    // to the shared question model, so the binding persists beyond
                                    // this call.
                                    if (childQuestion.QuestionModel.RepeatParent == Guid.Empty || childQuestion.QuestionModel.RepeatParent == dataTableQuestion.QuestionGuid)
                                    {
                                        childQuestion.QuestionModel.RepeatParent = dataTableQuestion.QuestionGuid;

                                        if (childQuestion is DatasourceQuestion && ((DatasourceQuestion)childQuestion).DatasourceQuestionModel.RepeatPlaceholders.Count > 0)
                                        {
                                            // A child with repeat placeholders is expanded as a
                                            // nested table for the current row.
                                            processedPlaceholders.AddRange(await ParseRepeatedDataTableAsync((DatasourceQuestion)childQuestion));
                                        }
                                        else if (childQuestion is DatasourceQuestion)
                                        {
                                            ((DatasourceQuestion)childQuestion).CheckFilters(true);
                                            // A child without repeat placeholders fills its
                                            // placeholders from the first row of its own filtered
                                            // data, or clears its close gaps when that data is
                                            // empty.
                                            IDataResult dbSetDetail = ((DatasourceQuestion)childQuestion).DataSource.GetData(false);
                                            if (dbSetDetail.Count == 0)
                                            {
                                                RemoveDataTableCloseGaps((DatasourceQuestion)childQuestion);
                                            }
                                            else
                                            {
                                                processedPlaceholders.AddRange(ProcessRepeatedDataRow(hintLocations, childQuestion.Answers, dbSetDetail, 0, ignorePlaceholders));
                                            }
                                        }
                                        else if (childQuestion is ContentLibraryQuestion || childQuestion is GroupLogicQuestion || childQuestion is AutoLogicQuestion || childQuestion is ChartQuestion || childQuestion is BarcodeQuestion)
                                        {
                                            // Other output children are parsed in repeat mode with
                                            // an empty previous value. This row is then processed
                                            // again with everything already handled passed as
                                            // ignored, so only placeholders not yet handled in
                                            // this row are filled.
                                            await ParseLayoutAsync(childQuestion, "", true);
                                            processedPlaceholders.AddRange(ProcessRepeatedDataRow(hintLocations, dataTableQuestion.Answers, dbSet, rowIndex, processedPlaceholders));
                                        }
                                    }
                                }
                            }

                            // Any placeholder inside the repeated content that this row did not
                            // fill is removed, so it does not survive in the copy.
                            foreach (PlaceholderReference placeholderReference in placeholdersWithinRepeaters)
                            {
                                if (!processedPlaceholders.Contains(placeholderReference))
                                {
                                    RemovePlaceholder(placeholderReference);
                                    processedPlaceholders.Add(placeholderReference);
                                }
                            }

                            rowIndex++;
                        }

                        // The repeat markers are removed once all rows exist.
                        foreach (KeyValuePair<PlaceholderReference, List<List<contentType>>> placeholder in repeatingNodes)
                        {
                            RemovePlaceholder(placeholder.Key);
                            processedPlaceholders.Add(placeholder.Key);
                        }
                    }
                }
                else
                {
                    RemoveDataTableCloseGaps(dataTableQuestion);
                }
            }
            catch
            {
                // Catch any unhandled exceptions
            }

            // Returns whatever was gathered, including after a swallowed exception.
            return processedPlaceholders;
        }

        /// <summary>
        /// Clears output for a data table with no rows. The question and all its descendants have
        /// their repeat placeholders emptied. Every answer placeholder for this document is marked
        /// parsed, so the later walk skips it as a duplicate unless it carries a ContentId or is a
        /// logic bookmark.
        /// </summary>
        private void RemoveDataTableCloseGaps(DatasourceQuestion dataTableQuestion)
        {
            var childQuestions = GetChildQuestions(dataTableQuestion, true);
            if (!childQuestions.Contains(dataTableQuestion))
            {
                childQuestions.Add(dataTableQuestion);
            }

            foreach (Question childQuestion in childQuestions)
            {
                if (childQuestion is DatasourceQuestion)
                {
                    // The repeat placeholders of datasource questions are emptied first, keeping
                    // their paragraphs.
                    RemoveRepeatPlaceholders(((DatasourceQuestion)childQuestion).DatasourceQuestionModel.RepeatPlaceholders);
                }

                foreach (Answer answer in childQuestion.Answers)
                {
                    foreach (Placeholder thisPlaceholder in answer.AnswerModel.Placeholders)
                    {
                        if (ShouldProcessPlaceholder(thisPlaceholder.DocumentGuid))
                        {
                            if (!m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                            {
                                m_ParsedPlaceholders.Add(thisPlaceholder.Name);
                            }

                            // A close gap is removed. Without one, logic placeholders that a plain
                            // false would empty lose their contents, while style, content-bound
                            // and reversed placeholders are left alone, and other question types
                            // keep their placeholder.
                            if (thisPlaceholder.HasCloseGap)
                            {
                                RemoveClosegapContents(thisPlaceholder);
                            }
                            else if (childQuestion is GroupLogicQuestion || childQuestion is AutoLogicQuestion)
                            {
                                // Do not need to reset these questions...
                                if (thisPlaceholder.Behaviour != PlaceholderBehaviour.SetStyle &&
                                    thisPlaceholder.ContentId == Guid.Empty &&
                                    !thisPlaceholder.ReverseHideValue)
                                {
                                    RemovePlaceholderContents(thisPlaceholder);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fills the placeholders of each answer from one data row. Placeholders for another
        /// document, or listed in ignorePlaceholders, are skipped; the rest are marked parsed and
        /// written with removePlaceholder set. A fill that throws is swallowed and its reference is
        /// not returned, so ParseRepeatedDataTableAsync removes it as unfilled. An exception while
        /// reading the row skips that answer.
        /// </summary>
        private List<PlaceholderReference> ProcessRepeatedDataRow(HintLocation hintLocations, Answers answers, IDataResult data, int rowIndex, List<PlaceholderReference> ignorePlaceholders)
        {
            var processedPlaceholders = new List<PlaceholderReference>();
            foreach (DatasourceAnswer answer in answers)
            {
                try
                {
                    // The foreach casts every answer to DatasourceAnswer, and each is read from
                    // the row at rowIndex.
                    object output = answer.OutputValue(data[rowIndex], true);

                    foreach (Placeholder thisPlaceholder in answer.AnswerModel.Placeholders)
                    {
                        try
                        {
                            // The placeholder is within a repeating section, so we don't just parse it as a single pass
                            if (ShouldProcessPlaceholder(thisPlaceholder.DocumentGuid) && !ignorePlaceholders.Contains(thisPlaceholder.Reference))
                            {
                                if (!m_ParsedPlaceholders.Contains(thisPlaceholder.Name))
                                {
                                    // Marked parsed so that the top-level walk later skips this
                                    // name.
                                    m_ParsedPlaceholders.Add(thisPlaceholder.Name);
                                }

                                if (((Cybevex.QAWizard.Design.DatasourceAnswer)answer.AnswerModel).DataConvertType == DataConvertType.Image)
                                {
                                    // Image output is tried as raw bytes first, then as base64 for
                                    // strings that do not start with http or file and have no
                                    // backslash, then through GetUrlData for anything else. A null
                                    // or empty value clears the close gap. Image failures are
                                    // swallowed inside, so the placeholder still counts as
                                    // processed.
                                    if (output != null && (!(output is string) || !string.IsNullOrEmpty(output.ToString())))
                                    {
                                        try
                                        {
                                            // An exact type test, equivalent to the output being a
                                            // byte array.
                                            if (output.GetType() == Type.GetType("System.Byte[]"))
                                            {
                                                AddImageContent(thisPlaceholder, answer.AnswerModel, (byte[])output, false, false, answer, answer.AnswerModel.ImageSettings.AlternativeText, true);
                                            }
                                            else if (output is string && !output.ToString().StartsWith("http", StringComparison.OrdinalIgnoreCase) && !output.ToString().StartsWith("file", StringComparison.OrdinalIgnoreCase) && !output.ToString().Contains('\\'))
                                            {
                                                //Try Base64
                                                AddImageContent(thisPlaceholder, answer.AnswerModel, Convert.FromBase64String(output.ToString()), false, false, answer, answer.AnswerModel.ImageSettings.AlternativeText, true);
                                            }
                                            else
                                            {
                                                AddImageContent(thisPlaceholder, answer.AnswerModel, GetUrlData(output.ToString()), false, false, answer, answer.AnswerModel.ImageSettings.AlternativeText, true);
                                            }
                                        }
                                        catch
                                        {
                                        }
                                    }
                                    else
                                    {
                                        if (thisPlaceholder.HasCloseGap)
                                        {
                                            RemoveClosegapContents(thisPlaceholder);
                                        }
                                    }
                                }
                                else if (((Cybevex.QAWizard.Design.DatasourceAnswer)answer.AnswerModel).DataConvertType == DataConvertType.Html)
                                {
                                    // HTML values are written and the placeholder removed in the
                                    // same call.
                                    SetPlaceholderRichText(thisPlaceholder, output, true);
                                }
                                else
                                {
                                    // Plain values go through the derived text writer with the
                                    // hint from the latest row insertion, and without blanking
                                    // against earlier rows.
                                    SetPlaceholderText(thisPlaceholder, output, false, false, true, hintLocations);
                                }
                                // Recorded as processed only when the fill did not throw.
                                processedPlaceholders.Add(thisPlaceholder.Reference);
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
            }
            return processedPlaceholders;
        }

        /// <summary>
        /// Empties each repeat placeholder but keeps the paragraph that holds it.
        /// </summary>
        private void RemoveRepeatPlaceholders(List<PlaceholderReference> placeholders)
        {
            foreach (PlaceholderReference placeholder in placeholders)
            {
                RemovePlaceholderContents(placeholder, false);
            }
        }

        #region Placeholder utility functions
        /// <summary>
        /// Applies a named style at the placeholder; it is called only for SetStyle logic
        /// placeholders whose value is true.
        /// </summary>
        protected abstract void ApplyStyle(PlaceholderReference placeholderName, string styleName);

        /// <summary>
        /// Called on each repeat placeholder before another row's copy is inserted, for pages and
        /// sections only.
        /// </summary>
        protected abstract void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder);

        /// <summary>
        /// Called once per repeat placeholder before rows are filled. A null result or an empty
        /// list makes the caller skip that placeholder.
        /// </summary>
        protected abstract List<List<contentType>> ExtractContent(PlaceholderReference placeholderName);

        /// <summary>
        /// Writes a multi-row data set for a placeholder of a datasource question that is neither
        /// single-selection nor the merge data source. It is also called when the set is empty and
        /// there is no close gap.
        /// </summary>
        protected abstract void FillDataTable(Placeholder thisPlaceholder, Cybevex.QAWizard.Answer thisAnswer, Cybevex.QAWizard.IDataResult dbSet);

        /// <summary>
        /// Lists the placeholders inside extracted content, leaving out the one named excludeName.
        /// The caller removes those a data row leaves unfilled.
        /// </summary>
        protected abstract List<PlaceholderReference> GetPlaceholdersFromContent(List<List<contentType>> content, string excludeName);

        /// <summary>
        /// Inserts a document from a stream. The extension passed is .docx for library fragments
        /// and the file's own extension for generated files, and the caller closes the stream
        /// afterwards.
        /// </summary>
        protected abstract void InsertDocumentFragmentBinary(Placeholder target, Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting);

        /// <summary>
        /// Inserts another copy of extracted content at the repeat placeholder. Data tables pass
        /// back the previous return value, while pages and sections pass null and ignore the
        /// result. lastItem is true for the final row.
        /// </summary>
        protected abstract HintLocation InsertFragment(HintLocation hintLocations, List<List<contentType>> sourceContentList, PlaceholderReference targetPlaceholder, bool lastItem);

        /// <summary>
        /// Used when blank rich text clears a close gap that is the placeholder itself.
        /// </summary>
        protected abstract void RemoveParagraph(PlaceholderReference placeholderName);

        protected abstract void RemovePlaceholder(PlaceholderReference placeholderName);

        protected abstract void RemovePlaceholderContents(Placeholder placeholder);

        /// <summary>
        /// removeContainingParagraph is true when the close gap is the placeholder itself; repeat
        /// placeholders and rich-text close gaps pass false.
        /// </summary>
        protected abstract void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph);

        protected abstract void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false);

        /// <summary>
        /// convertBreaks is set for library text and for text held on content library questions,
        /// breakBefore for later content items, and removePlaceholder and hintLocations for
        /// data-table rows.
        /// </summary>
        protected abstract void SetPlaceholderText(Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null);
        #endregion

        /// <summary>
        /// Falls back from the document's own outputs to the Guid.Empty entry, then to a new empty
        /// collection, so callers never receive null.
        /// </summary>
        protected Model.GroupOutputCollection DocumentFormatOutputs(Guid docGuid)
        {
            if (m_FormatOutputs.ContainsKey(docGuid))
            {
                return m_FormatOutputs[docGuid];
            }
            else if (m_FormatOutputs.ContainsKey(Guid.Empty))
            {
                return m_FormatOutputs[Guid.Empty];
            }
            else
            {
                return new Model.GroupOutputCollection();
            }
        }


        /// <summary>
        /// Demo and test licences use resource stamps with newLineChar as the format argument.
        /// Standard and transactional licences read the stamp from the business unit's global
        /// options. Other licence types get no stamp.
        /// </summary>
        protected string GeneratedDocumentStamp(LicenseType licenseType, string newLineChar)
        {
            switch (licenseType)
            {
                case LicenseType.Demo:
                    return string.Format(Resources.Strings.DemoStamp, newLineChar);
                case LicenseType.Test:
                    return string.Format(Resources.Strings.TestStamp, newLineChar);
                case LicenseType.Standard:
                case LicenseType.Transactional:
                    return GlobalOptionsController.GetGenDocStamp(m_Wizard.WizardSession.BusinessUnitGuid, true);
                default:
                    return string.Empty;
            }
        }
        #endregion
        #endregion

        #region IDispose Pattern
        /// <summary>
        /// Nothing to release here; derived generators override it to free their own resources.
        /// </summary>
        public virtual void Dispose()
        {

        }
        #endregion
    }
}
