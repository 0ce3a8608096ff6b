/*
 * Produces the output files for one wizard run and returns them keyed by document guid.
 * GenerateInternalAsync stores the wizard, generation type, fragment-result map and a fresh
 * attachment list in fields that every helper reads. It then generates each sub-fragment on a new
 * instance that shares the same fragment-result map. After that it builds each document template
 * either once or once per row of its repeat source, running actions per row for content projects.
 * Whether a document or attachment is produced depends on the downloadable list from the workflow
 * transition or project, on fragment placeholders and on the actions' document lists.
 * FinaliseWizard is a separate pass that saves address book entries and new content library items.
 */
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Extension.Action;
using Cybevex.ExtensionService;
using Cybevex.Library;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Action = Cybevex.QAWizard.Action;
using Answer = Cybevex.QAWizard.Answer;
using ContentItem = Cybevex.Model.ContentItem;
using ContentLibraryQuestion = Cybevex.QAWizard.ContentLibraryQuestion;
using FragmentPage = Cybevex.QAWizard.FragmentPage;
using AddressQuestion = Cybevex.QAWizard.AddressQuestion;
using ILayoutNode = Cybevex.QAWizard.ILayoutNode;
using Question = Cybevex.QAWizard.Question;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;
using ActionDocument = Cybevex.Model.ActionDocument;
using DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using IContainer = Cybevex.QAWizard.IContainer;
using IRepeatSource = Cybevex.QAWizard.IRepeatSource;
using Page = Cybevex.QAWizard.Page;
using StateTransition = Cybevex.QAWizard.StateTransition;

namespace Cybevex.Generation
{
    public partial class ProjectGeneration
    {
        /// <summary>
        /// Metadata built from the wizard's metadata elements. GenerateRepeatRowAsync replaces it
        /// with a fresh collection for every repeat row, and GenerateInternalAsync keeps the one
        /// built before the document loop so it can reset each document to it.
        /// </summary>
        MetaDatas m_MetaDatas = new MetaDatas();
        /// <summary>
        /// The wizard being generated. It is set at the start of GenerateInternalAsync and read by
        /// every instance helper, so none of them can run before that call.
        /// </summary>
        WizardFragment m_Wizard;
        GenerationType m_GenType;
        /// <summary>
        /// Shared by all nested instances of one run: GenerateFragmentAsync passes this same
        /// dictionary to each fragment's instance. It is keyed by fragment InstanceId and holds the
        /// placeholder file each fragment produced.
        /// </summary>
        Dictionary<Guid, List<GeneratedFile>> m_FragmentResults;

        /// <summary>
        /// Attachment files collected during a run: fragment attachment documents, content library
        /// uploads and selections, and, for the length of one repeat row, that row's attachments.
        /// GenerateInternalAsync merges them into its result by DocumentId at the end.
        /// </summary>
        public List<GeneratedFile> Attachments { get; set; }

        /// <summary>
        /// Wraps the single output collection under the Guid.Empty key and starts with an empty
        /// fragment-result map and an empty fragment list, so a call here is the top-level run that
        /// nested fragment runs hang from.
        /// </summary>
        public Task<Dictionary<Guid, List<GeneratedFile>>> GenerateAsync(WizardFragment wizardResponses, GroupOutputCollection formatOutputs, GenerationType genType, bool updateDocumentFields, Dictionary<Guid, string> displayNames, Guid jobGuid, List<Action> actionList)
        {
            Dictionary<Guid, GroupOutputCollection> groupOutputs = new Dictionary<Guid, GroupOutputCollection>();
            groupOutputs.Add(Guid.Empty, formatOutputs);
            return GenerateInternalAsync(wizardResponses, groupOutputs, genType, updateDocumentFields, displayNames, jobGuid, actionList, new Dictionary<Guid, List<GeneratedFile>>(), "");
        }

