/*
 * Prints the documents handed to a workflow action, using either System.Drawing PrinterSettings or
 * an XPS print ticket. The constructor reads default printer, copies, tray and duplex values from
 * configuration. RunAsync passes each option's input id, global setting id and configured default
 * to GetInputValue. For XPS printing with a named tray, GetPrintNamespaces reads the print queue's
 * capabilities, and FindTray picks the matching bin option. Their results go into static caches
 * guarded by m_PrintLock, and RunAsync reads those caches back when it rewrites the ticket. Files
 * with .doc, .docx, .ppt, .pptx or .pdf extensions are printed through Aspose, directly or after
 * conversion to XPS; any other document makes the action fail.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Printing;
using System.Threading.Tasks;
using System.Xml.Linq;
using Aspose.Words;
using Cybevex.Extension.Action;
using Cybevex.Extension.Action.Service;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Connector that offers no UI and only runs. Its configured defaults belong to each instance,
    /// while the caches and the lock are static and shared by every instance.
    /// </summary>
    class PrintAction : ActionConnector
    {
        /// <summary>
        /// Maps the key printerName + trayName to the namespace URI that the printer's capabilities
        /// bind to the tray option's prefix. It is only read or written inside m_PrintLock.
        /// </summary>
        private static readonly Dictionary<string, string> m_PrintDetailCache = new Dictionary<string, string>();
        /// <summary>
        /// Same key as m_PrintDetailCache, mapped to the tray name as the printer spells it. For
        /// example, trayName "manual" matching option "ns0001:MANUAL" stores "MANUAL".
        /// </summary>
        private static readonly Dictionary<string, string> m_PrintTrayNameCache = new Dictionary<string, string>();
        /// <summary>
        /// Serializes access to both caches and also every non-XPS Aspose print call, across all
        /// instances.
        /// </summary>
        private static readonly object m_PrintLock = new object();

        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity()
        {
            Id = new Guid("C8F07D32-53AD-400C-86A2-65E2544496AD"),
            Name = "Printer"
        };

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("D3F8B0A0-754A-4CAF-B840-B75377577890"),
            Name = "Print"
        };

        /// <summary>
        /// Ids of the per-action inputs, listed by GetAvailableInputs and read in RunAsync.
        /// </summary>
        private readonly Guid m_ActionOptionName = new Guid("2AB63291-6CBB-4EB6-A3A1-D5B9061EA791");
        private readonly Guid m_ActionOptionCopies = new Guid("ABD51937-86C8-4576-8B37-75C15F5C92E3");
        private readonly Guid m_ActionOptionTray = new Guid("F1BBC234-17DF-4B39-83FA-B220A04F7183");
        private readonly Guid m_ActionDuplex = new Guid("AB252F08-3FE7-4D3A-A447-0B4134A5622A");
        private readonly Guid m_ActionXpsPrint = new Guid("FBAE04A8-2E86-497C-B58C-66F58E717CD1");

        /// <summary>
        /// Ids of the global settings listed by GetAvailableGlobalSettings. RunAsync pairs each
        /// with the matching action input.
        /// </summary>
        private readonly Guid m_SettingsElementPrinter = new Guid("1754F02E-0CE8-47EC-97B8-C1EEAEE674C9");
        private readonly Guid m_SettingsElementCopies = new Guid("D83781CB-8AE4-495C-8669-4604F0F9EC67");
        private readonly Guid m_SettingsElementTrayName = new Guid("8585D2B7-DE77-4448-94F5-85329488C058");
        private readonly Guid m_SettingsElementDuplex = new Guid("CB23B98B-0442-48CC-ACE9-F8A8CE704239");

        /// <summary>
        /// Fallbacks used when configuration keys are missing or empty: no printer, one copy, no
        /// tray and duplex code 0.
        /// </summary>
        private string m_ConfigPrinterName = "";
        private int m_ConfigCopies = 1;
        private string m_ConfigTrayName = "";
        /// <summary>
        /// Duplex codes understood by RunAsync are 1 one-sided, 2 two-sided long edge and 3
        /// two-sided short edge; any other value keeps the default.
        /// </summary>
        private int m_ConfigDuplex = 0;

        /// <summary>
        /// Reads the Actions:Print section through the service locator. A non-numeric copies or
        /// duplex value makes Convert.ToInt32 throw a FormatException here, at construction.
        /// </summary>
        public PrintAction()
        {
            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();

            if (!string.IsNullOrEmpty(config["Actions:Print:printerName"]))
            {
                m_ConfigPrinterName = config["Actions:Print:printerName"];
            }

            if (!string.IsNullOrEmpty(config["Actions:Print:copies"]))
            {
                m_ConfigCopies = Convert.ToInt32(config["Actions:Print:copies"]);
            }

            if (!string.IsNullOrEmpty(config["Actions:Print:trayName"]))
            {
                m_ConfigTrayName = config["Actions:Print:trayName"];
            }

            if (!string.IsNullOrEmpty(config["Actions:Print:duplex"]))
            {
                m_ConfigDuplex = Convert.ToInt32(config["Actions:Print:duplex"]);
            }
        }

        /// <summary>
        /// The four settings have no default value and use the same ids that RunAsync passes as the
        /// second argument of GetInputValue.
        /// </summary>
        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>()
            {
                new GlobalSetting() { Id = m_SettingsElementPrinter, Name = "Default Printer Name", SortOrder = 1, DefaultValue = null },
                new GlobalSetting() { Id = m_SettingsElementCopies, Name = "Default Copies", SortOrder = 2, DefaultValue = null },
                new GlobalSetting() { Id = m_SettingsElementTrayName, Name = "Default Source Tray Name", SortOrder = 3, DefaultValue = null },
                new GlobalSetting() { Id = m_SettingsElementDuplex, Name = "Default Duplex", SortOrder = 4, DefaultValue = null },
            };
        }

        /// <summary>
        /// Use XPS Print is the only Boolean-typed input and has no matching global setting, so
        /// RunAsync reads it with a plain default of false.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
            {
                new AvailableInput() { Id = m_ActionOptionName, Name = "Printer Name" },
                new AvailableInput() { Id = m_ActionOptionCopies, Name = "Copies" },
                new AvailableInput() { Id = m_ActionOptionTray, Name = "Source Tray Name" },
                new AvailableInput() { Id = m_ActionDuplex, Name = "Duplex" },
                new AvailableInput() { Id = m_ActionXpsPrint, Name = "Use XPS Print", ValueType = ValueTypes.Boolean}
            };
        }

        public override bool SupportsUI()
        {
            return false;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        /// <summary>
        /// Returns Success unless an exception occurs or some document has an unsupported
        /// extension. Exceptions are caught and reported as a message with a Fail result. A missing
        /// tray only adds a warning.
        /// </summary>
        public override async Task<ActionResult> RunAsync(ActionProperties properties)
        {
            // Both objects are built, but only one is used: settings when useXpsPrint is false,
            // xpsSettings when it is true.
            var settings = new PrinterSettings();
            var xpsSettings = new System.Printing.PrintTicket();

            // Records printed document ids, so a document listed twice in properties.Documents is
            // printed only once.
            List<Guid> processedDocs = new List<Guid>();
            var trayFound = false;
            var actionResult = new Cybevex.QAWizard.ActionResult();
            actionResult.Result = ActionResultType.Success;

            try
            {
                string printerName = properties.GetInputValue(m_ActionOptionName, m_SettingsElementPrinter, m_ConfigPrinterName);
                int copies = properties.GetInputValue(m_ActionOptionCopies, m_SettingsElementCopies, m_ConfigCopies);
                string trayName = properties.GetInputValue(m_ActionOptionTray, m_SettingsElementTrayName, m_ConfigTrayName);
                int duplex = properties.GetInputValue(m_ActionDuplex, m_SettingsElementDuplex, m_ConfigDuplex);

                var useXpsPrint = properties.GetInputValue(m_ActionXpsPrint, false);

                // Thrown into the catch below, which turns it into a Fail result with this
                // message.
                if (string.IsNullOrEmpty(printerName)) { throw new ApplicationException("No Printer name provided, check Provider Settings in Manage or Action Settings in Design."); }

                if (useXpsPrint)
                {
                    // With copies of 1 or less, CopyCount stays unset and the ticket keeps its own
                    // value.
                    if (copies > 1) { xpsSettings.CopyCount = copies; }
                    // Unknown codes, including 0, leave the ticket's duplexing unchanged.
                    switch (duplex)
                    {
                        case 1:
                            xpsSettings.Duplexing = System.Printing.Duplexing.OneSided;
                            break;
                        case 2:
                            xpsSettings.Duplexing = System.Printing.Duplexing.TwoSidedLongEdge;
                            break;
                        case 3:
                            xpsSettings.Duplexing = System.Printing.Duplexing.TwoSidedShortEdge;
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    //This setup is for .Net Duplex
                    settings.PrinterName = printerName;
                    // PrinterName is set before PaperSources is enumerated below, so the sources
                    // listed belong to this printer.
                    settings.Copies = (short)copies;
                    switch (duplex)
                    {
                        case 1:
                            settings.Duplex = System.Drawing.Printing.Duplex.Simplex;
                            break;
                        case 2:
                            settings.Duplex = System.Drawing.Printing.Duplex.Vertical;
                            break;
                        case 3:
                            settings.Duplex = System.Drawing.Printing.Duplex.Horizontal;
                            break;
                        default:
                            settings.Duplex = System.Drawing.Printing.Duplex.Default;
                            break;
                    }
                }

                // An empty tray name counts as found, so no warning is added.
                if (string.IsNullOrEmpty(trayName))
                {
                    trayFound = true;
                }
                else
                {
                    if (useXpsPrint)
                    {
                        var trayNamespace = "";
                        // Fills trayNamespace and trayFound, from the cache when the same printer
                        // and tray were resolved before.
                        GetPrintNamespaces(printerName, trayName, ref trayNamespace, out trayFound);

                        // If the tray matched but its prefix had no root namespace declaration,
                        // trayNamespace stays empty. The ticket is then left as is and no warning
                        // is added.
                        if (!string.IsNullOrEmpty(trayNamespace) && trayFound)
                        {
                            XNamespace psfNamespace = "http://schemas.microsoft.com/windows/2003/08/printing/printschemaframework";
                            // Assigning an input bin should make the serialized ticket carry a
                            // psk:JobInputBin feature; its Cassette option name is overwritten
                            // below.
                            xpsSettings.InputBin = System.Printing.InputBin.Cassette;

                            XDocument x;
                            using (var ms = xpsSettings.GetXmlStream())
                            {
                                x = XDocument.Load(ms);
                            }

                            // Binds prefix ns0000 to the printer's namespace URI so that
                            // "ns0000:<tray>" resolves. For example, capabilities declaring ns0001
                            // with option ns0001:Tray2 lead to ns0000 bound to the same URI and
                            // option ns0000:Tray2.
                            x.Root.Add(new XAttribute(XNamespace.Xmlns + "ns0000", trayNamespace));

                            var jobBin = x.Root.Elements((psfNamespace + "Feature")).FirstOrDefault(feature => feature.Attribute("name").Value == "psk:JobInputBin");
                            if (jobBin != null)
                            {
                                lock (m_PrintLock)
                                {
                                    // The tray-name cache entry exists here because
                                    // GetPrintNamespaces sets it alongside m_PrintDetailCache
                                    // whenever it returns a namespace.
                                    jobBin.Element(psfNamespace + "Option").Attribute("name").Value = "ns0000:" + m_PrintTrayNameCache[printerName + trayName];
                                }
                            }

                            using (var ms = new MemoryStream())
                            {
                                x.Save(ms);
                                ms.Position = 0;
                                // A PrintTicket cannot be edited as XML in place, so a new ticket
                                // is built from the modified document.
                                xpsSettings = new PrintTicket(ms);
                            }
                        }
                    }
                    else
                    {
                        // The first source whose name matches, ignoring case, becomes the default
                        // paper source for all pages.
                        foreach (PaperSource paperSource in settings.PaperSources)
                        {
                            if (string.Equals(paperSource.SourceName, trayName, StringComparison.OrdinalIgnoreCase))
                            {
                                settings.DefaultPageSettings.PaperSource = paperSource;
                                trayFound = true;
                                break;
                            }
                        }
                    }
                }

                if (!trayFound)
                {
                    // Only a warning; printing continues with the default tray and the result
                    // stays Success.
                    properties.AddMessage(string.Format("Printer Delivery: Tray ({0}) could not be found. Using default tray.", trayName), "Print Action Error");
                }

                // Collects every document id seen; ids are removed once printed. Any id left after
                // the loop had an unsupported extension.
                var docsToPrint = new List<Guid>();
                foreach (var doc in properties.Documents)
                {
                    if (processedDocs.Contains(doc.DocumentId)) { continue; }

                    if (!docsToPrint.Contains(doc.DocumentId))
                    {
                        docsToPrint.Add(doc.DocumentId);
                    }

                    // The extension comparison is exact, so ".PDF" is not matched and the document
                    // counts as unsupported.
                    if (doc.Extension == ".doc" || doc.Extension == ".docx" ||
                        doc.Extension == ".pptx" || doc.Extension == ".ppt" ||
                        doc.Extension == ".pdf")
                    {
                        using (var inputStream = await properties.GetDocumentStreamAsync(doc))
                        {
                            var seekableStream = inputStream;
                            // The Aspose loaders receive a seekable stream. A non-seekable input
                            // is copied into memory, and the original is disposed early.
                            if (!inputStream.CanSeek)
                            {
                                seekableStream = new System.IO.MemoryStream();
                                inputStream.CopyTo(seekableStream);
                                inputStream.Dispose();

                                seekableStream.Position = 0;
                            }
                            // Disposes whichever stream is in use. When it is inputStream itself,
                            // the outer using disposes it a second time.
                            using (seekableStream)
                            {
                                if (useXpsPrint)
                                {
                                    // The document is first converted to XPS in memory, then
                                    // rewound before it is sent to the printer.
                                    System.IO.Stream stream = new System.IO.MemoryStream();
                                    if (doc.Extension == ".doc" || doc.Extension == ".docx")
                                    {
                                        var asposeDoc = new Aspose.Words.Document(seekableStream);
                                        asposeDoc.Save(stream, Aspose.Words.SaveFormat.Xps);
                                    }
                                    else if (doc.Extension == ".pptx")
                                    {
                                        using (var presentation = new Aspose.Slides.Presentation(seekableStream))
                                        {
                                            presentation.Save(stream, Aspose.Slides.Export.SaveFormat.Xps);
                                        }
                                    }
                                    else if (doc.Extension == ".ppt")
                                    {
                                        using (var presentation = new Aspose.Slides.Presentation(seekableStream))
                                        {
                                            presentation.Save(stream, Aspose.Slides.Export.SaveFormat.Xps);
                                        }
                                    }
                                    else if (doc.Extension == ".pdf")
                                    {
                                        using (var pdf = new Aspose.Pdf.Document(seekableStream))
                                        {
                                            pdf.Save(stream, Aspose.Pdf.SaveFormat.Xps);
                                        }
                                    }

                                    stream.Position = 0;

                                    // Sends the XPS stream with the ticket built above, which may
                                    // carry the rewritten tray. doc.DisplayName is passed along
                                    // with the printer name.
                                    XpsPrintHelper.Print(stream, xpsSettings, printerName, doc.DisplayName, false);
                                }
                                else
                                {
                                    // Direct Aspose printing runs under the shared lock, so only
                                    // one such job is in progress at a time across all instances.
                                    lock (m_PrintLock)
                                    {
                                        if (doc.Extension == ".doc" || doc.Extension == ".docx")
                                        {
                                            var asposeDoc = new Aspose.Words.Document(seekableStream);
                                            asposeDoc.Print(settings);
                                        }
                                        else if (doc.Extension == ".pptx")
                                        {
                                            using (var presentation = new Aspose.Slides.Presentation(seekableStream))
                                            {
                                                presentation.Print(settings);
                                            }
                                        }
                                        else if (doc.Extension == ".ppt")
                                        {
                                            using (var presentation = new Aspose.Slides.Presentation(seekableStream))
                                            {
                                                presentation.Print(settings);
                                            }
                                        }
                                        else if (doc.Extension == ".pdf")
                                        {
                                            using (var pdf = new Aspose.Pdf.Facades.PdfViewer())
                                            {
                                                pdf.BindPdf(seekableStream);
                                                pdf.PrintDocumentWithSettings(settings);
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // Only documents with supported extensions get here, so those left in
                        // docsToPrint are the unsupported ones.
                        docsToPrint.Remove(doc.DocumentId);
                        processedDocs.Add(doc.DocumentId);
                    }
                }

                // One unsupported document fails the whole action, even though supported documents
                // earlier in the loop have already been printed.
                if (docsToPrint.Count > 0)
                {
                    properties.AddMessage("Documents must be sent to the Action in .doc, .docx, .ppt, .pptx or .pdf format in order to be printed", "Print Action Error");
                    actionResult.Result = ActionResultType.Fail;
                }
            }
            catch (Exception ex)
            {
                // Concatenating an exception calls ToString, so up to two inner exceptions are
                // appended with their type and stack trace, while the outer exception contributes
                // only its Message.
                string message;
                if (ex.InnerException == null)
                {
                    message = ex.Message;
                }
                else if (ex.InnerException.InnerException == null)
                {
                    message = ex.Message + " - " + ex.InnerException;
                }
                else
                {
                    message = ex.Message + " - " + ex.InnerException + " - " + ex.InnerException.InnerException;
                }
                properties.AddMessage(message, "Print Action Error");
                actionResult.Result = ActionResultType.Fail;
            }
            return actionResult;
        }

        /// <summary>
        /// Resolves the namespace URI behind the tray option's prefix. It tries the cache first,
        /// then queries the print queue and searches the JobInputBin, DocumentInputBin and
        /// PageInputBin features in that order. Everything runs under m_PrintLock, so concurrent
        /// runs query each printer only once for each tray that can be resolved.
        /// </summary>
        private void GetPrintNamespaces(string printerName, string trayName, ref string printNamespace, out bool trayFound)
        {
            lock (m_PrintLock)
            {
                var cacheKey = printerName + trayName;
                if (m_PrintDetailCache.ContainsKey(cacheKey))
                {
                    trayFound = true;
                    printNamespace = m_PrintDetailCache[cacheKey];
                    return;
                }

                PrintQueue printQueue;
                // A UNC name splits at the backslash after the server name. For example,
                // "\\srv\queue" gives server "\\srv" and queue "queue". A name with no second
                // backslash makes Substring throw, and RunAsync reports that as Fail.
                if (printerName.StartsWith(@"\\"))
                {
                    var printServerName = printerName.Substring(0, printerName.IndexOf('\\', 2));
                    var printQueueName = printerName.Substring(printerName.IndexOf('\\', 2) + 1);
                    var printServer = new PrintServer(printServerName);
                    printQueue = printServer.GetPrintQueue(printQueueName);
                }
                else
                {
                    var printServer = new LocalPrintServer();
                    printQueue = printServer.GetPrintQueue(printerName);
                }

                XNamespace psfNamespace = "http://schemas.microsoft.com/windows/2003/08/printing/printschemaframework";
                trayFound = false;

                using (var ms = printQueue.GetPrintCapabilitiesAsXml())
                {
                    var x = XDocument.Load(ms);
                    var trayNamespacePrefix = "";
                    // FirstOrDefault yields null when the feature is absent, and FindTray then
                    // returns false.
                    var binNode = x.Root.Elements((psfNamespace + "Feature")).FirstOrDefault(feature => feature.Attribute("name").Value == "psk:JobInputBin");
                    //First find the tray in the JobBinInput, as this is a job level setting
                    trayFound = FindTray(trayName, psfNamespace, binNode, ref trayNamespacePrefix);

                    //If tray wasn't found, try the DocumentInputBin, however won't be able to set it for separate documents if there are more than one
                    if (!trayFound)
                    {
                        binNode = x.Root.Elements((psfNamespace + "Feature")).FirstOrDefault(feature => feature.Attribute("name").Value == "psk:DocumentInputBin");
                        trayFound = FindTray(trayName, psfNamespace, binNode, ref trayNamespacePrefix);
                    }

                    //If still not found, try printer level setting
                    if (!trayFound)
                    {
                        binNode = x.Root.Elements((psfNamespace + "Feature")).FirstOrDefault(feature => feature.Attribute("name").Value == "psk:PageInputBin");
                        trayFound = FindTray(trayName, psfNamespace, binNode, ref trayNamespacePrefix);
                    }

                    // The prefix comes from FindTray; for option "ns0001:Tray2" it is "ns0001".
                    // Only declarations on the root element are looked up.
                    if (trayFound)
                    {
                        var psfNamespaceDeclaration = x.Root.Attribute(XNamespace.Xmlns + trayNamespacePrefix);
                        if (psfNamespaceDeclaration != null)
                        {
                            printNamespace = psfNamespaceDeclaration.Value;

                            // Results are cached only when a declaration is found; other outcomes
                            // query the print queue again on the next run.
                            m_PrintDetailCache.Add(cacheKey, printNamespace);
                            // Finds again the first option ending in ":" + trayName in the feature
                            // that matched, and keeps its last trayName.Length characters, i.e.
                            // the tray name as the printer spells it.
                            var matchedOption = binNode.Elements(psfNamespace + "Option").Select(o => o.Attribute("name").Value).First(n => n.EndsWith(":" + trayName, StringComparison.OrdinalIgnoreCase));
                            m_PrintTrayNameCache[cacheKey] = matchedOption.Substring(matchedOption.Length - trayName.Length);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Case-insensitive suffix match on each Option name; a null binNode returns false. For
        /// example, trayName "Tray2" becomes ":Tray2", option "ns0001:TRAY2" matches, and the
        /// prefix is the text before the first colon, "ns0001".
        /// </summary>
        private bool FindTray(string trayName, XNamespace psfNamespace, XElement binNode, ref string trayNamespacePrefix)
        {
            trayName = ":" + trayName;

            if (binNode != null)
            {
                foreach (var options in binNode.Elements(psfNamespace + "Option"))
                {
                    var optionName = options.Attribute("name").Value;
                    if (optionName.EndsWith(trayName, StringComparison.OrdinalIgnoreCase))
                    {
                        trayNamespacePrefix = optionName.Substring(0, optionName.IndexOf(':'));
                        return true;
                    }
                }
            }

            return false;
        }
    }
}
