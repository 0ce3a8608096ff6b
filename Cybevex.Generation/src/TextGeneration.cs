/*
 * Generates plain text, HTML or CSV output from a template by filling placeholders in one
 * TextDocument held in m_DocPrimary. GenerateFilesInternalAsync loads the template, runs
 * ParseRootAsync and removes used placeholders, then saves to a temp file. During parsing, the
 * overrides here write values, HTML, images and binary fragments into that document, and each
 * value is encoded for the format by EncodeValue. MergeFilesInternal appends later saved files
 * onto the first one and saves the result over it. SaveDocument prepends a licence stamp for trial
 * licences and for non-CSV demo licences.
 */
using Aspose.Cells;
using Aspose.Words;
using Aspose.Words.Replacing;
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.ExtensionService;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Aspose.Words.Tables;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    internal class TextGeneration : GenerationBase<CharSpan>
    {
        /// <summary>
        /// The single document that every placeholder operation edits; merging and the licence
        /// stamp in SaveDocument replace it with a new document.
        /// </summary>
        private TextDocument m_DocPrimary = null;
        private TemplateFormatType m_TemplateFormatType;
        /// <summary>
        /// Read from global options for the business unit at the start of each generation; when
        /// true, CSV values also pass through Excel formula escaping.
        /// </summary>
        private bool m_EscapeExcel = false;
        protected override async Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            m_EscapeExcel = GlobalOptionsController.GetEscapeExcelFormula(m_Wizard.WizardSession.BusinessUnitGuid, false);
            m_TemplateFormatType = doc.DocumentTemplateModel.FormatType;
            // The temp path is the temp folder, a new GUID and the format's extension; a format
            // type with no mapping gives no extension.
            string filename = GeneralFunctions.GetTempFolder() + Guid.NewGuid().ToString() + GetExtension(m_TemplateFormatType);

            // Loading must come before parsing. If loading fails, the error is added to the
            // session and m_DocPrimary keeps its previous value.
            await CreateDocumentAsync(m_Wizard, doc.DocumentTemplateModel.DocumentGuid);

            await ParsePlaceholdersAsync();

            // The empty display name makes SaveDocument evaluate m_DisplayName for this fragment.
            return SaveDocument(m_Wizard, filename, mergeDocuments, "", doc.DocumentTemplateModel.DocumentGuid, downloadable);
        }

        /// <summary>
        /// The first file is the base. Each later file is loaded, appended and then deleted, and a
        /// failed delete is ignored. Any other failure is added to the session as an error and
        /// rethrown. For example, files A, B and C end up as A+B+C saved to A's path under A's
        /// display name, with B and C deleted.
        /// </summary>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment, List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            TextDocument doc1;
            TextDocument doc2;

            string finalOutput = saveFileNames[0].FileName;
            string displayName = saveFileNames[0].DisplayName;

            using (FileStream fs = File.OpenRead(finalOutput))
            {
                doc1 = new TextDocument(fs);
            }

            try
            {
                for (int i = 1; i < saveFileNames.Count; i++)
                {
                    using (FileStream fs = File.OpenRead(saveFileNames[i].FileName))
                    {
                        doc2 = new TextDocument(fs);
                    }

                    doc1.AppendDocument(doc2);

                    try
                    {
                        File.Delete(saveFileNames[i].FileName);
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred merging the documents: " + ex.Message, MessageLevel.Error));
                throw;
            }

            // SaveDocument writes m_DocPrimary, so the merged document has to be assigned before
            // the save.
            m_DocPrimary = doc1;

            return SaveDocument(fragment, finalOutput, false, displayName, fileGuid, downloadable);
        }

        private async Task CreateDocumentAsync(WizardFragment fragment, Guid documentGuid)
        {
            try
            {
                // The template is fetched through the service locator for the fragment's project
                // at the wizard's version and cast to TextDocument.
                var envelopeService = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                var doc = await envelopeService.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid, fragment.WizardModel.Version);
                m_DocPrimary = (TextDocument)doc;
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred loading template: " + ex.Message, MessageLevel.Error));
            }
        }

        /// <summary>
        /// The target is addressed by its name with the range-start marker replaced by the
        /// range-end marker. Any error is swallowed, and no hint location is ever returned.
        /// </summary>
        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<CharSpan>> sourceContentList, PlaceholderReference targetPlaceholder, bool lastItem)
        {
            try
            {
                m_DocPrimary.ReplacePlaceholder(targetPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND), sourceContentList);
            }
            catch
            {
            }

            return null;
        }

        private async Task ParsePlaceholdersAsync()
        {
            // Used placeholders can only be removed once the whole parse has finished recording
            // their usage.
            await ParseRootAsync();

            RemoveUsedPlaceholders();
        }

        protected override void InsertDocumentFragmentBinary(
            Placeholder target,
            Stream fragmentData,
            string extension,
            bool lastItem,
            bool clearTargetPlaceholder,
            bool keepSourceFormatting)
        {
            try
            {
                // Text, CSV and HTML fragments are parsed as documents, with their placeholders
                // isolated, and spliced in. Any other type is written as Base64 text through
                // SetPlaceholderText. All failures are swallowed.
                if (string.Equals(extension, ".txt", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(extension, ".csv", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(extension, ".htm", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(extension, ".html", StringComparison.OrdinalIgnoreCase))
                {
                    TextDocument source = new TextDocument(fragmentData);
                    source.IsolatePlaceholders();
                    m_DocPrimary.ReplacePlaceholder(target.Name, source);
                }
                else
                {
                    // A MemoryStream is used as is, and ToArray returns its entire contents
                    // whatever its position. Any other stream is copied from its current position.
                    MemoryStream ms = fragmentData as MemoryStream;
                    if (ms == null)
                    {
                        ms = new MemoryStream();
                        fragmentData.CopyTo(ms);
                    }
                    SetPlaceholderText(target, Convert.ToBase64String(ms.ToArray()), false, false, false, null);
                }
            }
            catch
            {
            }

        }

        protected override void RemovePlaceholderContents(Placeholder placeholder)
        {
            // A range placeholder has its content between start and end cleared; any other
            // placeholder is just removed.
            if (placeholder.Name.StartsWith(MUSTACHE_RANGESTART))
            {
                RemovePlaceholderContents(placeholder.Reference, false);
            }
            else
            {
                m_DocPrimary.RemovePlaceholder(placeholder.Name, null);
            }
        }

        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            // Clears the content between the start name and its range-end counterpart.
            m_DocPrimary.RemovePlaceholderContents(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));
        }

        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
            try
            {
                // Removes the placeholder and, for a range start, its matching range-end marker
                // too; errors are swallowed.
                m_DocPrimary.RemovePlaceholder(placeholderName.Name, null);

                if (placeholderName.Name.StartsWith(MUSTACHE_RANGESTART))
                {
                    m_DocPrimary.RemovePlaceholder(placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND), null);
                }
            }
            catch { }
        }

        /// <summary>
        /// Empty, so a blank value whose close-gap placeholder is the placeholder itself leaves the
        /// document unchanged.
        /// </summary>
        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
        }

        protected override void SetPlaceholderText(Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null)
        {
            string valueString;
            try
            {
                // Null, DBNull and a failing ToString all become an empty string.
                if (setText == DBNull.Value || setText == null)
                {
                    valueString = "";
                }
                else
                {
                    valueString = setText.ToString();
                }
            }
            catch
            {
                valueString = "";
            }

            // Whitespace-only values count as blank. For example, "  " records usage and is never
            // written, and the placeholder is removed only when close gap or removePlaceholder
            // asks for it.
            if (string.IsNullOrWhiteSpace(valueString))
            {
                RecordPlaceholderUsage(placeholder);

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
                else if (removePlaceholder)
                {
                    RemovePlaceholder(placeholder.Reference);
                }
            }
            else
            {
                // A written value marks its close-gap placeholder as used before the encoded text
                // replaces the placeholder.
                RecordClosegapUsage(placeholder.CloseGapPlaceholder);
                m_DocPrimary.ReplacePlaceholder(placeholder.Name, EncodeValue(valueString));
            }
        }

        protected override void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            // An empty html string removes the placeholder only when removePlaceholder is set.
            if (string.IsNullOrEmpty(html))
            {
                if (removePlaceholder)
                {
                    RemovePlaceholder(targetPlaceholder.Reference);
                }

                return;
            }

            // Outside HTML templates the markup is encoded as a plain value, for example quoted in
            // CSV, so it lands as literal text.
            if (m_TemplateFormatType != TemplateFormatType.Html)
            {
                html = EncodeValue(html);
            }

            // The markup is wrapped in its own document with placeholders isolated, then spliced
            // in through the document overload of ReplacePlaceholder.
            TextDocument doc = new TextDocument(html);
            doc.IsolatePlaceholders();
            m_DocPrimary.ReplacePlaceholder(targetPlaceholder.Name, doc);
        }

        protected override void AddImage(Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            string imageData = Convert.ToBase64String(imgBytes);
            switch (m_TemplateFormatType)
            {
                // HTML gets an inline img tag whose data URI is labelled image/png, with an
                // encoded alt text and the width and height given in px.
                case TemplateFormatType.Html:
                    StringBuilder html = new StringBuilder();
                    if (breakBefore) html.Append("<br />");
                    html.Append("<img src=\"data:image/png;base64,");
                    html.Append(imageData);
                    html.Append("\" ");
                    html.Append("alt=\"");
                    html.Append(EncodeValue(altText));
                    html.Append("\" ");
                    html.Append("style=\"width:");
                    html.Append(width.ToString());
                    html.Append("px; height:");
                    html.Append(height.ToString());
                    html.Append("px;\" ");
                    html.Append("/>");

                    m_DocPrimary.ReplacePlaceholder(thisPlaceholder.Name, html.ToString());

                    break;
                // CSV takes the bare Base64 text; breakBefore is not applied here.
                case TemplateFormatType.Csv:
                    SetPlaceholderText(thisPlaceholder, imageData, false, false, false, null);
                    break;
                default:
                    // The other formats put a CRLF before the Base64 text when breakBefore is set.
                    SetPlaceholderText(thisPlaceholder, (breakBefore ? "\r\n" + imageData : imageData), false, false, false, null);
                    break;
            }
        }

        protected override void FillDataTable(Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
        }

        private List<GeneratedFile> SaveDocument(WizardFragment fragment, string filePath, bool mergeDocuments, string displayName, Guid documentGuid, bool downloadable)
        {
            // After stamping, m_DocPrimary is the stamp document with the original appended.
            var license = LicenseController.GetLicense(fragment.WizardSession.BusinessUnitGuid);
            // Trial licences always get the stamp. Demo licences get it only for non-CSV
            // output. The stamp is followed by a blank line and then the document.
            if (license.Type == LicenseType.AdvTrial15Day || (license.Type == LicenseType.Demo && m_TemplateFormatType != TemplateFormatType.Csv))
            {
                TextDocument firstPage = new TextDocument(GeneratedDocumentStamp(license.Type, "\r\n") + "\r\n");
                firstPage.AppendDocument(m_DocPrimary);
                m_DocPrimary = firstPage;
            }

            List<GeneratedFile> fileNames = new List<GeneratedFile>();

            if (string.IsNullOrEmpty(displayName))
            {
                displayName = AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, fragment, null, false);
            }

            // The hidden flag is the template's HasPlaceholders. First throws if the fragment has
            // no document with this GUID.
            AddOutputFormatDocument(
                filePath,
                fileNames,
                displayName,
                documentGuid,
                fragment.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == documentGuid).DocumentTemplateModel.HasPlaceholders,
                downloadable);

            return fileNames;
        }

        protected override List<List<CharSpan>> ExtractContent(PlaceholderReference placeholderName)
        {
            // Only Mustache references carry content. Any other type yields an empty list.
            if (placeholderName.Type != PlaceholderType.Mustache)
            {
                return new List<List<CharSpan>>();
            }

            // Returns the content between the start name and its range-end counterpart, as lines
            // of spans.
            return m_DocPrimary.CloneContents(placeholderName.Name, placeholderName.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND));
        }

        /// <summary>
        /// Removes every placeholder inside the repeat range except the range's own start and end
        /// markers.
        /// </summary>
        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
            var results = ExtractContent(repeatPlaceholder);
            var rangePlaceholder = repeatPlaceholder.Name.Replace(MUSTACHE_RANGESTART, MUSTACHE_RANGEEND);
            foreach (var paragraph in results)
            {
                foreach (var item in paragraph)
                {
                    if (item.IsPlaceholder && !item.Equals(repeatPlaceholder.Name) && !item.Equals(rangePlaceholder))
                    {
                        m_DocPrimary.RemovePlaceholder(item.ToString(), null);
                    }
                }
            }
        }

        private string GetExtension(TemplateFormatType formatTypeId)
        {
            switch (formatTypeId)
            {
                case TemplateFormatType.Txt:
                    return ".txt";
                case TemplateFormatType.Html:
                    return ".html";
                case TemplateFormatType.Csv:
                    return ".csv";
                default:
                    return "";
            }
        }

        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
        }

        /// <summary>
        /// Collects every placeholder in the content lines as a Mustache reference, skipping
        /// excludeName and any name that begins with the range-end marker; duplicates are kept in
        /// order.
        /// </summary>
        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<CharSpan>> content, string excludeName)
        {
            var placeholders = new List<PlaceholderReference>();
            foreach (var line in content)
            {
                foreach (var item in line)
                {
                    if (item.IsPlaceholder)
                    {
                        if (!item.Equals(excludeName))
                        {
                            var test = item.ToString();
                            if (!test.StartsWith(MUSTACHE_RANGEEND, StringComparison.Ordinal))
                            {
                                placeholders.Add(new PlaceholderReference() { Name = test, Type = PlaceholderType.Mustache });
                            }
                        }
                    }
                }
            }
            return placeholders;
        }

        /// <summary>
        /// Writes m_DocPrimary to the path and then records it as one generated file.
        /// </summary>
        private void AddOutputFormatDocument(string filePath, List<GeneratedFile> fileNames, string fileDisplayName, Guid documentGuid, bool hidden, bool downloadable)
        {
            using (FileStream outStream = System.IO.File.OpenWrite(filePath))
            {
                m_DocPrimary.Save(outStream);
            }
            fileNames.Add(new GeneratedFile(fileDisplayName, filePath, documentGuid, hidden, null, false, downloadable));

        }

        /// <summary>
        /// Null passes through unchanged. In CSV, quotes are always doubled, and the value is
        /// wrapped in quotes only if it contains a comma, a quote or a newline. For example, a,"b" becomes
        /// "a,""b""" and say "hi" becomes "say ""hi""". Excel escaping runs after quoting.
        /// </summary>
        private string EncodeValue(string value)
        {
            if (value == null) return value;

            switch (m_TemplateFormatType)
            {
                // HTML values are entity-encoded; for example, <b> becomes &lt;b&gt;.
                case TemplateFormatType.Html:
                    return WebUtility.HtmlEncode(value);
                case TemplateFormatType.Csv:
                    string paddedValue;
                    if (value.IndexOf(',') > -1 || value.IndexOf('\n') > -1 || value.IndexOf('"') > -1)
                    {
                        paddedValue = "\"" + value.Replace("\"", "\"\"") + "\"";
                    }
                    else
                    {
                        paddedValue = value.Replace("\"", "\"\"");
                    }

                    if (m_EscapeExcel)
                    {
                        // Excel formula escaping is applied to the already quoted value.
                        return Functions.GetEscapedExcelFormula(paddedValue);
                    }
                    return paddedValue;

                default:
                    return value;
            }
        }
    }
}
