/*
 * Fills a PDF form template with wizard answers, saves the result to a temporary file, and can
 * merge several generated PDFs into one. Generation loads a private copy of the template into
 * m_PdfPrimary, lets the base class's ParseRootAsync process placeholders using the
 * format-specific overrides below, writes document metadata, then stamps and saves. m_PdfPrimary
 * is the state every step reads and writes, so CreateDocumentAsync must run before any fill or
 * save. Merging replaces that document with the combined one before saving. Images, fragments and
 * HTML end up as warnings, no-ops or plain text, since form fields are what gets filled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Aspose.Pdf;
using Cybevex.Common.Extensions;

namespace Cybevex.Generation
{
    class PdfGeneration : GenerationBase<object>
    {
        /// <summary>
        /// The working document for one generation: a copy of the template filled in place,
        /// replaced by the combined document when merging, and released in Dispose.
        /// </summary>
        private Aspose.Pdf.Document m_PdfPrimary;

        /// <summary>
        /// Loads a fresh copy of the template into m_PdfPrimary, fills its fields and saves it. If
        /// loading fails, the error is logged and rethrown, so no document is filled or saved.
        /// </summary>
        protected override async Task<List<Model.GeneratedFile>> GenerateFilesInternalAsync(QAWizard.DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            // The path is the temp folder plus a fresh GUID plus the format's extension. For a
            // non-PDF format the extension is empty, but AddOutputFormatDocument still saves under
            // a .pdf extension.
            string filename = QAWizard.GeneralFunctions.GetTempFolder() + Guid.NewGuid().ToString() + GetExtension(doc.DocumentTemplateModel.FormatType);
            // Loading must come first, because the placeholder pass and SaveDocument both work on
            // m_PdfPrimary.
            await CreateDocumentAsync(m_Wizard, doc.DocumentTemplateModel.DocumentGuid);
            await ParsePlaceholdersAsync();
            // An empty display name makes SaveDocument evaluate the configured display-name
            // expression.
            return SaveDocument(m_Wizard, filename, mergeDocuments, "" , doc.DocumentTemplateModel.DocumentGuid, downloadable);
        }

        protected override List<Model.GeneratedFile> MergeFilesInternal(QAWizard.WizardFragment fragment, List<Model.GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            // The first file is the base of the merge, and its path and display name are reused
            // for the result. Example: for A, B and C, the pages of B and then C are appended to
            // A, B and C are deleted, and the result is saved back to A's path.
            string fileName = saveFileNames[0].FileName;
            string name = saveFileNames[0].DisplayName;
            Aspose.Pdf.Document mergeCopy = new Aspose.Pdf.Document(fileName);
            try
            {
                for (int i = 1; i < saveFileNames.Count; i++)
                {
                    // Each source is disposed right after its pages are copied, and only then
                    // deleted. A failed delete is ignored, so the merge continues.
                    using (Aspose.Pdf.Document next = new Document(saveFileNames[i].FileName))
                    {
                        mergeCopy.Pages.Add(next.Pages);
                    }
                    try
                    {
                        System.IO.File.Delete(saveFileNames[i].FileName);
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                // Errors while opening or appending are reported to the session and rethrown, and
                // m_PdfPrimary keeps its previous document.
                m_Wizard.WizardSession.AddMessage(new Model.Message("An error occurred merging the PDF: " + ex.Message, Model.MessageLevel.Error));
                throw;
            }
            // The previous working document is released before the merged one takes its place, so
            // SaveDocument and Dispose act on the merged result.
            if (m_PdfPrimary != null)
                m_PdfPrimary.Dispose();
            m_PdfPrimary = mergeCopy;
            // Saving with mergeDocuments false sends the merged file through the stamp and through
            // the usage-rights removal in AddOutputFormatDocument.
            return SaveDocument(fragment, fileName, false, name, fileGuid, downloadable);
        }
        private async Task CreateDocumentAsync(QAWizard.WizardFragment fragment, Guid documentGuid)
        {
            try
            {
                // The store hands back its own copy of the cached template, so filling it does not
                // change what later loads receive.
                var binaryStore = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                var clone = await binaryStore.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid, fragment.WizardModel.Version);
                // A stored object of another type fails this cast; the exception is reported below
                // and rethrown.
                m_PdfPrimary = (Aspose.Pdf.Document)clone;
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Model.Message("An error occurred loading a PDF template: " + ex.Message, Model.MessageLevel.Error));
                throw;
            }
        }

        private async Task ParsePlaceholdersAsync()
        {
            // Fields are processed first, then metadata is set, and only then are used
            // placeholders removed.
            await ParseRootAsync();
            SetMetadata();

            RemoveUsedPlaceholders();
        }

        private List<Model.GeneratedFile> SaveDocument(QAWizard.WizardFragment fragment, string filePath, bool mergeDocuments, string displayName, Guid documentGuid,bool downloadable)
        {
            // The stamp text comes from the licence type, with "\r\n" as the line separator. An
            // empty stamp leaves the pages unchanged.
            string stamp = GeneratedDocumentStamp(Controller.LicenseController.GetLicense(fragment.WizardSession.BusinessUnitGuid).Type, "\r\n");
            if (!string.IsNullOrEmpty(stamp))
                StampGeneratedDocument(stamp);

            List<Model.GeneratedFile> fileNames = new List<Model.GeneratedFile>();
            string fileDisplayName;
            if (string.IsNullOrEmpty(displayName))
                fileDisplayName = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, fragment);
            else
                fileDisplayName = displayName;

            // A document meant for merging is saved unchanged at the exact path and listed as
            // visible. A single output goes through AddOutputFormatDocument instead, where it is
            // hidden when its template has placeholders.
            if (mergeDocuments)
            {
                m_PdfPrimary.Save(filePath);

                fileNames.Add(new Model.GeneratedFile(fileDisplayName, filePath, documentGuid, false, null, false, downloadable));
            }
            else
            {
                // First throws if the fragment has no template with this document GUID.
                AddOutputFormatDocument(filePath, fileNames, fileDisplayName,
                    documentGuid, 
                    fragment.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == documentGuid).DocumentTemplateModel.HasPlaceholders,
                    downloadable);
            }

            return fileNames;
        }

        /// <summary>
        /// Only the PDF format maps to an extension; any other format yields an empty string.
        /// </summary>
        private string GetExtension(Model.TemplateFormatType formatTypeId)
        {
            if (formatTypeId == Model.TemplateFormatType.Pdf)
                return ".pdf";

            return "";
        }

        private void SetMetadata()
        {
            // Defaults are written first and wizard metadata afterwards, so an Author metadata
            // entry wins over the user's full name.
            Aspose.Pdf.DocumentInfo info = new Aspose.Pdf.DocumentInfo(m_PdfPrimary);

            // An exception here skips the remaining defaults in this block without stopping
            // generation.
            try
            {
                info.Author = m_Wizard.WizardSession.Variables.GetValue("User Full Name", m_Wizard.WizardSession.BusinessUnitGuid, null);
                info.Title = m_Wizard.WizardModel.ProjectGroupName;
                info.Add("Generator", "Powered by Talrarix");
                // The modification date reuses the creation value, so both dates match exactly.
                info.CreationDate = DateTime.Now;
                info.ModDate = info.CreationDate;
            }
            catch { }

            try
            {
                // Author, Keywords and Subject match case-insensitively and replace the standard
                // entries. Any other ID becomes a custom entry unless it starts with '#' or the
                // key already exists, so the first entry for a key wins and Generator is not
                // replaced. An exception on one entry, such as a null Value, abandons the rest of
                // the loop.
                foreach (var md in m_Wizard.Metadata)
                {
                    if (md.ID.EqualsIgnoreCase("Author"))
                        info.Author = md.Value.ToString();
                    else if (md.ID.EqualsIgnoreCase("Keywords"))
                        info.Keywords = md.Value.ToString();
                    else if (md.ID.EqualsIgnoreCase("Subject"))
                        info.Subject = md.Value.ToString();
                    else if (!md.ID.StartsWith('#') && !info.ContainsKey(md.ID))
                        info.Add(md.ID, md.Value.ToString());
                }
            }
            catch { }
        }

        #region Primitive placeholder functions
        /// <summary>
        /// Reports a warning instead of inserting, and the document stays unchanged.
        /// </summary>
        protected override void AddImage(QAWizard.Design.Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            m_Wizard.WizardSession.AddMessage(new Model.Message("Adding an image to PDF is not supported", Model.MessageLevel.Warning));
        }

        /// <summary>
        /// Styles, data tables, paragraph removal and placeholder removal have no form-field
        /// counterpart, so these overrides have empty bodies.
        /// </summary>
        protected override void ApplyStyle(Model.PlaceholderReference placeholderName, string styleName)
        {
        }

        protected override void FillDataTable(QAWizard.Design.Placeholder thisPlaceholder, QAWizard.Answer thisAnswer, QAWizard.IDataResult dbSet)
        {
        }

        protected override void InsertDocumentFragmentBinary(QAWizard.Design.Placeholder target, System.IO.Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            m_Wizard.WizardSession.AddMessage(new Model.Message("Adding a document fragment to PDF is not supported", Model.MessageLevel.Warning));
        }

        protected override void RemoveParagraph(Model.PlaceholderReference placeholderName)
        {
        }

        protected override void RemovePlaceholder(Model.PlaceholderReference placeholderName)
        {
        }

        protected override void RemovePlaceholderContents(Model.PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
        }
        /// <summary>
        /// Delegates to the empty reference overload and keeps the containing paragraph.
        /// </summary>
        protected override void RemovePlaceholderContents(QAWizard.Design.Placeholder placeholder)
        {
            RemovePlaceholderContents(placeholder.Reference, false);
        }
        /// <summary>
        /// The HTML is written into the field as literal text, and no markup is interpreted.
        /// </summary>
        protected override void SetHTML(QAWizard.Design.Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            SetPlaceholderText(targetPlaceholder, html, false, false, removePlaceholder);
        }

        protected override void SetPlaceholderText(QAWizard.Design.Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null)
        {
            // Only PdfField placeholders are filled; other placeholder types are silently ignored.
            if (placeholder.PlaceholderType == Model.PlaceholderType.PdfField)
            {
                string stringValue;
                try
                {
                    // Null and DBNull become empty, and a ToString that throws is also treated as
                    // empty.
                    if (setText == DBNull.Value || setText == null)
                        stringValue = "";
                    else
                        stringValue = setText.ToString();
                }
                catch
                {
                    stringValue = "";
                }

                // A blank or whitespace value leaves the field as it was, because the removal
                // overrides called here have empty bodies. The close-gap choice is still made:
                // remove the paragraph when the placeholder is its own close-gap target, otherwise
                // clear the target's contents.
                if (string.IsNullOrWhiteSpace(stringValue))
                {
                    RemovePlaceholder(placeholder.Reference);
                    if (placeholder.HasCloseGap)
                    {
                        if (placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
                            RemoveParagraph(placeholder.CloseGapPlaceholder);
                        else
                            RemovePlaceholderContents(placeholder.CloseGapPlaceholder, false);
                    }
                    return;
                }

                // Reached only for non-blank values.
                RecordClosegapUsage(placeholder.CloseGapPlaceholder);

                // The field's FullName is matched to the placeholder name ignoring case. The first
                // match is used, and a missing field is skipped.
                var field = m_PdfPrimary.Form.Fields.FirstOrDefault(f => f.FullName.EqualsIgnoreCase(placeholder.Name));
                if (field != null)
                {
                    if (field is Aspose.Pdf.Forms.CheckboxField)
                    {
                        bool val = true;
                        Aspose.Pdf.Forms.CheckboxField check = (Aspose.Pdf.Forms.CheckboxField) field;
                        // A checkbox with more than one item is set through the base field's
                        // string value rather than a checked flag.
                        if (check.Count > 1)
                        {
                            ((Aspose.Pdf.Forms.Field)check).Value = stringValue;
                            return;
                        }

                        // Any other value checks the box. Example: "FALSE" or "0" clears it, while
                        // "No" or "X" checks it. The empty test cannot match here, because blank
                        // values returned earlier.
                        if (string.IsNullOrEmpty(stringValue) || stringValue == "☐" ||
                            stringValue == "0" || stringValue.EqualsIgnoreCase("F") || stringValue.EqualsIgnoreCase("False"))
                        {
                            val = false;
                        }
                        check.Checked = val;
                    }
                    else if (field is Aspose.Pdf.Forms.RadioButtonOptionField)
                    {
                        Aspose.Pdf.Forms.RadioButtonOptionField button = (Aspose.Pdf.Forms.RadioButtonOptionField)field;
                        Aspose.Pdf.Forms.RadioButtonField group = (Aspose.Pdf.Forms.RadioButtonField)button.Parent;
                        int index = -1;
                        // Options are indexed from 1. Each option is compared by its value, or by
                        // its name when the value is empty, ignoring case. Example: options Yes
                        // and No with input "no" select index 2; with no match the current
                        // selection stays.
                        for (int i = 1; i <= group.Options.Count; i++)
                        {
                            string optionValue = group.Options[i].Value;
                            if (string.IsNullOrEmpty(optionValue))
                                optionValue = group.Options[i].Name;

                            if (stringValue.EqualsIgnoreCase(optionValue))
                            {
                                index = i;
                                break;
                            }
                        }
                        if (index > -1)
                            group.Selected = index;
                    }
                    else
                    {
                        // Other field types take the string as given.
                        field.Value = stringValue;
                    }
                }
            }
        }

        #endregion

        protected override void ClearDocumentPlaceholders(Model.PlaceholderReference repeatPlaceholder)
        {
        }

        /// <summary>
        /// Repeat and fragment operations find no content in a PDF form, so they work on empty
        /// lists.
        /// </summary>
        protected override List<List<object>> ExtractContent(Model.PlaceholderReference placeholderName)
        {
            var returnValue = new List<List<object>>();
            return returnValue;
        }

        protected override List<Model.PlaceholderReference> GetPlaceholdersFromContent(List<List<object>> content, string excludeName)
        {
            var returnValue = new List<Model.PlaceholderReference>();
            return returnValue;
        }

        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<object>> sourceContentList, Model.PlaceholderReference targetPlaceholder, bool lastItem)
        {
            // Warns and returns a null hint location instead of inserting.
            m_Wizard.WizardSession.AddMessage(new Model.Message("Adding a fragment to PDF is not supported", Model.MessageLevel.Warning));
            return null;
        }

        private void AddOutputFormatDocument(string filePath, List<Model.GeneratedFile> fileNames, string fileDisplayName,
            Guid documentGuid, bool hidden, bool downloadable)
        {
            // Usage rights are removed before saving. The output is saved and listed under
            // filePath with its extension changed to .pdf, hidden when the template has
            // placeholders.
            var signo = new Aspose.Pdf.Facades.PdfFileSignature();
            signo.BindPdf(m_PdfPrimary);
            signo.RemoveUsageRights();
            m_PdfPrimary.Save(System.IO.Path.ChangeExtension(filePath, "pdf"));
            fileNames.Add(new Model.GeneratedFile(fileDisplayName, System.IO.Path.ChangeExtension(filePath, "pdf"), documentGuid, hidden, null, false, downloadable));
        }

        private void StampGeneratedDocument(string stamp)
        {
            // One header object is shared by every page that has no header. Pages that already
            // have a header get their own new stamp fragment appended instead.
            Aspose.Pdf.HeaderFooter header = new Aspose.Pdf.HeaderFooter();

            header.Paragraphs.Add(CreateStamp(stamp));

            foreach (var page in m_PdfPrimary.Pages)
            {
                if (page.Header == null)
                {
                    page.Header = header;
                }
                else
                {
                    page.Header.Paragraphs.Add(CreateStamp(stamp));
                }

            }
        }

        private Aspose.Pdf.Text.TextFragment CreateStamp(string message)
        {
            // Right-aligned red text on a white background.
            Aspose.Pdf.Text.TextFragment fragment = new Aspose.Pdf.Text.TextFragment(message);
            fragment.HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Right;
            fragment.TextState.BackgroundColor = Aspose.Pdf.Color.White;
            fragment.TextState.ForegroundColor = Aspose.Pdf.Color.Red;

            return fragment;
        }

        public override void Dispose()
        {
            // Base cleanup runs first, then the working document is released; a null document is
            // skipped.
            base.Dispose();
            m_PdfPrimary?.Dispose();
        }
    }
}