        /// <summary>
        /// Generates one wizard fragment and returns its files keyed by document guid.
        /// GenerateFragmentAsync also calls it on a new instance for each sub-fragment, passing the
        /// shared fragment-result map and the fragment id list built so far.
        /// </summary>
        internal async Task<Dictionary<Guid, List<GeneratedFile>>> GenerateInternalAsync(WizardFragment wizardResponses, Dictionary<Guid, GroupOutputCollection> formatOutputs, GenerationType genType, bool updateDocumentFields, Dictionary<Guid, string> displayNames, Guid jobGuid, List<Action> actionList, Dictionary<Guid, List<GeneratedFile>> fragmentResults, string fragmentList)
        {
            m_Wizard = wizardResponses;
            m_GenType = genType;
            // A fresh list per run, so attachments from an earlier call on this instance don't
            // reach this result.
            Attachments = new List<GeneratedFile>();
            m_FragmentResults = fragmentResults;

            // Stays 0 when no business unit is found for the session's business unit guid.
            int businessTypeId = 0;
            BusinessUnit businessUnit = BusinessUnitController.GetBusinessUnit(wizardResponses.WizardSession.BusinessUnitGuid);
            if (businessUnit != null)
            {
                businessTypeId = businessUnit.IdentifyBusinessUnit;
            }
			// The link goes into the ActionProperties built below for each per-row action job. Its
			// last three arguments are null.
			ProjectLink projectLink = new ProjectLink(GlobalOptionsController.GetProduceUrl(wizardResponses.WizardSession.BusinessUnitGuid, false, true), businessTypeId, m_Wizard.WizardSession.ProjectGroupGuid, m_Wizard.WizardModel.Name, null, null, null);

            // This has to follow the assignment of m_Wizard, because ParseMetadata reads the
            // wizard and its layout fragment from that field.
            ParseMetadata();

            m_Wizard.Metadata = m_MetaDatas;

            // Fragments are generated before any of this wizard's documents. By the time a
            // document that uses them is built, m_FragmentResults holds each fragment's
            // placeholder file and Attachments holds the fragment attachments.
            await GenerateFragmentsAsync(wizardResponses, fragmentList, actionList);

            // Each repeat group replaces the session's repeat source. The value found here is put
            // back in the finally block even when generation throws.
            IRepeatSource previousRepeatSource = m_Wizard.WizardSession.RepeatSource;
            IRepeatSource repeatSource = null;
            List<Guid> processedRepeats = new List<Guid>();
            Dictionary<Guid, List<GeneratedFile>> createdDocuments = new Dictionary<Guid, List<GeneratedFile>>();

            // Kept so each document can start from the metadata parsed for the whole wizard.
            // GenerateRepeatRowAsync replaces both m_MetaDatas and m_Wizard.Metadata for every
            // row.
            MetaDatas originalMetaData = m_MetaDatas;

            try
            {
            foreach (DocumentTemplate doc in m_Wizard.Documents)
            {
                // Both are reset for every document, so a non-repeat document that follows a
                // repeat group doesn't see the last row's repeat source or metadata.
                m_Wizard.WizardSession.RepeatSource = null;
                m_Wizard.Metadata = originalMetaData;

                if (doc.DocumentTemplateModel.RepeatSourceType != RepeatSourceType.None)
                {
                    // Only the first document with a given repeat source guid runs a group. Later
                    // documents with that guid are skipped here, because the group collects every
                    // document whose repeat type, guid and attribute guid all match this one.
                    if (!processedRepeats.Contains(doc.DocumentTemplateModel.RepeatSourceGuid))
                    {
                        processedRepeats.Add(doc.DocumentTemplateModel.RepeatSourceGuid);

                        // The data driver is found for this repeat source within the wizard's
                        // layout repeat parent, and it is set on the session so that answers
                        // resolve against the current row while rows are generated.
                        repeatSource = RepeatRowHelper.FindDataDriver(m_Wizard, doc.DocumentTemplateModel.RepeatSourceType, doc.DocumentTemplateModel.RepeatSourceGuid, doc.DocumentTemplateModel.RepeatSourceAttributeGuid, m_Wizard.LayoutRepeatParent);
                        m_Wizard.WizardSession.RepeatSource = repeatSource;

                        // Holds, per document, the files built across all rows of this group. Its
                        // key set also decides which documents GenerateRepeatRowAsync builds for
                        // each row.
                        Dictionary<Guid, List<GeneratedFile>> saveFileNames = new Dictionary<Guid, List<GeneratedFile>>();

                        //Base document variables
                        bool isDownloadable = false;
                        List<Guid> downloadableDocs = new List<Guid>();
                        //End base document variables

                        //Work out a list of all the documents that will be generated with the same repeat source driving them.
                        foreach (DocumentTemplate tempDoc in m_Wizard.Documents)
                        {
                            if
                                (doc.DocumentTemplateModel.RepeatSourceType == tempDoc.DocumentTemplateModel.RepeatSourceType
                                && doc.DocumentTemplateModel.RepeatSourceGuid == tempDoc.DocumentTemplateModel.RepeatSourceGuid
                                && doc.DocumentTemplateModel.RepeatSourceAttributeGuid == tempDoc.DocumentTemplateModel.RepeatSourceAttributeGuid)
                            {
                                // Reset for each candidate document, so one downloadable document
                                // doesn't mark the documents after it.
                                isDownloadable = false;
                                if (DeriveWhetherDocumentDownloadable(tempDoc.DocumentTemplateModel.DocumentGuid, fragmentList, m_Wizard.WizardSession))
                                {
                                    downloadableDocs.Add(tempDoc.DocumentTemplateModel.DocumentGuid);
                                    isDownloadable = true;
                                }

                                // A document is built only if it can be downloaded or, outside
                                // Preview runs, an action needs it. Anything else is never generated.
                                if (isDownloadable || (m_GenType != GenerationType.Preview && DeriveWhetherActionRequiresDocument(m_Wizard, tempDoc.DocumentTemplateModel.DocumentGuid, actionList)))
                                {
                                    saveFileNames.Add(tempDoc.DocumentTemplateModel.DocumentGuid, new List<GeneratedFile>());
                                }
                            }
                        }
                        //End build list

                        List<ActionProperties> documentRepeatSourceJobs = new List<ActionProperties>();
                        // Per-row actions are set up only for content projects. Each qualifying
                        // action gets its own ActionProperties, and GenerateRepeatRowAsync sets
                        // its Documents for every row.
                        if (m_Wizard.WizardModel.TypeId == ProjectType.Content)
                        {
                            foreach (Action action in actionList)
                            {
                                // An action qualifies when it isn't set to run Never, is a
                                // merge-source action for this wizard, and its connector supports
                                // running.
                                if (action.ActionModel.RunActionWhen != RunActionWhen.Never
                                    && action.IsCurrentMergeSourceAction(m_Wizard))
                                {
                                    var actionConnector = ExtensionService.ExtensionService.GetAction(action.ActionModel.Type.RoutingTypeId);
                                    if (actionConnector.SupportsRun())
                                    {
                                        // An unlicensed connector is reported as a failure message
                                        // in the session and left out of the jobs, so generation
                                        // goes on without it.
                                        if (!actionConnector.IsLicensed(wizardResponses.WizardSession.BusinessUnitGuid))
                                        {
                                            wizardResponses.WizardSession.AddMessage(new ActionFailedMessage(action.ActionModel.Name, "No Connector License Present", action.ActionModel.Name));
                                        }
                                        else
                                        {
                                            // The third argument is the jobGuid passed in by the
                                            // caller; nested fragment runs pass Guid.Empty for it.
                                            ActionProperties props = new ActionProperties(m_Wizard.WizardSession.BusinessUnitGuid, m_Wizard.WizardSession.UserGuid, jobGuid, null, m_Wizard.WizardSession, projectLink);

                                            props.Action = action;
                                            documentRepeatSourceJobs.Add(props);
                                        }
                                    }
                                }
                            }
                        }

                        //Main Repeat loop
                        await repeatSource.RepeatSourceForEachAsync(async (actionIndex) =>
                            await GenerateRepeatRowAsync(formatOutputs, saveFileNames, jobGuid, documentRepeatSourceJobs,
                                    updateDocumentFields, displayNames, actionList, actionIndex, m_Wizard.WizardSession.MergeToSingleDoc, downloadableDocs, fragmentList, createdDocuments));

                        // Runs after every row is done. With MergeToSingleDoc, each document's
                        // files are joined by its format's MergeFiles, and a document with no
                        // files in any row gets no entry at all. Without merging, each list goes
                        // into the result as it is, even when it is empty.
                        foreach (Guid docGuid in saveFileNames.Keys)
                        {
                            if (m_Wizard.WizardSession.MergeToSingleDoc)
                            {
                                if (saveFileNames[docGuid].Count > 0)
                                {
                                    // The format comes from the first template carrying this
                                    // document guid.
                                    IFileGeneration fileGen = GetGenerationInstance(m_Wizard.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == docGuid).DocumentTemplateModel.FormatType);
                                    // The last argument tells MergeFiles whether this document was
                                    // found downloadable while the group was set up.
                                    List<GeneratedFile> mergedFiles = fileGen.MergeFiles(m_Wizard, saveFileNames[docGuid], formatOutputs, actionList, docGuid, downloadableDocs.Contains(docGuid));
                                    createdDocuments.Add(docGuid, mergedFiles);
                                }
                            }
                            else
                            {
                                createdDocuments.Add(docGuid, saveFileNames[docGuid]);
                            }
                        }
                    }
                }
                else
                {
                    // A document without a repeat source is generated if it is downloadable, if
                    // DeriveWhetherDocumentRequired finds that a fragment placeholder or
                    // attachment needs it, or, outside Preview, if an action needs it.
                    bool isDownloadable = DeriveWhetherDocumentDownloadable(doc.DocumentTemplateModel.DocumentGuid, fragmentList, m_Wizard.WizardSession);
                    if (isDownloadable || DeriveWhetherDocumentRequired(doc.DocumentTemplateModel.DocumentGuid, fragmentList, m_Wizard) || (m_GenType != GenerationType.Preview && DeriveWhetherActionRequiresDocument(m_Wizard, doc.DocumentTemplateModel.DocumentGuid, actionList)))
                    {
                        // A null Conditions counts as met. Otherwise the condition is checked with
                        // false as its argument.
                        if (doc.Conditions == null || doc.Conditions.CheckCondition(false))
                        {
                            List<GeneratedFile> fileNames;
                            // ProjectResults documents are built as a single file by
                            // ProjectResultsGeneration. Every other format uses the generator from
                            // GetGenerationInstance, which is disposed after use.
                            if (doc.DocumentTemplateModel.FormatType == TemplateFormatType.ProjectResults)
                            {
                                fileNames = new List<GeneratedFile>();
                                // displayNames needs an entry for every document generated here,
                                // because the indexer throws KeyNotFoundException on a missing
                                // key.
                                fileNames.Add(await ProjectResultsGeneration.Generate(m_Wizard, doc, displayNames[doc.DocumentTemplateModel.DocumentGuid], jobGuid, isDownloadable));
                            }
                            else
                            {
                                using (IFileGeneration fileGen = GetGenerationInstance(doc.DocumentTemplateModel.FormatType))
                                {
                                    // createdDocuments is passed in, and it holds the files of the
                                    // documents handled earlier in this loop. mergeDocuments is
                                    // false here because there is no repeat source.
                                    fileNames = await fileGen.GenerateFilesAsync(m_Wizard, doc, formatOutputs, updateDocumentFields, displayNames[doc.DocumentTemplateModel.DocumentGuid], jobGuid, actionList, false, genType, m_FragmentResults, createdDocuments, isDownloadable);
                                }
                            }
                            createdDocuments.Add(doc.DocumentTemplateModel.DocumentGuid, fileNames);
                        }
                    }
                }
            }
                }
            finally
            {
                // This runs even when generation throws, so the session never keeps a repeat
                // source from this run.
                m_Wizard.WizardSession.RepeatSource = previousRepeatSource;
            }

            //Add any session attachments to download collection
            await CreateAttachmentsAsync(actionList, fragmentList);

