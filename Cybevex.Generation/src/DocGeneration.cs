/*
 * Fills Word templates with a wizard's answers through the Aspose.Words object model and saves the
 * results in the requested output formats. Generation loads the template, and when a layout wizard
 * is set it first splices the content template into the layout's content placeholder. Parsing then
 * fills placeholders through the protected overrides here (text, HTML, images, data tables,
 * repeated content, styles), after which metadata is added and used placeholders are removed.
 * Placeholders are either Word bookmarks or mustache-style text tags, and almost every method
 * branches on that type. One primary document and one DocumentBuilder are shared by all calls, so
 * CreateDocumentAsync must run before any placeholder work.
 */
using Aspose.Words;
using Aspose.Words.Drawing;
using Aspose.Words.Fields;
using Aspose.Words.Lists;
using Aspose.Words.Replacing;
using Aspose.Words.Saving;
using Aspose.Words.Tables;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.Controller;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using AsTable = Aspose.Words.Tables.Table;
using Document = Aspose.Words.Document;
using Section = Aspose.Words.Section;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using ActionDocument = Cybevex.Model.ActionDocument;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Question = Cybevex.QAWizard.Question;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    /// <summary>
    /// Generates documents over Aspose.Words nodes: repeated content extracted by ExtractContent is
    /// handed back to InsertFragment as lists of Node, so the generic argument fixes what a piece
    /// of copied content is.
    /// </summary>
    class DocGeneration : GenerationBase<Node>
    {
        /// <summary>
        /// The document every edit targets. CreateDocumentAsync sets it, the placeholder overrides
        /// change it in place, and MergeFilesInternal replaces it with the merged result just
        /// before saving.
        /// </summary>
        private Document m_DocPrimary;
        /// <summary>
        /// Mail merge cache: a clone of the layout with the content template already inserted, so
        /// later records clone it instead of reloading both templates from the binary store.
        /// </summary>
        private Document m_DocContent;
        /// <summary>
        /// Shared cursor over m_DocPrimary. It is created after the primary document is loaded and
        /// again in ParsePlaceholdersAsync, so code that moves it must not assume where a previous
        /// call left it.
        /// </summary>
        private DocumentBuilder m_Builder;
        /// <summary>
        /// Questions whose data table rows have already been cloned; FillDataTable checks it so a
        /// second answer of the same question fills its column in the existing rows instead of
        /// adding more rows.
        /// </summary>
        private List<Question> m_GeneratedQuestions;
        /// <summary>
        /// Read once per instance from configuration; it switches SetHTML to the older paragraph
        /// spacing rules for inserted HTML blocks.
        /// </summary>
        private bool m_UseOldHtmlInsertFormat = DetermineFormatForHtmlInsert();

        /// <summary>
        /// Builds a fresh temporary path, loads the template, fills its placeholders and saves;
        /// each stage works on the shared m_DocPrimary, so the order cannot change.
        /// </summary>
        protected override async Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc,
            System.Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            // The file name is the temp folder plus a new GUID plus the extension from
            // GetExtension, for example a .docx template gives a GUID-named .docx; formats outside
            // that switch give a path with no extension.
            string filename = GeneralFunctions.GetTempFolder() + Guid.NewGuid() + GetExtension(doc.DocumentTemplateModel.FormatType);
            await CreateDocumentAsync(m_Wizard, doc.DocumentTemplateModel.DocumentGuid);
            await ParsePlaceholdersAsync();

            // An empty display name makes SaveDocument evaluate the configured display name
            // expression instead.
            return SaveDocument(m_Wizard, filename, mergeDocuments, "", doc.DocumentTemplateModel.DocumentGuid, downloadable);
        }

        /// <summary>
        /// Appends every generated file after the first one as new sections of the first, deletes
        /// the appended files, then saves the merged document back to the first file's path.
        /// </summary>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment,
            List<GeneratedFile> saveFileNames, System.Guid fileGuid, bool downloadable)
        {
            // Despite its name this holds the full path of the first file; that document is the
            // merge base and the same path is reused as the save target.
            string ext = saveFileNames[0].FileName;
            string displayName = saveFileNames[0].DisplayName;
            var docMerge = new Document(ext);

            try
            {
                // Starts at index 1 because index 0 is the base; with a single file nothing is
                // appended and the document is only saved again.
                for (int intContent = 1; intContent < saveFileNames.Count; intContent++)
                {
                    var content = new Document(saveFileNames[intContent].FileName);

                    // Forces each appended file to begin on a new page so documents do not run
                    // into each other.
                    content.FirstSection.PageSetup.SectionStart = SectionStart.NewPage;
                    foreach (Section sect in content)
                    {
                        // Sections must be imported because they belong to another document;
                        // UseDestinationStyles makes the appended content follow the first file's
                        // styles when names clash.
                        var impNode = docMerge.ImportNode(sect, true, ImportFormatMode.UseDestinationStyles);
                        docMerge.AppendChild(impNode);
                    }
                    try
                    {
                        // Deleting is best effort: a file that cannot be deleted is left behind
                        // rather than stopping the merge.
                        File.Delete(saveFileNames[intContent].FileName);
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is reported to the wizard session and then rethrown, so the caller
                // still sees the failure.
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred merging the documents: " + ex.Message,
                    MessageLevel.Error));

                throw;
            }

            // SaveDocument always works on m_DocPrimary, so the merged document has to become the
            // primary one first.
            m_DocPrimary = docMerge;
            // mergeDocuments is false here, so the save goes through the template's placeholder
            // flag or the configured output formats rather than the plain merge branch.
            return SaveDocument(fragment, ext, false, displayName, fileGuid, downloadable);
        }

        /// <summary>
        /// Loads the document to generate into m_DocPrimary. With a layout, the layout's first
        /// document becomes the primary and the content template is inserted at the layout's
        /// content placeholder; without one the template itself is the primary. Load errors are
        /// reported to the session instead of thrown, so the caller continues with whatever
        /// m_DocPrimary held before.
        /// </summary>
        private async Task CreateDocumentAsync(WizardFragment fragment, System.Guid documentGuid)
        {
            try
            {
                if (fragment.LayoutFragment != null)
                {
                    // Later mail merge records reuse the cached layout plus content instead of
                    // fetching both templates again.
                    if (MailMerge && m_DocContent != null)
                    {
                        //Create a clone of the current content document to save repeated calls to file store
                        m_DocPrimary = (Document)m_DocContent.Clone(true);
                    }
                    else
                    {
                        var binaryStore = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                        // The layout wizard's first document is used as the outer page layout.
                        m_DocPrimary = (Document)await binaryStore.GetDocumentObjectAsync(fragment.LayoutFragment.ProjectGuid, fragment.LayoutFragment.WizardModel.Documents[0].DocumentGuid,
                            fragment.LayoutFragment.WizardModel.Version);

                        // Each loaded document is prepared before use, removing the _GoBack
                        // bookmark and isolating mustache tags so later searches find whole tags.
                        PrepareDocument(m_DocPrimary);

                        var doc = (Document)await binaryStore.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid,
                            fragment.WizardModel.Version);

                        PrepareDocument(doc);

                        // lastItem true means the content placeholder is not written back after
                        // insertion, clearTargetPlaceholder false keeps any text inside a bookmark
                        // placeholder, and keepSourceFormatting false maps the content onto the
                        // layout's styles.
                        InsertDocumentFragment(doc, m_DocPrimary,
                        new Placeholder
                        {
                            Name = fragment.WizardModel.LayoutWizard.ContentPlaceholder.Name,
                            PlaceholderType = fragment.WizardModel.LayoutWizard.ContentPlaceholder.Type
                        }, true, false, false);

                        // The first mail merge record stores the combined result so the branch
                        // above can clone it for every later record.
                        if (MailMerge)
                        {
                            //Store a copy of the content document for future use as it requires a repeated call to file store
                            m_DocContent = (Document)m_DocPrimary.Clone(true);
                        }
                    }
                }
                else
                {
                    var binaryStore = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                    m_DocPrimary = (Document)await binaryStore.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid,
                        fragment.WizardModel.Version);

                    PrepareDocument(m_DocPrimary);
                }
                // The builder is bound to the final primary document; a builder made earlier would
                // still point at the old one.
                m_Builder = new DocumentBuilder(m_DocPrimary);
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred loading a Word template: " + ex.Message,
                    MessageLevel.Error));
            }
        }

        /// <summary>
        /// Splices a whole source document into the target at a placeholder. The paragraph holding
        /// the placeholder is split into a start paragraph with the text before it and an end
        /// paragraph with the text after it; the source sections are imported between them, and
        /// single-paragraph edges are rejoined with that text so inline content stays inline. When
        /// lastItem is false the placeholder is written back after the inserted content so the next
        /// item can be inserted at the same spot. Any exception is swallowed, leaving the document
        /// as it was at that point.
        /// </summary>
        private void InsertDocumentFragment(Document sourceDocument, Document targetDocument, Placeholder targetPlaceholder,
            bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            try
            {
                Bookmark pbmk = null;
                Paragraph para = null;
                CompositeNode secondNodeMerge = null;
                CompositeNode nodeMerge = null;
                Paragraph nodeMergePara = null;
                BookmarkStart bkStart;
                Paragraph p2;

                List<Paragraph> StartParagraphs = null;
                List<Paragraph> EndParagraphs = null;
                int intPos = 0;

                // Mustache tags can occur several times, and the splitter gives one start and end
                // paragraph pair per occurrence.
                if (targetPlaceholder.PlaceholderType == PlaceholderType.Mustache)
                {
                    //Split the paragraph into two at the start and end locations of the placeholder 
                    ParagraphSplitter paraSplitter = new ParagraphSplitter();
                    // The splitter runs on m_DocPrimary, which is the document every caller shown
                    // passes as the target.
                    paraSplitter.Run(m_DocPrimary, targetPlaceholder.Name);

                    //If no paragraph splits are found, simply return from the function
                    if (paraSplitter.StartParagraphs.Count == 0)
                    {
                        return;
                    }

                    //Grab the start and end paragraph details from the paragraph splitter
                    StartParagraphs = paraSplitter.StartParagraphs;
                    EndParagraphs = paraSplitter.EndParagraphs;

                    // The tag text is removed after splitting so it does not remain in either
                    // half.
                    RemovePlaceholder(targetPlaceholder.Reference);
                }
                else
                {
                    //Replace existing bookmarks in template before replacements are written
                    pbmk = targetDocument.Range.Bookmarks[targetPlaceholder.Name];
                    // A missing bookmark means there is nothing to insert into, so the method
                    // returns quietly.
                    if (pbmk == null)
                    {
                        return;
                    }
                    if (clearTargetPlaceholder)
                    {
                        // Clearing the bookmark first means only the text around it survives in
                        // the split paragraphs.
                        pbmk.Text = "";
                    }

                    bkStart = pbmk.BookmarkStart;
                    para = (Paragraph)bkStart.ParentNode;

                    CompositeNode cn = para.ParentNode;
                    // Clone(false) gives empty paragraphs that carry the original paragraph's
                    // formatting, one to hold the text before the bookmark and one for the text
                    // after it.
                    Paragraph p1 = (Paragraph)para.Clone(false);
                    Paragraph pEnd = (Paragraph)para.Clone(false);
                    p2 = pEnd;

                    //Take the paragraph before the placeholder last item
                    intPos = cn.IndexOf(para);
                    // The paragraph order becomes p1, original, pEnd; for example if the original
                    // sits at index 4, p1 goes to 4, the original moves to 5 and pEnd is inserted
                    // at 6.
                    cn.ChildNodes.Insert(intPos, p1);
                    cn.ChildNodes.Insert(intPos + 2, pEnd);

                    // Walking backwards and inserting at index 0 keeps the order; children after
                    // the bookmark start go to pEnd, the start itself and everything before it go
                    // to p1. For children A, start, end, C this gives pEnd = end, C and p1 = A,
                    // start.
                    for (int i = para.ChildNodes.Count - 1; i >= 0; i += -1)
                    {
                        var node = para.ChildNodes[i];

                        if (node == bkStart)
                        {
                            p2 = p1;
                        }

                        p2.ChildNodes.Insert(0, node);
                    }

                    //Delete the original paragraph
                    cn.RemoveChild(para);
                    // Only the bookmark markers are removed; the text moved into p1 and pEnd
                    // stays.
                    RemoveBookmark(targetDocument.Range.Bookmarks[targetPlaceholder.Name]);

                    StartParagraphs = new List<Paragraph> { p1 };
                    EndParagraphs = new List<Paragraph> { pEnd };
                }

                //Handle formatting options if document is running in non-mail merge mode
                var importFormatMode = keepSourceFormatting ? ImportFormatMode.KeepSourceFormatting : ImportFormatMode.UseDestinationStyles;

                //Add the source document into the main document
                NodeImporter importer = new NodeImporter(sourceDocument, targetDocument, importFormatMode);

                for (int parCounter = 0; parCounter < StartParagraphs.Count; parCounter++)
                {
                    var P1 = StartParagraphs[parCounter];
                    var P2 = EndParagraphs[parCounter];

                    CompositeNode cn = P1.ParentNode;
                    // Position of the start paragraph in its container, used to find the content
                    // that follows it.
                    intPos = cn.IndexOf(P1);
                    // Sections are handled from last to first; each later section is inserted
                    // straight after the target's current section, so inserting in reverse leaves
                    // them in source order, while the first source section is merged into the
                    // existing section.
                    for (int intCount = sourceDocument.Sections.Count - 1; intCount >= 0; intCount += -1)
                    {
                        Section NewSection =
                            (Section)importer.ImportNode(sourceDocument.Sections[intCount], true);

                        if (intCount > 0)
                        {
                            //If this is the last section in the source (most likely where the first section is of the source is of new page layout)
                            //move text after the placeholder into new section. 
                            if (intCount == sourceDocument.Sections.Count - 1)
                            {
                                // Everything after the start paragraph, including the end
                                // paragraph, is moved into the last new section so the template's
                                // trailing content follows the inserted content; each Add moves a
                                // node out of cn, so the count shrinks and the loop ends.
                                int childIndex = intPos + 1;
                                while (childIndex < cn.ChildNodes.Count)
                                {
                                    Node childNode = cn.ChildNodes[childIndex];
                                    NewSection.Body.ChildNodes.Add(childNode);
                                }
                            }
                            // The new section goes right after the section that holds the start
                            // paragraph.
                            targetDocument.Sections.Insert(
                                targetDocument.Sections.IndexOf(cn.GetAncestor(NodeType.Section)) + 1, NewSection);
                        }
                        else
                        {
                            // Blocks of the first source section are taken from the bottom and
                            // each is inserted directly after the start paragraph, which restores
                            // their order: a body X, Y, Z ends up as start, X, Y, Z.
                            while (NewSection.Body.HasChildNodes)
                            {
                                secondNodeMerge = (CompositeNode)NewSection.Body.LastChild;

                                if (nodeMerge == null)
                                {
                                    // The first block taken is the last block of the content,
                                    // remembered so the end paragraph's text can be appended to
                                    // it.
                                    nodeMerge = secondNodeMerge;
                                }

                                if (nodeMergePara == null)
                                {
                                    // This records only the first insertion; secondNodeMerge, by
                                    // contrast, ends up as the first block of the content.
                                    nodeMergePara = (Paragraph)cn.InsertAfter(secondNodeMerge, P1);
                                }
                                else
                                {
                                    cn.InsertAfter(secondNodeMerge, P1);
                                }
                            }
                        }
                    }

                    //Must account for "pure" textual changes where only a single paragraph exists in the inserted content
                    //In this instance, we need to reinsert the original paragraph back into the existing document
                    if (secondNodeMerge != null && secondNodeMerge.NodeType == NodeType.Paragraph &&
                        P1.ChildNodes.Count > 0)
                    {
                        // Children are moved in reverse to index 0 of the first inserted
                        // paragraph, so the text before the placeholder stays ahead of the
                        // inserted text; for "Dear " plus a one-paragraph fragment "Ann" the
                        // result is one paragraph "Dear Ann".
                        for (int i = P1.ChildNodes.Count - 1; i >= 0; i--)
                        {
                            secondNodeMerge.ChildNodes.Insert(0, P1.ChildNodes[i]);
                        }

                        P1.ParentNode.RemoveChild(P1);
                    }
                    else if (P1.ChildNodes.Count == 0)
                    {
                        // An empty start paragraph would leave a blank line, so it is removed.
                        P1.ParentNode.RemoveChild(P1);
                    }

                    //Must account for "pure" textual changes where only a single paragraph exists in the inserted content
                    //In this instance, we need to reinsert the original paragraph back into the existing document
                    if (nodeMerge != null && nodeMerge.NodeType == NodeType.Paragraph &&
                        P2.ChildNodes.Count > 0)
                    {
                        // The insert index stays fixed at the old child count, so inserting the
                        // end paragraph's children in reverse there appends them in their original
                        // order.
                        int intPos2 = nodeMerge.ChildNodes.Count;

                        for (int i = P2.ChildNodes.Count - 1; i >= 0; i--)
                        {
                            nodeMerge.ChildNodes.Insert(intPos2, P2.ChildNodes[i]);
                        }
                        P2.ParentNode.RemoveChild(P2);
                    }
                    else if (P2.ChildNodes.Count == 0)
                    {
                        // An empty end paragraph is dropped for the same reason as an empty start
                        // paragraph.
                        P2.ParentNode.RemoveChild(P2);
                    }

                    //Position the doc builder to the end of the last item just written
                    if (!lastItem)
                    {
                        // A separate builder is used so m_Builder keeps its own position.
                        DocumentBuilder builder = new DocumentBuilder(targetDocument);
                        builder.MoveTo(nodeMerge);

                        if (targetPlaceholder.PlaceholderType == PlaceholderType.Bookmark)
                        {
                            // An empty bookmark of the same name is re-created after the inserted
                            // content so the next item can be placed after this one.
                            builder.StartBookmark(targetPlaceholder.Name);
                            builder.EndBookmark(targetPlaceholder.Name);
                        }
                        else
                        {
                            //Write out the placeholder tags back into the document
                            builder.Write(targetPlaceholder.Name);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Places content taken by ExtractContent at every occurrence of the target placeholder.
        /// Table rows are cloned in after the row holding the placeholder; other blocks are cloned
        /// in after the placeholder's paragraph, with section entries opening new sections. Returns
        /// null when the placeholder is missing, otherwise a hint listing the tables that received
        /// rows, so later bookmark lookups search there first.
        /// </summary>
        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<Node>> sourceContentList,
                                                       PlaceholderReference targetPlaceholder, bool lastItem)
        {
            var returnHint = new HintLocation();

            try
            {
                Bookmark bookmarkTarget = null;
                BookmarkEnd bookmarkEndTarget = null;
                List<CompositeNode> targetNodes = new List<CompositeNode>();

                if (targetPlaceholder.Type == PlaceholderType.Bookmark)
                {
                    // The hint locations are searched before the whole document, so a bookmark
                    // inside rows added by an earlier call is found.
                    bookmarkTarget = FindBookmark(targetPlaceholder.Name, hintLocations);
                    if (bookmarkTarget == null)
                    {
                        return null;
                    }

                    bookmarkEndTarget = FindBookmarkEnd(bookmarkTarget.Name, hintLocations);
                    // The paragraph holding the bookmark end is the insertion point.
                    targetNodes.Add(bookmarkEndTarget.ParentNode);
                } else
                {
                    var tagFinder = new TagFinder(m_DocPrimary);
                    // The search uses the name with its range-start marker replaced by the
                    // range-end marker, so content goes in at the closing tag.
                    tagFinder.GetTag(targetPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));
                    if (tagFinder.FoundItems.Count == 0)
                    {
                        return null;
                    }
                    foreach(var item in tagFinder.FoundItems)
                    {
                        targetNodes.Add(item.ParentNode);
                    }
                }

                for (int nodeCount = 0; nodeCount < targetNodes.Count; nodeCount++)
                {
                    var nodeToSearchFrom = targetNodes[nodeCount];

                    Node mergeNode = nodeToSearchFrom;
                    List<Node> source;
                    
                    // One content list is reused for every target; with several lists, the list at
                    // the same index as the target is used, so there must be at least as many
                    // lists as targets.
                    if (sourceContentList.Count == 1)
                    {
                        source = sourceContentList[0];
                    }
                    else
                    {
                        source = sourceContentList[nodeCount];
                    }              

                    if (source.Count > 0 && source[0].NodeType.Equals(NodeType.Row))
                    {
                        Row rowMerge = null;
                        ArrayList bookmarks = new ArrayList();
                        ArrayList bookmarkEnds = new ArrayList();
                        //Find the table node and merge after the last row in the placeholder section of the content document
                        //using row contents from source document
                        while (mergeNode != null && !mergeNode.NodeType.Equals(NodeType.Table))
                        {
                            if (mergeNode.NodeType.Equals(NodeType.Row))
                            {
                                rowMerge = (Row)mergeNode;
                            }

                            mergeNode = mergeNode.ParentNode;
                        }
                        if (mergeNode == null && targetPlaceholder.Type == PlaceholderType.Bookmark)
                        {
                            // The placeholder may be within a repeating document (causing it to be wrapped in an unclosed bookmark)
                            mergeNode = bookmarkTarget.BookmarkStart.GetAncestor(NodeType.Table);
                            // With no table above the paragraph, the table around the bookmark
                            // start is used and rows go after its last row.
                            rowMerge = ((AsTable)mergeNode).LastRow;
                        }


                        if (targetPlaceholder.Type == PlaceholderType.Bookmark)
                        {
                            // The placeholder markers are removed before the rows are copied in,
                            // so they do not stay in the original row.
                            bookmarkTarget.BookmarkStart.Remove();
                            bookmarkEndTarget.Remove();
                        }
                        else
                        {
                            RemovePlaceholder(targetPlaceholder);
                        }

                        for (int rowCount = 0; rowCount <= source.Count - 1; rowCount++)
                        {
                            // Collects every bookmark start and end inside the rows about to be
                            // copied.
                            bookmarks.AddRange(((Row)source[rowCount]).GetChildNodes(NodeType.BookmarkStart, true).ToArray());
                            bookmarkEnds.AddRange(((Row)source[rowCount]).GetChildNodes(NodeType.BookmarkEnd, true).ToArray());
                        }

                        foreach (BookmarkEnd end in bookmarkEnds)
                        {
                            bool isMatch = false;

                            foreach (BookmarkStart begin in bookmarks)
                            {
                                if (end.Name == begin.Name)
                                {
                                    isMatch = true;
                                    break;
                                }
                            }

                            // For each end in the copied rows without a matching start there, the
                            // end of that bookmark in the primary document is detached; the cloned
                            // rows carry their own copy of that end.
                            if (!isMatch)
                            {
                                var bmk = FindBookmark(end.Name);
                                bmk.BookmarkEnd.ParentNode.RemoveChild(bmk.BookmarkEnd);
                            }
                        }

                        // The table is recorded as a hint location for later searches.
                        returnHint.Locations.Add(mergeNode);
                        for (int rowCounter = 0; rowCounter < source.Count; rowCounter++)
                        {
                            // Each clone is inserted after the previous one, keeping the source
                            // row order below the original row.
                            Row clonedRow = (Row)source[rowCounter].Clone(true);
                            ((CompositeNode)mergeNode).InsertAfter(clonedRow, rowMerge);
                            rowMerge = clonedRow;
                        }
                    }
                    else
                    {
                        Section NewSection = null;
                        //Delete target placeholder
                        CompositeNode insertLocation = nodeToSearchFrom;

                        if (targetPlaceholder.Type == PlaceholderType.Bookmark)
                        {
                            bookmarkTarget.BookmarkStart.Remove();
                            bookmarkEndTarget.Remove();
                        }
                        else
                        {
                            RemovePlaceholder(targetPlaceholder);
                        }

                        foreach (var node in source)
                        {
                            //Create a new section if we are inserting a section
                            if (node.NodeType == NodeType.Section)
                            {
                                // A section entry opens a new section after the current one, with
                                // a copy of the source section's settings and an empty body.
                                Section parentSection = (Section)nodeToSearchFrom.GetAncestor(NodeType.Section);
                                NewSection = (Section)nodeToSearchFrom.GetAncestor(NodeType.Section).ParentNode.InsertAfter(node.Clone(false), parentSection);

                                //We must account for the fact Aspose simply does not insert nodes into the sections body. 
                                //We need to add a paragraph and then we can insert nodes later.
                                NewSection.ChildNodes.Add(((Section)node).GetChildNodes(NodeType.Body, true)[0].Clone(false));

                                // Blocks below the current anchor are moved into the new section,
                                // walking from the bottom and inserting at 0, so the template's
                                // trailing content follows the section break in order.
                                for (int rowCounter = parentSection.Body.ChildNodes.Count - 1; rowCounter > parentSection.Body.ChildNodes.IndexOf(insertLocation); rowCounter += -1)
                                {
                                    NewSection.Body.ChildNodes.Insert(0, parentSection.Body.ChildNodes[rowCounter]);
                                }
                            }
                            else if (NewSection != null)
                            {
                                //Having cloned the node we must insert the node into the last inserted location
                                insertLocation = (CompositeNode)node.Clone(true);
                                ((Body)NewSection.GetChildNodes(NodeType.Body, true)[0]).ChildNodes.Insert(0, insertLocation);
                                NewSection = null;
                                nodeToSearchFrom = insertLocation;
                            }
                            else
                            {
                                // Ordinary blocks are cloned in right after the last inserted
                                // block, keeping source order.
                                insertLocation = (CompositeNode)nodeToSearchFrom.ParentNode.InsertAfter(node.Clone(true), insertLocation);
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            return returnHint;
        }

        /// <summary>
        /// The builder is re-created on the loaded document, then placeholders are filled, then
        /// metadata added, then used placeholders removed; removal has to come last so no
        /// placeholder is removed before it has been filled.
        /// </summary>
        private async Task ParsePlaceholdersAsync()
        {
            m_Builder = new DocumentBuilder(m_DocPrimary);

            await ParseRootAsync();
            SetMetadata();
            RemoveUsedPlaceholders();
        }

        /// <summary>
        /// Inserts a document fragment supplied as a stream, but only for word-processing formats
        /// this class can load.
        /// </summary>
        protected override void InsertDocumentFragmentBinary(Placeholder target, Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder,
            bool keepSourceFormatting)
        {
            // The checks ignore case, so ".DOCX" is accepted; any other extension is reported as
            // info and skipped, leaving the placeholder untouched.
            if (!string.Equals(extension, ".docx", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".docm", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".dotx", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".doc", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".dot", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".odt", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".rtf", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(extension, ".txt", StringComparison.OrdinalIgnoreCase))
            {
                m_Wizard.WizardSession.AddMessage(new Message($"Adding a non-rich text fragment to a document is not supported",
                    MessageLevel.Info));
                return;
            }

            // The fragment is loaded from the stream and prepared like any template before
            // insertion into the primary document.
            var doc = new Document(fragmentData);
            PrepareDocument(doc);
            InsertDocumentFragment(doc, m_DocPrimary,
                target, lastItem, clearTargetPlaceholder, keepSourceFormatting);
        }

        /// <summary>
        /// Clears what a placeholder holds. Bookmarks and range-start tags go through the range
        /// overload; any other tag is replaced by empty text everywhere in the primary document.
        /// </summary>
        protected override void RemovePlaceholderContents(Placeholder placeholder)
        {          
            if (placeholder.PlaceholderType == PlaceholderType.Bookmark)
            {
                RemovePlaceholderContents(placeholder.Reference, false);
            }
            else if (placeholder.Name.StartsWith(MUSTACHE_RANGESTART, StringComparison.Ordinal))
            {
                RemovePlaceholderContents(placeholder.Reference, false);
            }
            else
            {
                var options = new FindReplaceOptions();
                // Case is ignored and partial words match, so every occurrence of the tag text in
                // the document is removed.
                options.MatchCase = false;
                options.FindWholeWordsOnly = false;

                m_DocPrimary.Range.Replace(placeholder.Name, "", options);
            }
        }

        /// <summary>
        /// Clears the content between a placeholder's start and end markers for each occurrence.
        /// When the range starts in the first cell of a row and covers whole rows, those rows are
        /// deleted; otherwise the containing paragraph is removed or the content between the
        /// markers is cleared. Exceptions are swallowed, so a failing occurrence can leave later
        /// ones untouched.
        /// </summary>
        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            try
            {
                Bookmark removeBookmark = null;

                List<Node> startItems = null;
                List<Node> endItems = null;

                if (placeholderName.Type == PlaceholderType.Bookmark)
                {
                    removeBookmark = FindBookmark(placeholderName.Name);

                    if (removeBookmark == null)
                    {
                        return;
                    }

                    try
                    {
                        // The end is searched by walking the tree rather than read from the
                        // bookmark, since a missing end would otherwise throw here.
                        startItems = new List<Node>(); //Search pattern below to solve the issue of non-existent End bookmarks
                        startItems.Add(removeBookmark.BookmarkStart);

                        var endBookmark = FindBookmarkEnd(m_DocPrimary, removeBookmark.BookmarkStart.Name);
                        if (endBookmark == null)
                        {
                            return;
                        }
                        endItems = new List<Node>();
                        endItems.Add(endBookmark);
                    }
                    catch
                    {
                        //If we error the end of the bookmark does not exist. For Repeating documents we search for start and end in OpenOfficeDoc handling. For MSWord this isn't an issue
                        return;
                    }
                }
                else
                {
                    RangeTagFinder tagFinder = new RangeTagFinder(m_DocPrimary);
                    // Start and end tags are paired by index, so the n-th start is matched with
                    // the n-th end.
                    tagFinder.GetTags(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));
                    startItems = tagFinder.FoundStartItems;
                    endItems = tagFinder.FoundEndItems;
                }

                for (int i = 0; i < startItems.Count; i++)
                {
                    Node nodeToSearchFrom = startItems[i];
                    Node nodeToSearchTo = endItems[i];

                    bool hasDeletedRow = false;
                    bool hasDeletedACell = false;
                    Paragraph paraEmpty = null;
                    bool mergePara = false;

                    //Check if the placeholder is within a single row in a table
                    if (nodeToSearchFrom.ParentNode.NodeType == NodeType.Paragraph && nodeToSearchTo.ParentNode.NodeType == NodeType.Paragraph)
                    {
                        //Check if the placeholder is inside a cell or
                        if ((nodeToSearchFrom.ParentNode.ParentNode.NodeType == NodeType.Cell && nodeToSearchTo.ParentNode.ParentNode.NodeType == NodeType.Cell) ||
                            //it ends outside of the table and nodeToSearchFrom is in the first cell of its row
                            (nodeToSearchFrom.ParentNode.ParentNode.NodeType == NodeType.Cell && nodeToSearchTo.ParentNode.ParentNode.NodeType == NodeType.Body && ((Row)nodeToSearchFrom.ParentNode.ParentNode.ParentNode).IndexOf(nodeToSearchFrom.ParentNode.ParentNode) == 0))
                        {
                            // The start paragraph's cell's row is the first candidate row for
                            // deletion.
                            var rowCheck = (Row)nodeToSearchFrom.ParentNode.ParentNode.ParentNode;

                            Row rowEnd;
                            Aspose.Words.Tables.Table tbl = (Aspose.Words.Tables.Table)rowCheck.ParentNode;

                            //Is the end outside of this table
                            if (nodeToSearchTo.ParentNode.ParentNode.NodeType == NodeType.Body || nodeToSearchTo.GetAncestor(NodeType.Table) != tbl)
                            {
                                rowEnd = ((Aspose.Words.Tables.Table)nodeToSearchFrom.ParentNode.ParentNode.ParentNode.ParentNode).LastRow;
                                hasDeletedRow = true;
                            }
                            else
                            {
                                rowEnd = (Row)nodeToSearchTo.ParentNode.ParentNode.ParentNode;
                            }

                            //Check if the placeholder is in the first cell
                            if (rowCheck.Cells.IndexOf(nodeToSearchFrom.ParentNode.ParentNode) == 0)
                            {
                                List<Row> deleteRows = new List<Row>();

                                // Every row before the end row is deleted. The end row is deleted
                                // when the range leaves the table or ends in the last cell; a
                                // single-cell end row inside the table is only deleted for
                                // mustache tags that span rows or stand alone in their cell. For
                                // example, start in cell 0 of row 2 and end in the last cell of
                                // row 4 deletes rows 2 to 4, while ending in a middle cell of row
                                // 4 deletes rows 2 and 3.
                                for (int counter = tbl.Rows.IndexOf(rowCheck); counter <= tbl.Rows.IndexOf(rowEnd); counter++)
                                {
                                    var deleteRow = false;

                                    //Check if the end row is reached
                                    if (counter == tbl.Rows.IndexOf(rowEnd))
                                    {
                                        //Check if it's hasDeletedRow, meaning it spans multiple rows or it might span just single row over all cells
                                        if (hasDeletedRow || rowEnd.Cells.IndexOf(nodeToSearchTo.ParentNode.ParentNode) == rowEnd.Cells.Count - 1)
                                        {
                                            //Check if the cell is the only one within the row
                                            if (rowEnd.Cells.Count == 1 && !hasDeletedRow)
                                            {
                                                //Delete if this is a repeating hint or one that doesn't share a parent paragraph with any bookmarks or preceding or following content (important for those pesky bookmarks which are on a different row)
                                                if (placeholderName.Type == PlaceholderType.Mustache && (nodeToSearchFrom.GetAncestor(NodeType.Row) != nodeToSearchTo.GetAncestor(NodeType.Row) || nodeToSearchFrom.PreviousSibling == null && nodeToSearchFrom.ParentNode.PreviousSibling == null && nodeToSearchTo.NextSibling == null && nodeToSearchTo.ParentNode.NextSibling == null))
                                                {
                                                    deleteRow = true;
                                                }
                                            }
                                            else
                                            {
                                                deleteRow = true;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        deleteRow = true;
                                    }

                                    if (deleteRow)
                                    {
                                        deleteRows.Add(tbl.Rows[counter]);
                                    }
                                }

                                // Rows are deleted after the scan, so table indices do not shift
                                // while rows are still being chosen.
                                foreach (Row delRow in deleteRows)
                                {
                                    //Have to preserve the previous row as the bookmarks may be shared when the placeholder is at the start of a row
                                    PreservePreviousRow(tbl, delRow);

                                    // Bookmarks starting inside a deleted row have their markers
                                    // removed; a failure on one bookmark is ignored so the row is
                                    // still deleted.
                                    foreach (BookmarkStart bkm in delRow.GetChildNodes(NodeType.BookmarkStart, true))
                                    {
                                        try
                                        {
                                            RemoveBookmark(bkm.Bookmark);
                                        }
                                        catch
                                        {
                                        }
                                    }
                                    delRow.Remove();
                                    hasDeletedACell = true;
                                }
                            }
                        }
                    }

                    // When no row was deleted, the paragraph or the content between the markers is
                    // removed instead.
                    if (!hasDeletedACell)
                    {
                        if (removeContainingParagraph)
                        {
                            RemoveParagraph(placeholderName);
                        }
                        else
                        {
                            //Ensure the start and end nodes have the same parents (e.g. the start is within a smart tag and the end is not)
                            if (nodeToSearchFrom.ParentNode.ParentNode != nodeToSearchTo.ParentNode.ParentNode)
                            {
                                //Move our desired start/end nodes out of any smart tags
                                while (nodeToSearchFrom.ParentNode.NodeType == NodeType.SmartTag)
                                {
                                    // A marker inside a smart tag is cloned in front of the smart
                                    // tag and the original removed, repeating until it sits
                                    // outside any smart tag.
                                    var clonedNode = nodeToSearchFrom.Clone(true);
                                    nodeToSearchFrom.ParentNode.ParentNode.InsertBefore(clonedNode, nodeToSearchFrom.ParentNode);
                                    nodeToSearchFrom.Remove();
                                    nodeToSearchFrom = clonedNode;
                                }

                                while (nodeToSearchTo.ParentNode.NodeType == NodeType.SmartTag)
                                {
                                    var clonedNode = nodeToSearchTo.Clone(true);
                                    nodeToSearchTo.ParentNode.ParentNode.InsertBefore(clonedNode, nodeToSearchTo.ParentNode);
                                    nodeToSearchTo.Remove();
                                    nodeToSearchTo = clonedNode;
                                }

                                // A range that starts in a body paragraph and ends in the first
                                // cell of a table's first row is shortened by moving the end
                                // marker into the paragraph just before the table.
                                if (nodeToSearchFrom.ParentNode.ParentNode.NodeType == NodeType.Body && nodeToSearchTo.ParentNode.ParentNode.NodeType == NodeType.Cell && ((Cell)nodeToSearchTo.ParentNode.ParentNode).IsFirstCell && ((Cell)nodeToSearchTo.ParentNode.ParentNode).ParentRow.IsFirstRow)
                                {
                                    //Move the end node back into the paragraph preceding the table
                                    var prevNode = nodeToSearchTo.GetAncestor(NodeType.Table).PreviousSibling;
                                    if (prevNode.NodeType == NodeType.Paragraph)
                                    {
                                        nodeToSearchTo.Remove();
                                        ((Paragraph)prevNode).AppendChild(nodeToSearchTo);
                                        // Marks that the paragraph before the table received the
                                        // end marker and may be empty once the markers go.
                                        mergePara = true;
                                    }
                                }

                                if (placeholderName.Type == PlaceholderType.Bookmark)
                                {
                                    // The bookmark is looked up again so its start and end reflect
                                    // the moves above.
                                    removeBookmark = FindBookmark(placeholderName.Name);
                                    nodeToSearchFrom = removeBookmark.BookmarkStart;
                                    nodeToSearchTo = removeBookmark.BookmarkEnd;
                                }
                            }
                            
                            if (placeholderName.Type == PlaceholderType.Mustache)
                            {
                                //Wrap the tags in a temporary bookmark so the content between them can be cleared
                                var bookmarkName = $"ms{System.Guid.NewGuid().ToString().Substring(0, 10)}";
                                m_Builder.MoveTo(nodeToSearchFrom);
                                var bookmarkStart = m_Builder.StartBookmark(bookmarkName);
                                m_Builder.MoveTo(nodeToSearchTo);
                                // The builder places a bookmark start at the opening tag and its
                                // end at the closing tag, so the bookmark's text is the content
                                // between the tags.
                                var bookmarkEnd = m_Builder.EndBookmark(bookmarkName);
                                
                                // Remove the placeholder but hold onto the temporary bookmark
                                nodeToSearchFrom.Remove();
                                nodeToSearchTo.Remove();
                                
                                nodeToSearchFrom = bookmarkStart;
                                nodeToSearchTo = bookmarkEnd;
                                // Grab the fake bookmark in a bookmark start to enable removal at the end of the function
                                removeBookmark = ((BookmarkStart) nodeToSearchFrom).Bookmark;
                            }

                            //Remove the content between the start and end placeholders
                            try
                            {
                                // Clearing a bookmark's text removes everything between its
                                // markers; the end's paragraph format and list format are captured
                                // before clearing.
                                if (nodeToSearchTo != null && nodeToSearchTo.ParentNode.NodeType.Equals(NodeType.Paragraph))
                                {
                                    Paragraph parStart = (Paragraph)nodeToSearchTo.ParentNode;
                                    var paraFormat = parStart.ParagraphFormat;
                                    var listFormat = parStart.ListFormat;
                                    removeBookmark.Text = "";

                                    //Check if the end node has moved into another paragraph
                                    if (nodeToSearchTo.ParentNode != parStart)
                                    {
                                        //Ensure the resulting paragraph formatting is the same as the original paragraph formatting
                                        SetParagraphFormat((Paragraph)nodeToSearchTo.ParentNode, paraFormat, listFormat);
                                    }
                                }
                                else
                                {
                                    removeBookmark.Text = "";
                                }
                            }
                            catch
                            {
                                // On any error during the formatted clear, the text is still
                                // cleared without the formatting step.
                                removeBookmark.Text = "";
                            }

                            if (nodeToSearchFrom != null && nodeToSearchTo != null)
                            {
                                if (mergePara)
                                {
                                    paraEmpty = (Paragraph)nodeToSearchTo.ParentNode;
                                }

                                // Removing the markers finishes the clear; an emptied paragraph
                                // that received the end marker before a table is also dropped.
                                nodeToSearchFrom.Remove();
                                nodeToSearchTo.Remove();

                                if (paraEmpty != null && paraEmpty.ChildNodes.Count == 0)
                                {
                                    paraEmpty.Remove();
                                }
                            }
                        }
                    }
                }
            }
            catch { /* Catch removing a bookmark which might not exist anymore */ }
        }

        /// <summary>
        /// Removes only a placeholder's markers, leaving its content: bookmark markers, every start
        /// and end tag of a range, or every occurrence of a single tag. Errors are swallowed.
        /// </summary>
        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
            try
            {
                if (placeholderName.Type == PlaceholderType.Bookmark)
                {
                    var bmk = FindBookmark(placeholderName.Name);
                    if (bmk != null)
                    {
                        RemoveBookmark(bmk);
                    }
                }
                else
                {
                    if (placeholderName.Name.StartsWith(MUSTACHE_RANGESTART, StringComparison.Ordinal))
                    {
                        var tagFinder = new RangeTagFinder(m_DocPrimary);
                        tagFinder.GetTags(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));
                        foreach (Node item in tagFinder.FoundStartItems)
                        {
                            item.Remove();
                        }
                        foreach (Node item in tagFinder.FoundEndItems)
                        {
                            item.Remove();
                        }
                    }
                    else
                    {
                        // Handle a single tag
                        var tagFinder = new TagFinder(m_DocPrimary);
                        tagFinder.GetTag(placeholderName.Name);
                        foreach (var item in tagFinder.FoundItems)
                        {
                            item.Remove();
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Removes a bookmark's start and end markers but not the content between them.
        /// </summary>
        private void RemoveBookmark(Bookmark bookmark)
        {
            var bkmStart = bookmark.BookmarkStart;
            var bkmEnd = bkmStart.NextSibling as BookmarkEnd;

            //Check if bookmark has children, then move the children to the parent container of the bookmark start node
            if (bkmEnd != null && bkmStart.Name == bkmEnd.Name)
            {
                bkmStart.Remove();
                bkmEnd.Remove();
            }
            else
            {
                //This is for the handling of repeating bookmarks which have the same start and end bookmarks which break conventional bookmarks
                bkmEnd = FindBookmarkEnd(bkmStart.Document, bkmStart.Name);

                bkmStart.Remove();
                bkmEnd?.Remove();
            }
        }

        /// <summary>
        /// Copies list membership and a fixed set of paragraph properties onto para, so a paragraph
        /// that absorbed the text after a cleared range keeps the look of the original paragraph.
        /// </summary>
        private void SetParagraphFormat(Paragraph para, ParagraphFormat paraFormat, ListFormat listFormat)
        {
            ListFormat listformat = para.ListFormat;
            listformat.List = listFormat.List;
            listformat.ListLevelNumber = listFormat.ListLevelNumber;
            ParagraphFormat parformat = para.ParagraphFormat;
            parformat.Alignment = paraFormat.Alignment;
            parformat.Bidi = paraFormat.Bidi;
            parformat.FirstLineIndent = paraFormat.FirstLineIndent;
            parformat.KeepTogether = paraFormat.KeepTogether;
            parformat.KeepWithNext = paraFormat.KeepWithNext;
            parformat.LeftIndent = paraFormat.LeftIndent;
            parformat.LineSpacing = paraFormat.LineSpacing;
            parformat.LineSpacingRule = paraFormat.LineSpacingRule;
            parformat.NoSpaceBetweenParagraphsOfSameStyle = paraFormat.NoSpaceBetweenParagraphsOfSameStyle;
            parformat.OutlineLevel = paraFormat.OutlineLevel;
            parformat.PageBreakBefore = paraFormat.PageBreakBefore;
            parformat.RightIndent = paraFormat.RightIndent;
            parformat.SpaceAfter = paraFormat.SpaceAfter;
            parformat.SpaceAfterAuto = paraFormat.SpaceAfterAuto;
            parformat.SpaceBefore = paraFormat.SpaceBefore;
            parformat.SpaceBeforeAuto = paraFormat.SpaceBeforeAuto;
            parformat.Style = paraFormat.Style;

            // A user-defined identifier is not assigned; the user style is carried by Style and
            // StyleName instead.
            if (paraFormat.StyleIdentifier != StyleIdentifier.User)
            {
                parformat.StyleIdentifier = paraFormat.StyleIdentifier;
            }

            parformat.StyleName = paraFormat.StyleName;
            parformat.SuppressAutoHyphens = paraFormat.SuppressAutoHyphens;
            parformat.WidowControl = paraFormat.WidowControl;
        }

        /// <summary>
        /// Moves bookmark ends out of the way before rows are deleted or copied so no bookmark is
        /// left without its end. With no row given, ends in the paragraph after the table whose
        /// starts lie inside this table are moved into the last row's last cell. With a row after
        /// the first, ends in its first cell's first paragraph with no matching start there move to
        /// the end of the previous row's last cell. A first row is left as it is.
        /// </summary>
        private void PreservePreviousRow(Aspose.Words.Tables.Table tableNode, Row currentRow)
        {
            Row rowPopulate;

            if (currentRow == null)
            {
                rowPopulate = tableNode.LastRow;

                if (tableNode.NextSibling.NodeType == NodeType.Paragraph)
                {
                    var paraBefore = (Paragraph)tableNode.NextSibling;

                    //Move bookmark ends that belong to bookmarks started in this table into its last row
                    for (int i = paraBefore.ChildNodes.Count - 1; i >= 0; i += -1)
                    {
                        Node node = paraBefore.ChildNodes[i];

                        if (node is BookmarkEnd)
                        {
                            var foundBookmark = FindBookmark(((BookmarkEnd)node).Name);

                            if (foundBookmark != null && foundBookmark.BookmarkStart.GetAncestor(NodeType.Table) == tableNode)
                            {
                                rowPopulate.LastCell.LastParagraph.AppendChild(node);
                            }
                        }
                    }
                }
            }
            else if (!currentRow.IsFirstRow)
            {
                rowPopulate = tableNode.Rows[tableNode.Rows.IndexOf(currentRow) - 1];

                //Manoeuvre the bookmarks from the current row into the previous row, otherwise we loose bookmarks
                //Aspose displays a handy message and fails to write the doc if unmatched bookmarks are identified.
                try
                {
                    // Only the first paragraph of the first cell is checked, which is where a
                    // range starting at the row's beginning leaves its ends.
                    for (int i = currentRow.Cells[0].Paragraphs[0].ChildNodes.Count - 1; i >= 0; i += -1)
                    {
                        Node node = currentRow.Cells[0].Paragraphs[0].ChildNodes[i];

                        if (node is BookmarkEnd && node.ParentNode.GetChildNodes(NodeType.BookmarkStart, false).Cast<BookmarkStart>().FirstOrDefault(b => b.Name == ((BookmarkEnd)node).Name) == null)
                        {
                            rowPopulate.Cells[rowPopulate.Cells.Count - 1].Paragraphs[rowPopulate.Cells[rowPopulate.Cells.Count - 1].Paragraphs.Count - 1].AppendChild(node);
                        }
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Deletes the paragraph holding a bookmark start or each occurrence of a tag; parents that
        /// are not paragraphs are left. Errors are swallowed.
        /// </summary>
        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
            try
            {
                List<CompositeNode> removeNodes = new List<CompositeNode>();

                if (placeholderName.Type == PlaceholderType.Bookmark)
                {
                    removeNodes.Add(FindBookmark(placeholderName.Name).BookmarkStart.ParentNode);
                }
                else
                {
                    TagFinder tagFinder = new TagFinder(m_DocPrimary);
                    tagFinder.GetTag(placeholderName.Name);

                    foreach (var item in tagFinder.FoundItems)
                    {
                        removeNodes.Add(item.ParentNode);
                    }
                }

                foreach (CompositeNode parentnode in removeNodes)
                {
                    if (parentnode.NodeType == NodeType.Paragraph)
                    {
                        //If a bookmark exist on a seperate paragraph and only that bookmark exist on the paragraph where the placeholder will be removed 
                        //this bookmark will be preserved in the doc and languish alone on a separate line in the doc. The next bit of code ensures a 
                        //bookmark is shifted to the following paragraph.
                        if (parentnode.FirstChild.NodeType == NodeType.BookmarkEnd && parentnode.NextSibling != null && parentnode.NextSibling.NodeType == NodeType.Paragraph)
                            ((Paragraph)parentnode.NextSibling).InsertBefore(parentnode.FirstChild.Clone(false), ((Paragraph)parentnode.NextSibling).FirstChild);

                        parentnode.Remove();
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes a text answer into a placeholder. Null, DBNull or a failing ToString give an
        /// empty value, and whitespace-only text counts as empty. An empty value records usage and
        /// may close the gap around the placeholder; a value is written into the tag or bookmark.
        /// Bookmark markers are removed at the end only when removePlaceholder is still set.
        /// </summary>
        protected override void SetPlaceholderText(Placeholder placeholder, object setText,
                bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false,
                HintLocation hintLocations = null)
        {
            string strValue;
            Bookmark bkPlaceholder = null;
            try
            {
                if (setText == DBNull.Value || setText == null)
                {
                    strValue = "";
                }
                else
                {
                    strValue = setText.ToString();
                }
            }
            catch
            {
                strValue = "";
            }

            if (string.IsNullOrWhiteSpace(strValue))
            {
                RecordPlaceholderUsage(placeholder);
                // With a close-gap placeholder, an empty answer removes the whole paragraph when
                // the close-gap target is this placeholder, otherwise it clears the close-gap
                // range.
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
                else if (placeholder.PlaceholderType == PlaceholderType.Mustache)
                {
                    // An empty mustache tag is only removed when asked; otherwise it stays for
                    // later processing.
                    if (removePlaceholder)
                    {
                        RemovePlaceholder(placeholder.Reference);
                    }
                }
                else
                {
                    // The bookmark is looked up only so the final step can remove its markers.
                    bkPlaceholder = FindBookmark(placeholder.Name);
                }
            }
            else
            {
                // A non-empty answer records that the close-gap placeholder was used.
                RecordClosegapUsage(placeholder.CloseGapPlaceholder);

                if (placeholder.PlaceholderType == PlaceholderType.Mustache)
                {
                    ReplaceHelper.Replace(m_DocPrimary, m_Builder, placeholder.Name, strValue);
                }
                else
                {
                    // Hint locations are searched first, so a bookmark in freshly copied rows is
                    // found before older copies.
                    bkPlaceholder = FindBookmark(placeholder.Name, hintLocations);

                    if (bkPlaceholder != null)
                    {
                        if (breakBefore)
                        {
                            // With breakBefore, a paragraph break and the text are added after the
                            // bookmark end and the bookmark is closed again after the new text, so
                            // it covers the added line.
                            m_Builder.MoveTo(bkPlaceholder.BookmarkEnd);
                            m_Builder.InsertBreak(BreakType.ParagraphBreak);
                            m_Builder.Write(strValue);
                            m_Builder.EndBookmark(bkPlaceholder.Name);
                        }
                        else
                        {
                            var bkStart = bkPlaceholder.BookmarkStart;
                            var bkEnd = bkStart.NextSibling as BookmarkEnd;

                            // An empty bookmark has its end right after its start; the text is
                            // written at the end marker and the markers can be removed directly.
                            if (bkEnd != null && bkStart.Name == bkEnd.Name)
                            {
                                m_Builder.MoveTo(bkEnd);
                                m_Builder.Write(strValue);

                                if (removePlaceholder)
                                {
                                    bkStart.Remove();
                                    bkEnd.Remove();
                                    // Clearing the flag stops the final step from trying to remove
                                    // markers that are already gone.
                                    removePlaceholder = false;
                                }
                            }
                            else
                            {
                                // A bookmark with content has its content replaced by the new
                                // text.
                                bkPlaceholder.Text = strValue;
                            }
                        }
                    }
                }
            }

            if (removePlaceholder && bkPlaceholder != null)
            {
                try
                {
                    RemoveBookmark(bkPlaceholder);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Inserts HTML at a placeholder. The placeholder's paragraph is split as in
        /// InsertDocumentFragment, the builder inserts the HTML at the start paragraph, and the
        /// first and last inserted blocks are then rejoined with the text that stood before and
        /// after the placeholder. A bookmark placeholder is re-created around the HTML unless
        /// removePlaceholder is set. Exceptions are swallowed.
        /// </summary>
        protected override void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            try
            {
                Bookmark bmk = null;
                Paragraph para = null;
                CompositeNode checkNode = null;
                CompositeNode insertAfterNode = null;
                BookmarkStart bkStart;
                Paragraph p2;
                List<Paragraph> StartParagraphs = null;
                List<Paragraph> EndParagraphs = null;

                if (targetPlaceholder.PlaceholderType == PlaceholderType.Mustache)
                {
                    //Split the paragraph into two at the start and end locations of the placeholder 
                    ParagraphSplitter paraSplitter = new ParagraphSplitter();
                    paraSplitter.Run(m_DocPrimary, targetPlaceholder.Name);

                    //If no paragraph splits are found, simply return from the function
                    if (paraSplitter.StartParagraphs.Count == 0)
                    {
                        return;
                    }

                    //Grab the start and end paragraph details from the paragraph splitter
                    StartParagraphs = paraSplitter.StartParagraphs;
                    EndParagraphs = paraSplitter.EndParagraphs;

                    RemovePlaceholder(targetPlaceholder.Reference);
                }
                else
                {
                    //Find the bookmark in the template
                    bmk = FindBookmark(targetPlaceholder.Name);
                    if (bmk == null)
                    {
                        return;
                    }
                    
                    //Delete text within bookmark
                    bmk.Text = "";
                    bkStart = bmk.BookmarkStart;
                    para = (Paragraph)bkStart.ParentNode;

                    var cn = para.ParentNode;
                    Paragraph p1 = (Paragraph)para.Clone(false);
                    Paragraph pEnd = (Paragraph)para.Clone(false);
                    p2 = pEnd;

                    int intPos = cn.IndexOf(para);
                    cn.ChildNodes.Insert(intPos, p1);
                    cn.ChildNodes.Insert(intPos + 2, pEnd);

                    for (int i = para.ChildNodes.Count - 1; i >= 0; i += -1)
                    {
                        var node = para.ChildNodes[i];
                        // As the bookmark is currently empty always move the bookmark start and its bookmark to the end
                        // of the paragraph so that what follows the bookmark is unchanged 
                        if (node == bkStart)
                        {
                            p2 = p1;
                        }

                        p2.ChildNodes.Insert(0, node);
                    }

                    //Delete the original paragraph
                    cn.RemoveChild(para);
                    // The bookmark is removed here and re-created around the inserted HTML further
                    // down when it is kept.
                    RemoveBookmark(bmk);
                    
                    StartParagraphs = new List<Paragraph> { p1 };
                    EndParagraphs = new List<Paragraph> { pEnd };
                }

                //Add the HTML content into the main document
                for (int parCounter = 0; parCounter <= StartParagraphs.Count - 1; parCounter++)
                {
                    Paragraph P1 = StartParagraphs[parCounter];
                    Paragraph P2 = EndParagraphs[parCounter];
                    // Records whether text stood before the placeholder; the old spacing rules use
                    // it.
                    bool hasContent = P1.Runs.Count > 0;
                    int originalC1 = 0;
                    int originalC2 = 0;
                    int expectedFinalC2 = 0;
                    CompositeNode cn = P1.ParentNode;

                    // The block count before insertion; if it is unchanged afterwards, no new
                    // blocks were added.
                    int intPos = cn.ChildNodes.Count;
                    originalC1 = P1.ChildNodes.Count;
                    originalC2 = P2.ChildNodes.Count;
                    if (!removePlaceholder && targetPlaceholder.PlaceholderType == PlaceholderType.Bookmark)
                    {
                        // A kept bookmark adds one marker to the start and end paragraphs, so the
                        // later child-count checks subtract it.
                        expectedFinalC2 = 1;
                    }

                    m_Builder.MoveTo(P1);

                    //Reinsert the bookmark back into the second paragraph
                    if (!removePlaceholder && targetPlaceholder.PlaceholderType == PlaceholderType.Bookmark)
                    {
                        m_Builder.StartBookmark(bmk.Name);
                    }

                    // The HTML is inserted using the builder's current formatting.
                    m_Builder.InsertHtml(html, true);

                    var hadHyperlinks = false;
                    // Hyperlinks from the HTML, from the start paragraph up to but not including
                    // the end paragraph, get the template's Hyperlink style.
                    for (int c = cn.ChildNodes.IndexOf(P1); c < cn.ChildNodes.IndexOf(P2); c++)
                    {
                        FormatHyperlinks((CompositeNode)cn.ChildNodes[c], ref hadHyperlinks);
                    }

                    //Find node inserted by the HTML into the document
                    if (intPos == cn.ChildNodes.Count) //There was no HTML inserted try paragraph properties should apply to the wizard answer
                    {
                        checkNode = null;
                        insertAfterNode = null;
                    }
                    else
                    {
                        checkNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P1) + 1];
                        insertAfterNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P2) - 1];

                        bool hasFirstHtmlBlockFormat = true;
                        // In the old mode, later blocks get a space before of 12 points. With text
                        // before the placeholder, the start paragraph and the first HTML block
                        // keep their spacing and the second HTML block onward get it; with no text
                        // before, every HTML block gets it. Tables are skipped.
                        for (int i = cn.ChildNodes.IndexOf(checkNode) - 1; i <= cn.ChildNodes.IndexOf(insertAfterNode); i++)
                        {
                            var node = cn.ChildNodes[i];

                            if (node.NodeType != NodeType.Table) //Skip tables as they may have a paragraph without body text as the first node
                            {
                                m_Builder.MoveTo(node);
                                var paraFormat = m_Builder.ParagraphFormat;

                                if (m_UseOldHtmlInsertFormat)
                                {
                                    //First HTML block will pick up the original Paragraph format
                                    //of the placeholder
                                    if (!hasFirstHtmlBlockFormat)
                                    {
                                        paraFormat.SpaceBefore = 12;
                                    }
                                    else if (!hasContent)
                                    {
                                        hasFirstHtmlBlockFormat = false;
                                    }
                                    else
                                    {
                                        hasContent = false;
                                    }
                                }
                            }
                        }

                        //Sometimes HTML nodes leave an empty paragraph at the end
                        //Always delete this empty paragraph.
                        if (insertAfterNode.Count == 0)
                        {
                            cn.RemoveChild(insertAfterNode);
                            if (intPos == cn.ChildNodes.Count) //There was no HTML inserted try paragraph properties should apply to the wizard answer
                            {
                                checkNode = null;
                                insertAfterNode = null;
                            }
                            else
                            {
                                checkNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P1) + 1];
                                insertAfterNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P2) - 1];
                            }
                        }
                    }

                    //No HTML nodes inserted move back to original paragraph
                    if (insertAfterNode == null)
                    {
                        // With nothing inserted the builder goes back to the start paragraph so
                        // the bookmark end lands there.
                        m_Builder.MoveTo(P1);
                    }
                    else
                    {
                        m_Builder.MoveTo(insertAfterNode);
                    }

                    //Reinsert the bookmark at end of the current placeholder (if it's a resource)
                    if (!removePlaceholder && targetPlaceholder.PlaceholderType == PlaceholderType.Bookmark)
                    {
                        m_Builder.EndBookmark(bmk.Name);
                    }

                    // Without new blocks, the next block is the end paragraph and the last one is
                    // the start paragraph, so the merge below joins them into one.
                    checkNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P1) + 1];
                    insertAfterNode = (CompositeNode)cn.ChildNodes[cn.ChildNodes.IndexOf(P2) - 1];

                    //If the HTML looks like a single paragraph we need to now take the nodes inserted and 
                    //place them back into the original paragraphs
                    if (checkNode == null)
                    {
                        // The start paragraph is only merged when its child count is unchanged
                        // apart from the bookmark marker, meaning the HTML went into separate
                        // blocks; HTML that landed inline in the start paragraph stays there.
                        if (originalC1 == P1.ChildNodes.Count - expectedFinalC2 && originalC2 == P2.ChildNodes.Count - expectedFinalC2)
                        {
                            //Single line move all one node after the original paragraph
                            for (int i = P1.ChildNodes.Count - 1; i >= 0; i += -1)
                            {
                                P2.ChildNodes.Insert(0, P1.ChildNodes[i]);
                            }

                            cn.RemoveChild(P1);
                        }
                    }
                    else
                    {
                        // The text before the placeholder is moved in front of the first inserted
                        // paragraph so it shares that line.
                        if (checkNode.NodeType == NodeType.Paragraph && originalC1 == P1.ChildNodes.Count - expectedFinalC2)
                        {
                            //Always move back in single line HTML blocks this is to handle formatting issues
                            //better otherwise single line blocks assume the start and end paragraph 
                            //may cause formatting issues
                            for (int i = P1.ChildNodes.Count - 1; i >= 0; i += -1)
                            {
                                checkNode.ChildNodes.Insert(0, P1.ChildNodes[i]);
                            }

                            cn.RemoveChild(P1);
                        }

                        // The text after the placeholder is appended to the last inserted
                        // paragraph when the end paragraph gained nothing, keeping its order with
                        // a fixed insert index.
                        if (insertAfterNode.NodeType == NodeType.Paragraph && originalC2 == P2.ChildNodes.Count)
                        {
                            int searchPos = insertAfterNode.ChildNodes.Count;
                            for (int i = P2.ChildNodes.Count - 1; i >= 0; i += -1)
                            {
                                insertAfterNode.ChildNodes.Insert(searchPos, P2.ChildNodes[i]);
                            }

                            cn.RemoveChild(P2);
                        }
                    }

                    if (insertAfterNode.PreviousSibling != null &&
                        insertAfterNode.PreviousSibling.NodeType == NodeType.Table && insertAfterNode.Count == 0)
                    {
                        // There may be a redundant empty paragraph left after an inserted table
                        cn.RemoveChild(insertAfterNode);
                    }

                    //Remove recursion possibility if {{VAR}} is inside HTML
                    if (html.IndexOf(MUSTACHE_START) > 0)
                    {
                        //New routine for replacing the content and makes sure that complex placeholders won't get substituted altogether.
                        IsolatePlaceholders(cn.Range);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Isolates any placeholders in a Range from the text surrounding them.
        /// </summary>
        private void IsolatePlaceholders(Range rangeToIsolate)
        {
            Regex regex = new Regex(MUSTACHE_PATTERN);
            var indexHelper = new ReplaceEvaluatorIsolate(
                m_Wizard.WizardSession.Troubleshooting.HasTroubleshooting);
            
            FindReplaceOptions findOptions = new FindReplaceOptions();
            // Matches are visited from the end of the range backwards, so a change the callback
            // makes at one match does not shift the positions of earlier ones.
            findOptions.Direction = FindReplaceDirection.Backward;
            findOptions.ReplacingCallback = indexHelper;

            // The callback handles each match; the troubleshooting flag is passed to it.
            rangeToIsolate.Replace(regex, "", findOptions);

            // Run needs to be complete to handle and merge multiple matches
            indexHelper.Complete();
        }

        /// <summary>
        /// Inserts an image with alt text and size at a placeholder. For a bookmark the image is
        /// placed after its end on a new paragraph or at the bookmark, and the bookmark is closed
        /// again after the image. For tags, each occurrence is replaced by the image, and the tag
        /// text is written back after it unless the placeholder is to be removed.
        /// </summary>
        protected override void AddImage(Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            if (thisPlaceholder.PlaceholderType == PlaceholderType.Bookmark)
            {
                Bookmark bmk = FindBookmark(thisPlaceholder.Name);

                if (bmk == null)
                {
                    return;
                }

                if (clearTargetPlaceholder)
                {
                    bmk.Text = "";
                }

                if (breakBefore)
                {
                    m_Builder.MoveTo(bmk.BookmarkEnd);
                    m_Builder.InsertBreak(BreakType.ParagraphBreak);
                }
                else
                {
                    // Without a break the builder moves to the bookmark and the bookmark is
                    // started again there, so it will enclose the image.
                    m_Builder.MoveToBookmark(thisPlaceholder.Name);

                    // Start the bookmark again at the insert position
                    m_Builder.StartBookmark(thisPlaceholder.Name);
                }

                Shape shp = m_Builder.InsertImage(imgBytes);
                shp.AlternativeText = altText;
                shp.Width = width;
                shp.Height = height;

                // Close the bookmark after the image
                m_Builder.EndBookmark(thisPlaceholder.Name);

                if (removePlaceholder)
                {
                    RemoveBookmark(bmk);
                }
            }
            else
            {
                //Find the tag
                TagFinder tagFinder = new TagFinder(m_DocPrimary);
                tagFinder.GetTag(thisPlaceholder.Name);

                //Check if the tag is found otherwise don't replace anything
                if (tagFinder.FoundItems.Count == 0)
                {
                    return;
                }

                //Replace each tag with the image
                foreach (var node in tagFinder.FoundItems)
                {
                    // The builder stands at the tag so the image goes where the tag was before the
                    // tag node is removed.
                    m_Builder.MoveTo(node);

                    if (breakBefore)
                    {
                        m_Builder.InsertBreak(BreakType.ParagraphBreak);
                    }

                    Shape shp = m_Builder.InsertImage(imgBytes);
                    shp.AlternativeText = altText;
                    shp.Width = width;
                    shp.Height = height;

                    node.Remove();

                    if (!removePlaceholder)
                    {
                        m_Builder.MoveTo(shp);
                        // Writing the tag name back after the image keeps the placeholder for a
                        // later value.
                        m_Builder.Write(thisPlaceholder.Name);
                    }
                }
            }
        }

        /// <summary>
        /// Fills one column of a table from a data result. The bookmark must sit in a paragraph
        /// inside a table cell; that cell's row is the template row and its index in the row is the
        /// column. The first answer of a question adds one copy of the row per extra record, and
        /// every answer then writes its record values into its column, starting at the template
        /// row.
        /// </summary>
        protected override void FillDataTable(Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
            Bookmark origBookMark = FindBookmark(thisPlaceholder.Name);

            if (origBookMark == null)
            {
                return;
            }

            AsTable origTable;
            Row origRowCopy;
            int colNo;
            try
            {
                // Attempt to find the parent of the bookmark in the template, we need to add rows of this type

                origRowCopy = (Row)origBookMark.BookmarkStart.ParentNode.ParentNode.ParentNode;
            }
            catch (Exception ex)
            {
                // Any cast or navigation error here means the bookmark is not in a table cell, and
                // the original error is kept as the inner exception.
                throw new Exception("Placeholder not in a table, repeating bookmark or repeating document", ex);
            }

            origTable = (AsTable)origRowCopy.ParentNode;
            colNo = origRowCopy.IndexOf(origBookMark.BookmarkStart.ParentNode.ParentNode);

            //Add new rows to the primary document

            if (m_GeneratedQuestions == null)
            {
                m_GeneratedQuestions = new List<Question>();
            }

            if (!m_GeneratedQuestions.Contains(thisAnswer.Question))
            {
                // The template row takes the first record, so copies are only needed from the
                // second record on.
                int firstDataRow = 1;
                int i = origTable.IndexOf(origRowCopy) + 1;

                for (int rowCounter = firstDataRow; rowCounter < dbSet.Count; rowCounter++)
                {
                    // Each copy is inserted at the same index, pushing earlier copies down; the
                    // copies are identical, so the order is irrelevant. For three records and a
                    // template row at index 1, copies end up at indexes 2 and 3.
                    origTable.Rows.Insert(i, origRowCopy.Clone(true));

                    // Copies lose their bookmarks, so the placeholder name stays unique to the
                    // template row.
                    foreach (BookmarkStart bkmToRemove in origTable.Rows[i].GetChildNodes(NodeType.BookmarkStart, true))
                    {
                        bkmToRemove.Remove();
                    }

                    foreach (BookmarkEnd bkmToRemove in origTable.Rows[i].GetChildNodes(NodeType.BookmarkEnd, true))
                    {
                        bkmToRemove.Remove();
                    }
                }
            }

            m_GeneratedQuestions.Add(thisAnswer.Question);

            int generatedRows = 0;

            //Populate the data from the dataset into the data table in the document
            for (int rowCount = origTable.IndexOf(origRowCopy); rowCount <= origTable.IndexOf(origRowCopy) + dbSet.Count - 1; rowCount++)
            {
                var value = (thisAnswer as Cybevex.QAWizard.DatasourceAnswer).OutputValue(dbSet[generatedRows], true);

                generatedRows++;

                if (value != null)
                {
                    var answerModel = (Cybevex.QAWizard.Design.DatasourceAnswer)thisAnswer.AnswerModel;

                    // Image values may be bytes or a non-numeric string, which is downloaded via
                    // GetUrlData; numeric values are skipped.
                    if (answerModel.DataConvertType == DataConvertType.Image)
                    {
                        if (value.GetType() == System.Type.GetType("System.Byte[]"))
                        {
                            // The table's position among its parent story's tables, with row and
                            // column, is how the builder is moved to the cell.
                            AddImageToTableCell(((Story)origTable.ParentNode).Tables.IndexOf(origTable), rowCount, colNo,
                                AddDataTableQuestionImage((byte[])value), 0);
                        }
                        else if (!Functions.IsNumeric(value))
                        {
                            // Download and insert image
                            AddImageToTableCell(((Story)origTable.ParentNode).Tables.IndexOf(origTable), rowCount, colNo,
                            AddDataTableQuestionImage(GetUrlData(value.ToString())), 0);
                        }
                    }
                    else
                    {
                        if (answerModel.DataConvertType == DataConvertType.Html)
                        {
                            AddRichTextToTableCell(((Story)origTable.ParentNode).Tables.IndexOf(origTable), rowCount, colNo,
                                value.ToString());
                        }
                        else
                        {
                            // Plain values are written at the start of the cell's first paragraph.
                            m_Builder.MoveTo(origTable.Rows[rowCount].Cells[colNo].FirstParagraph);
                            m_Builder.Write(value.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Inserts an image into a table cell's first paragraph. A positive sizeScale is a
        /// percentage applied to both sides, so 50 turns a 200 by 100 image into 100 by 50; zero or
        /// less keeps the natural size.
        /// </summary>
        private void AddImageToTableCell(int tableIndex, int rowIndex, int cellIndex, Image img, int sizeScale)
        {
            m_Builder.MoveToCell(tableIndex, rowIndex, cellIndex, 0);

            Shape shp = m_Builder.InsertImage(img);

            if (sizeScale > 0)
            {
                double widthScaled = shp.Width;
                double heightScaled = shp.Height;

                widthScaled *= sizeScale / 100.0;
                heightScaled *= sizeScale / 100.0;

                shp.Width = widthScaled;
                shp.Height = heightScaled;
            }
        }

        /// <summary>
        /// Inserts HTML at the start of a table cell using the builder's current formatting.
        /// </summary>
        private void AddRichTextToTableCell(int tableIndex, int rowIndex, int cellIndex, string setText)
        {
            m_Builder.MoveToCell(tableIndex, rowIndex, cellIndex, 0);
            m_Builder.InsertHtml(setText, true);
        }

        /// <summary>
        /// Adds wizard metadata as custom document properties and then sets the built-in author,
        /// company and title. The two steps have separate error handling, so a failure in the first
        /// does not prevent the second.
        /// </summary>
        private void SetMetadata()
        {
            try
            {
                foreach (var md in m_Wizard.Metadata)
                {
                    bool bFound = false;
                    for (int i = 0, loopTo = m_DocPrimary.CustomDocumentProperties.Count; i < loopTo; i++)
                    {
                        // Names are compared ignoring case, and an existing property is neither
                        // duplicated nor overwritten.
                        if (m_DocPrimary.CustomDocumentProperties[i].Name.EqualsIgnoreCase(md.ID))
                        {
                            bFound = true;
                            break;
                        }
                    }

                    // Metadata IDs starting with '#' are never written to the document.
                    if (!bFound && !md.ID.StartsWith('#'))
                        m_DocPrimary.CustomDocumentProperties.Add(md.ID.ToString(), md.Value.ToString());
                }
            }
            catch
            {
            }

            //Add metadata to the document
            try
            {
                var docProps = m_DocPrimary.BuiltInDocumentProperties;
                // Author and company come from session variables for the session's business unit;
                // the title is the project group name.
                docProps.Author = m_Wizard.WizardSession.Variables.GetValue("User Full Name",
                    m_Wizard.WizardSession.BusinessUnitGuid, null);
                docProps.Company = m_Wizard.WizardSession.Variables.GetValue("User Organisation",
                    m_Wizard.WizardSession.BusinessUnitGuid, null);
                docProps.Title = m_Wizard.WizardModel.ProjectGroupName;
                m_DocPrimary.CustomDocumentProperties.Add("Generator", "Powered by Talrarix");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Stamps and protects the document when the licence asks for it, updates fields when
        /// configured, then saves. Documents whose template has placeholders, and merge inputs, are
        /// saved once at filePath; otherwise one file is produced per configured output format,
        /// plus any extra formats requested by action custom documents for this document. Returns
        /// the produced files.
        /// </summary>
        private List<GeneratedFile> SaveDocument(WizardFragment fragment, string filePath, bool mergeDocuments, string displayName, 
            System.Guid documentGuid, bool downloadable)
        {
            var stamp = GeneratedDocumentStamp(LicenseController.GetLicense(fragment.WizardSession.BusinessUnitGuid).Type, "\r\n");

            // A non-empty stamp is placed in the primary, even-page and first-page headers of the
            // first section, and the document is made read-only.
            if (!string.IsNullOrEmpty(stamp))
            {
                if (m_Builder == null)
                {
                    m_Builder = new DocumentBuilder(m_DocPrimary);
                }
                m_Builder.MoveToDocumentStart();
                m_Builder.MoveToHeaderFooter(HeaderFooterType.HeaderPrimary);
                StampGeneratedDocument(stamp);
                m_Builder.MoveToHeaderFooter(HeaderFooterType.HeaderEven);
                StampGeneratedDocument(stamp);
                m_Builder.MoveToHeaderFooter(HeaderFooterType.HeaderFirst);
                StampGeneratedDocument(stamp);

                m_DocPrimary.Protect(ProtectionType.ReadOnly);
            }

            if (m_UpdateDocumentFields)
            {
                try
                {
                    // Fields are updated using the current thread's culture; list labels, then
                    // fields, then page layout are updated in that order, and a failure is
                    // reported rather than stopping the save.
                    m_DocPrimary.FieldOptions.FieldUpdateCultureSource =
                        FieldUpdateCultureSource.CurrentThread;

                    m_DocPrimary.UpdateListLabels();
                    m_DocPrimary.UpdateFields();
                    m_DocPrimary.UpdatePageLayout();
                }
                catch (Exception ex)
                {
                    m_Wizard.WizardSession.AddMessage(new Message(
                        $"An error occurred updating the fields of the document - {ex.Message}",
                        MessageLevel.Error));
                }
            }

            var fileNames = new List<GeneratedFile>();

            string displayValue;
            if (string.IsNullOrEmpty(displayName))
            {
                displayValue = AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, fragment, null, false);
            }
            else
            {
                displayValue = displayName;
            }

            // First throws if no document of the fragment has this GUID. A template with
            // placeholders is saved in its own format with its fourth argument true, as
            // AddOutputFormatDocument does for hidden outputs.
            if (fragment.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == documentGuid).DocumentTemplateModel.HasPlaceholders)
            {
                //Always save primary output format of doc.
                m_DocPrimary.Save(filePath);
                fileNames.Add(new GeneratedFile(displayValue, filePath, documentGuid, true, null, false, downloadable));
            }
            else if (mergeDocuments)
            {
                //Always save primary output format of doc.
                m_DocPrimary.Save(filePath);
                // A document that will be merged later is saved once in its template format; the
                // merge handles the output formats.
                fileNames.Add(new GeneratedFile(displayValue, filePath, documentGuid, false, null, false, downloadable));
            }
            else
            {
                // Every configured output format produces its own file from the same document.
                foreach (var item in DocumentFormatOutputs(documentGuid))
                {
                    AddOutputFormatDocument(item, filePath, fileNames, displayValue, documentGuid, false, downloadable);
                }

                var customOutputTypes = new List<OutputType>();

                // Custom documents of each action and all its descendants are checked for formats
                // not yet produced.
                foreach (var action in m_ActionList)
                {
                    var actionDocuments = new List<ActionDocument>(action.ActionModel.CustomDocuments);
                    AddChildActionDocuments(action, actionDocuments);

                    foreach(var customDoc in actionDocuments)
                    {
                        if (customDoc.Format != OutputType.None && customDoc.DocumentGuid == documentGuid)
                        {
                            var documentExists = false;

                            foreach(var format in DocumentFormatOutputs(documentGuid))
                            {
                                // Formats are compared by family, so a requested PDF/A counts as
                                // already produced when a PDF exists, and Docx2010 when a Docx
                                // exists.
                                if (FormatMatches(format.OutputType, customDoc.Format))
                                {
                                    documentExists = true;
                                    break;
                                }
                            }

                            if (!documentExists)
                            {
                                foreach(var format in customOutputTypes)
                                {
                                    if (FormatMatches(format, customDoc.Format))
                                    {
                                        documentExists = true;
                                        break;
                                    }
                                }
                            }

                            if (!documentExists)
                            {
                                GroupOutput outputFormat = new GroupOutput();
                                outputFormat.OutputType = customDoc.Format;
                                // Extra formats are produced hidden and not downloadable, and
                                // recorded so a second request for the same family is skipped.
                                AddOutputFormatDocument(outputFormat, filePath, fileNames, displayValue, customDoc.DocumentGuid, true, false);
                                customOutputTypes.Add(outputFormat.OutputType);
                            }
                        }
                    }
                }
            }

            return fileNames;
        }

        /// <summary>
        /// Collects custom documents of all descendant actions depth-first into the given list.
        /// </summary>
        private void AddChildActionDocuments(Cybevex.QAWizard.Action action, List<ActionDocument> customActionDocuments)
        {
            foreach (var childAction in action.Children)
            {
                if (childAction.ActionModel.CustomDocuments.Count > 0)
                {
                    customActionDocuments.AddRange(childAction.ActionModel.CustomDocuments);
                }
                AddChildActionDocuments(childAction, customActionDocuments);
            }
        }

        /// <summary>
        /// Copies the content between a placeholder's start and end markers, giving one node list
        /// per occurrence: whole table rows when the start is in a table, otherwise the top-level
        /// blocks from start to end. A broken placeholder, a missing bookmark or a missing end
        /// gives an empty result.
        /// </summary>
        protected override List<List<Node>> ExtractContent(PlaceholderReference placeholderName)
        {
            var startNodes = new List<Node>();
            var endNodes = new List<Node>();
            Bookmark bkmRepeat = null;
            var resultNodes = new List<List<Node>>();

            if (placeholderName.Type == PlaceholderType.Broken)
            {
                return resultNodes;
            }

            if (placeholderName.Type == PlaceholderType.Bookmark)
            {
                bkmRepeat = FindBookmark(placeholderName.Name);

                if (bkmRepeat == null)
                {
                    return resultNodes;
                }

                try
                {
                    // Reading the end inside try turns a bookmark without an end into an empty
                    // result.
                    BookmarkEnd checkBkmEnd = bkmRepeat.BookmarkEnd; //Search pattern below to solve the issue of non-existent End bookmarks
                }
                catch
                {
                    //If we error the end of the bookmark does not exist. For Repeating documents we search for start and end in OpenOfficeDoc handling. For MSWord this isn't an issue
                    return resultNodes;
                }
                
                // Handle repeating content work inside of layouts
                startNodes.Add(bkmRepeat.BookmarkStart.ParentNode);
                endNodes.Add(bkmRepeat.BookmarkEnd.ParentNode);
            }
            else
            {
                var content = new RangeTagFinder(m_DocPrimary);
                content.GetTags(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));

                // Tags without a matching start or end give no content.
                if (content.FoundStartItems.Count == 0 || content.FoundEndItems.Count == 0)
                {
                    return resultNodes;
                }
                
                foreach (var startNode in content.FoundStartItems)
                {
                    startNodes.Add(startNode.ParentNode);
                }
                foreach (var endNode in content.FoundEndItems)
                {
                    endNodes.Add(endNode.ParentNode);
                }
            }

            //Loop through looking for table and rows
            for (int nodeCount = 0; nodeCount <= startNodes.Count - 1; nodeCount++)
            {
                Node currentNode = startNodes[nodeCount];
                var endNode = endNodes[nodeCount];
                var newRowNodes = new List<Node>();

                // Move up to the containing row or to the top level node of the story
                while (!currentNode.ParentNode.NodeType.Equals(NodeType.Body) && !currentNode.ParentNode.NodeType.Equals(NodeType.HeaderFooter) && !currentNode.ParentNode.NodeType.Equals(NodeType.Shape) && !currentNode.NodeType.Equals(NodeType.Row))
                {
                    currentNode = currentNode.ParentNode;
                }

                if (currentNode.NodeType.Equals(NodeType.Row))
                {
                    //Table
                    Row currentRow = (Row)currentNode;
                    //Search for the row containing the end node
                    while (!endNode.NodeType.Equals(NodeType.Body) && !endNode.NodeType.Equals(NodeType.Shape) && !endNode.NodeType.Equals(NodeType.Row))
                    {
                        endNode = endNode.ParentNode;
                    }

                    //If the end is outside of the table then take the rows up to the end of the table
                    if (endNode.NodeType.Equals(NodeType.Body) || endNode.NodeType.Equals(NodeType.Shape) || currentRow.ParentTable != ((Row)endNode).ParentTable)
                    {
                        endNode = currentRow.ParentTable.LastRow;
                    } //Get around a repeating placeholder closing bookmark being in the same paragraph as the placeholder
                    else if (bkmRepeat != null && ((Row)endNode).FirstCell.FirstParagraph == bkmRepeat.BookmarkEnd.ParentNode && endNode != currentRow)
                    {
                        // A bookmark end in the first paragraph of a later row belongs to that
                        // row's start, so the copy stops at the row before it.
                        endNode = endNode.PreviousSibling;
                    }

                    // Bookmark ends that would be lost with the following row are moved back into
                    // the last copied row; with no following row, ends in the paragraph after the
                    // table are handled.
                    PreservePreviousRow(((Row)endNode).ParentTable, (Row)endNode.NextSibling);

                    for (int searchTableCounter = currentRow.ParentTable.Rows.IndexOf(currentRow); searchTableCounter <= ((Row)endNode).ParentTable.Rows.IndexOf(endNode); searchTableCounter++)
                    {
                        // Rows from the start row through the end row are cloned.
                        newRowNodes.Add(currentRow.ParentTable.Rows[searchTableCounter].Clone(true));
                    }
                    resultNodes.Add(newRowNodes);
                }
                else
                {
                    //None table
                    //Move the end node up to the top level node of the story
                    while (!endNode.ParentNode.NodeType.Equals(NodeType.Body) && !endNode.ParentNode.NodeType.Equals(NodeType.HeaderFooter) && !endNode.ParentNode.NodeType.Equals(NodeType.Shape))
                    {
                        endNode = endNode.ParentNode;
                    }

                    Node node = currentNode;
                    while (!node.Equals(endNode))
                    {
                        newRowNodes.Add(node.Clone(true));
                        // At the end of a section the walk continues from the next section's first
                        // block, and the Section itself is added to the list so InsertFragment can
                        // open a matching section.
                        if (node.NextSibling == null)
                        {
                            // Move into the next section
                            var nextSection = (Section)node.GetAncestor(NodeType.Section).NextSibling;
                            newRowNodes.Add(nextSection);
                            node = nextSection.Body.FirstChild;
                        }
                        else
                        {
                            node = node.NextSibling;
                        }
                    }

                    // The end block is cloned last, so both boundary blocks are included.
                    newRowNodes.Add(endNode.Clone(true));
                    resultNodes.Add(newRowNodes);
                }
            }

            return resultNodes;
        }

        /// <summary>
        /// Collects nodes of one type met on a depth-first walk from each start marker to its end
        /// marker. It descends into composite nodes and climbs back up when a level runs out; the
        /// check against nodeFirst.ParentNode stops it from descending again into a node it has
        /// just climbed out of. If nothing was found, the start's nearest ancestor of that type is
        /// used, for example the paragraph around a bookmark within one paragraph.
        /// </summary>
        private List<Node> ExtractNodes(PlaceholderReference placeholderName, Aspose.Words.NodeType nodeType)
        {
            List<Node> startNodes = null;
            List<Node> endNodes = null;
            List<Node> resultNodes = new List<Node>();

            if (placeholderName.Type == PlaceholderType.Bookmark)
            {
                Bookmark bkmRepeat = FindBookmark(placeholderName.Name);

                if (bkmRepeat == null)
                {
                    return resultNodes;
                }

                startNodes = new List<Node>();
                endNodes = new List<Node>();

                try
                {
                    // Reading the end inside try turns a bookmark without an end into an empty
                    // result.
                    endNodes.Add(bkmRepeat.BookmarkEnd);
                }
                catch
                {
                    //If we error the end of the bookmark does not exist. For Repeating documents we search for start and end in OpenOfficeDoc handling. For MSWord this isn't an issue
                    return resultNodes;
                }

                startNodes.Add(bkmRepeat.BookmarkStart);
            }
            else
            {
                var content = new RangeTagFinder(m_DocPrimary);
                content.GetTags(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));

                if (content.FoundStartItems.Count == 0 || content.FoundEndItems.Count == 0)
                {
                    return resultNodes;
                }
                else
                {
                    // Starts and ends are paired by index.
                    startNodes = content.FoundStartItems;
                    endNodes = content.FoundEndItems;
                }
            }

            //Loop through looking for table and rows
            for (int nodeCount = 0; nodeCount < startNodes.Count; nodeCount++)
            {
                var nodeFirst = startNodes[nodeCount];
                Node nodeCurrent = nodeFirst;
                var nodeLast = endNodes[nodeCount];

                while (nodeCurrent != nodeLast)
                {
                    if (nodeFirst.ParentNode != nodeCurrent && nodeCurrent is CompositeNode && ((CompositeNode)nodeCurrent).HasChildNodes)
                    {
                        nodeFirst = nodeCurrent;
                        nodeCurrent = ((CompositeNode)nodeCurrent).ChildNodes[0];
                    }
                    else
                    {
                        nodeFirst = nodeCurrent;

                        if (nodeCurrent.NextSibling == null)
                        {
                            nodeCurrent = nodeCurrent.ParentNode;
                        }
                        else
                        {
                            nodeCurrent = nodeCurrent.NextSibling;
                        }
                    }

                    if (nodeCurrent.NodeType == nodeType)
                    {
                        resultNodes.Add(nodeCurrent);
                    }
                }

                if (resultNodes.Count == 0)
                {
                    var node = startNodes[nodeCount].GetAncestor(nodeType);
                    if (node != null)
                    {
                        resultNodes.Add(node);
                    }
                }
            }

            return resultNodes;
        }

        /// <summary>
        /// Clears the placeholders inside a repeated area so they are not filled in the template
        /// copy later. Bookmarks are found in the extracted copies but removed by name from the
        /// primary document, and each tag name found is removed from the primary document
        /// everywhere TagFinder finds it. The repeating tag and its closing tag are kept.
        /// </summary>
        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
            List<List<Node>> contentNodeList = ExtractContent(repeatPlaceholder);

            string closingRepeatingPlaceholder =
                repeatPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);

            //Clear all the other placeholders within the repeating field so that it's not populated later
            foreach (var row in contentNodeList)
            {
                foreach (Node node in row)
                {
                    // Sections could be removed by a following question in openXml
                    if (node is Section)
                    {
                        // Section entries from ExtractContent are skipped since they are not
                        // cloned content.
                        continue;
                    }

                    //Get all bookmarks in the repeating area
                    foreach (Bookmark bmk in node.Range.Bookmarks)
                    {
                        // The repeating bookmark itself must survive, since later content is
                        // placed relative to it.
                        if (bmk.Name != repeatPlaceholder.Name) //Shouldn't happen really
                        {
                            var placeholderToClear = FindBookmark(bmk.Name);

                            //remove the bookmark
                            try
                            {
                                if (placeholderToClear != null)
                                {
                                    RemoveBookmark(placeholderToClear);
                                }
                            }
                            catch
                            { /* Catch removing a bookmark which might not exist anymore */ }
                        }
                    }

                    //Remove all placeholders that are within the bookmarks
                    var regex = new Regex(MUSTACHE_PATTERN);
                    var indexHelper = new ReplaceEvaluatorList();

                    FindReplaceOptions findOptions = new FindReplaceOptions();
                    findOptions.Direction = FindReplaceDirection.Backward;
                    findOptions.ReplacingCallback = indexHelper;

                    // The replace is only used to collect tag names through the callback.
                    node.Range.Replace(regex, "", findOptions);
                    TagFinder tagFinder = new TagFinder(m_DocPrimary);

                    foreach (var item in indexHelper.FoundItems)
                    {
                        // Exclude the repeating tag and its close
                        if (item != repeatPlaceholder.Name && item != closingRepeatingPlaceholder)
                        {
                            tagFinder.GetTag(item);

                            if (tagFinder.FoundItems.Count == 1)
                            {
                                tagFinder.FoundItems[0].Remove();
                            }
                            else
                            {
                                foreach (var tagInlist in tagFinder.FoundItems)
                                {
                                    tagInlist.Remove();
                                }
                            }

                            // The finder is reset so the next tag name starts with an empty result
                            // list.
                            tagFinder.Reset();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Maps the three Word template formats to file extensions; any other format gives an empty
        /// string.
        /// </summary>
        private string GetExtension(Cybevex.Model.TemplateFormatType formatTypeId)
        {

            switch (formatTypeId)
            {
                case Model.TemplateFormatType.WordBinary:
                    return ".doc";
                case Model.TemplateFormatType.WordDocx:
                    return ".docx";
                case Model.TemplateFormatType.WordDocm:
                    return ".docm";
            }
            return "";
        }

        /// <summary>
        /// Readies a loaded document for placeholder work: Word's _GoBack bookmark is removed and
        /// mustache tags are isolated. Errors are ignored, so a document that cannot be prepared is
        /// still used as loaded.
        /// </summary>
        private void PrepareDocument(Document doc)
        {
            try
            {
                var bmk = FindBookmark(doc, "_GoBack");

                if (bmk != null)
                {
                    RemoveBookmark(bmk);
                }

                IsolatePlaceholders(doc.Range);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Applies a named style to a placeholder's content: a character style to the runs in its
        /// range, any other style to the paragraphs. Any exception, including a style not found in
        /// the document, is reported as a warning.
        /// </summary>
        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
            Style foundStyle = m_DocPrimary.Styles[styleName];

            if (string.IsNullOrEmpty(styleName))
            {
                return;
            }

            try
            {
                List<Node> nodes;
                if (foundStyle.Type == StyleType.Character)
                {
                    nodes = ExtractNodes(placeholderName, Aspose.Words.NodeType.Run);
                }
                else
                {
                    nodes = ExtractNodes(placeholderName, Aspose.Words.NodeType.Paragraph);
                }

                foreach (var node in nodes)
                {
                    if (node is Run)
                    {
                        ((Run)node).Font.StyleName = styleName;
                    }
                    else
                    {
                        ((Paragraph)node).ParagraphFormat.StyleName = styleName;
                    }
                }
            }
            catch
            {
                var message = new Message($"Style {styleName} does not exist in the document.", MessageLevel.Warning);
                m_Wizard.WizardSession.AddMessage(message);
            }
        }

        /// <summary>
        /// Finds a bookmark by name, ignoring case, with a depth-first walk from parentNode. Table
        /// rows are visited from last to first, so inside a table the match in the lowest row is
        /// returned. Returns null when none is found.
        /// </summary>
        private Bookmark FindBookmark(CompositeNode parentNode, string name)
        {
            for (Node tempNode = parentNode.FirstChild; tempNode != null; tempNode = tempNode.NextSibling)
            {
                if (tempNode is CompositeNode)
                {
                    if (tempNode is AsTable)
                    {
                        for (Node t = ((CompositeNode)tempNode).LastChild; t != null; t = t.PreviousSibling)
                        {
                            var bmk = FindBookmark((CompositeNode)t, name);
                            if (bmk != null)
                            {
                                return bmk;
                            }
                        }
                    }
                    else
                    {
                        var bmk = FindBookmark((CompositeNode)tempNode, name);
                        if (bmk != null)
                        {
                            return bmk;
                        }
                    }
                }
                else if (tempNode is BookmarkStart)
                {
                    var tempBk = (BookmarkStart)tempNode;

                    if (tempBk.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                    {
                        return tempBk.Bookmark;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Searches the hint locations first, then the whole primary document, for a bookmark end
        /// with this name.
        /// </summary>
        private BookmarkEnd FindBookmarkEnd(string name, HintLocation hintLocations)
        {
            if (hintLocations != null)
            {
                foreach (var nodeParent in hintLocations.Locations)
                {
                    var bkmEnd = FindBookmarkEnd((CompositeNode)nodeParent, name);
                    if (bkmEnd != null)
                    {
                        return bkmEnd;
                    }
                }
            }

            return FindBookmarkEnd(m_DocPrimary, name);
        }

        /// <summary>
        /// Same walk as FindBookmark but for bookmark ends: depth-first, table rows bottom-up,
        /// case-insensitive, null when not found.
        /// </summary>
        private BookmarkEnd FindBookmarkEnd(CompositeNode parentNode, string name)
        {
            for (Node tempNode = parentNode.FirstChild; tempNode != null; tempNode = tempNode.NextSibling)
            {
                if (tempNode is CompositeNode)
                {
                    if (tempNode is AsTable)
                    {
                        for (Node t = ((CompositeNode)tempNode).LastChild; t != null; t = t.PreviousSibling)
                        {
                            var bmk = FindBookmarkEnd((CompositeNode)t, name);
                            if (bmk != null)
                            {
                                return bmk;
                            }
                        }
                    }
                    else
                    {
                        var bmk = FindBookmarkEnd((CompositeNode)tempNode, name);
                        if (bmk != null)
                        {
                            return bmk;
                        }
                    }
                }
                else if (tempNode is BookmarkEnd)
                {
                    var tempBk = (BookmarkEnd)tempNode;

                    if (tempBk.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                    {
                        return tempBk;
                    }
                }
            }

            return null;
        }
        private Bookmark FindBookmark(string name)
        {
            return FindBookmark(m_DocPrimary, name);
        }

        /// <summary>
        /// Searches hint tables first. InsertFragment adds cloned rows below the existing ones, so
        /// scanning rows bottom-up reaches the copy in the newest rows first; then the whole
        /// primary document is searched.
        /// </summary>
        private Bookmark FindBookmark(string name, HintLocation hintLocations)
        {
            if (hintLocations != null)
            {
                foreach (var node in hintLocations.Locations)
                {
                    if (node is AsTable)
                    {
                        for (Node t = ((AsTable)node).LastChild; t != null; t = t.PreviousSibling)
                        {
                            var bmk = FindBookmark((CompositeNode)t, name);
                            if (bmk != null)
                            {
                                return bmk;
                            }
                        }
                    }
                    else
                    {
                        var bmk = FindBookmark((CompositeNode)node, name);
                        if (bmk != null)
                        {
                            return bmk;
                        }
                    }
                }
            }

            return FindBookmark(m_DocPrimary, name);
        }

        /// <summary>
        /// Lists the placeholders inside extracted content: every bookmark except excludeName and
        /// every mustache tag except excludeName and closing tags. The same name found in several
        /// nodes is listed more than once.
        /// </summary>
        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<Node>> content, string excludeName)
        {
            Regex regex = new Regex(MUSTACHE_PATTERN);

            var itemsFound = new List<PlaceholderReference>();

            foreach (var innerSection in content)
            {
                foreach (Node node in innerSection)
                {
                    // Sections could be removed by a following question in openXml
                    if (node is Section)
                    {
                        continue;
                    }

                    //Get all bookmarks in the repeating area
                    foreach (Bookmark bmk in node.Range.Bookmarks)
                    {
                        //Get all bookmarks inside the clone range
                        if (bmk.Name != excludeName) //This can be repeating item placeholder (the parent of the table)
                        {
                            // Bookmarks are read from the content's ranges and recorded as
                            // bookmark placeholders.
                            itemsFound.Add(new PlaceholderReference { Name = bmk.Name, Type = PlaceholderType.Bookmark });
                        }
                    }
                    //Find all tags inside the node
                    var indexHelper = new ReplaceEvaluatorList();

                    FindReplaceOptions findOptions = new FindReplaceOptions();
                    findOptions.Direction = FindReplaceDirection.Backward;
                    findOptions.ReplacingCallback = indexHelper;

                    node.Range.Replace(regex, "", findOptions);

                    foreach (var item in indexHelper.FoundItems)
                    {
                        // Closing tags start with the range-end marker and are left out, so each
                        // range appears once through its opening tag.
                        if (item != excludeName && !item.StartsWith(MUSTACHE_RANGEEND, StringComparison.Ordinal))
                        {
                            itemsFound.Add(new PlaceholderReference { Name = item, Type = PlaceholderType.Mustache });
                        }
                    }
                }
            }

            return itemsFound;
        }

        /// <summary>
        /// Saves the primary document in one output format next to filePath, swapping only the
        /// extension (x.docx becomes x.pdf), and records the file. A locked output makes the
        /// document read-only, and that protection stays on the document for any formats saved
        /// after it. HTML produces no file.
        /// </summary>
        private void AddOutputFormatDocument(GroupOutput outputFormat, string filePath, List<GeneratedFile> fileNames, string fileDisplayName, System.Guid documentGuid, bool hidden, bool downloadable)
        {
            switch (outputFormat.OutputType)
            {
                case OutputType.Doc:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "doc"), SaveFormat.Doc);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "doc"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Pdf:
                case OutputType.PdfA:
                    PdfSaveOptions pOptions = new PdfSaveOptions();
                    if (outputFormat.Lock)
                    {
                        // A locked PDF is encrypted with an empty user password and a random owner
                        // password, so it opens without a password but only printing is permitted.
                        PdfEncryptionDetails encrDetails = new PdfEncryptionDetails(String.Empty, Guid.NewGuid().ToString(), PdfEncryptionAlgorithm.RC4_128);
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);

                        //Ensure the doc is not editable or extractable but is viewable and printable
                        encrDetails.Permissions = PdfPermissions.Printing;
                        pOptions.EncryptionDetails = encrDetails;

                    }
                    if (outputFormat.OutputType == OutputType.PdfA)
                    {
                        // PDF/A output uses the PDF/A-1b level.
                        pOptions.Compliance = PdfCompliance.PdfA1b;
                    }
                    if (outputFormat.CreateOutline)
                    {
                        // With an outline, headings up to level 3 appear as PDF bookmarks, all
                        // collapsed.
                        pOptions.OutlineOptions.HeadingsOutlineLevels = 3;
                        pOptions.OutlineOptions.ExpandedOutlineLevels = 0;
                    }
                    // Custom properties go into the PDF metadata, font embedding follows the
                    // output setting, and the document structure is exported.
                    pOptions.CustomPropertiesExport = PdfCustomPropertiesExport.Metadata;
                    pOptions.EmbedFullFonts = outputFormat.EmbedFullFonts;
                    pOptions.ExportDocumentStructure = true;

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "pdf"), pOptions);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "pdf"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Docx:
                case OutputType.Docx2010:
                    OoxmlSaveOptions oOptions = new OoxmlSaveOptions();
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    // Docx2010 uses the ISO 29500 transitional level, plain Docx the ECMA-376
                    // level.
                    if (outputFormat.OutputType == OutputType.Docx2010)
                    {
                        oOptions.Compliance = OoxmlCompliance.Iso29500_2008_Transitional;
                    }
                    else
                    {
                        oOptions.Compliance = OoxmlCompliance.Ecma376_2006;
                    }

                    //Detect macros and save as docm
                    if (m_DocPrimary.HasMacros)
                    {
                        oOptions.SaveFormat = SaveFormat.Docm;
                        m_DocPrimary.Save(Path.ChangeExtension(filePath, "docm"), oOptions);
                        fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "docm"), documentGuid, hidden, null, false, downloadable));
                    }
                    else
                    {
                        oOptions.SaveFormat = SaveFormat.Docx;
                        m_DocPrimary.Save(Path.ChangeExtension(filePath, "docx"), oOptions);
                        fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "docx"), documentGuid, hidden, null, false, downloadable));
                    }
                    break;
                case OutputType.Rtf:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "rtf"), SaveFormat.Rtf);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath,"rtf"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Odt:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "odt"), SaveFormat.Odt);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "odt"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Xps:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "xps"), SaveFormat.Xps);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xps"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Mht:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "mht"), SaveFormat.Mhtml);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "mht"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Ps:
                    if (outputFormat.Lock)
                    {
                        m_DocPrimary.Protect(ProtectionType.ReadOnly);
                    }

                    m_DocPrimary.Save(Path.ChangeExtension(filePath, "ps"), SaveFormat.Ps);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "ps"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Html:
                    break;
            }
        }

        /// <summary>
        /// Treats Docx and Docx2010 as one format, and Pdf and PdfA as one; other formats must be
        /// equal.
        /// </summary>
        private bool FormatMatches(OutputType formatOne, OutputType formatTwo)
        {
            if (formatOne == OutputType.Docx || formatOne == OutputType.Docx2010)
            {
                return formatTwo == OutputType.Docx || formatTwo == OutputType.Docx2010;
            }

            if (formatOne == OutputType.Pdf || formatOne == OutputType.PdfA)
            {
                return formatTwo == OutputType.Pdf || formatTwo == OutputType.PdfA;
            }

            return formatOne == formatTwo;
        }

        /// <summary>
        /// Gives the shown text of every HYPERLINK field in the block the template's Hyperlink
        /// character style, so links that came in with inserted HTML look like the template's own.
        /// hadHyperlinks is set once a link is met. Without such a style the links stay as they are.
        /// </summary>
        private void FormatHyperlinks(CompositeNode block, ref bool hadHyperlinks)
        {
            // Only paragraph children are examined, so runs inside nested inline containers are
            // not restyled.
            bool hasStyle = m_DocPrimary.Styles["Hyperlink"] != null;
            foreach (Paragraph paragraph in block.GetChildNodes(NodeType.Paragraph, true))
            {
                // 0: outside a field, 1: in a field code, 2: in a hyperlink's shown text.
                int state = 0;
                bool isLink = false;
                foreach (Node node in paragraph.ChildNodes)
                {
                    if (node.NodeType == NodeType.FieldStart)
                    {
                        state = 1;
                        isLink = false;
                    }
                    else if (node.NodeType == NodeType.FieldSeparator)
                    {
                        // At the separator the shown text begins; it counts as a link only if the
                        // field code started with HYPERLINK.
                        state = isLink ? 2 : 0;
                        hadHyperlinks |= isLink;
                    }
                    else if (node.NodeType == NodeType.FieldEnd)
                    {
                        state = 0;
                    }
                    else if (node is Run run)
                    {
                        // Leading spaces are trimmed because field codes usually start with a
                        // space.
                        if (state == 1 && run.Text.TrimStart().StartsWith("HYPERLINK", StringComparison.OrdinalIgnoreCase))
                        {
                            isLink = true;
                        }
                        else if (state == 2 && hasStyle)
                        {
                            run.Font.StyleName = "Hyperlink";
                        }
                    }
                }
            }
        }

        protected override double MaxAllowedImageHeightPoints => 1583;

        protected override double MaxAllowedImageWidthPoints => 1583;

        /// <summary>
        /// Reads the AppSettings:UseOldFormatForHtmlInsert setting; a missing or empty value gives
        /// false. The field initializer calls it for each new instance, so the service locator must
        /// be set up before the class is constructed.
        /// </summary>
        private static bool DetermineFormatForHtmlInsert()
        {
            var configValue = ServiceLocator.Current.GetInstance<IConfigurationRoot>()["AppSettings:UseOldFormatForHtmlInsert"];
            return !string.IsNullOrEmpty(configValue) && GeneralFunctions.ToBool(configValue);
        }

        /// <summary>
        /// Inserts the licence stamp at the builder's position as a right-aligned 300 by 60 point
        /// text box with a white fill and red 10 point Times New Roman text. The largest z-order
        /// keeps it in front of other shapes.
        /// </summary>
        private void StampGeneratedDocument(string stamp)
        {
            var watermark = new Shape(m_DocPrimary, ShapeType.TextBox)
            {
                HorizontalAlignment = HorizontalAlignment.Right,
                Width = 300,
                Height = 60,
                FillColor = Color.White
            };

            var para = new Paragraph(m_DocPrimary);
            
            var run = new Run(m_DocPrimary, stamp);
            run.Font.Name = "Times New Roman";
            run.Font.Size = 10;
            run.Font.Color = Color.Red;
            para.AppendChild(run);
            watermark.ZOrder = Int32.MaxValue;
            watermark.AppendChild(para);
            m_Builder.InsertNode(watermark);
        }
    }
}
