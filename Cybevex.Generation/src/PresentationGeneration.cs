/*
 * Fills a presentation template with answers. The template deck is loaded into m_PptPrimary,
 * mustache-style text markers and named-slide markers are rewritten in place, document properties
 * and an optional stamp are added, and the deck is saved in the output formats requested for the
 * template. GenerateFilesInternalAsync runs a fixed order of load, parse, then save;
 * MergeFilesInternal can later swap in a deck that joins the slides of several saved files. The
 * protected overrides are the presentation operations the base generator can call, and they share
 * the one working deck m_PptPrimary. AddImage, SetHTML, ReplaceText, ExtractContent and
 * RemovePlaceholderContents first call IsolatePortions, which splits text runs so that a marker
 * starts a run of its own and its text is gathered into that run.
 */
using Aspose.Slides;
using Aspose.Slides.Charts;
using Aspose.Slides.Export;
using Aspose.Slides.SlideShow;
using Aspose.Slides.Util;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml.Linq;
using Talrarix.XmlHandling;
using Cybevex.Common.Extensions;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    /// <summary>
    /// Generator for presentation templates whose content nodes are PresentationContentNode values.
    /// Depending on NodeType, a node holds one of three things: a cloned paragraph with its frame,
    /// a table row with its table, or a cloned slide. One instance edits one deck at a time, held
    /// in m_PptPrimary.
    /// </summary>
    internal class PresentationGeneration : GenerationBase<PresentationContentNode>
    {
        /// <summary>
        /// The working deck. CreateDocumentAsync sets it from the template, and MergeFilesInternal
        /// disposes it and swaps in the merged deck. The placeholder operations read and edit it,
        /// and Dispose releases it. If loading the template fails it keeps its earlier value, which
        /// is null on a fresh instance.
        /// </summary>
        private IPresentation m_PptPrimary;
        /// <summary>
        /// Lazy match from a double opening brace to the nearest double closing brace, so "{{a}}
        /// and {{b}}" yields the two matches "{{a}}" and "{{b}}" rather than one span. Without
        /// RegexOptions.Singleline the dot stops at a newline, so a marker broken over two lines is
        /// not matched. Used to list the markers inside extracted content.
        /// </summary>
        private Regex m_MustacheRegex = new Regex(@"\{\{.*?\}\}", RegexOptions.Compiled);

        /// <summary>
        /// Produces the files for one template under a temporary path named by a new GUID. The
        /// steps must run in this order because ParsePlaceholdersAsync and SaveDocument both work
        /// on the deck that CreateDocumentAsync puts into m_PptPrimary. An empty display name is
        /// passed so that SaveDocument evaluates m_DisplayName itself.
        /// </summary>
        protected override async Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            // For a PowerPointPptx template the path ends in ".pptx". For any other format type
            // GetExtension gives an empty string, and the path has no extension until
            // AddOutputFormatDocument changes it for each output.
            string filename = GeneralFunctions.GetTempFolder() + Guid.NewGuid().ToString() +
                    GetExtension(doc.DocumentTemplateModel.FormatType);

            await CreateDocumentAsync(m_Wizard, doc.DocumentTemplateModel.DocumentGuid);

            await ParsePlaceholdersAsync();

            return SaveDocument(m_Wizard, filename, mergeDocuments, "", doc.DocumentTemplateModel.DocumentGuid, downloadable);
        }

        /// <summary>
        /// Combines several saved presentations into one file. The first file is opened as the base
        /// deck and every slide of each later file is appended with AddClone in list order, so
        /// files A, B and C give A's slides, then B's, then C's. Each later file is deleted once
        /// its slides are copied. The first file's path and display name are reused, and its
        /// content is overwritten by the save. The list must not be empty because index 0 is read
        /// unconditionally.
        /// </summary>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment,
            List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            string filename = saveFileNames[0].FileName;
            string displayname = saveFileNames[0].DisplayName;
            IPresentation newPres = new Presentation(filename);

            try
            {
                for (int counter = 1; counter < saveFileNames.Count; counter++)
                {
                    // The extra deck only has to live while its slides are cloned into newPres, so
                    // it is disposed at the end of each pass.
                    using (Presentation extraPres = new Presentation(saveFileNames[counter].FileName))
                    {
                        foreach (ISlide slide in extraPres.Slides)
                        {
                            newPres.Slides.AddClone(slide);
                        }
                    }

                    // A file that cannot be deleted stays on disk and the merge goes on with the
                    // next one.
                    try
                    {
                        File.Delete(saveFileNames[counter].FileName);
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                // The error is recorded in the session for the user and then rethrown, so the
                // caller still sees the merge fail.
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred merging the presentation: " + ex.Message, MessageLevel.Error));
                throw;
            }

            // The merged deck must become the working deck before saving, because SaveDocument
            // stamps, protects and writes whatever m_PptPrimary holds.
            m_PptPrimary?.Dispose();
            m_PptPrimary = newPres;

            // mergeDocuments is false here, so unless the template has placeholders the merged
            // deck is written in each requested output format rather than only as pptx.
            return SaveDocument(fragment, filename, false, displayname, fileGuid, downloadable);
        }

        /// <summary>
        /// Loads the template through the IProjectBinaryStore from the service locator, keyed by
        /// project, document and wizard version, and casts the result to IPresentation. Any
        /// failure, including a cast failure for an object that is not a presentation, is only
        /// reported as an error message and not rethrown. In that case m_PptPrimary keeps its
        /// earlier value.
        /// </summary>
        private async Task CreateDocumentAsync(WizardFragment fragment, Guid documentGuid)
        {
            try
            {
                var binaryStore = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                var template = await binaryStore.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid, fragment.WizardModel.Version);
                m_PptPrimary = (IPresentation)template;
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred loading a PowerPoint template: " + ex.Message, MessageLevel.Error));
            }
        }

        private async Task ParsePlaceholdersAsync()
        {
            await ParseRootAsync();
            SetMetadata();
            RemoveUsedPlaceholders();
        }

        /// <summary>
        /// Writes the working deck and returns the files made. A non-empty licence stamp is drawn
        /// on every slide, and the deck is then write-protected with a fresh GUID as password that
        /// this class does not keep. Three cases follow. A template with placeholders is saved as
        /// pptx only, passing true in the position AddOutputFormatDocument fills from its hidden
        /// flag. A save for merging is saved as pptx only with false there. Otherwise every
        /// requested format is written, followed by custom documents that actions request for this
        /// template.
        /// </summary>
        private List<GeneratedFile> SaveDocument(WizardFragment fragment, string filePath, bool mergeDocuments, string displayName, Guid documentGuid, bool downloadable)
        {
            // The stamp depends on the licence type of the session's business unit and uses "\r\n"
            // between its lines. An empty result means no stamp and no protection.
            string stamp = GeneratedDocumentStamp(LicenseController.GetLicense(fragment.WizardSession.BusinessUnitGuid).Type, "\r\n");
            if (!string.IsNullOrEmpty(stamp))
            {
                StampGeneratedDocument(stamp);
                m_PptPrimary.ProtectionManager.SetWriteProtection(Guid.NewGuid().ToString());
            }

            var outputFileNames = new List<GeneratedFile>();
            string fileDisplayName;
            if (string.IsNullOrEmpty(displayName))
            {
                // With no name given, the display name comes from evaluating m_DisplayName against
                // the fragment's answers. MergeFilesInternal passes the first file's name instead,
                // so merged output keeps that name.
                fileDisplayName = AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, fragment, null, false);
            }
            else
            {
                fileDisplayName = displayName;
            }

            // First throws if the fragment has no document with this GUID, so documentGuid must
            // belong to one of fragment.Documents.
            if (fragment.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == documentGuid).DocumentTemplateModel.HasPlaceholders)
            {
                m_PptPrimary.Save(filePath, SaveFormat.Pptx);
                outputFileNames.Add(new GeneratedFile(fileDisplayName, filePath, documentGuid, true, null, false, downloadable));
            }
            else if (mergeDocuments)
            {
                m_PptPrimary.Save(filePath, SaveFormat.Pptx);
                outputFileNames.Add(new GeneratedFile(fileDisplayName, filePath, documentGuid, false, null, false, downloadable));
            }
            else
            {
                foreach (var outputFormat in DocumentFormatOutputs(documentGuid))
                {
                    AddOutputFormatDocument(outputFormat, filePath, outputFileNames, fileDisplayName, documentGuid, false, downloadable); // Create in requested document formats
                }

                // Each action's custom document bound to this template with a format other than
                // None is also written, marked hidden and not downloadable, unless a format the
                // template already produced matches it. The check uses FormatMatches, so PDF and
                // PDF/A count as the same: with PresPdf requested, an action asking for PresPdfA
                // gets no extra file.
                foreach (var action in m_ActionList)
                {
                    // Custom document actions must always be rendered
                    foreach (var doc in action.ActionModel.CustomDocuments)
                    {
                        if (doc.Format != OutputType.None && doc.DocumentGuid == documentGuid)
                        {
                            bool matchFound = false;
                            foreach (var outputFormat in DocumentFormatOutputs(documentGuid))
                            {
                                //Don't generate duplicate output if action document format matches the template
                                if (FormatMatches(outputFormat.OutputType, doc.Format))
                                {
                                    matchFound = true;
                                    break;
                                }
                            }

                            if (!matchFound)
                            {
                                GroupOutput outputFormat = new GroupOutput();
                                outputFormat.OutputType = doc.Format;
                                // The custom document goes through the same base path, so its file
                                // takes the extension of its own format.
                                AddOutputFormatDocument(outputFormat, filePath, outputFileNames, fileDisplayName, doc.DocumentGuid, true, false);

                            }
                        }
                    }
                }
            }

            return outputFileNames;
        }

        /// <summary>
        /// Only PowerPointPptx maps to ".pptx"; every other type gets "". The outputs still get an
        /// extension because Path.ChangeExtension adds one, so a path ending in abc becomes
        /// abc.pdf.
        /// </summary>
        private string GetExtension(TemplateFormatType formatTypeId)
        {
            if (formatTypeId == TemplateFormatType.PowerPointPptx)
                return ".pptx";
            else
                return "";
        }

        /// <summary>
        /// Copies the wizard metadata into custom document properties, skipping items whose ID
        /// already exists as a property or starts with '#'. It then sets author and company from
        /// the current user's address book entry, the title from the project group name, and a
        /// Generator property. The inner catch ends the metadata loop at the first failing item but
        /// still lets the standard properties be written. The outer catch drops any failure there,
        /// such as the address lookup throwing.
        /// </summary>
        private void SetMetadata()
        {
            try
            {
                try
                {
                    foreach (var metaItem in m_Wizard.Metadata)
                    {
                        if (!m_PptPrimary.DocumentProperties.ContainsCustomProperty(metaItem.ID) && !metaItem.ID.StartsWith('#'))
                        {
                            object metaValue = metaItem.Value;
                            // An Int64 such as 5 becomes the int 5, but one outside the int range
                            // makes Convert.ToInt32 throw OverflowException, which ends the loop.
                            // Values of type bool, int and DateTime stay as they are, and anything
                            // else is stored as its ToString text, so a null value throws here and
                            // also ends the loop.
                            if (metaValue is Int64)
                                metaValue = Convert.ToInt32(metaValue);
                            else if (!(metaValue is bool || metaValue is int || metaValue is DateTime))
                                metaValue = metaValue.ToString();

                            m_PptPrimary.DocumentProperties[metaItem.ID] = metaValue;
                        }
                    }
                }
                catch
                {
                }

                AddressBookItem userAddress = AddressController.GetUserAddress(m_Wizard.WizardSession.UserID);

                IDocumentProperties docProps = m_PptPrimary.DocumentProperties;
                docProps.Author = userAddress.FullName;
                docProps.Company = userAddress.Organisation;
                docProps.Title = m_Wizard.WizardModel.ProjectGroupName;
                // This runs after the metadata loop, so a metadata item with the ID Generator is
                // overwritten by this fixed text.
                m_PptPrimary.DocumentProperties["Generator"] = "Powered by Talrarix";
            }
            catch { }
        }

        /// <summary>
        /// Only mustache markers can take an image; other placeholder types are ignored. For each
        /// text frame holding the marker, the owning auto shape is found and the bytes are added to
        /// the deck's images. A borderless picture frame with the alt text is placed at the shape's
        /// position, and the shape is removed, so any other text in it disappears too. Frames in
        /// table cells or inside group shapes have no shape found and are skipped.
        /// </summary>
        protected override void AddImage(Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            if (thisPlaceholder.PlaceholderType == PlaceholderType.Mustache)
            {
                List<ITextFrame> frames = IsolatePortions(thisPlaceholder.Name);
                if (frames.Count() == 0)
                {
                    return;
                }

                foreach (TextFrame frame in frames)
                {
                    IShape shape = FindShapeFromTextFrame(frame);
                    if (shape != null)
                    {
                        IPPImage image = m_PptPrimary.Images.AddImage(new MemoryStream(imgBytes));

                        // Width and height come from the caller, not from the replaced shape; only
                        // the shape's X and Y are reused.
                        var pic = shape.Slide.Shapes.AddPictureFrame(Aspose.Slides.ShapeType.Rectangle, shape.X, shape.Y, (float)width, (float)height, image);
                        pic.AlternativeText = altText;
                        pic.LineFormat.FillFormat.FillType = FillType.NoFill;

                        shape.Slide.Shapes.Remove(shape);
                    }
                }
            }
        }

        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
        }

        protected override void FillDataTable(Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
        }

        /// <summary>
        /// The deck is left unchanged and the user only gets a warning in the session messages.
        /// </summary>
        protected override void InsertDocumentFragmentBinary(Placeholder target, Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            m_Wizard.WizardSession.AddMessage(new Message("Adding a document fragment to a presentation is not supported", MessageLevel.Warning));
        }

        /// <summary>
        /// Deletes, in every text frame of the deck, each paragraph whose text contains the name
        /// anywhere, not only as its whole text. The loop runs from the last paragraph down so
        /// RemoveAt never shifts an index still to be visited. With paragraphs 0 to 3 where 1 and 3
        /// match, 3 is removed first and 1 is still at index 1.
        /// </summary>
        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
            foreach (var frame in SlideUtil.GetAllTextFrames(m_PptPrimary, false))
            {
                for (int counter = frame.Paragraphs.Count - 1; counter >= 0; counter += -1)
                {
                    Paragraph paragraph = frame.Paragraphs[counter] as Paragraph;
                    if (paragraph.Text.Contains(placeholderName.Name))
                    {
                        frame.Paragraphs.RemoveAt(counter);
                    }
                }
            }
        }

        /// <summary>
        /// Text markers are blanked, and for a range the matching closing marker is blanked too. A
        /// Slide placeholder only loses its name, so it stays in the deck but can no longer be found by
        /// GetSlide.
        /// </summary>
        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
            // Any exception during removal is swallowed, and the deck keeps whatever changes were
            // made before it.
            try
            {
                if (placeholderName.Type == PlaceholderType.Mustache)
                {
                    ReplaceText(placeholderName.Name, "");
                    // String.Replace swaps every occurrence of MUSTACHE_RANGESTART in the name,
                    // and the result is the name of the closing marker, which is blanked as well.
                    if (placeholderName.Name.StartsWith(MUSTACHE_RANGESTART))
                    {
                        ReplaceText(placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND), "");
                    }
                }
                else if(placeholderName.Type == PlaceholderType.Slide)
                {
                    ISlide slide = GetSlide(placeholderName.Name);
                    if (slide != null)
                        slide.Name = "";
                }
            }
            catch { }
        }

        /// <summary>
        /// For Mustache placeholders this removes the content between the opening marker and the
        /// matching closing marker, found by swapping MUSTACHE_RANGESTART for MUSTACHE_RANGEEND.
        /// For Slide placeholders it removes the slide with that name. Failures are ignored.
        /// </summary>
        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            try
            {
                List<ITextFrame> frames = null;
                // Name of the closing marker. For a name without MUSTACHE_RANGESTART it equals the
                // name itself.
                string paraClose = placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);

                // State carried across the backward walk. replaceFragment is true while runs lie
                // between the closing and opening markers. bulletJoint records that the range
                // spans more than one paragraph, so the paragraph after the opening one must be
                // joined to it. closeEndParagraph records that the closing paragraph was emptied
                // and deleted, leaving nothing to join.
                bool replaceFragment = false;
                bool isClosing = false;
                bool isOpening = false;
                bool bulletJoint = false;
                bool closeEndParagraph = false;

                if (placeholderName.Type == PlaceholderType.Mustache)
                {
                    frames = IsolatePortions(placeholderName.Name);
                    if (frames.Count() == 0)
                    {
                        return;
                    }

                    // The closing marker is isolated too, so that it also sits in a run of its own
                    // and the exact run comparison below can find it; the returned frame list is
                    // not needed.
                    IsolatePortions(paraClose);

                    for (int frameCounter = 0; frameCounter <= frames.Count - 1; frameCounter++)
                    {
                        // With removeContainingParagraph, every paragraph containing the opening
                        // marker is deleted across the deck instead of walking the range.
                        // Paragraphs that hold only the closing marker are not touched by this
                        // branch.
                        if (removeContainingParagraph)
                        {
                            RemoveParagraph(placeholderName);
                            continue;
                        }

                        var frame = frames[frameCounter];
                        closeEndParagraph = false;
                        // Paragraphs and runs are walked from the end, so the closing marker is
                        // met before the opening one and removals never shift an index still to be
                        // visited. Example: paragraphs [intro, OPEN, x], [y] and [z, CLOSE, tail].
                        // In the last, CLOSE and z go and tail stays, and [y] is emptied and
                        // deleted. In the first, x and OPEN go, then the runs of the following
                        // paragraph, now [tail], move into it, giving one paragraph "intro tail".
                        for (int paraCounter = frame.Paragraphs.Count - 1; paraCounter >= 0; paraCounter += -1)
                        {
                            IParagraph paragraph = frame.Paragraphs[paraCounter];
                            isClosing = false;
                            isOpening = false;

                            // Reaching an earlier paragraph while still inside the range means the
                            // range crosses paragraphs. This is not recorded when the closing
                            // paragraph was deleted as empty, since nothing of it is left to join.
                            // Once set, the flag stays set through middle paragraphs until the
                            // opening marker uses it.
                            if (!closeEndParagraph && replaceFragment)
                            {
                                bulletJoint = true;
                            }

                            for (int runCounter = paragraph.Portions.Count - 1; runCounter >= 0; runCounter += -1)
                            {
                                if (paragraph.Portions[runCounter].Text == paraClose)
                                {
                                    isClosing = true;
                                    replaceFragment = true;
                                }
                                else if (paragraph.Portions[runCounter].Text == placeholderName.Name)
                                {
                                    isOpening = true;
                                }

                                // Every run from the closing marker back to and including the
                                // opening marker is removed.
                                if (replaceFragment)
                                {
                                    paragraph.Portions.RemoveAt(runCounter);
                                    if (isOpening)
                                    {
                                        replaceFragment = false;

                                        // A range inside a single paragraph needs no join, because
                                        // the runs before the opening marker and after the closing
                                        // one are already in the same paragraph.
                                        if (!bulletJoint)
                                        {
                                            break;
                                        }
                                        bulletJoint = false;

                                        // The paragraph at paraCounter + 1 is what remains of the
                                        // closing paragraph, since emptied middle paragraphs were
                                        // already deleted. Its runs are moved in order onto the
                                        // end of this paragraph, and the emptied paragraph is then
                                        // deleted.
                                        while (frame.Paragraphs[paraCounter + 1].Portions.Count > 0)
                                        {
                                            var portion = frame.Paragraphs[paraCounter + 1].Portions[0];
                                            frame.Paragraphs[paraCounter + 1].Portions.Remove(portion);
                                            paragraph.Portions.Add(portion);
                                        }
                                        frame.Paragraphs.RemoveAt(paraCounter + 1);
                                        break;
                                    }
                                }
                            }

                            // A paragraph left without runs is deleted. If it held the closing
                            // marker, closeEndParagraph stops a later join with it.
                            if (paragraph.Portions.Count == 0)
                            {
                                frame.Paragraphs.RemoveAt(paraCounter);
                                if (isClosing)
                                {
                                    closeEndParagraph = true;
                                }
                            }
                        }
                    }
                }
                else if (placeholderName.Type == PlaceholderType.Slide)
                {
                    var slide = GetSlide(placeholderName.Name);
                    if (slide != null)
                        m_PptPrimary.Slides.Remove(slide);
                }
            }
            catch { }
        }

        /// <summary>
        /// Dispatches by placeholder kind. A range start marker has its whole range removed through
        /// the reference overload, a plain mustache marker only has its text blanked, and a slide
        /// placeholder has its slide removed.
        /// </summary>
        protected override void RemovePlaceholderContents(Placeholder placeholder)
        {
            if (placeholder.PlaceholderType == PlaceholderType.Mustache)
            {
                //Handle fragment type placeholders where the text is in {{a}} and {{/a}} formats
                if (placeholder.Name.StartsWith(MUSTACHE_RANGESTART))
                {
                    RemovePlaceholderContents(placeholder.Reference, false);
                }
                else
                {
                    ReplaceText(placeholder.Name, "");
                }
            }
            else if(placeholder.PlaceholderType == PlaceholderType.Slide)
            {
                RemovePlaceholderContents(placeholder.Reference, false);
            }
        }

        /// <summary>
        /// Replaces a marker with rich text converted from HTML. Aspose.Slides first parses the
        /// HTML into paragraphs of a rectangle on a throwaway deck. Then every paragraph of each
        /// frame holding the marker is rebuilt run by run: the marker's run is replaced by the
        /// parsed runs, and other runs are put back in place. Each parsed paragraph after the first
        /// becomes a new paragraph in the target frame.
        /// </summary>
        protected override void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            // The check ignores case and needs both tags, so a fragment such as "<b>x</b>" becomes
            // "<!DOCTYPE HTML><html><body><b>x</b></body></html>".
            if (!html.ContainsIgnoreCase("<body>") || !html.ContainsIgnoreCase("</body>"))
            {
                // Aspose.Slides HTML decoding requires a HTML element and body to be decoded properly
                string bodyPrepend = "<!DOCTYPE HTML><html><body>";
                string bodyAppend = "</body></html>";
                html = bodyPrepend + html + bodyAppend;
            }

            // The throwaway deck is disposed when the block ends. The runs taken from it are built
            // with new Portion before that.
            using (IPresentation tempPpt = new Presentation())
            {
                ISlide tempSlide = tempPpt.Slides[0];
                var shape = tempSlide.Shapes.AddAutoShape(Aspose.Slides.ShapeType.Rectangle, 10, 10, tempPpt.SlideSize.Size.Width - 20, tempPpt.SlideSize.Size.Height - 10);
                shape.FillFormat.FillType = FillType.NoFill;
                shape.AddTextFrame("");
                shape.TextFrame.Paragraphs.Clear();
                shape.TextFrame.Paragraphs.AddFromHtml(html);

                // IsolatePortions runs first so that the marker starts a run of its own; the run
                // that contains it is then replaced whole.
                foreach (TextFrame frame in IsolatePortions(targetPlaceholder.Name))
                {
                    // paraCounter tracks the position in the live frame, which grows as paragraphs
                    // are inserted. Example: frame [P0 holding the marker, P1] and HTML with three
                    // paragraphs. P0 takes the first parsed paragraph, and new paragraphs are
                    // inserted at 1 and 2. Runs that followed the marker in P0 go into the one at
                    // 2, and paraCounter reaches 3, which is where P1 now is.
                    int paraCounter = 0;

                    List<IParagraph> paragraphs = new List<IParagraph>();
                    foreach (var paragraph in frame.Paragraphs)
                    {
                        paragraphs.Add(paragraph);
                    }

                    foreach (var paragraph in paragraphs)
                    {
                        int runCounter = 0;

                        // Select and copy portions into a list to avoid EnumerationChange exception when removing them from collection during loop
                        List<IPortion> portions = new List<IPortion>();
                        foreach (var portion in paragraph.Portions)
                        {
                            portions.Add(portion);
                        }

                        // At this point frame.Paragraphs[paraCounter] is the snapshotted paragraph
                        // itself, so clearing it and reinserting runs rebuilds it in order.
                        frame.Paragraphs[paraCounter].Portions.Clear();
                        foreach (Portion portion in portions)
                        {
                            if (portion.Text.Contains(targetPlaceholder.Name))
                            {
                                for (int htmlParaCounter = 0; htmlParaCounter < shape.TextFrame.Paragraphs.Count; htmlParaCounter++)
                                {
                                    // Add a new paragraph onto target to create a new line when there are multiple paragraphs in HTML
                                    if (htmlParaCounter > 0)
                                    {
                                        // New paragraphs copy only the space before and after from
                                        // the paragraph that held the marker. runCounter restarts
                                        // because inserts now go into the new paragraph.
                                        paraCounter++;
                                        var newPara = new Paragraph();
                                        newPara.ParagraphFormat.SpaceAfter = paragraph.ParagraphFormat.SpaceAfter;
                                        newPara.ParagraphFormat.SpaceBefore = paragraph.ParagraphFormat.SpaceBefore;

                                        frame.Paragraphs.Insert(paraCounter, newPara);
                                        runCounter = 0;
                                    }

                                    // Copy bullet settings from HTML to new paragraph
                                    var htmlBullet = shape.TextFrame.Paragraphs[htmlParaCounter].ParagraphFormat.Bullet;
                                    var frameBullet = frame.Paragraphs[paraCounter].ParagraphFormat.Bullet;

                                    // Bullets are copied only when the parsed paragraph has one,
                                    // so a plain HTML paragraph keeps whatever bullet settings the
                                    // target paragraph already has.
                                    if (htmlBullet.Type != BulletType.None && htmlBullet.Type != BulletType.NotDefined)
                                    {
                                        frameBullet.Char = htmlBullet.Char;
                                        frameBullet.Height = htmlBullet.Height;
                                        frameBullet.IsBulletHardColor = htmlBullet.IsBulletHardColor;
                                        frameBullet.IsBulletHardFont = htmlBullet.IsBulletHardFont;
                                        frameBullet.NumberedBulletStartWith = htmlBullet.NumberedBulletStartWith;
                                        frameBullet.NumberedBulletStyle = htmlBullet.NumberedBulletStyle;
                                        frameBullet.Type = htmlBullet.Type;
                                    }

                                    // Add portions from HTML paragraph on to target paragraph
                                    for (int htmlPortionCounter = 0; htmlPortionCounter < shape.TextFrame.Paragraphs[htmlParaCounter].Portions.Count; htmlPortionCounter++)
                                    {
                                        var htmlPortion = new Portion((Portion)shape.TextFrame.Paragraphs[htmlParaCounter].Portions[htmlPortionCounter]);

                                        // Use styling from original placeholder when HTML portion has no styling set
                                        if (htmlPortion.PortionFormat.LatinFont == null)
                                            htmlPortion.PortionFormat.LatinFont = portion.PortionFormat.LatinFont;

                                        if (float.IsNaN(htmlPortion.PortionFormat.FontHeight))
                                            htmlPortion.PortionFormat.FontHeight = portion.PortionFormat.FontHeight;

                                        frame.Paragraphs[paraCounter].Portions.Insert(runCounter, htmlPortion);
                                        runCounter++;
                                    }
                                }
                            }
                            else
                            {
                                frame.Paragraphs[paraCounter].Portions.Insert(runCounter, portion);
                                runCounter++;
                            }
                        }
                        paraCounter++;
                    }
                }
            }
        }

        /// <summary>
        /// Writes a value into a mustache marker; other placeholder types are left alone. Null,
        /// DBNull and a value whose ToString throws all count as empty. Empty or whitespace-only
        /// text removes the marker instead, and with a close gap its paragraph or the close-gap
        /// range goes too. Non-empty text records the close gap as used and replaces the marker;
        /// line breaks become new paragraphs through ReplaceText. Example: 0 becomes "0" and is
        /// written, while "  " counts as empty.
        /// </summary>
        protected override void SetPlaceholderText(Placeholder placeholder, object setText,
            bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null)
        {
            if (placeholder.PlaceholderType == PlaceholderType.Mustache)
            {
                string textValue;
                try
                {
                    if (setText == DBNull.Value || setText == null)
                        textValue = "";
                    else
                        textValue = setText.ToString();
                }
                catch
                {
                    textValue = "";
                }

                if (string.IsNullOrWhiteSpace(textValue))
                {
                    // When the close gap reference is this marker itself, every paragraph holding
                    // it is deleted, so a blank value leaves no empty line behind.
                    if (placeholder.HasCloseGap && placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
                    {
                        RemoveParagraph(placeholder.CloseGapPlaceholder);
                    }

                    RemovePlaceholder(placeholder.Reference);

                    //supports close gap up paragraph
                    if (placeholder.HasCloseGap)
                    {
                        if (placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
                        {
                            RemoveParagraph(placeholder.CloseGapPlaceholder);
                        }
                        else
                        {
                            // When the close gap points at another placeholder, that placeholder's
                            // range or slide is removed through the reference overload.
                            RemovePlaceholderContents(placeholder.CloseGapPlaceholder, false);
                        }
                    }
                }
                else
                {
                    // RecordClosegapUsage is called before the text goes in, with the marker's
                    // close gap reference.
                    RecordClosegapUsage(placeholder.CloseGapPlaceholder);

                    ReplaceText(placeholder.Name, textValue);
                }
            }
        }

        /// <summary>
        /// Replaces searchText in the runs of the deck's text frames that contain it, keeping the
        /// marker run's formatting. A replacement without line breaks is a plain in-run replace.
        /// With breaks, the first line goes into the marker's run and each further non-empty line
        /// becomes a new cloned paragraph after it. Text after the marker, in its run and in later
        /// runs, moves into one more cloned paragraph after those. An empty replacement blanks the
        /// text but keeps the run.
        /// </summary>
        private void ReplaceText(string searchText, string replaceText)
        {
            // This counter is reset for each paragraph and indexes the snapshot of its runs
            // taken below.
            int runCount = -1;

            foreach (var frame in IsolatePortions(searchText))
            {
                var extraText = "";

                // Paragraphs are snapshotted because new ones are inserted into frame.Paragraphs
                // while this loop runs.
                List<IParagraph> paragraphs = new List<IParagraph>();
                foreach (var paragraph in frame.Paragraphs)
                {
                    paragraphs.Add(paragraph);
                }

                foreach (var paragraph in paragraphs)
                {
                    runCount = -1;

                    // Select and copy portions into a list to avoid EnumerationChange exception when removing them from collection during loop
                    List<IPortion> portions = new List<IPortion>();
                    foreach (var portion in paragraph.Portions)
                    {
                        portions.Add(portion);
                    }

                    foreach (var portion in portions)
                    {
                        runCount += 1;
                        if (portion.Text.Contains(searchText))
                        {
                            // Splitting on '\r' and '\n' separately turns "\r\n" into an empty
                            // element, which is skipped later. For example, "a\r\nb" gives ["a",
                            // "", "b"], so the run gets "a" and one new paragraph gets "b".
                            char[] lineSplit = new char[] { '\r', '\n' };
                            var replaceParts = replaceText.Split(lineSplit);

                            if (replaceParts.Length > 1)
                            {
                                // After split paragraphing the remaining paragraph will need text appended after
                                extraText = portion.Text.Substring(portion.Text.IndexOf(searchText) + searchText.Length);
                                // Trim portion to the placeholder text before split paragraphing to avoid placeholder text being cut off
                                if (!string.IsNullOrEmpty(extraText))
                                {
                                    portion.Text = portion.Text.Substring(0, portion.Text.Length - extraText.Length - 1);
                                }
                            }

                            // Replace the placeholder text with the first paragraph of the replacement text
                            portion.Text = portion.Text.Replace(searchText, replaceParts[0]);

                            // Loop through remaining paragraphs and add new paragraphs before the current one and set the text
                            int paragraphIndex = frame.Paragraphs.OfType<IParagraph>().ToList().IndexOf(paragraph);
                            int paragraphLocation = paragraphIndex;
                            // Each added paragraph goes after the current one and after those
                            // already added, so the lines keep their order.
                            int paraAddCount = 1;
                            for (int counter = 1; counter < replaceParts.Length; counter++)
                            {
                                // Add a paragraph based on the split text if it is not empty
                                if (!string.IsNullOrEmpty(replaceParts[counter]))
                                {
                                    // Example: with the marker paragraph at index 2 and lines x, y
                                    // and z, y is inserted at 3 and z at 4.
                                    paragraphLocation = paragraphIndex + paraAddCount;

                                    // The clone keeps the paragraph's own format, but its runs are
                                    // cleared. Its single new run is built from the marker run, so
                                    // each line takes the marker's formatting.
                                    frame.Paragraphs.Insert(paragraphLocation, CloneNode(paragraph));
                                    frame.Paragraphs[paragraphLocation].Portions.Clear();

                                    var newPortion = new Portion((Portion)portion);
                                    newPortion.Text = replaceParts[counter];

                                    frame.Paragraphs[paragraphLocation].Portions.Add(newPortion);
                                    paraAddCount += 1;
                                }
                            }

                            if (replaceParts.Length > 1)
                            {
                                // A tail paragraph is needed when the marker run had text after
                                // the marker, or when the paragraph has runs after it. Example:
                                // runs [A, marker, B] with "x\ny". The marker run becomes x and y
                                // goes in a new paragraph. B's text moves to a further paragraph
                                // while B stays in place with empty text, giving the lines "A x",
                                // "y" and "B".
                                if (!string.IsNullOrEmpty(extraText) || runCount < paragraph.Portions.Count - 1)
                                {
                                    paragraphLocation += 1;
                                    frame.Paragraphs.Insert(paragraphLocation, CloneNode(paragraph));
                                    frame.Paragraphs[paragraphLocation].Portions.Clear();

                                    if(!string.IsNullOrEmpty(extraText))
                                    {
                                        var lastPortion = new Portion((Portion)portion);
                                        lastPortion.Text = extraText;

                                        frame.Paragraphs[paragraphLocation].Portions.Add(lastPortion);
                                    }

                                    // Moved runs take the marker run's formatting, not their own,
                                    // because each one is rebuilt from portion with only its text
                                    // changed.
                                    while (runCount < paragraph.Portions.Count - 1)
                                    {
                                        runCount += 1;
                                        extraText = paragraph.Portions[runCount].Text;
                                        paragraph.Portions[runCount].Text = "";

                                        var newPortion = new Portion((Portion)portion);
                                        newPortion.Text = extraText;

                                        frame.Paragraphs[paragraphLocation].Portions.Add(newPortion);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Rearranges each paragraph whose text contains matchText so that the first occurrence
        /// starts its own run holding the match's whole text. Returns the frames of those
        /// paragraphs, once per matching paragraph, so a frame can appear more than once. The match
        /// is found in the joined paragraph text and mapped onto runs by subtracting run lengths.
        /// Example: runs ["Hello {{na", "me}} end"] with "{{name}}" at 6 end up as ["Hello ",
        /// "{{name}}", "", " end"].
        /// </summary>
        private List<ITextFrame> IsolatePortions(string matchText)
        {
            List<ITextFrame> frames = new List<ITextFrame>();

            foreach (var frame in SlideUtil.GetAllTextFrames(m_PptPrimary, false))
            {
                foreach (var paragraph in frame.Paragraphs)
                {
                    var text = paragraph.Text;

                    if (text.Contains(matchText))
                    {
                        int remainingStart = text.IndexOf(matchText);

                        int nodeCounter = 0;
                        List<IPortion> removalPortions = new List<IPortion>();


                        IPortion workingPortion = (Portion)paragraph.Portions[0];
                        frames.Add(frame);

                        //loop to find first node
                        while (nodeCounter <= paragraph.Portions.Count - 1 && remainingStart >= 0)
                        {
                            if (remainingStart < paragraph.Portions[nodeCounter].Text.Length)
                            {
                                workingPortion = SplitPortion(paragraph.Portions[nodeCounter], remainingStart, paragraph);
                                nodeCounter += 1;
                                break;
                            }
                            remainingStart -= paragraph.Portions[nodeCounter].Text.Length;
                            nodeCounter += 1;

                        }

                        //loop to find rest of nodes
                        int remainingLength = matchText.Length;
                        // Collects runs that lie wholly inside the match, counting down the
                        // characters still to cover.
                        while (nodeCounter <= paragraph.Portions.Count - 1 && workingPortion is IPortion && workingPortion.Text.Length <= remainingLength)
                        {
                            removalPortions.Add(paragraph.Portions[nodeCounter]);

                            remainingLength -= paragraph.Portions[nodeCounter].Text.Length;
                            nodeCounter += 1;
                            if (nodeCounter <= paragraph.Portions.Count - 1)
                            {
                                workingPortion = paragraph.Portions[nodeCounter];
                            }
                            else
                            {
                                workingPortion = null;
                            }
                        }

                        //handle last split if necessary
                        if (workingPortion != null && remainingLength > 0)
                        {
                            SplitPortion(workingPortion, remainingLength, paragraph);
                            removalPortions.Add(workingPortion);
                        }

                        // Append all the portions which will be removed together to avoid lost text when not all text is removed
                        if(removalPortions.Count > 1)
                        {
                            IPortion firstPortion = removalPortions[0];

                            for(int counter = 1; counter <= removalPortions.Count - 1; counter++)
                            {
                                firstPortion.Text = firstPortion.Text + removalPortions[counter].Text;
                                removalPortions[counter].Text = "";
                            }
                        }
                    }
                }
            };
            return frames;
        }

        /// <summary>
        /// Splits a run in two at position. The run keeps the first position characters, and a new
        /// run constructed from it with new Portion takes the rest and is inserted right after it.
        /// Splitting "abcdef" at 2 leaves "ab" and returns the new run "cdef"; at 0 the original
        /// run is left empty.
        /// </summary>
        private static IPortion SplitPortion(IPortion run, int position, IParagraph para)
        {
            Portion runClone = new Portion((Portion)run);

            runClone.Text = run.Text.Substring(position);
            run.Text = run.Text.Substring(0, position);

            para.Portions.Insert(para.Portions.OfType<IPortion>().ToList().IndexOf(run) + 1, runClone);

            return runClone;
        }

        /// <summary>
        /// Returns the top-level auto shape on the frame's slide whose text frame is this very
        /// frame, compared by reference. Returns null for a frame in a table cell, a group member
        /// or any other owner.
        /// </summary>
        private IShape FindShapeFromTextFrame(ITextFrame frame)
        {
            foreach (var shape in frame.Slide.Shapes)
            {
                if (shape is IAutoShape && ((IAutoShape)shape).TextFrame == frame)
                {
                    return shape;
                }
            }

            return null;
        }

        /// <summary>
        /// Blanks the markers found inside a repeat's content. For paragraph and row blocks the
        /// repeat's own opening and closing markers are skipped; for slide blocks every marker
        /// found is blanked. The names come from cloned content, but RemovePlaceholder acts through
        /// ReplaceText on the whole working deck. Each such marker is therefore blanked everywhere
        /// in m_PptPrimary, not only inside the repeat.
        /// </summary>
        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
            List<List<PresentationContentNode>> contentList = ExtractContent(repeatPlaceholder);
            string paraclose = repeatPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);

            // flag what content is to be removed
            foreach (var content in contentList)
            {
                foreach (PresentationContentNode node in content)
                {
                    if(node.NodeType == PresentationNodeType.Paragraph)
                    {
                        var matches = m_MustacheRegex.Matches(node.Paragraph.Text);

                        foreach (Match match in matches)
                        {
                            if(match.Value != repeatPlaceholder.Name && match.Value != paraclose)
                            {
                                RemovePlaceholder(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                            }
                        }
                    }
                    else if (node.NodeType == PresentationNodeType.Slide)
                    {
                        List<ITextFrame> frames = GetTextFrames(node.Slide.Shapes);

                        foreach (TextFrame nodeFrame in frames)
                        {
                            var matches = m_MustacheRegex.Matches(nodeFrame.Text);

                            foreach (Match match in matches)
                            {
                                RemovePlaceholder(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                            }
                        }

                    }
                    else
                    {
                        for (int resetCounter = 0; resetCounter <= node.Row.Count - 1; resetCounter++)
                        {
                            var matches = m_MustacheRegex.Matches(node.Row[resetCounter].TextFrame.Text);

                            foreach (Match match in matches)
                            {
                                if (match.Value != repeatPlaceholder.Name && match.Value != paraclose)
                                {
                                    RemovePlaceholder(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                                }
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Collects the content of a range or slide placeholder as a list of blocks, one per
        /// occurrence. For mustache ranges both markers are isolated first, and the opening frame
        /// at each index is paired with the closing frame at the same index. Every occurrence
        /// therefore needs a closing marker in the same order. If either marker is missing, an
        /// empty list is returned.
        /// </summary>
        protected override List<List<PresentationContentNode>> ExtractContent(PlaceholderReference placeholderName)
        {
            List<List<PresentationContentNode>> contentList = new List<List<PresentationContentNode>>();
            List<ITextFrame> frames = null;
            List<ITextFrame> endFrames;

            string paraclose = placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);

            if (placeholderName.Type == PlaceholderType.Mustache)
            {
                frames = IsolatePortions(placeholderName.Name);
                if (frames.Count() == 0)
                {
                    return contentList;
                }

                endFrames = IsolatePortions(paraclose);
                if (endFrames.Count() == 0)
                {
                    return contentList;
                }

                for (int frameCounter = 0; frameCounter <= frames.Count - 1; frameCounter++)
                {
                    ITextFrame frame = frames[frameCounter];
                    ITextFrame endFrame = endFrames[frameCounter];

                    var contents = new List<PresentationContentNode>();

                    bool nodeFound = false;

                    // Check if fragment placeholders are within a table
                    PresentationContentNode tableNode = GetRowFromTextFrame(frame);

                    // When the opening marker is in a table cell, the block is every row from the
                    // opening marker's row through the closing marker's row, each cloned with
                    // CloneNode. Markers in rows 2 and 4 give clones of rows 2, 3 and 4.
                    if(tableNode != null)
                    {
                        PresentationContentNode endRow = GetRowFromTextFrame(endFrame);

                        for (int rowCounter = tableNode.Table.Rows.OfType<IRow>().ToList().IndexOf(tableNode.Row); 
                            rowCounter <= endRow.Table.Rows.OfType<IRow>().ToList().IndexOf(endRow.Row); rowCounter++)
                        {
                            contents.Add(new PresentationContentNode()
                            {
                                NodeType = PresentationNodeType.Row,
                                Table = tableNode.Table,
                                Row = CloneNode(tableNode.Table, rowCounter)
                            });
                        }

                        contentList.Add(contents);
                    }
                    else
                    {
                        // Outside tables, the opening frame is scanned. A paragraph containing the
                        // opening marker starts a new block, every paragraph from there on is
                        // cloned into it, and the one containing the closing marker ends it.
                        // Paragraphs [T, OPEN, B, CLOSE, U] give the block [OPEN, B, CLOSE]. A
                        // block whose closing marker is not in the same frame is never added.
                        foreach (Paragraph paragraph in frame.Paragraphs)
                        {
                            if (paragraph.Text.Contains(placeholderName.Name))
                            {
                                contents = new List<PresentationContentNode>();
                                nodeFound = true;
                            }

                            if (nodeFound)
                            {
                                contents.Add(new PresentationContentNode()
                                {
                                    NodeType = PresentationNodeType.Paragraph,
                                    Frame = frame,
                                    Paragraph = CloneNode(paragraph)
                                });
                            }

                            if (paragraph.Text.Contains(paraclose))
                            {
                                contentList.Add(contents);
                                nodeFound = false;
                            }
                        }
                    }
                }
            }
            else if (placeholderName.Type == PlaceholderType.Slide)
            {
                // A slide placeholder gives one block with a clone of the named slide, or an empty
                // block when no slide has that name.
                var contents = new List<PresentationContentNode>();
                var slide = GetSlide(placeholderName.Name);
                if (slide != null)
                    contents.Add(new PresentationContentNode()
                    {
                        NodeType = PresentationNodeType.Slide,
                        Slide = CloneNode(slide)

                    });

                contentList.Add(contents);
            }

            return contentList;
        }

        /// <summary>
        /// Lists the mustache markers found in the blocks, in the order met. excludeName and every
        /// name starting with MUSTACHE_RANGEEND are left out, so closing markers are not reported
        /// on their own. Duplicates are kept, so a marker used twice gives two references. Slide
        /// nodes are searched through GetTextFrames and row nodes cell by cell.
        /// </summary>
        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<PresentationContentNode>> content, string excludeName)
        {
            var results = new List<PlaceholderReference>();

            foreach (var contentBlocks in content)
            {
                foreach (PresentationContentNode node in contentBlocks)
                {
                    if(node.NodeType == PresentationNodeType.Paragraph)
                    {
                        var matches = m_MustacheRegex.Matches(node.Paragraph.Text);
                        foreach (Match match in matches)
                        {
                            //remove end paragraph and matching begin paragraph references
                            if (match.Value != excludeName && !match.Value.StartsWith(MUSTACHE_RANGEEND))
                            {
                                results.Add(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                            }
                        }
                    }
                    else if (node.NodeType == PresentationNodeType.Slide)
                    {
                        List<ITextFrame> frames = GetTextFrames(node.Slide.Shapes);

                        foreach (TextFrame nodeFrame in frames)
                        {
                            var matches = m_MustacheRegex.Matches(nodeFrame.Text);

                            foreach (Match match in matches)
                            {
                                if (match.Value != excludeName && !match.Value.StartsWith(MUSTACHE_RANGEEND))
                                {
                                    results.Add(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                                }
                            }
                        }
                        
                    }
                    else
                    {
                        for (int rowCounter = 0; rowCounter <= node.Row.Count - 1; rowCounter++)
                        {
                            var matches = m_MustacheRegex.Matches(node.Row[rowCounter].TextFrame.Text);

                            foreach (Match match in matches)
                            {
                                //remove end paragraph and matching begin paragraph references
                                if (match.Value != excludeName && !match.Value.StartsWith(MUSTACHE_RANGEEND))
                                {
                                    results.Add(new PlaceholderReference() { Name = match.Value, Type = PlaceholderType.Mustache });
                                }
                            }
                        }
                    }
  
                }
            }

            return results;
        }

        /// <summary>
        /// Inserts a copy of the extracted content at each place the target occurs and always
        /// returns null; any exception stops the work and is swallowed. Mustache targets are the
        /// paragraphs containing the closing form of the target name, collected frame by frame from
        /// the last paragraph up. A single block is reused for every target; otherwise block i goes
        /// to target i, so there must be as many blocks as targets.
        /// </summary>
        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<PresentationContentNode>> sourceContentList, PlaceholderReference targetPlaceholder, bool lastItem)
        {
            try
            {
                List<PresentationContentNode> targetFrameNodeList = new List<PresentationContentNode>();
                string searchName = targetPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);

                if (targetPlaceholder.Type == PlaceholderType.Mustache)
                {
                    // searchName is the closing form of the target name; for a name without
                    // MUSTACHE_RANGESTART it equals the name itself.
                    foreach (var frame in SlideUtil.GetAllTextFrames(m_PptPrimary, false))
                    {
                        //find the paragraph in which the target placeholder match string lives
                        for (int counter = frame.Paragraphs.Count - 1; counter >= 0; counter += -1)
                        {
                            Paragraph paragraph = frame.Paragraphs[counter] as Paragraph;
                            if (paragraph.Text.Contains(searchName))
                            {
                                targetFrameNodeList.Add(new PresentationContentNode{ Paragraph = paragraph, Frame = frame });
                            }
                        }
                    }

                    for (int counter = 0; counter <= targetFrameNodeList.Count - 1; counter++)
                    {
                        //Take each paragraph found above
                        var targetFramePresentationNode = targetFrameNodeList[counter];

                        List<PresentationContentNode> sourceContentNodeList;

                        //Select the corresponding content (note for image content, because the target may be multiple images, the 
                        //source blocks may not equal the list of target paragraphs)
                        if (sourceContentList.Count == 1)
                        {
                            sourceContentNodeList = sourceContentList[0];
                        }
                        else
                        {
                            sourceContentNodeList = sourceContentList[counter];
                        }

                        //check if target is inside a table
                        if (sourceContentNodeList.Count > 0 && sourceContentNodeList[0].Table != null)
                        {
                            // Row blocks are inserted as table rows after the target's row, and
                            // paragraph blocks as paragraphs after the target paragraph. The
                            // target row or paragraph itself stays in place, with its markers
                            // blanked by RemovePlaceholder across the whole deck.
                            PresentationContentNode location = GetRowFromTextFrame(targetFramePresentationNode.Frame);

                            // currentCounter points just after the marker row. Each clone of the
                            // row above it is inserted at currentCounter and then filled.
                            int currentCounter = location.Table.Rows.OfType<IRow>().ToList().IndexOf(location.Row) + 1;

                            RemovePlaceholder(targetPlaceholder);

                            for (int rowCounter = 0; rowCounter <= sourceContentNodeList.Count - 1; rowCounter++)
                            {
                                // Each new row is a clone of the row just above the insertion
                                // point, so after the first pass it copies the row just filled;
                                // its cells are then emptied and refilled. With the target row at
                                // index 4 and two source rows, rows are inserted at 5 and 6, and
                                // currentCounter ends at 7.
                                location.Table.Rows.InsertClone(currentCounter, location.Table.Rows[currentCounter - 1], false);

                                // Cells are matched by position, so each source row needs at least
                                // as many cells as the target row.
                                for (int cellCounter = 0; cellCounter <= location.Table.Rows[currentCounter].Count - 1; cellCounter++)
                                {
                                    // place the paragraph into the found location
                                    var cell = location.Table[cellCounter, currentCounter];

                                    cell.TextFrame.Paragraphs.Clear();

                                    foreach (var paragraph in sourceContentNodeList[rowCounter].Row[cellCounter].TextFrame.Paragraphs)
                                    {
                                        cell.TextFrame.Paragraphs.Add(CloneNode(paragraph));
                                    }
                                }

                                currentCounter++;
                            }

                        }
                        else
                        {
                            // empty out the placeholder to be replaced:
                            RemovePlaceholder(targetPlaceholder);

                            var location = targetFramePresentationNode.Paragraph;
                            var frame = targetFramePresentationNode.Frame;

                            // Source paragraphs go in after the target paragraph in their original
                            // order. A target at index 2 with three source paragraphs puts them at
                            // 3, 4 and 5.
                            int paraCounter = frame.Paragraphs.OfType<IParagraph>().ToList().IndexOf(location) + 1;

                            foreach (var currentParagraph in sourceContentNodeList)
                            {
                                frame.Paragraphs.Insert(paraCounter, CloneNode(currentParagraph.Paragraph));
                                paraCounter++;
                            }
                        }
                    }

                }
                else if (targetPlaceholder.Type == PlaceholderType.Slide)
                {
                    var location = GetSlide(targetPlaceholder.Name);
                    location.Name = "";
                    // The target slide loses its name first, so GetSlide cannot find it again. The
                    // slide from the first node of the first block, which ExtractContent cloned
                    // into a separate deck, is then inserted by InsertClone right after the
                    // target.
                    m_PptPrimary.Slides.InsertClone(m_PptPrimary.Slides.IndexOf(location) + 1, sourceContentList[0][0].Slide);
                }
            }
            catch { }

            return null;
        }

        /// <summary>
        /// Builds a new paragraph from the given one with the Paragraph constructor. The argument
        /// must be a concrete Paragraph or the cast throws.
        /// </summary>
        private Paragraph CloneNode(IParagraph p)
        {
            return new Paragraph((Paragraph)p);
        }
        /// <summary>
        /// Returns row rowIndex of tbl as found on a clone of the table's slide in a new
        /// presentation. "IX-MARKER" is appended to the row's first cell so the right table can be
        /// told apart on the cloned slide when there are several; the tag is then removed from both
        /// decks. Returns null if no table carries the tag at that row, and in that case the tag
        /// stays in tbl.
        /// </summary>
        private IRow CloneNode(ITable tbl, int rowIndex)
        {
            tbl[0, rowIndex].TextFrame.Text = tbl[0, rowIndex].TextFrame.Text + "IX-MARKER";
            ISlide sourceSlide = (ISlide)((Table)tbl).Slide;

            IPresentation clonePresentation = new Presentation();
            clonePresentation.Slides.AddClone(sourceSlide);

            foreach(ISlide slide in clonePresentation.Slides)
            {
                foreach(IShape shape in slide.Shapes)
                {
                    if(shape is ITable)
                    {
                        ITable table = (ITable)shape;
                        if (table.Rows.Count > rowIndex && table[0, rowIndex].TextFrame.Text.Contains("IX-MARKER"))
                        {
                            table[0, rowIndex].TextFrame.Text = table[0, rowIndex].TextFrame.Text.Replace("IX-MARKER", "");
                            tbl[0, rowIndex].TextFrame.Text = tbl[0, rowIndex].TextFrame.Text.Replace("IX-MARKER", "");
                            return table.Rows[rowIndex];
                        }
                    }
                }
            }

            return null;
        }
        /// <summary>
        /// Clones the slide into a new, separate presentation and returns the clone. The slide is
        /// thus held apart from the working deck until InsertFragment inserts it.
        /// </summary>
        private ISlide CloneNode(ISlide slide)
        {
            Presentation newPres = new Presentation();
            return newPres.Slides.AddClone(slide);
        }

        /// <summary>
        /// Finds the top-level table on the frame's slide that has this frame as a cell, comparing
        /// by reference. Returns a node with the table, row and frame, or null when no such table
        /// holds the frame.
        /// </summary>
        private PresentationContentNode GetRowFromTextFrame(ITextFrame tf)
        {
            foreach (var shape in tf.Slide.Shapes)
            {
                if(shape is ITable)
                {
                    ITable table = (ITable)shape;
                    foreach (IRow Row in table.Rows)
                    {
                        for (var i = 0; i <= Row.Count - 1; i++)
                        {
                            if (Row[i].TextFrame == tf)
                            {
                                return new PresentationContentNode()
                                {
                                    Table = table,
                                    Row = Row,
                                    Frame = tf
                                };
                            }
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the first slide whose name equals the given one exactly, or null if none does.
        /// </summary>
        private ISlide GetSlide(string name)
        {
            return m_PptPrimary.Slides.Cast<ISlide>().FirstOrDefault(sl => sl.Name == name);
        }

        /// <summary>
        /// Collects the text frames of a shape collection in shape order. That means each auto
        /// shape's frame, the frames of auto shapes directly inside a group (one level only), and
        /// every table cell. Auto shapes count whether or not they are layout placeholders, and
        /// other shape types add nothing.
        /// </summary>
        private List<ITextFrame> GetTextFrames(IShapeCollection shapes)
        {
            IShape shape;
            var tfNodes = new List<ITextFrame>();

            for (var shapeCounter = 0; shapeCounter <= shapes.Count - 1; shapeCounter++)
            {
                shape = shapes[shapeCounter];
                if (shape.Placeholder != null && shape is IAutoShape)
                {
                    var autoShape = (IAutoShape)shape;
                    if (autoShape.TextFrame != null)
                    {
                        var frameNode = autoShape.TextFrame;

                        tfNodes.Add(frameNode);
                    }
                }
                else if (shape is IAutoShape)
                {
                    //autoshape
                    var autoShape = (IAutoShape)shape;
                    if (autoShape.TextFrame != null)
                    {
                        var frameNode = autoShape.TextFrame;

                        tfNodes.Add(frameNode);
                    }
                }
                else if (shape is IGroupShape)
                {
                    var groupShape = (IGroupShape)shape;
                    for (int shapeItemCount = 0; shapeItemCount <= groupShape.Shapes.Count - 1; shapeItemCount++)
                    {
                        if (groupShape.Shapes[shapeItemCount] is IAutoShape)
                        {
                            var autoShape = (IAutoShape)groupShape.Shapes[shapeItemCount];

                            if (autoShape.TextFrame != null)
                            {
                                var frameNode = autoShape.TextFrame;

                                tfNodes.Add(frameNode);
                            }
                        }
                    }
                }
                else if (shape is ITable)
                {
                    var table = (ITable)shape;

                    // Cells are taken column by column: a 2 by 2 table gives (0,0), (0,1), (1,0),
                    // (1,1) as column, row.
                    for (int col = 0; col <= table.Columns.Count - 1; col++)
                    {
                        for (int row = 0; row <= table.Rows.Count - 1; row++)
                        {
                            ITextFrame frams = table[col, row].TextFrame;

                            if (frams != null)
                            {
                                tfNodes.Add(frams);
                            }

                        }
                    }
                }
            }

            return tfNodes;
        }

        /// <summary>
        /// Saves the working deck in one output format next to filePath, with the extension changed
        /// to match, and records the file. When the format asks for a lock, write protection with a
        /// fresh GUID password is set before saving. It stays on m_PptPrimary, so any later save of
        /// the same deck carries it too. PDF and PDF/A share one branch; PDF/A only adds PdfA1b
        /// compliance, and both write the same .pdf path. Unsupported types write nothing.
        /// </summary>
        private void AddOutputFormatDocument(GroupOutput outputFormat, string filePath, List<GeneratedFile> fileNames, string fileDisplayName, Guid documentGuid, bool hidden, bool downloadable)
        {
            switch (outputFormat.OutputType)
            {
                case OutputType.Pptx:
                    if (outputFormat.Lock)
                        m_PptPrimary.ProtectionManager.SetWriteProtection(Guid.NewGuid().ToString());
                    m_PptPrimary.Save(Path.ChangeExtension(filePath, "pptx"), SaveFormat.Pptx);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "pptx"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.Odp:
                    if (outputFormat.Lock)
                        m_PptPrimary.ProtectionManager.SetWriteProtection(Guid.NewGuid().ToString());
                    m_PptPrimary.Save(Path.ChangeExtension(filePath, "odp"), SaveFormat.Odp);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "odp"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.PresXps:
                    if (outputFormat.Lock)
                        m_PptPrimary.ProtectionManager.SetWriteProtection(Guid.NewGuid().ToString());
                    m_PptPrimary.Save(Path.ChangeExtension(filePath, "xps"), SaveFormat.Xps);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xps"), documentGuid, hidden, null, false, downloadable));
                    break;
                case OutputType.PresPdf:
                case OutputType.PresPdfA:
                    PdfOptions opts = new PdfOptions();
                    if (outputFormat.Lock)
                        m_PptPrimary.ProtectionManager.SetWriteProtection(Guid.NewGuid().ToString());
                    if (outputFormat.OutputType == OutputType.PresPdfA)
                    {
                        opts.Compliance = PdfCompliance.PdfA1b;
                    }
                    m_PptPrimary.Save(Path.ChangeExtension(filePath, "pdf"), SaveFormat.Pdf, opts);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "pdf"), documentGuid, hidden, null, false, downloadable));
                    break;
                default:
                    // Not supported
                    break;
            }
        }

        /// <summary>
        /// PDF and PDF/A count as the same format in either direction; every other pair must be
        /// equal. PresPdfA against PresPdf gives true, and Pptx against Odp gives false.
        /// </summary>
        private bool FormatMatches(OutputType formatOne, OutputType formatTwo)
        {
            if (formatOne == OutputType.PresPdf || formatOne == OutputType.PresPdfA)
            {
                return (formatTwo == OutputType.PresPdf || formatTwo == OutputType.PresPdfA);
            }
            else
            {
                return (formatOne == formatTwo);
            }
        }

        /// <summary>
        /// Adds to every slide a white 400 by 60 rectangle at position (10, 10) holding the stamp
        /// text. Each run of that text is set to red Times New Roman.
        /// </summary>
        private void StampGeneratedDocument(string stamp)
        {
            foreach (BaseSlide item in m_PptPrimary.Slides)
            {
                var autoShape = item.Shapes.AddAutoShape(Aspose.Slides.ShapeType.Rectangle, 10, 10, 400, 60);
                autoShape.FillFormat.FillType = FillType.Solid;
                autoShape.FillFormat.SolidFillColor.Color = Color.White;
                autoShape.AddTextFrame(stamp);
                foreach (var paragraph in autoShape.TextFrame.Paragraphs)
                {
                    foreach (var portion in paragraph.Portions)
                    {
                        portion.PortionFormat.LatinFont = new FontData("Times New Roman");
                        portion.PortionFormat.FillFormat.FillType = FillType.Solid;
                        portion.PortionFormat.FillFormat.SolidFillColor.Color = Color.Red;
                    }
                }
            }
        }

        /// <summary>
        /// Base resources are released first, then the working deck. The null check covers an
        /// instance whose template never loaded.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            m_PptPrimary?.Dispose();
        }
    }
}
