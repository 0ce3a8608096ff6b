/*
 * Builds one PDF out of a session's documents and returns it as the action's output. It first
 * collects the generated PDFs, then every property document with an allowed extension, into a
 * shared ordered list. It can reorder the front of that list by a comma-separated name list, then
 * append attachments found either by walking the wizard pages or by a question order list. Each
 * helper moves a document that is already in the list to the end instead of listing it twice, so
 * the last step that touches a document sets its place. Each entry is then converted to PDF if it
 * is a Word file or image, and all entries are concatenated.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Cybevex.Common;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Answer = Cybevex.QAWizard.Design.Answer;
using ContentLibraryQuestion = Cybevex.QAWizard.ContentLibraryQuestion;
using FragmentPage = Cybevex.QAWizard.FragmentPage;
using Page = Cybevex.QAWizard.Page;
using Question = Cybevex.QAWizard.Question;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;
using DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion;
using ILayoutNode = Cybevex.QAWizard.ILayoutNode;
using IContainer = Cybevex.QAWizard.IContainer;
using ContentItem = Cybevex.QAWizard.Design.ContentItem;
using ActionDocument = Cybevex.QAWizard.ActionDocument;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Action connector that has no UI and runs to produce the single stitched PDF declared in
    /// GetAvailableDocuments.
    /// </summary>
    internal class PDFStitchAction : ActionConnector
    {
        /// <summary>
        /// Allowed extensions checked by IsValidExtension, filled in the constructor with ".pdf"
        /// plus the Word and image lists.
        /// </summary>
        private List<string> m_Extensions;
        /// <summary>
        /// All work is synchronous; the result is wrapped in a completed task at the end.
        /// </summary>
        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            //Declare the return value ActionResult
            ActionResult result = new ActionResult();
            //Declare all the objects required
            List<Document> pdfStitchList = new List<Document>();
            // Any exception in the steps below, including failed casts, duplicate display names
            // and concatenation failure, is caught and turned into a Fail result with a message.
            try
            {
                //Enabling debug troubleshooting mode if enabled.
                bool debugMode = properties.Context.Wizard.Troubleshooting.HasTroubleshooting;

                //Get the action Inputs
                string stitchedDocumentName = properties.GetInputValue<string>(m_AttributeDocumentName, "StitchedPdf");
                // Null when the input is not given, which skips the reordering pass below.
                string generatedOrderInput = properties.GetInputValue<string>(m_AttributeGeneratedOrder, null);
                // Read as the raw fixed value of the matching input; null when no such input
                // exists, which selects the unordered page walk for attachments instead of the
                // question order.
                string questionOrderInput = properties.ActionInputs
                    .FirstOrDefault(i => i.ElementTypeId == m_AttributeOrder)?.FixedValue;

                // Debug messages are only emitted when wizard troubleshooting is on; they do not
                // affect the result.
                if (debugMode)
                {
                    properties.AddInfoMessage("Generation Order " + (generatedOrderInput != null ? ": " + generatedOrderInput : " Not provided - (Default Question set order)") + ".");
                    properties.AddInfoMessage("Question Order" + (questionOrderInput != null ? ": " + questionOrderInput : " Not provided (Default Question set order)") + ".");
                    properties.AddInfoMessage("Stitched Document Name: " + stitchedDocumentName + ".");
                }

                //Generated Documents - Checks for all that are PDF and adds to the list
                if (debugMode) properties.AddInfoMessage("Processing Talrarix Generated Documents");

                // Template guids of every document in the wizard fragment; the cast throws if the
                // wizard is not a WizardFragment, which ends the run as Fail.
                var allProjectTemplates = ((WizardFragment)properties.Context.Wizard).Documents.Select(x => x.DocumentTemplateModel.DocumentGuid);
                // Both queries are lazy, so Count() and the foreach each re-run the filter and the
                // Contains lookup over the template guids.
                var filteredDocuments = properties.Documents.Where(x => allProjectTemplates.Contains(x.ProjectDocumentGuid));

                if (debugMode) properties.AddInfoMessage("Found " + filteredDocuments.Count() + " generated documents.");

                foreach (Document document in filteredDocuments)
                {
                    if (debugMode) properties.AddInfoMessage("Processing generated document: '" + document.DisplayName + document.Extension + "'");

                    // Only PDFs are taken in this pass; non-PDF generated documents can still join
                    // in the next pass if their extension is allowed.
                    if (document.Extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase))
                    {
                        AddDocumentToEndOfStitchList(pdfStitchList, properties, document, debugMode);
                    }
                    else
                    {
                        if (debugMode) properties.AddInfoMessage("Generated Document " + document.DisplayName + document.Extension + " is not a PDF.");
                    }
                }

                //Property Documents
                foreach (Document document in properties.Documents)
                {
                    if (debugMode) properties.AddInfoMessage("Processing property document: '" + document.DisplayName + document.Extension + "'");

                    // Skipping documents already listed keeps the generated PDFs in front, because
                    // AddDocumentToEndOfStitchList would otherwise move them to the end.
                    if (!pdfStitchList.Contains(document))
                        AddDocumentToEndOfStitchList(pdfStitchList, properties, document, debugMode);
                }

                //Generated Order re-ordering - All Generated Documents
                if (generatedOrderInput != null)
                {
                    if (debugMode) properties.AddInfoMessage("Ordering generated documents.");

                    // Next front slot to fill; slots before it already hold documents placed by
                    // name.
                    int orderedReadyToSort = 0;
                    // Names are matched against the whole list, not just generated documents.
                    // Example: list [A,B,C] and order "B, A": B is found at 1 and swapped into
                    // slot 0, giving [B,A,C]; A is then found at 1, which is not below slot 1, so
                    // it stays and the count becomes 2.
                    foreach (string generatedDocumentName in generatedOrderInput.Split(',').Select(order => order.Trim()).ToList())
                    {
                        // First match by display name, ignoring case; the extension is not part of
                        // the name.
                        int currentDocumentToOrderIndex = pdfStitchList.FindIndex(d => string.Equals(d.DisplayName, generatedDocumentName,
                                                                                                StringComparison.OrdinalIgnoreCase));
                        // An index below the slot counter means the name was already placed, for
                        // example a repeated name, and it is reported as not found.
                        if (currentDocumentToOrderIndex != -1 &&
                            currentDocumentToOrderIndex >= orderedReadyToSort)
                        {
                            if (debugMode) properties.AddInfoMessage("Moving '" + generatedDocumentName + "' to position " + orderedReadyToSort + ".");

                            // A swap, not an insert, so the displaced document jumps to the found
                            // index. Example: [A,B,C] with order "C" becomes [C,B,A].
                            Document tempDocument = pdfStitchList[orderedReadyToSort];
                            pdfStitchList[orderedReadyToSort] = pdfStitchList[currentDocumentToOrderIndex];
                            pdfStitchList[currentDocumentToOrderIndex] = tempDocument;
                            orderedReadyToSort++;
                        }
                        else if (debugMode)
                        {
                            properties.AddInfoMessage("Unable to find '" + generatedDocumentName + "'.");
                        }
                    }
                }

                // Attachments are added after the reordering, so each one ends up at the end of
                // the list in the order it is processed.
                if (debugMode) properties.AddInfoMessage("Processing attachments");

                // Without a question order every upload question and fragment attachment in the
                // session is processed in page order.
                if (questionOrderInput == null)
                {
                    //Process standard attachments without any order - Get all the attachments from the session
                    var attachmentItemList = GetAttachmentItemsDeep(properties.Context.Wizard);

                    if (debugMode) properties.AddInfoMessage("Found " + attachmentItemList.Count + " attachments.");

                    if (attachmentItemList.Count > 0)
                    {
                        foreach (var attachment in attachmentItemList)
                        {
                            // Fragment attachments are design-model documents flagged
                            // IsAttachment, matched to property documents by project document
                            // guid.
                            if (attachment is FragmentDocument)
                            {
                                // A null or unmatched guid lookup simply returns false and the
                                // document is skipped.
                                AddPDFToListByProjectDocumentGuid(pdfStitchList, properties, ((FragmentDocument)attachment).DocumentGuid, debugMode);
                            }
                            else if (attachment is ContentLibraryQuestion)
                            {
                                // Upload questions are resolved in three ways: by uploaded file
                                // name, by repeat-parent data rows, or by attachments set on
                                // answers.
                                var uploadQuestion = (ContentLibraryQuestion)attachment;

                                if (!string.IsNullOrEmpty(uploadQuestion.UploadedFileName))
                                {
                                    string fileName = uploadQuestion.UploadedFileName;
                                    // Only the last extension is stripped, so "report.v2.pdf"
                                    // becomes "report.v2", which is then compared to display
                                    // names.
                                    if (fileName.IndexOf('.') > -1)
                                        fileName = fileName.Substring(0, fileName.LastIndexOf('.'));

                                    AddPDFToListByDisplayName(pdfStitchList, properties, fileName, debugMode);
                                }
                                else if (uploadQuestion.QuestionModel.RepeatParent != Guid.Empty)
                                {
                                    // The repeat parent is looked up in the question's own
                                    // fragment and repeat layout; only datasource parents are
                                    // handled.
                                    Question findParentQuestion = uploadQuestion.WizardFragment.FindQuestion(uploadQuestion.QuestionModel.RepeatParent, uploadQuestion.LayoutRepeatParent);

                                    if (findParentQuestion is DatasourceQuestion)
                                    {
                                        var dataResult = ((DatasourceQuestion)findParentQuestion).DataSource.GetData(true);

                                        // Cast through object to the design type to read the field
                                        // whose value in each data row names a document.
                                        string repeatParentField = ((Cybevex.QAWizard.Design.ContentLibraryQuestion)(object)uploadQuestion.QuestionModel).RepeatParentField;

                                        // Each row's field value is used as a display name; a row
                                        // naming a missing document is skipped, but a name shared
                                        // by two documents throws.
                                        foreach (IDataRow dataResultRow in dataResult)
                                        {
                                            AddPDFToListByDisplayName(pdfStitchList, properties, dataResultRow[repeatParentField].ToString(), debugMode);
                                        }
                                    }
                                }
                                else
                                {
                                    // No upload and no repeat parent: the attachment content items
                                    // set on each answer name the documents to add.
                                    foreach (Answer answer in uploadQuestion.QuestionModel.Answers)
                                    {
                                        foreach (ContentItem contentItem in answer.ContentItems)
                                        {
                                            if (contentItem.ContentTypeId == ContentType.Attachment)
                                            {
                                                AddPDFToListByDisplayName(pdfStitchList, properties, contentItem.AttachmentName, debugMode);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        if (debugMode) properties.AddInfoMessage("No File Upload question or fragment attachments found");
                    }
                }
                else if (properties.Documents.Count > 1)
                {
                    var orderSplit = questionOrderInput.Split(',').Select(order => order.Trim()).ToList();
                    foreach (string question in orderSplit)
                    {
                        bool isSingleQuestion;
                        // Turns each order token, such as "[Q4]", into a question reference string
                        // for the lookup below.
                        string guidString = Functions.ExtractQuestionReference(question, out isSingleQuestion);

                        // Looked up with no repeat row or answer; a result that is not an upload
                        // question is ignored.
                        Question currentQuestion = ((WizardFragment)properties.Context.Wizard).FindQuestion(guidString, (RepeatRow)null, (Cybevex.QAWizard.Answer)null);

                        if (currentQuestion is ContentLibraryQuestion)
                        {
                            // Outside a repeater, documents are matched by having the question
                            // guid as their project document guid, each moved to the end in
                            // property-document order.
                            if (currentQuestion.LayoutRepeatParent == null)
                            {
                                foreach (var document in properties.Documents)
                                {
                                    if (document.ProjectDocumentGuid == currentQuestion.QuestionGuid)
                                    {
                                        AddDocumentToEndOfStitchList(pdfStitchList, properties, document, debugMode);
                                    }
                                }
                            }
                            else
                            {
                                //Get Row if in a repeater
                                RepeatRow matchingRepeatRow = null;
                                // The current row comes from action state at the current row index
                                // when state exists; otherwise the walk starts with a null row.
                                if (properties.Action.State != null)
                                    matchingRepeatRow = properties.Action.State[properties.Action.CurrentRowIndex];

                                // The callback runs for each row the walk visits and adds the file
                                // uploaded to this question in that row, if any.
                                currentQuestion.LayoutRepeatParent.ForEachPathPartial(matchingRepeatRow, currentQuestion.LayoutRepeatParent, true,
                                    row =>
                                    {
                                        // An explicit cast: a null child stays null and is
                                        // skipped, while a child of another type throws and fails
                                        // the run.
                                        var uploadQuestion = (ContentLibraryQuestion)row.FindChildObject(currentQuestion.QuestionGuid);
                                        if (uploadQuestion != null && !string.IsNullOrEmpty(uploadQuestion.UploadedFileName))
                                        {
                                            string nameToCheck = uploadQuestion.UploadedFileName;
                                            if (nameToCheck.IndexOf('.') > -1)
                                                nameToCheck = nameToCheck.Substring(0, nameToCheck.LastIndexOf('.'));

                                            AddPDFToListByDisplayName(pdfStitchList, properties, nameToCheck, debugMode);
                                        }
                                    });
                            }
                        }
                    }
                }
                else
                {
                    // This branch only runs with a question order and at most one property
                    // document; the documents collected earlier are still stitched below.
                    if (debugMode) properties.AddInfoMessage("Only one document found, no PDF files were stitched.");
                }

                // An empty list produces Fail and no output document.
                if (pdfStitchList.Count == 0)
                    result.Result = ActionResultType.Fail;
                else
                {
                    //Stitch all documents together
                    ConcatenatePDFDocumentList(pdfStitchList, properties, result, stitchedDocumentName);
                    // Success is set only after concatenation returns; a concatenation exception
                    // goes to the catch instead.
                    result.Result = ActionResultType.Success;
                }
            }
            catch (Exception e)
            {
                //There was an error - let finish so user can see
                result.Result = ActionResultType.Fail;
                // Added as a plain message, so it is shown whether or not troubleshooting is on.
                properties.AddMessage("Failure: " + e.Message);
            }

            return Task.FromResult(result);
        }

        /// <summary>
        /// Copies each listed document into memory in list order and converts Word and image files
        /// to PDF in the same stream. PDFs pass through unchanged. The streams are disposed after
        /// the final stitch has read them.
        /// </summary>
        private void ConcatenatePDFDocumentList(List<Document> pdfStitchList, ActionProperties properties, ActionResult actionResult, string stitchedDocumentName)
        {
            //Collect all the processed input streams
            List<System.IO.MemoryStream> docStreams = new List<System.IO.MemoryStream>();

            foreach (Document doc in pdfStitchList)
            {
                using (Stream input = properties.GetDocumentStream(doc))
                {
                    MemoryStream inputData = new MemoryStream();
                    // CopyTo leaves the position at the end, which is why the stream is rewound
                    // before each reader.
                    input.CopyTo(inputData);

                    if (IsWordExtension(doc.Extension))
                    {
                        inputData.Position = 0;
                        Aspose.Words.Document aDoc = new Aspose.Words.Document(inputData);
                        // The Word document is already loaded from the stream, so the stream is
                        // truncated and reused to hold the PDF output.
                        inputData.SetLength(0);
                        aDoc.Save(inputData, Aspose.Words.SaveFormat.Pdf);
                    }
                    else if (IsImageExtension(doc.Extension))
                    {
                        // Replaces the image bytes in the stream with a one-page PDF.
                        ConvertImageToPDF(inputData);
                    }
                    // Rewound so the concatenation reads each PDF from its start.
                    inputData.Position = 0;
                    docStreams.Add(inputData);
                }
            }

            //Use all streams to generate a concatenation of all the PDFs into one by using a PDF File Editor
            ProcessFinalStitch(docStreams, properties, actionResult, stitchedDocumentName);

            //All done - Dispose of the document streams
            for (int item = 0; item < docStreams.Count; item++)
            {
                // Only the input copies are disposed here; the output stream belongs to the result
                // document.
                docStreams[item].Dispose();
            }
        }

        /// <summary>
        /// Concatenates the streams in list order into a new stream that stays open, because it
        /// becomes the result document's content.
        /// </summary>
        private void ProcessFinalStitch(List<MemoryStream> docStreams, ActionProperties properties, ActionResult actionResult, string stitchedDocumentName)
        {
            MemoryStream outputStream = new MemoryStream();
            Aspose.Pdf.Facades.PdfFileEditor editor = new Aspose.Pdf.Facades.PdfFileEditor();

            Stream[] streams = docStreams.ToArray();
            // A false return from the editor is turned into an exception, which RunAsync reports
            // as Fail.
            if (!editor.Concatenate(streams, outputStream))
                throw new Exception("PDF documents could not be concatenated.");
            // Rewound so whoever reads the result document starts at the first byte.
            outputStream.Position = 0;

            // The fixed guid ties the output to the entry in GetAvailableDocuments; the document
            // id is new on each run.
            actionResult.Documents.Add(
                new ActionDocument()
                {
                    ActionDocumentGuid = m_DocumentStitchedPdf,
                    DisplayName = stitchedDocumentName,
                    DocumentId = Guid.NewGuid(),
                    Extension = ".pdf",
                    Document = outputStream
                });
        }

        /// <summary>
        /// Matches property documents by display name, ignoring case. One match is added or moved
        /// to the end. Two or more matches throw and abort the whole run. No match returns false
        /// with a debug note.
        /// </summary>
        private bool AddPDFToListByDisplayName(List<Document> pdfList, ActionProperties properties, string displayName, bool debugMode)
        {
            var docsMatchingName = properties.Documents.Where(a => string.Equals(a.DisplayName, displayName, StringComparison.OrdinalIgnoreCase)).ToList();
            if (docsMatchingName.Count > 1)
            {
                throw new Exception("Document with display name \"" + displayName + "\" exists more than once.");
            }
            else if (docsMatchingName.Count == 1 && docsMatchingName[0] != null)
            {
                return AddDocumentToEndOfStitchList(pdfList, properties, docsMatchingName[0], debugMode);
            }
            else
            {
                if (debugMode) properties.AddInfoMessage("Document with display name \"" + displayName + "\" not found or was excluded.");
                return false;
            }
        }

        /// <summary>
        /// Uses the first property document with the given project guid; none gives false without a
        /// message.
        /// </summary>
        private bool AddPDFToListByProjectDocumentGuid(List<Document> pdfList, ActionProperties properties, Guid projectDocumentGuid, bool debugMode)
        {
            var document = properties.Documents.FirstOrDefault(d => d.ProjectDocumentGuid == projectDocumentGuid);
            return document != null ? AddDocumentToEndOfStitchList(pdfList, properties, document, debugMode) : false;
        }

        /// <summary>
        /// Adds only documents that are in the property documents and have an allowed extension. An
        /// entry with the same DocumentId is removed first, so the document moves to the end and
        /// this method never leaves two entries with one id.
        /// </summary>
        private bool AddDocumentToEndOfStitchList(List<Document> pdfList, ActionProperties properties, Document document, bool debugMode)
        {
            //Check document is in the property documents directory and extension is allowed - if not then simply dont stitch it
            if (properties.Documents.FirstOrDefault(d => d == document && IsValidExtension(d.Extension)) != null)
            {
                // Matched by DocumentId rather than by reference, so a different object for the
                // same document is still treated as a repeat.
                var matchingPdfDoc = pdfList.FirstOrDefault(x => x.DocumentId == document.DocumentId);
                if (matchingPdfDoc != null)
                {
                    pdfList.Remove(matchingPdfDoc);
                }
                pdfList.Add(document);

                if (debugMode) properties.AddInfoMessage(document.DisplayName + document.Extension + " added.");
                return true;
            }
            else
            {
                if (debugMode) properties.AddInfoMessage(document.DisplayName + document.Extension + " not found or was excluded.");
                return false;
            }
        }

        /// <summary>
        /// Returns a mixed list of upload questions and design-model fragment documents. For each
        /// page, items nested under the page come first and are followed by the attachments of its
        /// fragment page.
        /// </summary>
        public List<object> GetAttachmentItemsDeep(WizardSession wizardSession)
        {
            List<object> attachmentItemList = new List<object>();

            foreach (Page pageItem in wizardSession.Pages)
            {
                //Extract all child items first
                ExtractAttachmentItems(attachmentItemList, pageItem.Children);

                //Extract all fragment document models too
                if (pageItem.LayoutParent is FragmentPage)
                {
                    var fragmentPageItem = (FragmentPage)pageItem.LayoutParent;

                    // Cast through object to the design fragment page to reach its document list;
                    // only documents flagged IsAttachment are kept.
                    foreach (var d in ((Cybevex.QAWizard.Design.FragmentPage)(object)fragmentPageItem.PageModel).Documents.Where(d => d.IsAttachment))
                    {
                        attachmentItemList.Add(d);
                    }
                }
            }

            return attachmentItemList;
        }

        //GetAttachmentItemsDeep - Supporting Function - collects upload questions and fragment attachments recursively
        private void ExtractAttachmentItems(List<object> attachmentItemList, IEnumerable<ILayoutNode> children)
        {
            // Depth-first walk: a node that is a Question is never recursed into, and questions
            // other than upload questions are ignored.
            foreach (var child in children)
            {
                if (child is Question)
                {
                    if (child is ContentLibraryQuestion)
                        attachmentItemList.Add(child);
                }
                else if (child is IContainer)
                {
                    // Nested items are collected before a sub-fragment's own attachment documents,
                    // so they come first in the list.
                    ExtractAttachmentItems(attachmentItemList, ((IContainer)child).Children);

                    if (child is SubFragmentNode)
                    {
                        var subfrag = (SubFragmentNode)child;
                        foreach (var d in subfrag.SubFragmentNodeModel.Documents.Where(d => d.IsAttachment))
                        {
                            attachmentItemList.Add(d);
                        }
                    }
                }
            }
        }

        //Read Full to get entire file later on - as it may not guarantee to to read it all
        public static byte[] ReadFully(Stream input)
        {
            // Reads in 16 KB chunks until Read returns 0, because one Read may return fewer bytes
            // than asked for.
            byte[] buffer = new byte[16 * 1024];
            using (MemoryStream ms = new MemoryStream())
            {
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    ms.Write(buffer, 0, read);
                }
                return ms.ToArray();
            }
        }

        private bool IsValidExtension(string extension)
        {
            // Normalises the leading dot, so "pdf", ".pdf" and "..pdf" all become ".pdf"; a null
            // extension throws.
            extension = "." + extension.TrimStart(new char[] { '.' });
            return m_Extensions.Contains(extension, StringComparer.OrdinalIgnoreCase);
        }

        #region Extensions

        /// <summary>
        /// Same dot normalisation as IsValidExtension, checked against the Word list that triggers
        /// conversion.
        /// </summary>
        private bool IsWordExtension(string extension)
        {
            extension = "." + extension.TrimStart(new char[] { '.' });
            return m_WordExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Same dot normalisation, checked against the image list that triggers image-to-PDF
        /// conversion.
        /// </summary>
        private bool IsImageExtension(string extension)
        {
            extension = "." + extension.TrimStart(new char[] { '.' });
            return m_ImageExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase);
        }
        #endregion

        #region Image to PDF Support
        /// <summary>
        /// Overwrites the image stream with a one-page PDF. The page is turned landscape when the
        /// image is wider than tall, and the image is drawn inside a 10-unit margin on every side.
        /// </summary>
        private void ConvertImageToPDF(MemoryStream image)
        {
            int imageBorderPadding = 10;

            // ImageStream to be passed for creating the image.
            Aspose.Pdf.Document pdfDocument = new Aspose.Pdf.Document();
            Aspose.Pdf.Image imgStream = new Aspose.Pdf.Image();
            Aspose.Pdf.Page pdfPage = pdfDocument.Pages.Add();

            // The bytes are copied to a separate stream because the caller's stream is truncated
            // and rewritten at the end.
            MemoryStream imageData = new MemoryStream(image.ToArray());
            imgStream.ImageStream = imageData;

            // The bitmap is only used to read the width and height, and it is disposed right
            // after.
            using (System.Drawing.Image imgTemp = new System.Drawing.Bitmap(imageData))
            {
                if (imgTemp.Width > imgTemp.Height)
                {
                    // Swaps the default page width and height. Example: a 800x600 image is wider
                    // than tall, so the page is laid out landscape.
                    pdfPage.SetPageSize(pdfDocument.PageInfo.Height, pdfDocument.PageInfo.Width);
                    pdfPage.PageInfo.IsLandscape = true;
                }
            }
            // Reading the bitmap moved the position, so it is rewound before the image is added to
            // the page.
            imageData.Position = 0;
            // Each edge of the page rectangle is moved 10 units inward, and the image is placed
            // within that box.
            pdfPage.AddImage(imageData, new Aspose.Pdf.Rectangle(
                   pdfPage.Rect.LLX + imageBorderPadding,
                   pdfPage.Rect.LLY + imageBorderPadding,
                   pdfPage.Rect.URX - imageBorderPadding,
                   pdfPage.Rect.URY - imageBorderPadding));

            // Truncated before saving so no image bytes remain after the PDF; the caller rewinds
            // it afterwards.
            image.SetLength(0);
            pdfDocument.Save(image);
        }

        #endregion

        #region IsSupported + Details
        /// <summary>
        /// No UI, so the action is configured only through the inputs in GetAvailableInputs.
        /// </summary>
        public override bool SupportsUI()
        {
            return false;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        #endregion

        /// <summary>
        /// Field initialisers run before this body, so the Word and image lists are already filled;
        /// the result is .pdf, .doc, .docx, .gif, .jpg and .png.
        /// </summary>
        public PDFStitchAction()
        {
            m_Extensions = new List<string>
            {
                ".pdf",
            };
            m_Extensions.AddRange(m_WordExtensions);
            m_Extensions.AddRange(m_ImageExtensions);
        }

        //Input
        private readonly Guid m_AttributeOrder = new Guid("D9EC8B5A-966F-45AD-8FA1-9D070AAE661C");
        /// <summary>
        /// Input ids read in RunAsync, each paired with an entry in GetAvailableInputs.
        /// </summary>
        private readonly Guid m_AttributeGeneratedOrder = new Guid("1ACEB090-EC6E-4AD3-95C4-191B45D4C776");
        private readonly Guid m_AttributeDocumentName = new Guid("9E7BEB7D-7296-4236-A837-38BBFB8CE605");
        //Available Documents
        private readonly Guid m_DocumentStitchedPdf = new Guid("BCB0E86E-FEFB-4996-AA15-FAB870F19050");

        //Supported Customization properties
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("9D0D80ED-BAF0-4C3B-AD95-6C7D680BEF9B"),
            Name = "PDF Stitch",
            ModuleId = "7823"
        };//Action builtin id

        /// <summary>
        /// Only these spellings pass IsValidExtension alongside .pdf; a file ending ".jpeg", for
        /// example, is not added to the list.
        /// </summary>
        private List<string> m_WordExtensions = new List<string>() { ".doc", ".docx" };
        private List<string> m_ImageExtensions = new List<string>() { ".gif", ".jpg", ".png" };

        /// <summary>
        /// The input names show the expected formats: bracketed question references, or document
        /// display names, separated by commas.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
                       {
                           new AvailableInput() {Id = m_AttributeOrder, Name = "Question Order (e.g. [Q4],[Q76])"},
                           new AvailableInput() {Id = m_AttributeGeneratedOrder, Name = "Generated Order (e.g. Document A,Document B)"},
                           new AvailableInput() {Id = m_AttributeDocumentName, Name="Stitched Document Name"}
                       };
        }

        /// <summary>
        /// One PDF output whose id matches the guid set on the result document in
        /// ProcessFinalStitch.
        /// </summary>
        public override List<AvailableDocument> GetAvailableDocuments()
        {
            return new List<AvailableDocument>()
                       {
                           new AvailableDocument()
                           {
                               Id = m_DocumentStitchedPdf,
                               TemplateName = "Stitched Pdf",
                               Format = OutputType.Pdf
                           }
                       };
        }
    }
}
