/*
 * Fills an Excel workbook template with wizard answers using Aspose.Cells and saves it in one or
 * more output formats. GenerateFilesInternalAsync sets the order: it reads the formula-escaping
 * option, loads the template into m_XlsPrimary, runs placeholder parsing through ParseRootAsync,
 * writes metadata and then saves. Placeholders are either workbook named ranges or whole
 * worksheets. For repeats, ExtractContent copies a range or sheet into a standalone workbook, and
 * InsertFragment pastes that copy after the target, carrying its named ranges along.
 * MergeFilesInternal combines workbooks already saved to disk into the first one and saves it
 * again. Every method works on the single shared m_XlsPrimary, so the template must be loaded
 * before any placeholder work, and Dispose releases it.
 */
using Aspose.Cells;
using Aspose.Cells.Drawing;
using Aspose.Cells.Properties;
using Aspose.Cells.Rendering;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;
using ActionDocument = Cybevex.Model.ActionDocument;

namespace Cybevex.Generation
{
    /// <summary>
    /// Spreadsheet generator whose unit of extracted or repeated content is a
    /// SpreadsheetContentNode, which holds a copied worksheet plus its row, column and type
    /// details.
    /// </summary>
    internal class SpreadsheetGeneration : GenerationBase<SpreadsheetContentNode>
    {
        /// <summary>
        /// Workbook being filled and saved. MergeFilesInternal replaces it with the combined
        /// workbook, and Dispose releases it.
        /// </summary>
        private Workbook m_XlsPrimary;
        /// <summary>
        /// Read once per generation for the business unit. When true, ReplaceText passes each value
        /// through Functions.GetEscapedExcelFormula before writing it.
        /// </summary>
        private bool m_EscapeExcel;

        /// <summary>
        /// Builds a temp path, loads the template, fills placeholders and saves. Each step needs
        /// the previous one, because all of them act on m_XlsPrimary.
        /// </summary>
        protected override async System.Threading.Tasks.Task<List<GeneratedFile>> GenerateFilesInternalAsync(
            DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            m_EscapeExcel = Controller.GlobalOptionsController
                .GetEscapeExcelFormula(m_Wizard.WizardSession.BusinessUnitGuid, false);
            // Temp folder path, then a new GUID, then ".xlsx" or ".xlsm". For any other template
            // format the GUID has no extension here; AddOutputFormatDocument later sets one per
            // output with Path.ChangeExtension.
            string filename = GeneralFunctions.GetTempFolder() + Guid.NewGuid()
                .ToString() + GetExtension(doc.DocumentTemplateModel.FormatType);
            // A load failure is only logged inside CreateDocumentAsync, so this call does not
            // assign m_XlsPrimary and the following steps work on whatever it already held.
            await CreateDocumentAsync(m_Wizard, doc.DocumentTemplateModel.DocumentGuid);
            await ParsePlaceholdersAsync();
            return SaveDocument(m_Wizard, filename, mergeDocuments, "", doc.DocumentTemplateModel.DocumentGuid, downloadable);
        }

        /// <summary>
        /// Opens the first saved file as the base and appends each later file with
        /// Workbook.Combine. The combined workbook is saved over the first file's path, with
        /// mergeDocuments false so it goes through the normal output-format path. saveFileNames
        /// must hold at least one entry, because index 0 is read unconditionally. With exactly one
        /// entry the loop is skipped and that workbook is simply saved again.
        /// </summary>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment, 
            List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            Workbook combinedDoc;
            var firstFile = saveFileNames[0].FileName;
            var firstFilename = saveFileNames[0].DisplayName;
            combinedDoc = new Workbook(firstFile);
            try
            {
                for (int i = 1; i < saveFileNames.Count; i++)
                {
                    // The appended workbook is disposed as soon as its sheets have been combined
                    // into combinedDoc.
                    using (Workbook xlsAppend = new Workbook(saveFileNames[i].FileName))
                        combinedDoc.Combine(xlsAppend);
                    // Each intermediate file is deleted once merged. Failures are ignored so that
                    // a file that cannot be deleted does not abort the merge.
                    try
                    {
                        File.Delete(saveFileNames[i].FileName);
                    }
                    catch
                    {
                    }
                }

            }
            catch (Exception ex)
            {
                // The error is recorded on the session and then rethrown, so the caller still sees
                // the failure.
                m_Wizard.WizardSession.AddMessage(new Message(
                    "An error occurred merging the spreadsheet: "
                    + ex.Message, MessageLevel.Error));
                throw;
            }

            // The previous workbook is disposed before its reference is replaced, so it is not
            // left open.
            m_XlsPrimary?.Dispose();
            m_XlsPrimary = combinedDoc;

