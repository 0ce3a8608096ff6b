/*
 * Keeps a set of template files, each keyed by a Guid, in two parallel dictionaries of path and
 * format, and connects them to Word, Excel and PowerPoint through COM automation and to Aspose
 * libraries for reading. Office instances are created lazily by the WordApp, ExcelApp and
 * PowerPointApp getters. Each getter probes its cached instance and rebuilds it when the probe
 * fails, dropping the documents tracked for it. Live Office objects sit in m_AutomationDocuments;
 * the save and close handlers map an Office object back to its Guid by full name and copy its
 * content to the registered path, using m_DynamicSave and m_DynamicClose to ignore events raised
 * by this class's own saves and closes. Placeholder and style queries reload every registered file
 * from disk through GetAsposeDocuments and pass the loaded objects to an Inspector, while Word
 * also serves as the spell checker.
 */
namespace Cybevex.Designer
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.Linq;
    using System.Text;
    using Cybevex.Designer;
    using Cybevex.DocumentInfo;
    using Cybevex.Model;
    using Microsoft.Office.Interop.Excel;
    using Microsoft.Office.Interop.PowerPoint;
    using Microsoft.Office.Interop.Word;
    using Microsoft.VisualBasic;
    using Microsoft.Win32;
    using Aspose.Slides;    
    using Aspose.Cells;
    using SaveFormat = Aspose.Cells.SaveFormat;    
    using Aspose.Words;
    using Aspose.Pdf;

    /// <summary>
    /// The DocumentInterface class lets us interact with the spell checker on a document
    /// </summary>
    public partial class DocumentInterface
    {
        //Used to contain the application for spell checking
        private Microsoft.Office.Interop.Word.Application m_WordApp;
        /// <summary>
        /// Cached PowerPoint instance, normally read through PowerPointApp so a dead process is
        /// detected and replaced. HideDocument tests the raw field so that hiding never starts
        /// PowerPoint.
        /// </summary>
        private Microsoft.Office.Interop.PowerPoint.Application m_PowerPointApp;
        /// <summary>
        /// Cached Excel instance, handled the same way as the PowerPoint one.
        /// </summary>
        private Microsoft.Office.Interop.Excel.Application m_ExcelApp;
        /// <summary>
        /// True while this class closes Office documents itself, so the close handlers do not treat
        /// those Close calls as a user closing the document. CloseAutomationDocument resets it in a
        /// finally block and HideDocument resets it in its catch, so a failure does not leave it
        /// set.
        /// </summary>
        private bool m_DynamicClose = false;
        /// <summary>
        /// True while a save handler runs its own SaveAs or SaveCopyAs, so the save event those
        /// calls raise is ignored instead of re-entering the handler.
        /// </summary>
        private bool m_DynamicSave = false;
        /// <summary>
        /// Reset to Guid.Empty whenever the document it names, or every document, is closed.
        /// </summary>
        private Guid m_CurrentDocument;
        /// <summary>
        /// Live Office object per document Guid: a Word Document, an Excel Workbook or a PowerPoint
        /// Presentation. Code here tells them apart with is-checks and treats anything that is
        /// neither a Presentation nor a Workbook as a Word document.
        /// </summary>
        private Dictionary<Guid, object> m_AutomationDocuments = new Dictionary<Guid, object>();
        /// <summary>
        /// Registered path of each document Guid, kept in step with m_FileTypes by RegisterDocument
        /// and CloseDocument. These are the files the placeholder queries load and the files the
        /// save handlers copy into.
        /// </summary>
        private Dictionary<Guid, string> m_FileNames = new Dictionary<Guid, string>();
        /// <summary>
        /// Format of each registered document. It decides which library loads the file in
        /// GetAsposeDocuments and which save format the handlers pass to Office.
        /// </summary>
        private Dictionary<Guid, TemplateFormatType> m_FileTypes = new Dictionary<Guid, TemplateFormatType>();
        /// <summary>
        /// Extracts placeholder lists and style data from the library-loaded documents.
        /// </summary>
        private Inspector m_DocumentInfo = new Inspector();
        /// <summary>
        /// Set when BeginSpellcheck had to add a blank hidden Word document.
        /// </summary>
        private bool m_CloseTempDoc;

        /// <summary>
        /// Set to true by a new, closed or saved document, and by HideDocument when it finds
        /// unsaved Word edits; nothing here sets it back to false.
        /// </summary>
        public bool Changed { get; set; }

        public DocumentInterface()
        {
            // Runs once at construction, before this instance creates or loads any Aspose
            // document.
            Cybevex.License.LicenseOptions.SetLicense();
        }

        private static readonly NLog.Logger m_Log = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Returns the live dictionary, not a copy. Changes made through it skip RegisterDocument
        /// and can leave FileTypes without a matching key, which makes the m_FileTypes lookup in
        /// GetAsposeDocuments throw.
        /// </summary>
        public Dictionary<Guid, string> Filenames
        {
            get { return m_FileNames; }
        }

        public Dictionary<Guid, TemplateFormatType> FileTypes
        {
            // Also the live dictionary, shared with every method here.
            get { return m_FileTypes; }
        }

        /// <summary>
        /// Creates Word lazily, or checks that the cached instance is still alive before returning
        /// it. On a failed check, the Word entries are dropped and CreateWord is called again; the
        /// getter returns whatever m_WordApp then holds.
        /// </summary>
        private Microsoft.Office.Interop.Word.Application WordApp
        {
            get
            {
                if (m_WordApp == null)
                {
                    CreateWord();
                }
                else
                {
                    //Verify our Word application has not been closed in the mean time
                    try
                    {
                        // Reading Left is only a probe: a COM call on a dead instance throws, and
                        // the value itself is discarded.
                        int _ = m_WordApp.Left;
                    }
                    catch (Exception ex)
                    {
                        m_Log.Log(NLog.LogLevel.Error, ex, "Error accessing existing Word object, recreating...");
                        m_WordApp = null;
                        // Every cached Word document belongs to the dead instance, so those entries
                        // are dropped. Entries held for the other Office applications stay.
                        foreach (Guid key in m_AutomationDocuments.Where(kv => !(kv.Value is Microsoft.Office.Interop.PowerPoint.Presentation) && !(kv.Value is Microsoft.Office.Interop.Excel.Workbook)).Select(kv => kv.Key).ToList())
                        {
                            m_AutomationDocuments.Remove(key);
                        }
                        // Rebuilt only after the stale entries are gone, so no tracked entry
                        // points into the dead process.
                        CreateWord();
                    }
                }

                return m_WordApp;
            }
        }

        /// <summary>
        /// Same probe-and-rebuild as WordApp, but on failure only Presentation entries are dropped.
        /// </summary>
        private Microsoft.Office.Interop.PowerPoint.Application PowerPointApp
        {
            get
            {
                if (m_PowerPointApp == null)
                {
                    CreatePowerPoint();
                }
                else
                {
                    //Verify our PowerPoint application has not been closed in the mean time
                    try
                    {
                        int _ = m_PowerPointApp.Left;
                    }
                    catch (Exception ex)
                    {
                        m_Log.Log(NLog.LogLevel.Error, ex, "Error accessing existing PowerPoint object, recreating...");
                        m_PowerPointApp = null;
                        foreach (Guid key in m_AutomationDocuments.Where(kv => kv.Value is Microsoft.Office.Interop.PowerPoint.Presentation).Select(kv => kv.Key).ToList())
                        {
                            m_AutomationDocuments.Remove(key);
                        }
                        CreatePowerPoint();
                    }
                }

                return m_PowerPointApp;
            }
        }

        /// <summary>
        /// Same probe-and-rebuild as WordApp, but on failure only Workbook entries are dropped.
        /// </summary>
        private Microsoft.Office.Interop.Excel.Application ExcelApp
        {
            get
            {
                if (m_ExcelApp == null)
                {
                    CreateExcel();
                }
                else
                {
                    //Verify our Excel application has not been closed in the mean time
                    try
                    {
                        int _ = m_ExcelApp.Left;
                    }
                    catch (Exception ex)
                    {
                        m_Log.Log(NLog.LogLevel.Error, ex, "Error accessing existing Excel object, recreating...");
                        m_ExcelApp = null;
                        foreach (Guid key in m_AutomationDocuments.Where(kv => kv.Value is Microsoft.Office.Interop.Excel.Workbook).Select(kv => kv.Key).ToList())
                        {
                            m_AutomationDocuments.Remove(key);
                        }
                        CreateExcel();
                    }
                }

                return m_ExcelApp;
            }
        }

        /// <summary>
        /// Gets the file formats that we can work with
        /// </summary>
        public FormatTypeCollection SupportedFileFormats
        {
            // Builds a new collection on every read.
            get { return GetFileFormats(false); }
        }

        public FormatTypeCollection SupportedLayoutFileFormats
        {
            // Layout variant: only the three Word formats.
            get { return GetFileFormats(true); }
        }

        /// <summary>
        /// Returns the formats in a fixed order with the Word ones first. With isLayout true the
        /// list stops after the three Word formats. With false it continues with PowerPoint, the
        /// two Excel formats, XSD, PDF, text, HTML, CSV and JSON, twelve entries in all.
        /// </summary>
        public FormatTypeCollection GetFileFormats(bool isLayout)
        {
            FormatTypeCollection results = new FormatTypeCollection();

            FormatType newFormat = new FormatType();
            newFormat.FormatTypeId = TemplateFormatType.WordDocx;
            newFormat.Name = "Microsoft Word Document";
            results.Add(newFormat);

            newFormat = new FormatType();
            newFormat.FormatTypeId = TemplateFormatType.WordDocm;
            newFormat.Name = "Microsoft Word Macro-Enabled Document";
            results.Add(newFormat);
            
            newFormat = new FormatType();
            newFormat.FormatTypeId = TemplateFormatType.WordBinary;
            newFormat.Name = "Microsoft Word 97-2003 Document";
            results.Add(newFormat);

            if (!isLayout)
            {
                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.PowerPointPptx;
                newFormat.Name = "Microsoft PowerPoint Presentation";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.ExcelXlsx;
                newFormat.Name = "Microsoft Excel Spreadsheet";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.ExcelXlsm;
                newFormat.Name = "Microsoft Excel Macro-Enabled Spreadsheet";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Xsd;
                newFormat.Name = "XML From Schema File (.xsd)";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Pdf;
                newFormat.Name = "PDF Document (.pdf)";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Txt;
                newFormat.Name = "Text (.txt)";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Html;
                newFormat.Name = "Html (.html)";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Csv;
                newFormat.Name = "Csv (.csv)";
                results.Add(newFormat);

                newFormat = new FormatType();
                newFormat.FormatTypeId = TemplateFormatType.Json;
                newFormat.Name = "JSON From Schema File (.json)";
                results.Add(newFormat);
            }

            return results;
        }

        /// <summary>
        /// Attempts to save the current document - if fails, doesn't
        /// </summary>
        public void SaveDocument()
        {
            // Saves every tracked Office object that reports unsaved changes, using each
            // application's own Save, so each file goes to the path its Office object has open.
            // Anything that is neither a Word Document nor a Workbook is cast to Presentation. The
            // try wraps the whole loop, so one failing save is logged and the remaining documents
            // are skipped.
            try
            {
                foreach (object automationDoc in m_AutomationDocuments.Values)
                {
                    if (automationDoc is Microsoft.Office.Interop.Word.Document)
                    {
                        if (!((Microsoft.Office.Interop.Word.Document)automationDoc).Saved)
                        {
                            ((Microsoft.Office.Interop.Word.Document)automationDoc).Save();
                        }
                    }
                    else if (automationDoc is Microsoft.Office.Interop.Excel.Workbook)
                    {
                        if (!((Microsoft.Office.Interop.Excel.Workbook)automationDoc).Saved)
                        {
                            ((Microsoft.Office.Interop.Excel.Workbook)automationDoc).Save();
                        }
                    }
                    else
                    {
                        // PowerPoint reports Saved as an MsoTriState, so it is compared with
                        // msoFalse rather than tested as a bool.
                        if (((Microsoft.Office.Interop.PowerPoint.Presentation)automationDoc).Saved == Microsoft.Office.Core.MsoTriState.msoFalse)
                        {
                            ((Microsoft.Office.Interop.PowerPoint.Presentation)automationDoc).Save();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error saving document");
            }
        }

        /// <summary>
        /// Adds or overwrites the path and format for docGuid. Presence is tested on m_FileNames
        /// only, so both dictionaries must hold the same keys. Otherwise the Add on m_FileTypes
        /// throws after the name was already added, and the error is only logged.
        /// </summary>
        public void RegisterDocument(Guid docGuid, TemplateFormatType formatType, string filename)
        {
            try
            {
                if (!m_FileNames.ContainsKey(docGuid))
                {
                    m_FileNames.Add(docGuid, filename);
                    m_FileTypes.Add(docGuid, formatType);
                }
                else
                {
                    m_FileNames[docGuid] = filename;
                    m_FileTypes[docGuid] = formatType;
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error registering document");
            }
        }

        #region "Closing"

        /// <summary>
        /// Attempts to close all of our opened documents
        /// </summary>
        public void CloseDocuments()
        {
            // Closes each tracked Office document through CloseDocument, which catches its own
            // errors, then clears all registrations. Documents registered without an Office object
            // are not closed one by one; the Clear calls drop them, so Changed is not raised for
            // them.
            try
            {
                // Snapshot of the keys, because CloseDocument removes entries and would break
                // enumeration of the live key collection.
                List<Guid> kvList = m_AutomationDocuments.Keys.ToList();
                for (int i = kvList.Count - 1; i >= 0; i--)
                {
                    CloseDocument(kvList[i]);
                }
            }
            finally
            {
                // Runs even if a close escapes, so no current document survives a bulk close.
                m_CurrentDocument = Guid.Empty;
            }

            m_FileNames.Clear();
            m_FileTypes.Clear();
        }

        private void CloseAutomationDocuments()
        {
            try
            {
                // Like CloseDocuments, but m_FileNames and m_FileTypes are kept, so the documents
                // stay registered and can still be loaded from their registered paths.
                // HideDocument uses this when it terminates Word. An exception from one close
                // stops the loop.
                List<Guid> kvList = m_AutomationDocuments.Keys.ToList();
                for (int i = kvList.Count - 1; i >= 0; i--)
                {
                    CloseAutomationDocument(kvList[i]);
                }
            }
            finally
            {
                m_CurrentDocument = Guid.Empty;
            }
        }

        /// <summary>
        /// Attempts to close one of our opened documents
        /// </summary>
        /// <param name="docGuid"></param>
        public void CloseDocument(Guid docGuid)
        {
            // GetDocGuid returns Guid.Empty for untracked objects, so Empty is never a valid key
            // and is ignored here.
            if (docGuid != Guid.Empty)
            {
                try
                {
                    // Note: Automation file may not necessarily exist.
                    CloseAutomationDocument(docGuid);
                    // Registrations are removed only after the Office object closed; if
                    // CloseAutomationDocument throws, the catch leaves the registration in place.
                    m_FileNames.Remove(docGuid);
                    m_FileTypes.Remove(docGuid);

                    if (m_CurrentDocument == docGuid)
                    {
                        m_CurrentDocument = Guid.Empty;
                    }

                    // Set even when docGuid was neither tracked nor registered.
                    this.Changed = true;
                }
                catch (Exception ex)
                {
                    m_Log.Log(NLog.LogLevel.Error, ex, "Error closing document - " + docGuid, ex);
                }
            }
        }

        private void CloseAutomationDocument(Guid docGuid)
        {
            // Closes the Office object for docGuid, if one is tracked, and then deletes the file
            // it had open; an unknown Guid does nothing.
            if (m_AutomationDocuments.Keys.Contains(docGuid))
            {
                string filename = null;
                // Marks the close as this class's own, so the Office close handlers skip it.
                m_DynamicClose = true;
                try
                {
                if (m_AutomationDocuments[docGuid] is Microsoft.Office.Interop.PowerPoint.Presentation)
                {
                    // FullName is read before Close, because the object can no longer be queried
                    // after it.
                    filename = ((Microsoft.Office.Interop.PowerPoint.Presentation)m_AutomationDocuments[docGuid]).FullName;
                    ((Microsoft.Office.Interop.PowerPoint.Presentation)m_AutomationDocuments[docGuid]).Close();
                }
                else
                    if (m_AutomationDocuments[docGuid] is Microsoft.Office.Interop.Excel.Workbook)
                    {
                        filename = ((Microsoft.Office.Interop.Excel.Workbook)m_AutomationDocuments[docGuid]).FullName;
                        ((Microsoft.Office.Interop.Excel.Workbook)m_AutomationDocuments[docGuid]).Close();
                    }
                    else
                    {
                        filename = ((Microsoft.Office.Interop.Word.Document)m_AutomationDocuments[docGuid]).FullName;
                        Microsoft.Office.Interop.Word._Document doc = (Microsoft.Office.Interop.Word._Document)m_AutomationDocuments[docGuid];
                        // The argument is SaveChanges, so Word discards unsaved edits without
                        // asking.
                        doc.Close(false);
                    }
                // Removed only after a successful Close. A throwing Close leaves the entry and
                // skips the deletion below, since the exception leaves the method once the finally
                // has run.
                m_AutomationDocuments.Remove(docGuid);
                }
                finally
                {
                    m_DynamicClose = false;
                }

                // Forces collection and finalization of released COM wrappers before the file is
                // deleted.
                this.GcCollect();
                
                try
                {
                    // Deletes the path read from the Office object. A file that is still locked or
                    // already gone is ignored.
                    System.IO.File.Delete(filename);
                }
                catch { }
            }

        }
        #endregion

        /// <summary>
        /// Handles scenarios where a document can be edited
        /// </summary>
        /// <param name="formatType"></param>
        /// <returns></returns>
        public bool CanEditDocument(TemplateFormatType formatType)
        {
            // Office formats are editable only when their application's ProgID is registered on
            // this machine, while XSD and text are always editable. Every other format, such as
            // PDF, HTML, CSV or JSON, returns false. Example: ExcelXlsm without Excel falls
            // through all checks and returns false.
            if (formatType == TemplateFormatType.ExcelXlsx
                || formatType == TemplateFormatType.ExcelXlsm)
            {
                if (this.HasExcel())
                {
                    return true;
                }
            }

            if (formatType == TemplateFormatType.PowerPointPptx)
            {
                if (this.HasPowerPoint())
                {
                    return true;
                }
            }

            if ((formatType == TemplateFormatType.WordBinary || formatType == TemplateFormatType.WordDocm ||
                formatType == TemplateFormatType.WordDocx) && HasWord())
            {
                return true;
            }

            // Other file types
            if (formatType == TemplateFormatType.Xsd)
            {
                return true;
            }
            
            if (formatType == TemplateFormatType.Txt)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Opens the specified document for viewing only.
        /// </summary>
        /// <param name="docGuid">Guid of the specified document to be viewed.</param>
        public void ViewDocument(Guid docGuid)
        {
            // Opens a throwaway copy, so the registered file itself is never handed to the viewer.
            // The last 20 characters of the registered path are replaced with a 16-digit timestamp
            // plus .tmp, and ChangeExtension then swaps .tmp for the format's extension. The
            // registered file is copied over that name and the copy is passed to Process.Start. A
            // Guid missing from m_FileNames throws KeyNotFoundException.
            string original = m_FileNames[docGuid];
            string safeName = GetNewAutomationFileName(m_FileNames[docGuid]);
            safeName = System.IO.Path.ChangeExtension(safeName, FormatType.GetExtension(m_FileTypes[docGuid]));
            System.IO.File.Copy(original, safeName, true);
            System.Diagnostics.Process.Start(safeName);
        }

        /// <summary>
        /// Hide Word and only have it visible if we are viewing
        /// </summary>
        public void HideDocument()
        {
            // Hides or shuts down the Office instances this class drives. Word keeps running but
            // invisible, unless it holds a document this class does not track; then tracked work
            // is saved and closed and Word is terminated. PowerPoint presentations and Excel
            // workbooks are written back and closed, and each application is terminated once it
            // has no open files left.
            try
            {
                // Tests the field rather than the WordApp getter, so hiding never starts Word.
                if (m_WordApp != null)
                {
                    foreach (Microsoft.Office.Interop.Word.Document automationDoc in WordApp.Documents)
                    {
                        // An untracked document means Word holds files this class does not own.
                        // The break stops enumerating the Documents collection of an application
                        // that was just terminated.
                        if (GetDocGuid(automationDoc) == Guid.Empty)
                        {
                            m_Log.Info("Other documents in our Word instance, recreating...");
                            SaveDocument();
                            CloseAutomationDocuments();
                            TerminateWordApp();
                            break;
                        }
                        
                        // Any unsaved tracked document marks the whole set as changed.
                        if (!automationDoc.Saved)
                        {
                            this.Changed = true;
                        }
                    }

                    WordApp.Visible = false;
                }

                if (m_PowerPointApp != null)
                {
                    // Without this flag, each Close below would reach
                    // PowerPointApp_PresentationClose as a close from outside.
                    m_DynamicClose = true;

                    List<System.Guid> kvList = m_AutomationDocuments.Keys.ToList();
                    // Keys are snapshotted and walked backwards because entries are removed during
                    // the loop.
                    for (int i = kvList.Count - 1; i >= 0; i--)
                    {
                        Guid documentGuid = kvList[i];
                        object presentation = m_AutomationDocuments[documentGuid];
                        if (presentation is Microsoft.Office.Interop.PowerPoint.Presentation)
                        {
                            // Pending edits are saved to the path the presentation has open before
                            // it is closed.
                            if (((Microsoft.Office.Interop.PowerPoint.Presentation)presentation).Saved == Microsoft.Office.Core.MsoTriState.msoFalse)
                            {
                                ((Microsoft.Office.Interop.PowerPoint.Presentation)presentation).Save();
                            }
                            ((Microsoft.Office.Interop.PowerPoint.Presentation)presentation).Close();
                            m_AutomationDocuments.Remove(documentGuid);
                        }
                    }

                    m_DynamicClose = false;

                    // Counts every open presentation, including untracked ones, through the
                    // probing getter; PowerPoint is terminated only when none remain.
                    if (this.PowerPointApp.Presentations.Count == 0)
                    {                        
                        GcCollect();
                        TerminatePowerPointApp(false);
                    }
                }

                if (m_ExcelApp != null)
                {
                    // Workbooks are not saved in place: SaveCopyAs writes their current content to
                    // the registered path, then Close runs with m_DynamicClose set.
                    m_DynamicClose = true;

                    List<System.Guid> kvList = m_AutomationDocuments.Keys.ToList();
                    for (int i = kvList.Count - 1; i >= 0; i--)
                    {
                        Guid documentGuid = kvList[i];
                        object workBook = m_AutomationDocuments[documentGuid];
                        if (workBook is Microsoft.Office.Interop.Excel.Workbook)
                        {                            
                            ((Microsoft.Office.Interop.Excel.Workbook)workBook).SaveCopyAs(m_FileNames[documentGuid]);
                            ((Microsoft.Office.Interop.Excel.Workbook)workBook).Close();
                            m_AutomationDocuments.Remove(documentGuid);
                        }
                    }

                    m_DynamicClose = false;

                    // As with PowerPoint, Excel is terminated only when it has no open workbooks
                    // at all.
                    if (ExcelApp.Workbooks.Count == 0)
                    {
                        GcCollect();
                        TerminateExcelApp(false);
                    }
                }
            }
            catch(Exception ex)
            {
                // A failure inside either close loop would otherwise leave m_DynamicClose set and
                // make the close handlers skip later closes from outside.
                m_DynamicClose = false;
                m_Log.Log(NLog.LogLevel.Error, ex, "Error hiding document");
            }
        }

        /// <summary>
        /// Detect if Word is installed
        /// </summary>
        /// <returns>True if Word is installed</returns>
        private bool HasWord()
        {
            // Word counts as installed when its ProgID key exists under HKEY_CLASSES_ROOT. The key
            // is opened read-only and disposed at once.
            using (RegistryKey root = Registry.ClassesRoot.OpenSubKey("Word.Application", false))
            {
                return (root != null);
            }
        }

        /// <summary>
        /// Detect if Excel is installed
        /// </summary>
        /// <returns>True if Excel is installed</returns>
        private bool HasExcel()
        {
            // Same registry test for the Excel ProgID.
            using (RegistryKey root = Registry.ClassesRoot.OpenSubKey("Excel.Application", false))
            {
                return (root != null);
            }
        }

        /// <summary>
        /// Detect if PowerPoint is installed
        /// </summary>
        /// <returns>True if PowerPoint is installed</returns>
        private bool HasPowerPoint()
        {
            // Same registry test for the PowerPoint ProgID.
            using (RegistryKey root = Registry.ClassesRoot.OpenSubKey("PowerPoint.Application", false))
            {
                return (root != null);
            }
        }

        public bool SupportsSpellCheck
        {
            get
            {
                // Spell checking runs through Word, so it is reported as available exactly when
                // HasWord finds Word registered.
                return HasWord();
            }
        }

        public void BeginSpellcheck()
        {
            // Ensures Word has an open document before the spelling calls, starting Word through
            // WordApp if needed. When none is open, a blank document is added invisibly and
            // activated, and m_CloseTempDoc records that it was created here.
            if (WordApp.Documents.Count == 0)
            {
                object missing = Type.Missing;
                // Type.Missing fills the optional COM parameters; the fourth argument is Visible.
                WordApp.Documents.Add(ref missing, ref missing, ref missing, false).Activate();
                m_CloseTempDoc = true;
            }
        }

        public bool CheckSpelling(string checkWord)
        {
            // Starts as false, so a failed call reads as a misspelling instead of throwing to the
            // caller.
            bool spelledCorrectly = false;
            try
            {
                spelledCorrectly = this.WordApp.CheckSpelling(checkWord);
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error spell checking - " + checkWord, ex);
            }

            return spelledCorrectly;
        }

        public string[] GetSpellingSuggestions(string checkWord)
        {
            // Never returns null: the array is empty when Word gives no suggestions or the call
            // fails. If enumeration fails part way, the already sized array is returned with its
            // unfilled slots left null.
            string[] results = new string[0];
            try
            {
                Microsoft.Office.Interop.Word.SpellingSuggestions suggest = this.WordApp.GetSpellingSuggestions(checkWord);
                if (suggest != null &&
                    suggest.Count > 0)
                {
                    results = new string[suggest.Count];
                    int resultId = 0;
                    // Suggestions go into consecutive slots starting at 0, in the order Word
                    // enumerates them.
                    foreach (Microsoft.Office.Interop.Word.SpellingSuggestion word in suggest)
                    {
                        results[resultId] = word.Name;
                        resultId++;
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error getting suggestions - " + checkWord, ex);
            }
            return results;
        }

        /// <summary>
        /// Close all open documents and Word application (if necesary)
        /// </summary>
        public void Shutdown()
        {
            // Each stage has its own guard, so one failure does not stop the rest. Documents are
            // closed first, then each application is terminated. If terminating throws, the
            // matching Cleanup method makes a running hidden instance visible again.
            try
            {
                this.CloseDocuments();
            }
            catch { }

            try
            {
                TerminateWordApp();
            }
            catch
            {
                CleanupWord();
            }
                
            try
            {
                TerminatePowerPointApp(true);
            }
            catch
            {
                CleanupPowerpoint();
            }

            try
            {
                TerminateExcelApp(true);
            }
            catch
            {
                CleanupExcel();
            }
        }

        private void CleanupWord()
        {
            try
            {
                // GetActiveObject returns whichever Word instance is registered as running, which
                // need not be the one this class created. The exception thrown when none is
                // running is swallowed along with everything else.
                dynamic word = System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application");
                if ((word != null) 
                    && 
                    !word.Visible)
                {
                    word.Visible = true;
                }
            }
            catch { }
        }

        private void CleanupPowerpoint ()
        {
            try
            {
                // Same as CleanupWord, for PowerPoint.
                dynamic ppt = System.Runtime.InteropServices.Marshal.GetActiveObject("PowerPoint.Application");
                if ((ppt != null) 
                    && 
                    !ppt.Visible)
                {
                    ppt.Visible = true;
                }
            }
            catch { }
        }

        private void CleanupExcel()
        {
            try
            {
                // Same as CleanupWord, for Excel.
                dynamic excel = System.Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application");
                if ((excel != null) 
                    && 
                    !excel.Visible)
                {
                    excel.Visible = true;
                }
            }
            catch { }
        }

        /// <summary>
        /// Attempt to save the Word document
        /// </summary>
        /// <param name="Doc"></param>
        /// <param name="Cancel"></param>
        private void WordApp_DocumentBeforeClose(Microsoft.Office.Interop.Word.Document Doc, ref bool Cancel)
        {
            // For a tracked document closed from outside this class, sets Cancel, saves pending
            // edits and raises DocumentClosedByUser on the calling thread. Untracked documents,
            // and closes made under m_DynamicClose, pass through untouched.
            Guid docGuid = GetDocGuid(Doc);

            try
            {
                if ((!m_DynamicClose)
                    && (docGuid != Guid.Empty))
                {
                    Cancel = true;

                    if (!Doc.Saved)
                    {
                        this.Changed = true;
                        // Save goes through Word, to the path the document has open.
                        Doc.Save();
                    }

                    // Only raise event if the user hasn't just closed the document
                    try
                    {
                        if (this.DocumentClosedByUser != null)
                        {
                            // Exceptions thrown by subscribers are swallowed by the inner catch.
                            DocumentClosedByUser(this, EventArgs.Empty);
                        }
                    }
                    catch
                    { }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error saving Word document after close");
            }
        }

        /// <summary>
        /// Attempt to save the original file name, then the temp file
        /// </summary>
        /// <param name="Doc"></param>
        /// <param name="SaveAsUI"></param>
        /// <param name="Cancel"></param>
        private void WordApp_DocumentBeforeSave(Microsoft.Office.Interop.Word.Document Doc, ref bool SaveAsUI, ref bool Cancel)
        {
            // For a tracked document, writes its content to the registered path and then saves it
            // again at the path it was open at, so the document ends up pointing at its previous
            // file. Cancel and SaveAsUI are left as passed in.
            Guid docGuid = GetDocGuid(Doc);

            if ((!m_DynamicSave) && (docGuid != Guid.Empty))
            {
                string filename = null;
               
                // Stop being recursive
                m_DynamicSave = true;
                this.Changed = true;

                // Captured before the first SaveAs, which switches the document's FullName to the
                // registered path.
                filename = Doc.FullName;

                try
                {
                    // On Word 2013, we need to handle compatibility mode
                    if (double.Parse(WordApp.Version, CultureInfo.InvariantCulture) >= 15 &&
                        m_FileTypes[docGuid] == TemplateFormatType.WordDocx)
                    {
                        Doc.SaveAs2(m_FileNames[docGuid], GetWordFormatType(m_FileTypes[docGuid]), AddToRecentFiles: false, CompatibilityMode: Microsoft.Office.Interop.Word.WdCompatibilityMode.wdWord2010);
                        Doc.SaveAs2(filename, GetWordFormatType(m_FileTypes[docGuid]), AddToRecentFiles: false, CompatibilityMode: Microsoft.Office.Interop.Word.WdCompatibilityMode.wdWord2010);
                    }
                    else
                    {
                        Doc.SaveAs(m_FileNames[docGuid], GetWordFormatType(m_FileTypes[docGuid]), AddToRecentFiles: false);
                        Doc.SaveAs(filename, GetWordFormatType(m_FileTypes[docGuid]), AddToRecentFiles: false);
                    }
                }
                catch (Exception ex)
                {
                    m_Log.Log(NLog.LogLevel.Error, ex, "Error document before save");
                }

                // Cleared after the catch, so a failing SaveAs still re-enables the handler.
                m_DynamicSave = false;
            }
        }

        /// <summary>
        /// PowerPoint presentation closed
        /// </summary>
        /// <param name="Pres"></param>
        private void PowerPointApp_PresentationClose(Microsoft.Office.Interop.PowerPoint.Presentation Pres)
        {
            // For a tracked presentation closed from outside, saves pending edits, stops tracking
            // it and raises DocumentClosedByUser on a thread-pool thread. Unlike the Word handler
            // there is no Cancel parameter, so the presentation does close.
            Guid docGuid = GetDocGuid(Pres);

            try
            {
                if ((!m_DynamicClose)
                    && (docGuid != Guid.Empty))
                {
                    if (Pres.Saved == Microsoft.Office.Core.MsoTriState.msoFalse)
                    {
                        this.Changed = true;
                        Pres.Save();
                    }

                    m_AutomationDocuments.Remove(docGuid);
                    // Collected after the entry is removed, so the released wrapper can be
                    // finalized.
                    GcCollect();

                    // Only raise event if the user hasn't just closed the document
                    try
                    {
                        if (this.DocumentClosedByUser != null)
                        {
                            // Raised asynchronously, so subscribers run on a thread other than the
                            // one handling the close.
                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(RaiseClosed));
                        }
                    }
                    catch
                    { }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error presentation after close");
            }
        }

        private void RaiseClosed(object stateInfo)
        {
            // Thread-pool callback; the handler that queued it already checked that the event had
            // subscribers.
            DocumentClosedByUser(this, EventArgs.Empty);
        }

        /// <summary>
        /// Attempt to save the original file name, and then the temp file name
        /// </summary>
        /// <param name="Pres"></param>
        private void PowerPointApp_PresentationSave(Microsoft.Office.Interop.PowerPoint.Presentation Pres)
        {
            // Same double save as the Word handler: the registered path first, then the original
            // FullName, under m_DynamicSave so the nested saves are not handled again.
            Guid docGuid = GetDocGuid(Pres);

            if (!m_DynamicSave && (docGuid != Guid.Empty))
            {
                string filename = null;                

                // Stop being recursive
                m_DynamicSave = true;
                this.Changed = true;

                filename = Pres.FullName;

                try
                {
                    // GetPowerpointFormatType picks Open XML for PowerPointPptx and the binary
                    // presentation format otherwise.
                    Pres.SaveAs(m_FileNames[docGuid], GetPowerpointFormatType(m_FileTypes[docGuid]));
                    Pres.SaveAs(filename, GetPowerpointFormatType(m_FileTypes[docGuid]));
                }
                catch (Exception ex)
                {
                    m_Log.Log(NLog.LogLevel.Error, ex, "Error presentation save");
                }

                m_DynamicSave = false;
            }
        }

        private void ExcelApp_WorkbookBeforeSave(Microsoft.Office.Interop.Excel.Workbook workbook, bool SaveAsUI, ref bool Cancel)
        {
            // For a tracked workbook, copies its current content to the registered path with
            // SaveCopyAs. The workbook keeps its own path, and Cancel is not changed.
            Guid docGuid = GetDocGuid(workbook);

            if (!m_DynamicSave && (docGuid != Guid.Empty))
            {
                string filename = null;

                // Stop being recursive
                m_DynamicSave = true;
                this.Changed = true;

                filename = workbook.FullName;

                try
                {
                    workbook.SaveCopyAs(m_FileNames[docGuid]);
                }
                catch (Exception ex)
                {
                    m_Log.Log(NLog.LogLevel.Error, ex, "Error workbook save");
                }

                m_DynamicSave = false;
            }
        }

        private void ExcelApp_WorkbookBeforeClose(Microsoft.Office.Interop.Excel.Workbook workbook, ref bool Cancel)
        {
            // For a tracked workbook closed from outside, copies unsaved content to the registered
            // path, stops tracking it and raises DocumentClosedByUser on a thread-pool thread. The
            // workbook itself is not saved, and Cancel is left alone.
            Guid docGuid = GetDocGuid(workbook);

            try
            {
                if ((!m_DynamicClose)
                    && (docGuid != Guid.Empty))
                {
                    if (!workbook.Saved)
                    {
                        this.Changed = true;

                        // Alerts are switched off for the whole Excel instance before the copy is
                        // made.
                        ExcelApp.DisplayAlerts = false;
                        workbook.SaveCopyAs(m_FileNames[docGuid]);
                    }

                    m_AutomationDocuments.Remove(docGuid);
                    GcCollect();

                    // Only raise event if the user hasn't just closed the document
                    try
                    {
                        if (this.DocumentClosedByUser != null)
                        {
                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(RaiseClosed));
                        }
                    }
                    catch
                    { }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error workbook after close");
            }
        }

        /// <summary>
        /// Creates a new blank document of the given format and registers it
        /// </summary>
        /// <param name="docGuid"></param>
        /// <param name="formatType"></param>
        /// <param name="tempFilename"></param>
        public void NewBlankDocument(Guid docGuid, TemplateFormatType formatType, string tempFilename)
        {
            // Writes an empty file of formatType at tempFilename and registers it; no Office
            // object stays open or tracked afterwards. Office formats use the installed
            // application when HasWord, HasExcel or HasPowerPoint finds it, and an Aspose library
            // otherwise. Any failure is logged, and the document is then not registered.
            try
            {
                if (formatType == TemplateFormatType.PowerPointPptx)
                {
                    if (this.HasPowerPoint())
                    {
                        Microsoft.Office.Interop.PowerPoint._Presentation presentation;
                        // The argument is WithWindow, so the presentation is created without a
                        // window.
                        presentation = (Microsoft.Office.Interop.PowerPoint._Presentation)PowerPointApp.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoFalse);
                        presentation.SaveAs(tempFilename, GetPowerpointFormatType(formatType));
                        presentation.Close();                        
                    }
                    else
                    {
                        using (Aspose.Slides.Presentation presentation = new Aspose.Slides.Presentation())
                        {
                            presentation.Save(tempFilename, Aspose.Slides.Export.SaveFormat.Pptx);
                        }
                    }
                }
                else
                    if (formatType == TemplateFormatType.ExcelXlsx ||
                        formatType == TemplateFormatType.ExcelXlsm)
                    {
                        if (this.HasExcel())
                        {
                            Microsoft.Office.Interop.Excel._Workbook workbook;
                            workbook = (Microsoft.Office.Interop.Excel._Workbook)ExcelApp.Workbooks.Add(Type.Missing);
                            // Only the format and access mode are given; xlNoChange keeps the
                            // workbook's access mode.
                            workbook.SaveAs(tempFilename, GetExcelFormatType(formatType), Type.Missing,
                                Type.Missing, Type.Missing, Type.Missing, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, Type.Missing, Type.Missing,
                                Type.Missing, Type.Missing, Type.Missing);
                            workbook.Close();
                        }
                        else
                        {
                            Aspose.Cells.Workbook workbook = new Aspose.Cells.Workbook();
                            workbook.Save(tempFilename, Aspose.Cells.SaveFormat.Xlsx);
                        }

                    }
                    else
                        if (formatType == TemplateFormatType.Xsd)
                        {
                            // Create new XSD file and add the basic XSD version tagline
                            // for XML Source editing

                            using (System.IO.File.Create(tempFilename))
                            { }

                            // File.Create with an immediately disposed handle creates or empties
                            // the file. AppendText therefore starts from zero bytes and writes a
                            // root xs:schema element with no content.
                            using (System.IO.StreamWriter sw = System.IO.File.AppendText(tempFilename))
                            {
                                sw.WriteLine("<?xml version='1.0'?>");
                                sw.WriteLine("<xs:schema xmlns:xs=\"http://www.w3.org/2001/XMLSchema\">");
                                sw.WriteLine("</xs:schema>");
                            }
                        }
                        else if (formatType == TemplateFormatType.Pdf)
                        {
                            using (Aspose.Pdf.Document aspDoc = new Aspose.Pdf.Document())
                            {
                                aspDoc.Pages.Add();
                                aspDoc.Save(tempFilename);
                            }
                        }
                        else if (formatType == TemplateFormatType.Txt || 
                            formatType == TemplateFormatType.Html ||
                            formatType == TemplateFormatType.Csv ||
                            formatType == TemplateFormatType.Json)
                        {
                            // Text-like formats start as only the three-byte UTF-8 byte order
                            // mark, with nothing after it.
                            using (System.IO.Stream fileStream = System.IO.File.OpenWrite(tempFilename))
                            {
                                byte[] preamble = Encoding.UTF8.GetPreamble();
                                fileStream.Write(preamble, 0, preamble.Length);
                            }
                        }
                        else
                        {
                            // Every format not handled above ends up here, including the three
                            // Word formats.
                            if (this.HasWord())
                            {
                                Microsoft.Office.Interop.Word.Document doc = WordApp.Documents.Add();

                                // On Word 2013, we need to handle compatibility mode
                                if (double.Parse(WordApp.Version, CultureInfo.InvariantCulture) >= 15 &&
                                    formatType == TemplateFormatType.WordDocx)
                                {
                                    doc.SaveAs2(tempFilename, GetWordFormatType(formatType), AddToRecentFiles: false, ReadOnlyRecommended: false, CompatibilityMode: Microsoft.Office.Interop.Word.WdCompatibilityMode.wdWord2010);
                                }
                                else
                                {
                                    doc.SaveAs(tempFilename, GetWordFormatType(formatType), AddToRecentFiles: false, ReadOnlyRecommended: false);
                                }

                                ((Microsoft.Office.Interop.Word._Document)doc).Close(false);
                            }
                            else
                            {
                                Aspose.Words.Document document = new Aspose.Words.Document();
                                document.Save(tempFilename, Aspose.Words.SaveFormat.Docx);
                            }
                        }

                // Collected before registering, so wrappers released by the Close calls above are
                // finalized.
                GcCollect();
                // Registration comes last, so a document whose creation threw is never registered.
                RegisterDocument(docGuid, formatType, tempFilename);
                Changed = true;
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error creating blank document - " + tempFilename, ex);
            }
        }

        /// <summary>
        /// Maps to Word's WdSaveFormat as an int for SaveAs and SaveAs2. Docx and Docm map to the
        /// Open XML formats; every other value, WordBinary included, falls to the binary document
        /// format.
        /// </summary>
        private int GetWordFormatType(TemplateFormatType formatType)
        {
            switch (formatType)
            {
                case TemplateFormatType.WordDocx:
                    return (int)Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatXMLDocument;

                case TemplateFormatType.WordDocm:
                    return (int)Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatXMLDocumentMacroEnabled;

                default:
                    return (int)Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocument;
            }
        }

        private Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType GetPowerpointFormatType(TemplateFormatType formatType)
        {
            // Only PowerPointPptx maps to Open XML; every other value maps to the binary
            // presentation format.
            if (formatType == TemplateFormatType.PowerPointPptx)
            {
                return Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsOpenXMLPresentation;
            }

            return Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsPresentation;
        }

        private Microsoft.Office.Interop.Excel.XlFileFormat GetExcelFormatType(TemplateFormatType formatType)
        {
            // Returns the Open XML workbook format for every argument.
            return Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook;
        }

        /// <summary>
        /// Find a specific placeholder in all open documents
        /// </summary>
        /// <param name="placeholder"></param>
        public List<Guid> FindPlaceholder(PlaceholderReference placeholder)
        {
            // Loads every registered file through GetLists and returns the Guids whose placeholder
            // list contains placeholder, using PlaceholderReference's equality. If GetLists stored
            // null for a file it could not open, Contains throws on that entry, and the catch
            // returns only the matches gathered before it.
            List<Guid> results = new List<Guid>();
            Dictionary<Guid, List<PlaceholderReference>> bookmarks = null;
            string[] styles = null;

            try
            {
                this.GetLists(ref bookmarks, ref styles);
                foreach (Guid docGuid in bookmarks.Keys)
                {
                    if (bookmarks[docGuid].Contains(placeholder))
                        results.Add(docGuid);
                }

                return results;
            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error finding placeholder");
                return results;
            }
        }

        /// <summary>
        /// Returns a hashtable of open Aspose Documents
        /// </summary>
        /// <returns></returns>
        private Dictionary<Guid, object> GetAsposeDocuments()
        {
            // Loads a fresh in-memory copy of every registered file from its registered path,
            // choosing the loader by its format. Any type not listed, the Word formats included,
            // is loaded with Aspose.Words. XSD, text and JSON entries only wrap the path, so those
            // files are read later. A file that fails to load throws out of this method.
            Dictionary<Guid, object> asposeDocs = new Dictionary<Guid, object>();
            // Processes pending Windows Forms messages before the loads begin.
            System.Windows.Forms.Application.DoEvents();
            foreach (Guid docGuid in m_FileNames.Keys)
            {
                if (m_FileTypes[docGuid] == TemplateFormatType.PowerPointPptx)
                {
                    asposeDocs.Add(docGuid, new Aspose.Slides.Presentation(m_FileNames[docGuid]));
                }
                else
                    if (m_FileTypes[docGuid] == TemplateFormatType.ExcelXlsx ||
                        m_FileTypes[docGuid] == TemplateFormatType.ExcelXlsm)
                    {
                        asposeDocs.Add(docGuid, new Aspose.Cells.Workbook(m_FileNames[docGuid]));
                    }
                    else if (m_FileTypes[docGuid] == TemplateFormatType.Xsd)
                    {
                        asposeDocs.Add(docGuid, new XsdDoc(m_FileNames[docGuid]));
                    }
                    else if (m_FileTypes[docGuid] == TemplateFormatType.Pdf)
                    {
                        asposeDocs.Add(docGuid, new Aspose.Pdf.Document(m_FileNames[docGuid]));
                    }
                    else if (m_FileTypes[docGuid] == TemplateFormatType.Html || 
                        m_FileTypes[docGuid] == TemplateFormatType.Txt ||
                        m_FileTypes[docGuid] == TemplateFormatType.Csv)
                    {
                        // Html, Txt and Csv share TextDoc, while Json gets its own wrapper.
                        asposeDocs.Add(docGuid, new DocumentInterface.TextDoc(m_FileNames[docGuid]));
                    }
                    else if (m_FileTypes[docGuid] == TemplateFormatType.Json)
                    {
                        asposeDocs.Add(docGuid, new JsonDoc(m_FileNames[docGuid]));
                    }
                    else
                    {
                        asposeDocs.Add(docGuid, new Aspose.Words.Document(m_FileNames[docGuid]));
                    }
            }

            return asposeDocs;
        }

        public void GetLists(ref Dictionary<Guid, List<PlaceholderReference>> placeholders, ref string[] styles)
        {
            // Fills placeholders with one entry per registered file, and fills styles with the
            // custom styles of the Word documents only. Nothing here catches, so a load or parse
            // failure reaches the caller.
            Dictionary<Guid, object> asposeDocs = this.GetAsposeDocuments();
            List<Aspose.Words.Document> docList = new List<Aspose.Words.Document>();
            placeholders = new Dictionary<Guid, List<PlaceholderReference>>();

            foreach (KeyValuePair<Guid, object> doc in asposeDocs)
            {
                if (doc.Value is Aspose.Slides.Presentation)
                {
                    placeholders.Add(doc.Key, m_DocumentInfo.GetPptPlaceholderList((Aspose.Slides.Presentation)doc.Value));
                }
                else
                    if (doc.Value is Aspose.Cells.Workbook)
                    {
                        placeholders.Add(doc.Key, m_DocumentInfo.GetExcelPlaceholderList((Aspose.Cells.Workbook)doc.Value));
                    }
                    else if (doc.Value is XsdDoc)
                    {
                        // Waits until the file can be opened with no sharing, and stores null
                        // instead of a list if that keeps failing. The read below then opens the
                        // file again with shared read access.
                        if (ConfirmXsdAccess((XsdDoc)doc.Value))
                        {
                            using (System.IO.FileStream xsdFile = System.IO.File.OpenRead(((XsdDoc)doc.Value).FileName))
                            {
                                placeholders.Add(doc.Key, m_DocumentInfo.GetXsdPlaceholderList(xsdFile));
                            }
                        }
                        else
                        {
                            placeholders.Add(doc.Key, null);
                        }
                    }
                    else if (doc.Value is Aspose.Pdf.Document)
                    {
                        placeholders.Add(doc.Key, m_DocumentInfo.GetPdfPlaceholderList((Aspose.Pdf.Document)doc.Value));
                    }
                    else if (doc.Value is DocumentInterface.TextDoc)
                    {
                        if (ConfirmTextAccess(((DocumentInterface.TextDoc)doc.Value).FileName))
                        {
                            using (System.IO.FileStream textFile = System.IO.File.OpenRead(((DocumentInterface.TextDoc)doc.Value).FileName))
                            {
                                placeholders.Add(doc.Key, m_DocumentInfo.GetTextPlaceholderList(textFile));
                            }
                        }
                        else
                        {
                            placeholders.Add(doc.Key, null);
                        }
                    }
                    else if (doc.Value is JsonDoc)
                    {
                        if (ConfirmTextAccess(((JsonDoc)doc.Value).FileName))
                        {
                            using (System.IO.FileStream jsonFile = System.IO.File.OpenRead(((JsonDoc)doc.Value).FileName))
                            {
                                placeholders.Add(doc.Key, m_DocumentInfo.GetJsonPlaceholderList(jsonFile));
                            }
                        }
                        else
                        {
                            placeholders.Add(doc.Key, null);
                        }
                    }
                    else
                    {
                        placeholders.Add(doc.Key, m_DocumentInfo.GetDocPlaceholderList((Aspose.Words.Document)doc.Value));
                        // Only Word documents feed the style list.
                        docList.Add((Aspose.Words.Document)doc.Value);
                    }
            }

            styles = m_DocumentInfo.GetCustomStyles(docList);
        }
        
        private bool ConfirmXsdAccess(XsdDoc xsd)
        {
            // Returns true once the file opens with FileShare.None, meaning no other handle holds
            // it. Each IOException waits one second and retries. The eleventh failure makes
            // tryCount 11, which exceeds 10, so the method returns false after about 11 seconds of
            // sleeping. FileNotFoundException derives from IOException, so a missing file is
            // retried the same way; other exceptions, such as UnauthorizedAccessException, escape.
            int tryCount = 0;
            while (true)
            {
                try
                {
                    //Confirm the file can be read

                    // Attempt to open the file exclusively.
                    using (System.IO.FileStream fs = new System.IO.FileStream(xsd.FileName,
                        System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None))
                    {
                        // Opening is the whole check; the stream is disposed as the loop is left.
                        break;
                    }
                }
                catch (System.IO.IOException)
                {
                    //Wait a second and try again
                    System.Threading.Thread.Sleep(1000);
                    tryCount++;
                    if (tryCount > 10)
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        private bool ConfirmTextAccess(string filename)
        {
            // Same retry rules as ConfirmXsdAccess, but taking a path instead of an XsdDoc.
            int tryCount = 0;
            while (true)
            {
                try
                {
                    //Confirm the file can be read

                    // Attempt to open the file exclusively.
                    using (System.IO.FileStream fs = new System.IO.FileStream(filename,
                        System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None))
                    {
                        break;
                    }
                }
                catch (System.IO.IOException)
                {
                    //Wait a second and try again
                    System.Threading.Thread.Sleep(1000);
                    tryCount++;
                    if (tryCount > 10)
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns a list of placeholders, based on the current filenames
        /// </summary>
        public Dictionary<Guid, List<PlaceholderReference>> GetBookmarkDictionary()
        {
            // Same per-format dispatch as GetLists, without the style scan. Loading happens before
            // the try, so a file that cannot be loaded throws to the caller. An error during
            // extraction is logged and the entries added so far are returned.
            Dictionary<Guid, object> asposeDocs = null;
            Dictionary<Guid, List<PlaceholderReference>> placeholders = new Dictionary<Guid, List<PlaceholderReference>>();
            asposeDocs = this.GetAsposeDocuments();
            try
            {
                foreach (KeyValuePair<Guid, object> doc in asposeDocs)
                {
                    if (doc.Value is Aspose.Slides.Presentation)
                    {
                        placeholders.Add(doc.Key, m_DocumentInfo.GetPptPlaceholderList((Aspose.Slides.Presentation)doc.Value));
                    }
                    else
                        if (doc.Value is Aspose.Cells.Workbook)
                        {
                            placeholders.Add(doc.Key, m_DocumentInfo.GetExcelPlaceholderList((Aspose.Cells.Workbook)doc.Value));
                        }
                        else if (doc.Value is XsdDoc)
                        {
                            if (ConfirmXsdAccess((XsdDoc)doc.Value))
                            {
                                using (System.IO.FileStream xsdFile = System.IO.File.OpenRead(((XsdDoc)doc.Value).FileName))
                                {
                                    placeholders.Add(doc.Key, m_DocumentInfo.GetXsdPlaceholderList(xsdFile));
                                }
                            }
                            else
                            {
                                placeholders.Add(doc.Key, null);
                            }
                        }
                        else if (doc.Value is Aspose.Pdf.Document)
                        {
                            placeholders.Add(doc.Key, m_DocumentInfo.GetPdfPlaceholderList((Aspose.Pdf.Document)doc.Value));
                        }
                        else if (doc.Value is DocumentInterface.TextDoc)
                        {
                            if (ConfirmTextAccess(((DocumentInterface.TextDoc)doc.Value).FileName))
                            {
                                using (System.IO.FileStream textFile = System.IO.File.OpenRead(((DocumentInterface.TextDoc)doc.Value).FileName))
                                {
                                    placeholders.Add(doc.Key, m_DocumentInfo.GetTextPlaceholderList(textFile));
                                }
                            }
                            else
                            {
                                placeholders.Add(doc.Key, null);
                            }
                        }
                        else if (doc.Value is JsonDoc)
                        {
                            if (ConfirmTextAccess(((JsonDoc)doc.Value).FileName))
                            {
                                using (System.IO.FileStream jsonFile = System.IO.File.OpenRead(((JsonDoc)doc.Value).FileName))
                                {
                                    placeholders.Add(doc.Key, m_DocumentInfo.GetJsonPlaceholderList(jsonFile));
                                }
                            }
                            else
                            {
                                placeholders.Add(doc.Key, null);
                            }
                        }
                        else
                        {
                            // Any other object came from the Aspose.Words fallback in
                            // GetAsposeDocuments.
                            placeholders.Add(doc.Key, m_DocumentInfo.GetDocPlaceholderList((Aspose.Words.Document)doc.Value));
                        }
                }

            }
            catch (Exception ex)
            {
                m_Log.Log(NLog.LogLevel.Error, ex, "Error getting placeholder dictionary");
            }

            return placeholders;
        }

        public StyleDetail[] GetCustomStylesDetail()
        {
            // Loads every registered file, but only the Aspose.Words documents are passed on. A
            // load failure reaches the caller.
            Dictionary<Guid, object> asposeDocs = this.GetAsposeDocuments();
            List<Aspose.Words.Document> docList = new List<Aspose.Words.Document>();
            foreach (KeyValuePair<Guid, object> doc in asposeDocs)
            {                
                if (doc.Value is Aspose.Words.Document)
                {
                    docList.Add((Aspose.Words.Document)doc.Value);
                }
            }

            return m_DocumentInfo.GetCustomStylesDetail(docList);
        }
        #region "Private methods"
        
        private void GcCollect()
        {
            // Two collect-and-wait rounds: objects kept alive only by finalizers in the first
            // round become collectable in the second. Called after Office objects are closed, so
            // their COM wrappers are released.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
            GC.WaitForPendingFinalizers();
        }

        /// <summary>
        /// Get the new automation file name based on the original file name
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        private string GetNewAutomationFileName(string filename)
        {
            // Replaces the last 20 characters of filename with a 20-character tail: a 16-digit
            // stamp from ffssmmhhddMMyyyy (hundredths, seconds, minutes, 12-hour hour, day, month,
            // four-digit year) plus .tmp. A name produced here therefore keeps its length when
            // passed in again. Names shorter than 20 characters make Substring throw
            // ArgumentOutOfRangeException.
            return filename.Substring(0, filename.Length - 20) + DateTime.Now.ToString("ffssmmhhddMMyyyy") + ".tmp";
        }

        /// <summary>
        /// Find the GUID that the document wit the filename is related to
        /// </summary>
        /// <param name="automationObject"></param>
        /// <returns></returns>
        private Guid GetDocGuid(object automationObject)
        {
            // Finds the tracked entry of the same Office type whose FullName equals the object's,
            // compared ordinally and case-sensitively. With no match, FirstOrDefault yields a
            // default KeyValuePair whose Key is Guid.Empty, the not-tracked value every handler
            // tests for. Objects that are neither a Presentation nor a Workbook are cast to a Word
            // Document, so any other type throws InvalidCastException.
            string automationFilename = null;

            if (automationObject is Microsoft.Office.Interop.PowerPoint.Presentation)
            {
                automationFilename = ((Microsoft.Office.Interop.PowerPoint.Presentation)automationObject).FullName;
                return this.m_AutomationDocuments.Where(kv => m_AutomationDocuments[kv.Key] is Microsoft.Office.Interop.PowerPoint.Presentation &&
                    ((Microsoft.Office.Interop.PowerPoint.Presentation)m_AutomationDocuments[kv.Key]).FullName == automationFilename).FirstOrDefault().Key;
            }
            else if (automationObject is Microsoft.Office.Interop.Excel.Workbook)
            {
                automationFilename = ((Microsoft.Office.Interop.Excel.Workbook)automationObject).FullName;
                return this.m_AutomationDocuments.Where(kv => m_AutomationDocuments[kv.Key] is Microsoft.Office.Interop.Excel.Workbook &&
                    ((Microsoft.Office.Interop.Excel.Workbook)m_AutomationDocuments[kv.Key]).FullName == automationFilename).FirstOrDefault().Key;
            }
            else
            {
                automationFilename = ((Microsoft.Office.Interop.Word.Document)automationObject).FullName;
                return this.m_AutomationDocuments.Where(kv => m_AutomationDocuments[kv.Key] is Microsoft.Office.Interop.Word.Document &&
                    ((Microsoft.Office.Interop.Word.Document)m_AutomationDocuments[kv.Key]).FullName == automationFilename).FirstOrDefault().Key;
            }
        }

        /// <summary>
        /// Determines the Template formattype from the filename
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public TemplateFormatType DetermineFormatTypeFromFileName(string filename)
        {
            // Passes the extension, dot included, taken from the last dot: "a.v2.docx" gives
            // ".docx", but "C:\x.y\file" gives ".y\file". A name with no dot makes LastIndexOf
            // return -1, and Substring then throws.
            return FormatType.GetID(filename.Substring(filename.LastIndexOf('.')));
        }

        #endregion

        /// <summary>
        /// Path holder for HTML, text and CSV files; their content is read from FileName only when
        /// placeholders are extracted.
        /// </summary>
        public class TextDoc
        {
            public TextDoc(string file)
            {
                FileName = file;
            }
            public string FileName { get; set; }

            public Guid DocGuid { get; set; }
        }

        /// <summary>
        /// Raised when a tracked document is closed from Office rather than by this class. The Word
        /// handler raises it synchronously; the PowerPoint and Excel handlers raise it on a
        /// thread-pool thread.
        /// </summary>
        public event DocumentClosedByUserEventHandler DocumentClosedByUser;
        public delegate void DocumentClosedByUserEventHandler(object sender, EventArgs e);
    }
}