            //Add Do not generate files as attachments
            if (Attachments != null && Attachments.Count > 0)
            {
                // Each attachment is appended under its DocumentId, and an entry is created when
                // the id has none. Two uploads from questions keyed to the same guid would share
                // one list. An attachment whose id matches a generated document joins that
                // document's file list.
                foreach (GeneratedFile attachmentFile in Attachments)
                {
                    if (!createdDocuments.ContainsKey(attachmentFile.DocumentId))
                    {
                        createdDocuments.Add(attachmentFile.DocumentId, new List<GeneratedFile>());
                    }
                    createdDocuments[attachmentFile.DocumentId].Add(attachmentFile);
                }
            }

            return createdDocuments;
        }

        /// <summary>
        /// Builds one repeat row. It re-parses metadata, generates every grouped document whose
        /// condition holds for the current row, and appends the files to saveFileNames. When there
        /// are action jobs and the run is neither Preview nor merged into one document, it then
        /// runs each action with this row's documents and attachments, passing actionIndex.
        /// </summary>
        private async Task GenerateRepeatRowAsync(Dictionary<Guid, GroupOutputCollection> formatOutputs, Dictionary<Guid, List<GeneratedFile>> saveFileNames,
            Guid jobGuid, List<ActionProperties> documentRepeatSourceJobs,
            bool updateDocumentFields, Dictionary<Guid, string> displayNames,
            List<Action> actionList, int actionIndex, bool mergeDocuments, List<Guid> downloadableDocs, string fragmentList, Dictionary<Guid, List<GeneratedFile>> createdDocuments)
        {
            List<GeneratedFile> fileNames = new List<GeneratedFile>();
            DocumentCollection runDocs = new DocumentCollection();

            // A new collection is needed for each row. ParseMetadata adds only names that are not
            // already present, so reusing the previous collection would keep the first row's
            // answer-based values for every later row.
            m_MetaDatas = new MetaDatas();
            ParseMetadata();

            m_Wizard.Metadata = m_MetaDatas;

            foreach (Guid docGuid in saveFileNames.Keys)
            {
                DocumentTemplate currentDoc = m_Wizard.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == docGuid);
                if ((currentDoc.Conditions == null || currentDoc.Conditions.CheckCondition(false)))
                {
                    using (IFileGeneration fileGen = GetGenerationInstance(currentDoc.DocumentTemplateModel.FormatType))
                    {
                        // Only the repeat path sets MailMerge on the generator. The non-repeat
                        // path in GenerateInternalAsync leaves it unset.
                        fileGen.MailMerge = true;
                        // saveFileNames is passed where the non-repeat path passes
                        // createdDocuments, so the generator sees the files this group built in
                        // earlier rows instead of the documents built outside the group.
                        fileNames = await fileGen.GenerateFilesAsync(m_Wizard, currentDoc, formatOutputs, updateDocumentFields, displayNames[docGuid], jobGuid, actionList, mergeDocuments, m_GenType, m_FragmentResults, saveFileNames, downloadableDocs.Contains(docGuid));
                    }

                    // Files add up across rows. With 3 rows that each produce one file, the list
                    // ends with 3 entries, which GenerateInternalAsync then merges or returns as
                    // they are.
                    saveFileNames[docGuid].AddRange(fileNames);

                    // Document records are built only when there are actions to consume them.
                    if (documentRepeatSourceJobs.Count > 0)
                    {
                        foreach (GeneratedFile fileName in fileNames)
                        {
                            Document doc = new Document();
                            doc.DisplayName = fileName.DisplayName;
                            // For this row's own files, DocumentId and ProjectDocumentGuid are
                            // both the template's document guid.
                            doc.DocumentId = docGuid;
                            doc.Extension = Functions.SafeGetExtension(fileName.FileName);
                            doc.DiskDetails = fileName;
                            doc.ProjectDocumentGuid = docGuid;
                            runDocs.Add(doc);
                        }
                    }
                }
            }