            // Passing the first file's display name makes SaveDocument skip evaluating
            // m_DisplayName.
            return SaveDocument(fragment, firstFile, false, firstFilename, fileGuid, downloadable);
        }

        /// <summary>
        /// Fetches the stored template object for this project, document and wizard version from
        /// the IProjectBinaryStore resolved through the service locator, and casts it to Workbook.
        /// Both store errors and a failed cast land in the catch block and are only logged.
        /// </summary>
        private async System.Threading.Tasks.Task CreateDocumentAsync(WizardFragment fragment, Guid documentGuid)
        {
            try
            {
                var projectStore = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                var doc = await projectStore.GetDocumentObjectAsync(fragment.ProjectGuid, documentGuid, fragment.WizardModel.Version);

                m_XlsPrimary = (Workbook)doc;
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message(
                    "An error occurred loading a Excel template: "
                    + ex.Message, MessageLevel.Error));
            }
        }

        /// <summary>
        /// Placeholders are filled first. Metadata is written next, and RemoveUsedPlaceholders runs
        /// last, after all filling is done.
        /// </summary>
        private async System.Threading.Tasks.Task ParsePlaceholdersAsync()
        {
            await ParseRootAsync();

            SetMetadata();
            RemoveUsedPlaceholders();
        }

        /// <summary>
        /// Applies the licence stamp, resolves the display name and optionally recalculates
        /// formulas. It then takes one of three paths: a single hidden xlsx/xlsm save for templates
        /// flagged HasPlaceholders, a single intermediate save when merging, or one file per
        /// configured output format plus any formats that actions request.
        /// </summary>
        private List<GeneratedFile> SaveDocument(WizardFragment fragment, string filePath, bool mergeDocuments, 
            string displayName, Guid documentGuid, bool downloadable)
        {
            // Demo and trial licences stamp every sheet before any output is written, including
            // merge intermediates.
            var license = Controller.LicenseController.GetLicense(fragment.WizardSession.BusinessUnitGuid);
            if (license.Type == LicenseType.Demo || license.Type == LicenseType.AdvTrial15Day)
                AddDemoWatermark(license.Type);

            List<GeneratedFile> fileNames = new List<GeneratedFile>();

            string fileDisplayName;

            // Normal generation passes an empty display name, so the m_DisplayName expression is
            // evaluated against the fragment. The merge path passes the first file's name instead.
            if (String.IsNullOrEmpty(displayName))
                fileDisplayName = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(
                    m_DisplayName, fragment, null, false);
            else
                fileDisplayName = displayName;

            // Recalculating makes the cached formula results in the saved file reflect the filled
            // cells. A calculation error is logged and saving continues.
            if (m_UpdateDocumentFields)
            {
                try
                {
                    m_XlsPrimary.CalculateFormula();
                }
                catch (Exception ex)
                {
                    m_Wizard.WizardSession.AddMessage(new Message(
                         "An error occurred updating the fields of the presentation - " + ex.Message, MessageLevel.Error));
                }
            }

            //If the document has contents no merge is required. 
            //Just save and return
            if (fragment.Documents.First(d => d.DocumentTemplateModel.DocumentGuid == documentGuid)
                .DocumentTemplateModel.HasPlaceholders)
            {
                // Workbooks with macros are saved as xlsm so that the macros are kept. All others
                // are saved as xlsx.
                m_XlsPrimary.Save(filePath, m_XlsPrimary.HasMacro ? SaveFormat.Xlsm : SaveFormat.Xlsx);
                fileNames.Add(new GeneratedFile(fileDisplayName, filePath, documentGuid, true, null, false, downloadable));
                return fileNames;
            }
            else if (mergeDocuments)
            {
                // Intermediate save for merging; MergeFilesInternal later reads these files back
                // and combines them.
                m_XlsPrimary.Save(filePath, m_XlsPrimary.HasMacro ? SaveFormat.Xlsm : SaveFormat.Xlsx);
                fileNames.Add(new GeneratedFile(fileDisplayName, filePath, documentGuid, false, null, false, downloadable));
            }
            else
            {
                //Save format
                foreach (var docFormat in DocumentFormatOutputs(documentGuid))
                {
                    // One file per output format configured for this document, each at filePath
                    // with that format's extension.
                    AddOutputFormatDocument(docFormat, filePath, fileNames,
                        fileDisplayName, documentGuid, false, downloadable);
                }

                // Custom Document
                foreach (QAWizard.Action action in m_ActionList)
                {
                    // Action custom documents only count when they target this document and name a
                    // real format. Files produced for them are marked hidden and are not
                    // downloadable.
                    foreach (ActionDocument doc in action.ActionModel.CustomDocuments)
                    {
                        if (doc.Format != OutputType.None && doc.DocumentGuid == documentGuid)
                        {
                            // A format already produced by the configured outputs is skipped,
                            // because it would save again to the same path. For example, if the
                            // outputs include SpreadPdf and an action also asks for SpreadPdf, no
                            // second PDF is written.
                            bool alreadyAdded = false;
                            foreach (var docFormat in DocumentFormatOutputs(documentGuid))
                            {
                                if (FormatMatches(docFormat.OutputType, doc.Format))
                                {
                                    alreadyAdded = true;
                                    break;
                                }
                            }

                            if (!alreadyAdded)
                            {
                                AddOutputFormatDocument(
                                    new GroupOutput { OutputType = doc.Format }, filePath, fileNames,
                                    fileDisplayName, doc.DocumentGuid, true, false);
                            }
                        }
                    }
                }

            }

            return fileNames;
        }

        /// <summary>
        /// Any format other than ExcelXlsx or ExcelXlsm gives no extension.
        /// </summary>
        private string GetExtension(TemplateFormatType formatTypeId)
        {
            // The result is appended to the GUID temp file name in GenerateFilesInternalAsync.
            switch (formatTypeId)
            {
                case TemplateFormatType.ExcelXlsx:
                    return ".xlsx";
                case TemplateFormatType.ExcelXlsm:
                    return ".xlsm";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Writes wizard metadata as custom document properties, then fills built-in properties.
        /// The two parts are in separate try blocks, so a failure in the first does not stop the
        /// second, and every exception is swallowed.
        /// </summary>
        private void SetMetadata()
        {
            //Variables
            try
            {
                foreach (MetaData md in m_Wizard.Metadata)
                {
                    bool matched = false;

                    int count = m_XlsPrimary.CustomDocumentProperties.Count;
                    // Case-insensitive linear scan of the existing custom properties. A match
                    // means the template's value is kept unchanged; for example, an existing
                    // "Client" property blocks metadata "client".
                    for (int i = 0; i <= count - 1; i++)
                    {
                        if (m_XlsPrimary.CustomDocumentProperties[i].Name.EqualsIgnoreCase(md.ID))
                        {
                            matched = true;
                            break;
                        }
                    }
                    // Metadata IDs starting with '#' are never written as properties.
                    if (!matched && !md.ID.StartsWith('#'))
                        m_XlsPrimary.CustomDocumentProperties.Add(md.ID.ToString(), md.Value.ToString());
                }
            }
            catch
            {
            }

            //Properties
            try
            {
                // Author and Company come from the session's user variables for the business unit,
                // and Title comes from the project group name.
                BuiltInDocumentPropertyCollection docInfo = m_XlsPrimary.BuiltInDocumentProperties;

                docInfo.Author = m_Wizard.WizardSession.Variables.GetValue("User Full Name", m_Wizard.WizardSession.BusinessUnitGuid, null);
                docInfo.Company = m_Wizard.WizardSession.Variables.GetValue("User Organisation", m_Wizard.WizardSession.BusinessUnitGuid, null);
                docInfo.Title = m_Wizard.WizardModel.ProjectGroupName;
                // Adds a fixed "Generator" custom property.
                m_XlsPrimary.CustomDocumentProperties.Add("Generator", "Powered by Talrarix");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Handles named-range placeholders only; other placeholder types are ignored. The picture
        /// is anchored at the range's top-left cell and sized in points from width and height.
        /// </summary>
        protected override void AddImage(Placeholder thisPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            if (thisPlaceholder.PlaceholderType == PlaceholderType.NamedRange)
            {
                Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(thisPlaceholder.Name);
                if (targetRange != null)
                {
                    if (clearTargetPlaceholder)
                        targetRange.Worksheet.Cells.ClearRange(targetRange.FirstRow, targetRange.FirstColumn, targetRange.FirstRow + targetRange.RowCount - 1, targetRange.FirstColumn + targetRange.ColumnCount - 1);

                    using (MemoryStream imgStream = new MemoryStream(imgBytes))
                    {
                        // Pictures.Add returns the new picture's index, which is used to fetch the
                        // Picture object so its properties can be set.
                        var imgPic = targetRange.Worksheet.Pictures[targetRange.Worksheet.Pictures.Add(targetRange.FirstRow, targetRange.FirstColumn, imgStream)];
                        imgPic.AlternativeText = altText;
                        imgPic.WidthPt = width;
                        imgPic.HeightPt = height;
                    }
                    if (removePlaceholder)
                        m_XlsPrimary.Worksheets.Names.Remove(targetRange.Name);
                }
            }
        }

        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
        }

        protected override void FillDataTable(Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
        }

        protected override void InsertDocumentFragmentBinary(Placeholder target, Stream fragmentData,
            string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            // Nothing is inserted; the session only receives a warning.
            m_Wizard.WizardSession.AddMessage(new Message("Adding a document fragment to a spreadsheet is not supported", MessageLevel.Warning));
        }

        /// <summary>
        /// Spreadsheet form of removing a paragraph. For a named range it deletes the entire rows
        /// the range covers; for a worksheet placeholder it deletes the whole sheet. A missing name
        /// or sheet does nothing.
        /// </summary>
        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
            if (placeholderName.Type == PlaceholderType.NamedRange)
            {
                Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(placeholderName.Name);
                if (targetRange != null)
                {
                    // Rows are deleted from the bottom up so that lower indices stay valid. For
                    // rows 5..7, row 7 is deleted first, then 6, then 5.
                    for (int i = targetRange.FirstRow + targetRange.RowCount - 1; i >= targetRange.FirstRow; i--)
                    {
                        targetRange.Worksheet.Cells.Rows.RemoveAt(i);
                    }
                }
            }
            else if (placeholderName.Type == PlaceholderType.Worksheet)
            {
                Worksheet targetSheet = m_XlsPrimary.Worksheets[placeholderName.Name];
                if (targetSheet != null)
                    m_XlsPrimary.Worksheets.RemoveAt(targetSheet.Index);
            }
        }

        /// <summary>
        /// For a named range, only the name is removed and the cell contents stay. For a worksheet,
        /// the sheet is kept, and it is renamed to the next free counter name only when a counter-1
        /// name for it already exists. Any error is swallowed.
        /// </summary>
        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
            try
            {
                if (placeholderName.Type == PlaceholderType.NamedRange)
                {
                    Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(placeholderName.Name);
                    if (targetRange != null)
                        m_XlsPrimary.Worksheets.Names.Remove(targetRange.Name);
                }
                else if (placeholderName.Type == PlaceholderType.Worksheet)
                {
                    Worksheet newWorksheet = m_XlsPrimary.Worksheets[placeholderName.Name];
                    if (newWorksheet != null && SheetRepeatExists(newWorksheet))
                    {
                        UniquelyRenameSheet(newWorksheet);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Clears or removes what a placeholder covers. Full-row ranges lose their rows, narrower
        /// ranges keep their layout but have their cells cleared, and worksheet placeholders lose
        /// the entire sheet. Any error is swallowed.
        /// </summary>
        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            try
            {
                if (placeholderName.Type == PlaceholderType.NamedRange)
                {
                    if (removeContainingParagraph)
                    {
                        RemoveParagraph(placeholderName);
                    }
                    else
                    {
                        Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(placeholderName.Name);
                        if (targetRange != null)
                        {
                            // Full-row ranges are deleted row by row from the bottom. A narrower
                            // block is only cleared, so cells beside it in the same rows are left
                            // in place.
                            if (IsFullRowRange(targetRange))
                            {
                                for (int i = targetRange.FirstRow + targetRange.RowCount - 1; i >= targetRange.FirstRow; i--)
                                    targetRange.Worksheet.Cells.DeleteRow(i);
                            }
                            else
                            {
                                targetRange.Worksheet.Cells.ClearRange(targetRange.FirstRow, targetRange.FirstColumn, targetRange.FirstRow + targetRange.RowCount - 1, targetRange.FirstColumn + targetRange.ColumnCount - 1);
                            }
                        }
                    }
                }
                else if (placeholderName.Type == PlaceholderType.Worksheet)
                {
                    Worksheet newWorksheet = m_XlsPrimary.Worksheets[placeholderName.Name];
                    if (newWorksheet != null)
                        m_XlsPrimary.Worksheets.RemoveAt(newWorksheet.Index);
                }
            }
            catch
            {
            }
        }

        protected override void RemovePlaceholderContents(Placeholder placeholder)
        {
            // The containing rows are never removed through this overload.
            RemovePlaceholderContents(placeholder.Reference, false);
        }

        protected override void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            // Only named ranges are handled, and the HTML goes into the range's top-left cell
            // alone.
            if (targetPlaceholder.PlaceholderType == PlaceholderType.NamedRange)
            {
                Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(targetPlaceholder.Name);
                if (targetRange != null)
                    targetRange[0, 0].HtmlString = html;
            }
        }

        /// <summary>
        /// Null, DBNull and values whose ToString throws all become empty text. Blank or
        /// whitespace-only text, such as " ", triggers close-gap handling and removal of the
        /// placeholder's name; any other text is written into the range.
        /// </summary>
        protected override void SetPlaceholderText(Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null)
        {
            if (placeholder.PlaceholderType == PlaceholderType.NamedRange)
            {
                string replaceText;
                try
                {
                    if (setText == DBNull.Value || setText == null)
                        replaceText = "";
                    else
                        replaceText = setText.ToString();
                }
                catch
                {
                    replaceText = "";
                }
                if (string.IsNullOrWhiteSpace(replaceText))
                {
                    if (placeholder.HasCloseGap)
                    {
                        // When the close-gap target is the placeholder itself, its rows are
                        // removed. Otherwise only the contents of the close-gap target are
                        // cleared, and its rows stay.
                        if (placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
                        {
                            RemoveParagraph(placeholder.CloseGapPlaceholder);
                        }
                        else
                        {
                            RemovePlaceholderContents(placeholder.CloseGapPlaceholder, false);
                        }
                    }
                    RemovePlaceholder(placeholder.Reference);
                }
                else
                {
                    // Non-empty text is recorded against the close-gap placeholder before the
                    // value is written.
                    RecordClosegapUsage(placeholder.CloseGapPlaceholder);
                    ReplaceText(placeholder.Name, replaceText);
                }
            }
        }

        /// <summary>
        /// Writes to the top-left cell of the named range. PutValue with true converts the string
        /// to a number, date or boolean where it parses as one, so "42" is stored as a number. A
        /// missing name does nothing.
        /// </summary>
        private void ReplaceText(string searchText, string replaceText)
        {
            if (m_EscapeExcel)
            {
                // Escaping happens before the type conversion, so the escaped text is what
                // PutValue parses.
                replaceText = Functions.GetEscapedExcelFormula(replaceText);
            }

            Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(searchText);
            if (targetRange != null)
                targetRange[0, 0].PutValue(replaceText, true);
        }

        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
        }

        /// <summary>
        /// Returns a single-entry list containing one node whose content is copied into a
        /// standalone workbook. A missing named range gives an empty list. A missing worksheet
        /// gives one empty inner list.
        /// </summary>
        protected override List<List<SpreadsheetContentNode>> ExtractContent(PlaceholderReference placeholderName)
        {
            var result = new List<List<SpreadsheetContentNode>>();
            if (placeholderName.Type == PlaceholderType.NamedRange)
            {
                Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(placeholderName.Name);
                if (targetRange == null)
                    return result;

                var currentNode = new List<SpreadsheetContentNode>();

                // Both branches copy whole rows through CloneRow. The Range node also records
                // FirstColumn so that InsertFragment copies only the original column block from
                // the clone.
                if (IsFullRowRange(targetRange))
                {
                    currentNode.Add(new SpreadsheetContentNode
                    {
                        NodeType = SpreadsheetNodeType.Row,
                        RowCount = targetRange.RowCount,
                        ColumnCount = targetRange.ColumnCount,
                        Worksheet = CloneRow(targetRange),
                    });
                    result.Add(currentNode);
                }
                else
                {
                    currentNode.Add(new SpreadsheetContentNode
                    {
                        NodeType = SpreadsheetNodeType.Range,
                        FirstColumn = targetRange.FirstColumn,
                        RowCount = targetRange.RowCount,
                        ColumnCount = targetRange.ColumnCount,
                        Worksheet = CloneRow(targetRange),
                    });
                    result.Add(currentNode);
                }
            }
            else if (placeholderName.Type == PlaceholderType.Worksheet)
            {
                var currentNode = new List<SpreadsheetContentNode>();

                Worksheet sourceSheet = m_XlsPrimary.Worksheets[placeholderName.Name];

                if (sourceSheet != null)
                {
                    currentNode.Add(new SpreadsheetContentNode
                    {
                        NodeType = SpreadsheetNodeType.Worksheet,
                        Worksheet = CloneNode(sourceSheet)
                    });
                }
                result.Add(currentNode);
            }

            return result;
        }

        /// <summary>
        /// Collects every named range defined in each node's standalone workbook, except
        /// excludeName, as a NamedRange reference. The clone methods keep only names inside the
        /// copied area, so this yields the placeholders nested in that content. Worksheet
        /// placeholders are never returned.
        /// </summary>
        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<SpreadsheetContentNode>> content, string excludeName)
        {
            var result = new List<PlaceholderReference>();

            foreach (var item in content)
            {
                foreach (var node in item)
                {
                    Range[] names = node.Worksheet.Workbook.Worksheets.GetNamedRanges();

                    if (names != null)
                    {
                        foreach (Aspose.Cells.Range rng in names)
                        {
                            if (rng.Name != excludeName)
                            {
                                result.Add(new PlaceholderReference()
                                {
                                    Name = rng.Name,
                                    Type = PlaceholderType.NamedRange
                                });
                            }

                        }
                    }

                }
            }

            return result;
        }

        /// <summary>
        /// Pastes the first node of the first list after the target placeholder. Every exception is
        /// swallowed and null is returned on every path. An empty inner list, such as a missing
        /// worksheet from ExtractContent, fails at the index and is swallowed in the same way.
        /// </summary>
        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<SpreadsheetContentNode>> sourceContentList,
            PlaceholderReference targetPlaceholder, bool lastItem)
        {
            try
            {
                if (targetPlaceholder.Type == PlaceholderType.NamedRange)
                {
                    var sourceContent = sourceContentList[0][0];

                    Range targetRange = m_XlsPrimary.Worksheets.GetRangeByName(targetPlaceholder.Name);
                    if (targetRange == null)
                        return null;

                    // Cursor is the row just below the target range. For a target at rows 3..4
                    // (FirstRow 2, RowCount 2), the cursor is 4 and the new rows start at Excel
                    // row 5.
                    var targetCursor = targetRange.FirstRow + targetRange.RowCount;

                    // Inserting rows first pushes existing content down, so the copy does not
                    // overwrite cells below the target.
                    targetRange.Worksheet.Cells.InsertRows(targetCursor, sourceContent.RowCount, true);

                    //Copy content
                    if (sourceContent.NodeType == SpreadsheetNodeType.Row)
                    {
                        // Row nodes copy entire rows, starting from row 0 of the clone.
                        targetRange.Worksheet.Cells.CopyRows(sourceContent.Worksheet.Cells,
                            0, targetCursor, sourceContent.RowCount);
                    }
                    else
                    {
                        // Range nodes copy only the column block. It is placed at the target's
                        // first column and read from the clone at the recorded FirstColumn.
                        Aspose.Cells.Range newRange = targetRange.Worksheet.Cells.CreateRange(
                            targetCursor, targetRange.FirstColumn, sourceContent.RowCount,
                            sourceContent.ColumnCount);
                        Aspose.Cells.Range sourceRange = sourceContent.Worksheet.Cells.CreateRange(
                            0, sourceContent.FirstColumn, sourceContent.RowCount, sourceContent.ColumnCount);

                        newRange.Copy(sourceRange);

                        //Copy merge names 
                        Range[] names = targetRange.Worksheet.Workbook.Worksheets.GetNamedRanges();

                        if (names != null)
                        {
                            foreach (Aspose.Cells.Range rng in names)
                            {
                                // Names on the same sheet whose bottom edge lines up with the
                                // target's are redefined to also cover the inserted rows. For a
                                // name starting at row 0 with RowCount 4 and a 2-row insert,
                                // RowCount becomes 6.
                                if (rng.Worksheet == targetRange.Worksheet &&
                                    rng.FirstRow + rng.RowCount == targetRange.FirstRow + targetRange.RowCount)
                                {
                                    var r = targetRange.Worksheet.Cells.CreateRange(
                                        rng.FirstRow, rng.FirstColumn, rng.RowCount + sourceRange.RowCount,
                                        rng.ColumnCount);
                                    r.Name = rng.Name;
                                }
                            }
                        }
                    }

                    //Copy source names
                    Range[] sourceNames = sourceContent.Worksheet.Workbook.Worksheets.GetNamedRanges();
                    if (sourceNames != null)
                    {
                        foreach (Aspose.Cells.Range rng in sourceNames)
                        {
                            // Names from the clone are re-created shifted down by the cursor. A
                            // name at clone row 1 with cursor 4 lands at row 5.
                            var r = targetRange.Worksheet.Cells.CreateRange(
                                targetCursor + rng.FirstRow,
                                rng.FirstColumn, rng.RowCount, rng.ColumnCount);
                            r.Name = rng.Name;
                        }
                    }

                }
                else if (targetPlaceholder.Type == PlaceholderType.Worksheet)
                {
                    var sourceContent = sourceContentList[0][0];

                    Worksheet targetSheet = m_XlsPrimary.Worksheets[targetPlaceholder.Name];

                    //Workaround to ensure target sheet does not get destroyed
                    UniquelyRenameSheet(targetSheet);

                    // The new sheet takes the placeholder's original name, the target sheet's
                    // type, and the position right after the renamed target.
                    Worksheet newWorksheet = m_XlsPrimary.Worksheets.Insert(targetSheet.Index + 1, targetSheet.Type, targetPlaceholder.Name);

                    Worksheet sourceSheet = sourceContent.Worksheet;

                    newWorksheet.Copy(sourceSheet);

                    Range[] names = sourceContent.Worksheet.Workbook.Worksheets.GetNamedRanges();

                    if (names != null)
                    {
                        foreach (Aspose.Cells.Range rng in names)
                        {
                            // Source sheet names are re-created at the same coordinates on the new
                            // sheet.
                            var r = newWorksheet.Cells.CreateRange(rng.FirstRow,
                                rng.FirstColumn, rng.RowCount, rng.ColumnCount);
                            r.Name = rng.Name;
                        }
                    }
                }
            }
            catch 
            {
            }
            return null;
        }

        /// <summary>
        /// Saves m_XlsPrimary once per output type at filePath with the extension swapped, so
        /// "x.xlsx" becomes "x.pdf", and records the file. Output types not listed in the switch
        /// produce no file.
        /// </summary>
        private void AddOutputFormatDocument(GroupOutput outputFormat, string filePath, 
            List<GeneratedFile> fileNames, string fileDisplayName, Guid documentGuid, bool hidden, 
            bool downloadable)
        {
            switch (outputFormat.OutputType)
            {
                case OutputType.Xlsx:
                    // An Xlsx request is written as xlsm when the workbook has macros, so the
                    // macros are kept.
                    if (m_XlsPrimary.HasMacro)
                    {
                        m_XlsPrimary.Save(Path.ChangeExtension(filePath, "xlsm"), SaveFormat.Xlsm);
                        fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xlsm"), documentGuid, hidden, null, false, downloadable));
                    }
                    else
                    {
                        m_XlsPrimary.Save(Path.ChangeExtension(filePath, "xlsx"), SaveFormat.Xlsx);
                        fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xlsx"), documentGuid, hidden, null, false, downloadable));
                    }

                    break;
                case OutputType.Xls:
                    m_XlsPrimary.Save(Path.ChangeExtension(filePath, "xls"), SaveFormat.Excel97To2003);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xls"), documentGuid, hidden, null, false, downloadable));

                    break;
                case OutputType.SpreadXps:
                    m_XlsPrimary.Save(Path.ChangeExtension(filePath, "xps"), SaveFormat.Xps);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "xps"), documentGuid, hidden, null, false, downloadable));

                    break;
                case OutputType.Ods:
                    m_XlsPrimary.Save(Path.ChangeExtension(filePath, "ods"), SaveFormat.Ods);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "ods"), documentGuid, hidden, null, false, downloadable));

                    break;
                case OutputType.SpreadPdf:
                case OutputType.SpreadPdfA:
                    PdfSaveOptions pdfSaveOptions = new PdfSaveOptions();

                    // The PdfA variant differs only in setting PDF/A-1b compliance.
                    if (outputFormat.OutputType == OutputType.SpreadPdfA)
                        pdfSaveOptions.Compliance = PdfCompliance.PdfA1b;

                    m_XlsPrimary.Save(Path.ChangeExtension(filePath, "pdf"), pdfSaveOptions);
                    fileNames.Add(new GeneratedFile(fileDisplayName, Path.ChangeExtension(filePath, "pdf"), documentGuid, hidden, null, false, downloadable));

                    break;
            }
        }

        private bool FormatMatches(OutputType formatOne, OutputType formatTwo)
        {
            return formatOne == formatTwo;
        }

        /// <summary>
        /// 256 and 16384 are the column limits of the xls and xlsx formats, so a range spanning
        /// either count is treated as whole rows. Any narrower range is a block.
        /// </summary>
        private bool IsFullRowRange(Aspose.Cells.Range range)
        {
            return (range.ColumnCount == 256 || range.ColumnCount == 16384);
        }

        /// <summary>
        /// Copies a worksheet into a new workbook that holds only that sheet, with the same sheet
        /// name. Named ranges that belong to the source sheet are re-created at the same
        /// coordinates.
        /// </summary>
        private Aspose.Cells.Worksheet CloneNode(Aspose.Cells.Worksheet sheet)
        {
            var newDoc = new Aspose.Cells.Workbook();

            // The new workbook's default sheets are cleared so the copy is its only sheet.
            newDoc.Worksheets.Clear();
            var targetSheet = newDoc.Worksheets.Add(sheet.Name);

            //Copy sheet
            targetSheet.Copy(sheet);

            //Copy relevant named ranges
            Range[] names = sheet.Workbook.Worksheets.GetNamedRanges();

            if (names != null)
            {
                foreach (Aspose.Cells.Range rng in names)
                {
                    if (rng.Worksheet == sheet)
                    {
                        var rng2 = targetSheet.Cells.CreateRange(rng.FirstRow, rng.FirstColumn, rng.RowCount, rng.ColumnCount);
                        rng2.Name = rng.Name;
                    }
                }
            }

            return targetSheet;
        }

        /// <summary>
        /// Copies the range's rows into row 0 onward of a fresh sheet in a new workbook. It then
        /// keeps only those names that lie entirely inside the range's rectangle on the source
        /// sheet, with their rows rebased. For a range starting at row 9, a name at row 10 becomes
        /// row 1 in the clone, and its column stays the same.
        /// </summary>
        private Aspose.Cells.Worksheet CloneRow(Aspose.Cells.Range range)
        {
            var newDoc = new Aspose.Cells.Workbook();

            // The fresh sheet is the one added here; the new workbook's default sheet is left
            // untouched.
            Aspose.Cells.Worksheet targetSheet = newDoc.Worksheets[newDoc.Worksheets.Add()];

            targetSheet.Cells.CopyRows(range.Worksheet.Cells, range.FirstRow, 0, range.RowCount);

            var names = (targetSheet.Workbook.Worksheets.GetNamedRanges() ?? new Range[0]).ToList();

            //Remove the named ranges copied with the rows. Doing this in a separate loop
            //to avoid modifying the collection as it is being iterated over.
            foreach (var rng in names)
            {
                newDoc.Worksheets.Names.Remove(rng.Name);
            }

            Aspose.Cells.Range[] sourceNames = range.Worksheet.Workbook.Worksheets.GetNamedRanges();
            if (sourceNames != null)
            {
                foreach (Aspose.Cells.Range rng in sourceNames)
                {
                    // A name qualifies only when its whole rectangle sits within the source range,
                    // on the same sheet.
                    if (rng.Worksheet == range.Worksheet &&
                        rng.FirstRow >= range.FirstRow &&
                        rng.FirstRow + rng.RowCount <= range.FirstRow + range.RowCount &&
                        rng.FirstColumn >= range.FirstColumn &&
                        rng.FirstColumn + rng.ColumnCount <= range.FirstColumn + range.ColumnCount)
                    {
                        var firstRow = rng.FirstRow - range.FirstRow;
                        var rowCount = rng.RowCount;
                        if (firstRow < 0)
                        {
                            rowCount += firstRow;
                            firstRow = 0;
                        }

                        var r = targetSheet.Cells.CreateRange(firstRow, rng.FirstColumn, rowCount, rng.ColumnCount);
                        r.Name = rng.Name;
                    }
                }
            }

            return targetSheet;
        }

        /// <summary>
        /// Formats the counter-1 rename of this sheet and reports whether a sheet with that name
        /// exists. The name is cut to 26 characters first, the same way UniquelyRenameSheet cuts
        /// it, so both produce the same names.
        /// </summary>
        private bool SheetRepeatExists(Worksheet sheet)
        {
            var sheetName = sheet.Name;
            if (sheetName.Length > 26)
            {
                sheetName = sheetName.Substring(0, 26);
            }
            string newSheetName = string.Format(Resources.Strings.SheetRenameCounter, sheetName, 1);

            return m_XlsPrimary.Worksheets[newSheetName] != null;
        }

        /// <summary>
        /// Tries counter values 1, 2, 3 and so on with the same format until no sheet has the
        /// resulting name, then renames the sheet to it. The counter is incremented after
        /// formatting, so newSheetName always holds the last name tried.
        /// </summary>
        private void UniquelyRenameSheet(Worksheet sheet)
        {
            string newSheetName = string.Empty;
            var sheetName = sheet.Name;

            var i = 1;

            if (sheetName.Length > 26)
            {
                sheetName = sheetName.Substring(0, 26);
            }

            while (true)
            {
                newSheetName = string.Format(Resources.Strings.SheetRenameCounter, sheetName, i);

                i++;

                Worksheet targetExistanceCheckSheet = m_XlsPrimary.Worksheets[newSheetName];

                if (targetExistanceCheckSheet == null)
                    break;
            }


            sheet.Name = newSheetName;
        }

        /// <summary>
        /// For each sheet, overwrites cell A1 with the licence stamp in red 14pt text on white,
        /// autofits its column and row, and protects the sheet against all changes.
        /// </summary>
        private void AddDemoWatermark(LicenseType licenseType)
        {
            foreach (Worksheet sheet in m_XlsPrimary.Worksheets)
            {
                // Any existing value or style in A1 is replaced.
                Cell watermarkCell = sheet.Cells[0, 0];
                Aspose.Cells.Style newStyle = watermarkCell.GetStyle();
                newStyle.Pattern = BackgroundType.Solid;
                newStyle.BackgroundColor = Color.White;
                newStyle.Font.Color = Color.Red;
                newStyle.Font.Size = 14;
                newStyle.Font.Name = "Times New Roman";
                watermarkCell.SetStyle(newStyle);

                watermarkCell.PutValue(GeneratedDocumentStamp(licenseType, " " + "\n"));
                sheet.AutoFitColumn(0);
                sheet.AutoFitRow(0);
                sheet.Protect(ProtectionType.All);

                //Protect unlocked cells from modification.
                //Aspose isn't using this all the time, so we need to set a random 
                //password to the sheet.
                sheet.Protection.Password = Guid.NewGuid().ToString();
            }
        }

        public override void Dispose()
        {
            // The base class is disposed first, and then the workbook currently held in
            // m_XlsPrimary.
            base.Dispose();
            if (m_XlsPrimary != null)
                m_XlsPrimary.Dispose();
        }
    }
}