            // If generating a test, results or saving to Producer, don't worry about attachments, and the repeats on the way out
            // the attachments will result in duplicated attachments and the repeats will attach the repeats to the
            // outer fragments.
            if (m_GenType != GenerationType.Preview && !m_Wizard.WizardSession.MergeToSingleDoc && documentRepeatSourceJobs.Count > 0)
            {
                // Files of documents finished earlier in the run (non-repeat documents and earlier
                // groups) are offered to the actions too. Each one gets a new DocumentId on every
                // row, while ProjectDocumentGuid keeps the original document id and the repeat
                // indices are carried over.
                foreach (KeyValuePair<Guid, List<GeneratedFile>> createdDocument in createdDocuments)
                {
                    foreach (GeneratedFile fileName in createdDocument.Value)
                    {
                        //Make sure all documents linked to a document or attachment is not recreated for each repeat
                        Document doc = new Document();
                        doc.DisplayName = fileName.DisplayName;
                        doc.DocumentId = Guid.NewGuid();
                        doc.Extension = Functions.SafeGetExtension(fileName.FileName);
                        doc.DiskDetails = fileName;
                        doc.ProjectDocumentGuid = fileName.DocumentId;
                        doc.RepeatIndices = fileName.RepeatIndices;
                        runDocs.Add(doc);
                    }
                }

                // The list is copied before CreateAttachmentsAsync adds this row's content library
                // attachments, and it is restored at the end. Example: with 2 attachments before
                // the loop and 1 more per row over 3 rows, each row's actions see 3 attachments,
                // and after every row Attachments holds 2 again.
                List<GeneratedFile> attachmentClone = new List<GeneratedFile>(Attachments);
                await CreateAttachmentsAsync(actionList, fragmentList);

                // Every attachment is offered: those made before the loop, such as fragment
                // attachments, and those just made for this row.
                foreach (GeneratedFile attachmentFile in Attachments)
                {
                    //Make sure all documents linked to a document or attachment is not recreated for each repeat
                    Document doc = new Document();
                    doc.DisplayName = attachmentFile.DisplayName;
                    doc.DocumentId = Guid.NewGuid();
                    doc.Extension = Functions.SafeGetExtension(attachmentFile.FileName);
                    doc.DiskDetails = attachmentFile;
                    doc.ProjectDocumentGuid = attachmentFile.DocumentId;
                    doc.RepeatIndices = attachmentFile.RepeatIndices;
                    runDocs.Add(doc);
                }

                // All jobs share the same runDocs collection. A failing action is logged in the
                // session as an error message, and the next action still runs.
                foreach (ActionProperties props in documentRepeatSourceJobs)
                {
                    try
                    {
                        props.Documents = runDocs;
                        // actionIndex is the row index handed over by the repeat source's
                        // RepeatSourceForEachAsync.
                        await ExtensionService.ExtensionService.RunActionAsync(null, props, actionIndex);
                    }
                    catch (Exception ex)
                    {
                        m_Wizard.WizardSession.AddMessage(new Message(props.Action.ActionModel.Name + " Failure: " + ex.Message, MessageLevel.Error));
                    }
                }
                Attachments = attachmentClone;
            }
        }

        /// <summary>
        /// Builds an attachment from a content item listed on an answer. The name is the
        /// AttachmentName expression evaluated in the question's repeat context, followed by the
        /// item's extension. A missing item gives an Info message naming the question instead of a
        /// file.
        /// </summary>
        private async Task CreateContentLibraryAttachmentAsync(Cybevex.QAWizard.Design.ContentItem ci, Question parentQuestion, bool downloadable)
        {
            string filename = AnswerExpressionBuilder.EvaluateValidReferences(ci.AttachmentName, m_Wizard, parentQuestion.LayoutRepeatParent, false);
            var file = ContentItemController.GetContentItem(ci.ContentItemGuid);
            if (file == null)
            {
                Message msg = new Message("Missing attachment (q" + parentQuestion.ID + ": " + parentQuestion.QuestionModel.Text + ")", MessageLevel.Info);
                m_Wizard.WizardSession.AddMessage(msg);
            }
            else
            {
                filename += file.Extension;
                // Passing false for storeReferenceToQuestion keys the attachment to the content
                // item guid instead of the question guid.
                await CreateContentLibraryAttachmentAsync(file, filename, parentQuestion, downloadable, false);
            }
        }

        /// <summary>
        /// Streams the item's data from the library using its provider name, item guid string,
        /// reference id and the wizard's publisher. A null item adds nothing, and the stream is
        /// disposed once it has been copied.
        /// </summary>
        private async Task CreateContentLibraryAttachmentAsync(ContentItem ci, string filename, Question contentQuestion, bool downloadable, bool storeReferenceToQuestion)
        {
            if (ci != null)
            {
                using (Stream data = await LibraryService.GetDataStreamAsync(ci.ProviderName, ci.ContentItemGuid.ToString(), ci.ReferenceId, m_Wizard.WizardModel.PublishedBy))
                {
                    await AddAttachmentFileAsync(filename, data, ci.ContentItemGuid, contentQuestion, downloadable, storeReferenceToQuestion);
                }
            }
        }

        /// <summary>
        /// Walks the content library questions on the wizard's own pages and adds their attachments
        /// to Attachments. FragmentPages are skipped because each fragment's questions are handled
        /// by that fragment's own instance in GenerateFragmentAsync.
        /// </summary>
        private async Task CreateAttachmentsAsync(List<Action> actionList, string fragmentList)
        {
            foreach (Page page in m_Wizard.Children)
            {
                if (page is FragmentPage)
                    continue;

                foreach (Question question in page.GetAllChildQuestions())
                {
                    if (question.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.ContentLibrary)
                    {
                        // The question-level decision is keyed by the question guid. The
                        // answer-level items below are checked separately by their own content
                        // item guids.
                        bool isDownloadable = DeriveWhetherDocumentDownloadable(question.QuestionGuid, fragmentList, m_Wizard.WizardSession);
                        if (isDownloadable || (m_GenType != GenerationType.Preview && DeriveWhetherActionRequiresDocument(m_Wizard, question.QuestionGuid, actionList)))
                        {
                            // Questions restricted to Attachment, or not restricted at all, hold a
                            // chosen item or an upload. Questions with other restrictions can only
                            // yield an attachment here when a repeat parent answers them
                            // automatically.
                            if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)question.QuestionModel).ContentTypeRestriction == ContentType.Attachment || ((Cybevex.QAWizard.Design.ContentLibraryQuestion)question.QuestionModel).ContentTypeRestriction == ContentType.None)
                            {
                                if (question.IsActive)
                                {
                                    await CreateAttachmentAsync((ContentLibraryQuestion)question, isDownloadable);
                                }
                            }
                            else
                            {
                                if (question.QuestionModel.RepeatParent != Guid.Empty)
                                {
                                    bool hasPlaceholders = false;
                                    // hasPlaceholders ends true if any answer has placeholders,
                                    // because the loop stops at the first such answer. With no
                                    // answers it stays false, and the auto-answer path runs.
                                    foreach (Cybevex.QAWizard.Design.Answer answer in question.QuestionModel.Answers)
                                    {
                                        hasPlaceholders = answer.HasPlaceholders;
                                        if (hasPlaceholders) break;
                                    }
                                    if (!hasPlaceholders && question.IsActive)
                                    {
                                        await InsertAutoAnsweredAttachment((ContentLibraryQuestion)question, isDownloadable);
                                    }
                                }
                            }
                        }

                        // This runs even when the question-level check above failed. Every
                        // attachment-type content item on an active answer is judged on its own
                        // guid, and only the answer's IsActive is consulted here, not the
                        // question's.
                        foreach (Answer answer in question.Answers)
                        {
                            foreach (Cybevex.QAWizard.Design.ContentItem ci in answer.AnswerModel.ContentItems)
                            {
                                if (ci.ContentTypeId != ContentType.Attachment) continue;

                                if (answer.IsActive)
                                {
                                    // Get the downloadable status of this ContentItem answer.
                                    bool isDownloadableContent = DeriveWhetherDocumentDownloadable(ci.ContentItemGuid, fragmentList, m_Wizard.WizardSession);
                                    if (isDownloadableContent || (m_GenType != GenerationType.Preview && DeriveWhetherActionRequiresDocument(m_Wizard, ci.ContentItemGuid, actionList)))
                                    {
                                        await CreateContentLibraryAttachmentAsync(ci, question, isDownloadableContent);
                                    }

                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Search and Popup use the selected library item, Upload uses the uploaded data, and
        /// UploadOrSearch prefers a selected item over an upload. Any other display type adds
        /// nothing. Uploads and selected items are both keyed to the question guid.
        /// </summary>
        private async Task CreateAttachmentAsync(ContentLibraryQuestion q, bool downloadable)
        {
            bool validSearch = false;

            switch (q.QuestionModel.DisplayType)
            {
                case QuestionDisplayType.Search:
                case QuestionDisplayType.Popup:
                    // An empty ContentItemGuid means nothing was selected, so no library lookup is
                    // made.
                    if (q.ContentItemGuid != Guid.Empty)
                    {
                        validSearch = true;
                    }
                    break;
                case QuestionDisplayType.Upload:
                    // An upload needs both a file name and content data. A name without data adds
                    // nothing.
                    if (!string.IsNullOrEmpty(q.UploadedFileName) && q.HasContentData())
                    {
                        // The question's content stream is disposed once it has been copied to the
                        // temp file.
                        using (Stream data = q.ContentDataStream)
                            await AddAttachmentFileAsync(q.UploadedFileName, data, q.QuestionGuid, q, downloadable, true);
                    }
                    break;
                case QuestionDisplayType.UploadOrSearch:
                    if (q.ContentItemGuid != Guid.Empty)
                    {
                        validSearch = true;
                    }
                    else if (!string.IsNullOrEmpty(q.UploadedFileName) && q.HasContentData())
                    {
                        using (Stream data = q.ContentDataStream)
                            await AddAttachmentFileAsync(q.UploadedFileName, data, q.QuestionGuid, q, downloadable, true);
                    }
                    break;
            }

            // A selected item is fetched only after the switch, so both Search and UploadOrSearch
            // share the lookup and naming below.
            if (validSearch)
            {
                ContentItem ci = ContentItemController.GetContentItem(q.ContentItemGuid);
                // The designer's attachment file name overrides the item name. The extension of
                // the item is always appended, so the override should leave it out. If no item is
                // found, no attachment is made.
                if (ci != null)
                {
                    string name = string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel).AttachmentFileName) ? ci.Name : ((Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel).AttachmentFileName;
                    name += ci.Extension;

                    await CreateContentLibraryAttachmentAsync(ci, name, q, downloadable, true);
                }
            }
        }

        /// <summary>
        /// Copies the stream to a temp file named with a new guid plus the extension of
        /// attachmentName, so attachments with the same name get separate files on disk. For
        /// example, "Terms.pdf" is written as the new guid followed by ".pdf" in the temp folder.
        /// The GeneratedFile is then appended to Attachments.
        /// </summary>
        private async Task AddAttachmentFileAsync(string attachmentName, Stream attachmentBinary, Guid documentId, Question contentQuestion, bool downloadable, bool storeReferenceToQuestion)
        {
            string fileName = GeneralFunctions.GetTempFolder() + Guid.NewGuid().ToString() + Functions.SafeGetExtension(attachmentName);

            Dictionary<Guid, int> repeaterIndices = new Dictionary<Guid, int>();
            // Indices are taken from the question's position in its repeats, so actions and merges
            // can tell which row the attachment belongs to.
            BuildRepeatIndices(contentQuestion, repeaterIndices);

            // The file is created or overwritten, opened for asynchronous writes with a 4096-byte
            // buffer, and not shared while it is written.
            using (FileStream newFile = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None, 4096, true))
            {
                await attachmentBinary.CopyToAsync(newFile);
            }

            // When storeReferenceToQuestion is true, the question guid is used, as for uploads,
            // selected items and auto-answered items. Otherwise the given documentId is used,
            // which is the content item guid for items listed on answers.
            var guidRef = storeReferenceToQuestion ? contentQuestion.QuestionGuid : documentId;
            Attachments.Add(new GeneratedFile(Functions.SafeChangeExtension(attachmentName, null), fileName, guidRef, false, repeaterIndices, true, downloadable));
        }

        /// <summary>
        /// Walks up through the repeat parents. At each level it records the ObjectId of the
        /// repeat's associated node against the index of the enclosing row. Example: a node in row
        /// 2 of an inner repeat whose associated node sits in row 0 of an outer repeat gives inner
        /// id to 2 and outer id to 0. A node without a repeat parent leaves the dictionary empty.
        /// </summary>
        private void BuildRepeatIndices(ILayoutNode childObject, Dictionary<Guid, int> repeatIndices)
        {
            if (childObject.LayoutRepeatParent != null)
            {
                repeatIndices.Add(childObject.LayoutRepeatParent.RepeatRows.AssociatedQANode.ObjectId, childObject.LayoutRepeatParent.RepeatRows.IndexOf(childObject.LayoutRepeatParent));
                BuildRepeatIndices(childObject.LayoutRepeatParent.RepeatRows.AssociatedQANode, repeatIndices);
            }
        }

        /// <summary>
        /// When the question asks to be added and is active, creates a new library item named
        /// NewContentName in the session's business unit and stores the question's data according
        /// to the content type. A missing or duplicate name produces a warning and leaves the
        /// AddToContentLibrary flag set.
        /// </summary>
        private static void AddQuestionToContentLibrary(ContentLibraryQuestion q)
        {
            // Check if the question is hidden by some condition
            if (q.AddToContentLibrary && q.IsActive)
            {
                if (string.IsNullOrEmpty(q.NewContentName))
                {
                    q.WizardFragment.WizardSession.AddMessage(new Message("No Content Name Defined. Content Item has not been loaded to Content Library.", MessageLevel.Warning));
                    return;
                }

                ContentItem item = new ContentItem()
                {
                    ContentItemGuid = Guid.NewGuid(),
                    BusinessUnitGuid = q.WizardFragment.WizardSession.BusinessUnitGuid,
                    Name = q.NewContentName,
                };

                // An unrestricted question's content is stored as an Attachment.
                if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel).ContentTypeRestriction == ContentType.None)
                {
                    item.ContentTypeId = ContentType.Attachment;
                }
                else // A specific Content Type restriction is used as the Content Type
                {
                    item.ContentTypeId = ((Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel).ContentTypeRestriction;
                }

                // The provider name is fixed and the reference id is empty. The data calls below
                // use the same provider and the new item's guid string.
                item.ProviderName = "Cybevex";
                item.ReferenceId = "";
                item.FolderGuid = ((Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel).ContentFolder;

                // The name is checked for uniqueness within the business unit, and the new item's
                // own guid is passed with it.
                if (ContentItemController.ConfirmUniqueName(item.BusinessUnitGuid, item.ContentItemGuid, item.Name))
                {
                    ContentItemController.Update(item);

                    // Image takes its extension from q.Value's text, DocumentFragment and
                    // Attachment take it from UploadedFileName, and UnformattedText stores
                    // ContentData as text. Any other type gets only the item record and no data.
                    switch (item.ContentTypeId)
                    {
                        case ContentType.Image:
                            LibraryService.UpdateData(item.ProviderName, item.ContentItemGuid.ToString(), (byte[])q.ContentData, Functions.SafeGetExtension(q.Value.ToString()), q.WizardFragment.WizardSession.UserGuid, string.Empty);
                            break;
                        case ContentType.UnformattedText:
                            LibraryService.UpdateText(item.ProviderName, item.ContentItemGuid.ToString(), q.ContentData.ToString(), q.WizardFragment.WizardSession.UserGuid, string.Empty);
                            break;
                        case ContentType.DocumentFragment:
                        case ContentType.Attachment:
                            LibraryService.UpdateData(item.ProviderName, item.ContentItemGuid.ToString(), (byte[])q.ContentData, Functions.SafeGetExtension(q.UploadedFileName), q.WizardFragment.WizardSession.UserGuid, string.Empty);
                            break;
                    }
                    // Clearing the flag stops a later FinaliseWizard pass from creating a second
                    // item for the same question.
                    q.AddToContentLibrary = false;
                }
                else
                {
                    q.WizardFragment.WizardSession.AddMessage(new Message("Duplicate Content Name Defined. Content Item has not been loaded to Content Library.", MessageLevel.Warning));
                }
            }
        }

        /// <summary>
        /// Maps a template format to its generator: PowerPoint, the Excel formats, Xsd, Pdf, Json,
        /// and Txt, Csv and Html sharing TextGeneration. Any other format falls back to
        /// DocGeneration. Each call returns a new instance.
        /// </summary>
        private IFileGeneration GetGenerationInstance(TemplateFormatType formatType)
        {
            if (formatType == TemplateFormatType.PowerPointPptx)
            {
                return new PresentationGeneration();
            }
            else if (formatType == TemplateFormatType.ExcelXlsx || formatType == TemplateFormatType.ExcelXlsm)
            {
                return new SpreadsheetGeneration();
            }
            else if (formatType == TemplateFormatType.Xsd)
            {
                return new XmlGeneration();
            }
            else if (formatType == TemplateFormatType.Pdf)
            {
                return new PdfGeneration();
            }
            else if (formatType == TemplateFormatType.Txt || formatType == TemplateFormatType.Csv || formatType == TemplateFormatType.Html)
            {
                return new TextGeneration();
            }
            else if (formatType == TemplateFormatType.Json)
            {
                return new JsonGeneration();
            }
            else
            {
                return new DocGeneration();
            }
        }

        /// <summary>
        /// Parses the wizard first and its layout fragment second. Names already present are
        /// skipped, so a name defined in both keeps the wizard's value.
        /// </summary>
        private void ParseMetadata()
        {
            ParseMetadata(m_Wizard);
            if (m_Wizard.LayoutFragment != null)
            {
                ParseMetadata(m_Wizard.LayoutFragment);
            }
        }

        /// <summary>
        /// Builds each element's value first from FixedValue, converted according to ElementTypeId,
        /// and then from the linked answer. A value that doesn't convert stays an empty string. An
        /// unexpected exception reaches the outer catch and ends the whole pass, and the elements
        /// added before it remain.
        /// </summary>
        private void ParseMetadata(WizardFragment wizard)
        {
            try
            {
                foreach (MetadataElement metadata in wizard.WizardModel.MetadataElements)
                {
                    // The empty string remains when no fixed value converts and no answer applies.
                    // Example: a Date element with fixed value "abc" and no answer is stored as
                    // "".
                    var metaValue = (object)"";
                    bool isLiteral = false;

                    if (!string.IsNullOrEmpty(metadata.FixedValue))
                    {
                        switch ((ElementTypeEnum)metadata.ElementTypeId)
                        {
                            case ElementTypeEnum.etypeBoolean:
                                try
                                {
                                    // Fixed booleans become the int 1 or 0, and an unconvertible
                                    // value becomes 0. Answer-based booleans below are stored as
                                    // bool.
                                    metaValue = Convert.ToBoolean(metadata.FixedValue) ? 1 : 0;
                                }
                                catch
                                {
                                    metaValue = 0;
                                }
                                break;
                            case ElementTypeEnum.etypeDate:
                                if (Functions.IsDate(metadata.FixedValue))
                                {
                                    metaValue = Convert.ToDateTime(metadata.FixedValue);
                                }
                                break;
                            case ElementTypeEnum.etypeFloat:
                                if (Functions.IsNumeric(metadata.FixedValue))
                                {
                                    metaValue = Convert.ToDouble(metadata.FixedValue);
                                }
                                break;
                            case ElementTypeEnum.etypeNumber:
                                if (Functions.IsNumeric(metadata.FixedValue))
                                {
                                    metaValue = Convert.ToInt64(metadata.FixedValue);
                                }
                                break;
                            case ElementTypeEnum.etypeString:
                                // Only the String type marks the value as literal, and that is
                                // what allows the answer concatenation below.
                                isLiteral = true;
                                metaValue = Convert.ToString(metadata.FixedValue);
                                break;
                        }
                    }

                    if (metadata.AnswerGuid != Guid.Empty)
                    {
                        if (!string.IsNullOrEmpty(metadata.FixedValue) && isLiteral)
                        {
                            // An object plus a string concatenates as strings. Example: fixed
                            // value "Ref-" and answer "42" give "Ref-42".
                            metaValue += Convert.ToString(GetAnswerValue(metadata.AnswerGuid, "string"));
                        }
                        else
                        {
                            // Otherwise the answer replaces the fixed value. A failed conversion
                            // is swallowed and leaves whatever the fixed step produced.
                            try
                            {
                                switch ((ElementTypeEnum)metadata.ElementTypeId)
                                {
                                    case ElementTypeEnum.etypeBoolean:
                                        metaValue = Convert.ToBoolean(GetAnswerValue(metadata.AnswerGuid, "bool"));
                                        break;
                                    case ElementTypeEnum.etypeDate:
                                        metaValue = Convert.ToDateTime(GetAnswerValue(metadata.AnswerGuid, "date"));
                                        break;
                                    case ElementTypeEnum.etypeFloat:
                                        // Float and Number read the answer in its "string" form
                                        // and convert it afterwards. Boolean and Date ask for
                                        // "bool" and "date".
                                        metaValue = Convert.ToDouble(GetAnswerValue(metadata.AnswerGuid, "string"));
                                        break;
                                    case ElementTypeEnum.etypeNumber:
                                        metaValue = Convert.ToInt64(GetAnswerValue(metadata.AnswerGuid, "string"));
                                        break;
                                    case ElementTypeEnum.etypeString:
                                        metaValue = Convert.ToString(GetAnswerValue(metadata.AnswerGuid, "string"));
                                        break;
                                }
                            }
                            catch { }
                        }
                    }
                    // The first definition of a name wins. A later element with the same name is
                    // ignored.
                    if (!m_MetaDatas.Contains(metadata.Name))
                    {
                        m_MetaDatas.Add(new MetaData(metadata.Name, metaValue));
                    }
                }
            }
            catch
            {
                //Catch any errors in conversion and continue
                //Errors shouldn't be possible because of screen
                //validation, but just incase.
            }
        }

        /// <summary>
        /// Saves the selected address to the address book under the session's user id and then
        /// clears the flag, so the address is saved only once. Because the flag is cleared after
        /// Update, a save that throws leaves the flag set.
        /// </summary>
        private static void SaveAddressFields(AddressQuestion addressQuestion)
        {
            // Possiblity that only content was required but the space remaining
            // for the address was offscreen meaning the question was not updated.

            try
            {
                if (addressQuestion.AddToAddressBook)
                {
                    AddressController.Update(addressQuestion.SelectedAddress, addressQuestion.WizardFragment.WizardSession.UserID);
                    addressQuestion.AddToAddressBook = false;
                }
            }
            catch
            {
                // Try and save the address details,
                // but catch any errors if data hasn't
                // been input properly.
            }
        }

        /// <summary>
        /// Runs the saving pass after generation: the layout fragment's pages first, then the
        /// wizard's own pages.
        /// </summary>
        internal void FinaliseWizard(WizardFragment wizard)
        {
            if (wizard.LayoutFragment != null)
            {
                foreach (Page page in wizard.LayoutFragment.Children)
                {
                    FinaliseWizardRecursive(page);
                }
            }

            foreach (Page page in wizard.Children)
            {
                FinaliseWizardRecursive(page);
            }
        }

        /// <summary>
        /// The type checks run in order, so a node that matches an earlier branch is not also
        /// walked as a container. A FragmentPage's own children are reached only through its
        /// ProjectFragment. Nested fragments go back through FinaliseWizard, which covers their
        /// layout fragment as well.
        /// </summary>
        private void FinaliseWizardRecursive(ILayoutNode node)
        {
            if (node is AddressQuestion)
            {
                SaveAddressFields((AddressQuestion)node);
            }
            else if (node is ContentLibraryQuestion)
            {
                AddQuestionToContentLibrary((ContentLibraryQuestion)node);
            }
            else if (node is FragmentPage)
            {
                FinaliseWizard(((FragmentPage)node).ProjectFragment);
            }
            else if (node is SubFragmentNode)
            {
                FinaliseWizard(((SubFragmentNode)node).ProjectFragment);
            }
            else if (node is IContainer)
            {
                IContainer container = (IContainer)node;

                foreach (ILayoutNode child in container.Children)
                {
                    FinaliseWizardRecursive(child);
                }
            }
        }

        /// <summary>
        /// Uses the same page order as FinaliseWizard. The layout fragment's fragments are
        /// generated before those on the wizard's own pages.
        /// </summary>
        private async Task GenerateFragmentsAsync(WizardFragment wizard, string fragmentList, List<Action> actionList)
        {
            if (wizard.LayoutFragment != null)
            {
                foreach (Page page in wizard.LayoutFragment.Children)
                {
                    await GenerateFragmentsRecursiveAsync(page, fragmentList, actionList);
                }
            }

            foreach (Page page in wizard.Children)
            {
                await GenerateFragmentsRecursiveAsync(page, fragmentList, actionList);
            }
        }

        /// <summary>
        /// SubFragmentNodes and FragmentPages are generated, and containers are walked into.
        /// fragmentList is a string parameter, so appending to it extends only the copy passed down
        /// this branch. Example: fragment B nested inside fragment A is generated with A's id
        /// followed by B's, and A's siblings see neither id.
        /// </summary>
        private async Task GenerateFragmentsRecursiveAsync(ILayoutNode node, string fragmentList, List<Action> actionList)
        {
            if (node is SubFragmentNode fragmentNode)
            {
                // An inactive node is still generated when its wizard fragment isn't compatible
                // with Version2014.
                if (!fragmentNode.IsActive && fragmentNode.WizardFragment.IsCompatible(CompatibilityLevel.Version2014))
                {
                    // We are no doing layout activity and fragment activity is not
                    // required for this document so just bail.
                    return;
                }

                // A SubFragmentNode contributes its model's FragmentGuid, while a FragmentPage
                // below contributes the node's ObjectId.
                fragmentList += fragmentNode.SubFragmentNodeModel.FragmentGuid;

                await GenerateFragmentAsync(((SubFragmentNode)node).SubFragmentNodeModel.Documents, ((SubFragmentNode)node).ProjectFragment,
                    node, fragmentList, actionList);
            }
            else if (node is FragmentPage page)
            {
                if (!page.IsActive && page.WizardFragment.IsCompatible(CompatibilityLevel.Version2014))
                {
                    // We are no doing layout activity and fragment activity is not
                    // required for this document so just bail.
                    return;
                }

                fragmentList += node.ObjectId;

                await GenerateFragmentAsync(((Cybevex.QAWizard.Design.FragmentPage)page.PageModel).Documents, page.ProjectFragment,
                    node, fragmentList, actionList);
            }
            else if (node is IContainer)
            {
                IContainer container = (IContainer)node;

                foreach (ILayoutNode child in container.Children)
                {
                    await GenerateFragmentsRecursiveAsync(child, fragmentList, actionList);
                }
            }
        }

        /// <summary>
        /// Generates one fragment on a new instance and sorts its files. Placeholder documents feed
        /// m_FragmentResults, attachment documents go to Attachments, and all other documents'
        /// files are deleted from disk.
        /// </summary>
        private async Task GenerateFragmentAsync(List<FragmentDocument> documents, WizardFragment fragment, ILayoutNode fragmentNode,
            string fragmentList, List<Action> actionList)
        {
            // Only placeholder and attachment documents get an output entry. Placeholder documents
            // use OutputType.None, and attachments use their AttachmentFormat.
            Dictionary<Guid, GroupOutputCollection> formatOutputs = new Dictionary<Guid, GroupOutputCollection>();
            ProjectGeneration projGenerate = new ProjectGeneration();

            // Dictionary.Add throws if this InstanceId already has an entry in the shared map.
            m_FragmentResults.Add(fragment.InstanceId, new List<GeneratedFile>());

            foreach (FragmentDocument doc in documents)
            {
                if (doc.HasPlaceholders)
                {
                    formatOutputs.Add(doc.DocumentGuid, new GroupOutputCollection());
                    formatOutputs[doc.DocumentGuid].Add(new GroupOutput() { OutputType = OutputType.None });
                }
                else if (doc.IsAttachment)
                {
                    formatOutputs.Add(doc.DocumentGuid, new GroupOutputCollection());
                    formatOutputs[doc.DocumentGuid].Add(new GroupOutput() { OutputType = doc.AttachmentFormat });
                }
            }

            // The child run receives an empty jobGuid, updateDocumentFields set to true, the
            // fragment's display names for the node's repeat parent, and the shared map and
            // actionList.
            var createdFragmentFiles = await projGenerate.GenerateInternalAsync(fragment, formatOutputs, m_GenType, true, fragment.DocumentDisplayNames(true, fragmentNode.LayoutRepeatParent), Guid.Empty, actionList, m_FragmentResults, fragmentList);

            foreach (var docKvp in createdFragmentFiles)
            {
                var doc = documents.FirstOrDefault(d => d.DocumentGuid == docKvp.Key);
                var files = docKvp.Value;

                // Results with no files, or keys that match none of this fragment's documents,
                // such as attachments keyed by a question guid, are skipped.
                if (files == null || files.Count == 0 || doc == null) { continue; }

                if (doc.HasPlaceholders)
                {
                    // Only the first file of a placeholder document is recorded for the parent's
                    // documents to use.
                    m_FragmentResults[fragment.InstanceId].Add(files[0]);
                }
                else if (doc.IsAttachment)
                {
                    if (fragmentNode is SubFragmentNode)
                    {
                        // One indices dictionary is built from the sub-fragment node's repeat
                        // position and assigned to every attachment file of this fragment, so the
                        // files share that instance.
                        Dictionary<Guid, int> attachmentRepeatIndices = new Dictionary<Guid, int>();
                        BuildRepeatIndices(fragmentNode, attachmentRepeatIndices);

                        foreach (GeneratedFile attachment in files)
                        {
                            attachment.RepeatIndices = attachmentRepeatIndices;
                            Attachments.Add(attachment);
                        }
                    }
                    else // FragPage - Attach all files directly to the root document
                    {
                        Attachments.AddRange(files);
                    }
                }
                else
                {
                    // These files were produced but serve the parent neither as a placeholder nor
                    // as an attachment. Errors while deleting them are ignored.
                    foreach (GeneratedFile file in files)
                    {
                        try
                        {
                            File.Delete(file.FileName);
                        }
                        catch { }
                    }
                }
            }

            // The child's own attachments, including its content library attachments and those
            // from its nested fragments, join this instance's list.
            Attachments.AddRange(projGenerate.Attachments);
        }

        /// <summary>
        /// Finds the question named by RepeatParent in the same repeat context and reads a content
        /// item key from it according to its question type. Each key that GetContentItem resolves
        /// becomes an attachment named with the item's name plus extension and keyed to the
        /// question. A missing parent or an unlisted type adds nothing.
        /// </summary>
        private async Task InsertAutoAnsweredAttachment(ContentLibraryQuestion contentQuestion, bool downloadable)
        {
            Question questionBase = contentQuestion.WizardFragment.FindQuestion(contentQuestion.QuestionModel.RepeatParent, contentQuestion.LayoutRepeatParent);
            if (questionBase != null)
            {
                string contentItemGuid = "";

                switch (questionBase.QuestionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.GroupLogic:
                        // For GroupLogic, the output of the answer whose guid matches
                        // RepeatParentAnswer is used. The loop stops at the first match.
                        foreach (Answer answer in questionBase.Answers)
                        {
                            if (answer.AnswerGuid == ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentAnswer)
                            {
                                contentItemGuid = answer.Output<string>();
                                break;
                            }
                        }
                        ContentItem ciContentLibrary = GetContentItem(contentItemGuid, m_Wizard.WizardSession);
                        if (ciContentLibrary != null)
                        {
                            await CreateContentLibraryAttachmentAsync(ciContentLibrary, ciContentLibrary.Name + ciContentLibrary.Extension, contentQuestion, downloadable, true);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.UserPrompt:
                    case QuestionType.QuestionTypeEnum.RichText:
                        // UserPrompt and RichText read the output of the first answer.
                        contentItemGuid = questionBase.Answers[0].Output<string>();
                        ContentItem ci = GetContentItem(contentItemGuid, m_Wizard.WizardSession);
                        if (ci != null)
                        {
                            await CreateContentLibraryAttachmentAsync(ci, ci.Name + ci.Extension, contentQuestion, downloadable, true);
                        }
                        break;

                    case QuestionType.QuestionTypeEnum.Datasource:

                        // Single-selection grids read RepeatParentField from the data source's
                        // current row. An empty field name adds nothing.
                        if (questionBase.QuestionModel.SelectionType == SelectionType.Single)
                        {
                            // Single Selection Grids just need the selected row in the source field
                            if (!string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentField))
                            {
                                contentItemGuid = ((DatasourceQuestion)questionBase).DataSource.ColumnValue(((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentField).ToString();
                                ContentItem gridCi = GetContentItem(contentItemGuid, m_Wizard.WizardSession);
                                if (gridCi != null)
                                {
                                    await CreateContentLibraryAttachmentAsync(gridCi, gridCi.Name + gridCi.Extension, contentQuestion, downloadable, true);
                                }
                            }
                        }
                        else
                        {
                            // Multi Selction Grids require the Source Field Multiplied by each selected row.
                            if (!string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentField))
                            {
                                // Check if the grid has any placeholders in it
                                if (((DatasourceQuestion)questionBase).DatasourceQuestionModel.RepeatPlaceholders.Count == 0)
                                {
                                    // Grid has no placeholders, selections are static and the value can be retreived with ColumnValues
                                    List<object> values = ((DatasourceQuestion)questionBase).OutputValues(((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentField, false);
                                    // Makes one attachment per selected row. Example: 3 selected
                                    // rows whose keys resolve to 2 library items produce 2
                                    // attachments, and the unresolved row is skipped.
                                    for (int rowIndex = 0; rowIndex <= values.Count - 1; rowIndex++)
                                    {
                                        contentItemGuid = values[rowIndex].ToString();

                                        ContentItem gridCi = GetContentItem(contentItemGuid, m_Wizard.WizardSession);
                                        if (gridCi != null)
                                        {
                                            await CreateContentLibraryAttachmentAsync(gridCi, gridCi.Name + gridCi.Extension, contentQuestion, downloadable, true);
                                        }
                                    }
                                }
                                else
                                {
                                    // This Grid has placeholders and the selections are not known so it cannot calculated using column values
                                    // When the repeats occur, the selected rows will change
                                    contentItemGuid = ((DatasourceQuestion)questionBase).OutputValue(((DatasourceQuestion)questionBase).SelectedIndex, ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentQuestion.QuestionModel).RepeatParentField, false).ToString();
                                    ContentItem gridCi = GetContentItem(contentItemGuid, m_Wizard.WizardSession);
                                    if (gridCi != null)
                                    {
                                        await CreateContentLibraryAttachmentAsync(gridCi, gridCi.Name + gridCi.Extension, contentQuestion, downloadable, true);
                                    }
                                }
                            }
                        }

                        break;
                }
            }
        }

        /// <summary>
        /// Looks up items by business unit and nameId. It returns the first item with Approved 2
        /// straight away. Otherwise it returns the last item with Approved 1, after adding an
        /// ExpiredContentMessage to the session. It returns null when neither is found, and other
        /// Approved values are ignored.
        /// </summary>
        public static ContentItem GetContentItem(string nameId, WizardSession wiz)
        {
            ContentItemCollection items;

            ContentItem archivedOption = null;
            items = ContentItemController.GetContentItems(wiz.BusinessUnitGuid, nameId);

            foreach (ContentItem item in items)
            {
                //Live I want to return immediately.
                if (item.Approved == 2)
                {
                    return item;
                }
                else if (item.Approved == 1)
                {
                    //Archived is a possibility. Only return if no other option presents itself
                    archivedOption = item;
                }
            }


            if (archivedOption != null)
            {
                wiz.AddMessage(new ExpiredContentMessage(archivedOption));
            }

            return archivedOption;
        }

        /// <summary>
        /// Returns false when actions is null. For fragment wizards, the parent node is reached
        /// through the first child's LayoutParent, so Children must not be empty. If the document
        /// is a placeholder document there, the result is whether an action in the parent fragment
        /// needs any of its placeholder targets, checked recursively upward. Otherwise the action
        /// scan below decides.
        /// </summary>
        public static bool DeriveWhetherActionRequiresDocument(WizardFragment wiz, Guid documentGuid, List<Action> actions)
        {
            if (actions != null)
            {
                //Dealing with subfragment who's parent document is expected to drive the attachment
                if (wiz.WizardModel.TypeId == ProjectType.FragmentPortion)
                {
                    foreach (var doc in ((SubFragmentNode)wiz.Children[0].LayoutParent).SubFragmentNodeModel.Documents)
                    {
                        if (doc.DocumentGuid == documentGuid && doc.HasPlaceholders)
                        {
                            foreach (var placeholder in doc.Placeholders)
                            {
                                if (DeriveWhetherActionRequiresDocument(((SubFragmentNode)wiz.Children[0].LayoutParent).WizardFragment,
                                    placeholder.DocumentGuid, actions))
                                {
                                    return true;
                                }
                            }
                            return false;
                        }
                    }
                }
                else if (wiz.WizardModel.TypeId == ProjectType.FragmentPage)
                {
                    foreach (var doc in ((Cybevex.QAWizard.Design.FragmentPage)((FragmentPage)wiz.Children[0].LayoutParent).PageModel).Documents)
                    {
                        if (doc.DocumentGuid == documentGuid && doc.HasPlaceholders)
                        {
                            foreach (var placeholder in doc.Placeholders)
                            {
                                if (DeriveWhetherActionRequiresDocument(((FragmentPage)wiz.Children[0].LayoutParent).WizardFragment,
                                    placeholder.DocumentGuid, actions))
                                {
                                    return true;
                                }
                            }
                            return false;
                        }
                    }
                }

                //Looks for any action that has this document in its custom list
                foreach (Action action in actions)
                {
                    // Submit-stage actions never make a document required here.
                    if (action.ActionModel.SubmissionStage == SubmissionStage.Submit)
                    {
                        //Until client side workflow status changes are executed, they will appear for before completion
                        continue;
                    }

                    // The first non-Submit action without custom documents makes every document
                    // required, so the actions after it are not checked.
                    if (!action.ActionModel.HasCustomDocuments)
                    {
                        //All documents are included
                        return true;
                    }
                    else if (action.ActionModel.CustomDocuments.Count > 0)
                    {
                        // Custom lists are matched by DocumentGuid. An action that has custom
                        // documents but an empty list matches nothing.
                        foreach (ActionDocument doc in action.ActionModel.CustomDocuments)
                        {
                            if (doc.DocumentGuid == documentGuid)
                            {
                                return true;
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// When there is a workflow whose next state isn't finish, the downloadable list comes from
        /// the transition to the selected next state. Without a selection, it comes from the
        /// transition to the first available state, but only when there is exactly one or all are
        /// the same parallel. In every other case the project's list is used.
        /// </summary>
        private static string GetDownloadableDocuments(WizardSession wiz)
        {
            if (wiz.Workflow.WorkflowModel.HasWorkflow && !wiz.Workflow.IsNextStateFinish())
            {
                StateTransition transition = null;
                // A selected next state takes precedence over the available-state rules.
                if (wiz.Workflow.NextSelectedState != null)
                {
                    transition = wiz.Workflow.CurrentState.Transitions.Find(t => t.StateId == wiz.Workflow.NextSelectedState.Id);
                }
                else if (wiz.Workflow.AvailableNextStates.Count == 1 || wiz.Workflow.AllAvailableStatesSameParallel())
                {
                    transition = wiz.Workflow.CurrentState.Transitions.Find(t => t.StateId == wiz.Workflow.AvailableNextStates[0].Id);
                }

                // A transition that isn't found on the current state falls back to the project's
                // list.
                if (transition != null)
                {
                    return transition.StateTransitionModel.DownloadableDocuments;
                }
            }

            return wiz.WizardModel.DownloadableDocuments;
        }

        /// <summary>
        /// Checks membership in the current downloadable list, qualified by the fragment ids of the
        /// path that reached this document.
        /// </summary>
        private static bool DeriveWhetherDocumentDownloadable(Guid documentGuid, string fragmentList, WizardSession wiz)
        {
            return wiz.CollectionHasDocument(GetDownloadableDocuments(wiz), documentGuid, fragmentList);
        }

        /// <summary>
        /// Computes the downloadable list once and hands it to the recursive check, so every level
        /// tests against the same list.
        /// </summary>
        private static bool DeriveWhetherDocumentRequired(Guid documentGuid, string fragmentList, WizardFragment wizFrag)
        {
            return DeriveWhetherDocumentRequiredRecursive(wizFrag, documentGuid, GetDownloadableDocuments(wizFrag.WizardSession), fragmentList);
        }

        /// <summary>
        /// For FragmentPortion and FragmentPage wizards: an attachment document is required if the
        /// list contains it for this fragmentList. A placeholder document is required if any of its
        /// targets is required in the parent fragment, checked with an empty fragmentList. A
        /// document with neither flag, or one that isn't found, gives false. Any other wizard type
        /// is checked by plain membership.
        /// </summary>
        private static bool DeriveWhetherDocumentRequiredRecursive(WizardFragment wiz, Guid documentGuid, string downloadableDocuments, string fragmentList)
        {
            if (wiz.WizardModel.TypeId == ProjectType.FragmentPortion)
            {
                foreach (var doc in ((SubFragmentNode)wiz.Children[0].LayoutParent).SubFragmentNodeModel.Documents)
                {
                    if (doc.DocumentGuid == documentGuid)
                    {
                        if (doc.IsAttachment)
                        {
                            return wiz.WizardSession.CollectionHasDocument(downloadableDocuments, documentGuid, fragmentList);
                        }
                        else if (doc.HasPlaceholders)
                        {
                            foreach (var placeholder in doc.Placeholders)
                            {
                                if (DeriveWhetherDocumentRequiredRecursive(((SubFragmentNode)wiz.Children[0].LayoutParent).WizardFragment, placeholder.DocumentGuid, downloadableDocuments, ""))
                                {
                                    return true;
                                }
                            }
                            return false;
                        }
                        //We are just a straight attachment at this point
                    }
                }
            }
            else if (wiz.WizardModel.TypeId == ProjectType.FragmentPage)
            {
                foreach (var doc in ((Cybevex.QAWizard.Design.FragmentPage)((FragmentPage)wiz.Children[0].LayoutParent).PageModel).Documents)
                {
                    if (doc.DocumentGuid == documentGuid)
                    {
                        if (doc.IsAttachment)
                        {
                            return wiz.WizardSession.CollectionHasDocument(downloadableDocuments, documentGuid, fragmentList);
                        }
                        else if (doc.HasPlaceholders)
                        {
                            foreach (var placeholder in doc.Placeholders)
                            {
                                if (DeriveWhetherDocumentRequiredRecursive(((FragmentPage)wiz.Children[0].LayoutParent).WizardFragment, placeholder.DocumentGuid, downloadableDocuments, ""))
                                {
                                    return true;
                                }
                            }
                            return false;
                        }
                        //We are just a straight attachment at this point
                    }
                }
            }
            else //Not a subfrag so all documents are available
            {
                return wiz.WizardSession.CollectionHasDocument(downloadableDocuments, documentGuid, fragmentList);
            }

            return false;
        }
    }
}
