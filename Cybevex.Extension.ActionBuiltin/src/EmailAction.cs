/*
 * Sends an email built from configured addresses, a subject, and either body text or a body
 * document, attaching the other documents in the pipeline. RunAsync reads every input first, then
 * checks subject, sender and body, recording each problem as a message, and continues only if none
 * failed. A matched .mht body document takes its own route: Aspose.Email loads it as the message,
 * placeholders are replaced, and it is sent through an SMTP client configured from the
 * application's config file. Otherwise the inline body, or the text of an .html document, is
 * optionally sanitised and passed with attachments to EmailHelper.SendEmailAsync. Failures do not
 * escape RunAsync; they set the result to Fail and add a message.
 */
using Cybevex.Common;
using Cybevex.Controller;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Model;
using System.IO;
using System.Net.Mail;
using System.Text.RegularExpressions;
using System.Web.Configuration;
using Cybevex.QAWizard;
using System.Web.Hosting;
using System.Linq;
using Cybevex.Extension.Action;
using Design = Cybevex.QAWizard.Design;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;

namespace Cybevex.Extension.ActionBuiltin
{
    class EmailAction : ActionConnector
    {
        /// <summary>
        /// Input identifiers shared by GetAvailableInputs and RunAsync.
        /// </summary>
        readonly Guid m_AttributeAddressTo = new Guid("1CFC7329-3410-4FFF-B979-7E8703403CE3");
        readonly Guid m_AttributeAddressFrom = new Guid("34BA9167-353E-4B91-8796-0167E15252D4");
        readonly Guid m_AttributeAddressFromDisplayName = new Guid("7324A35B-FD55-4DAD-A5E3-BA175DEF241D");
        readonly Guid m_AttributeEmailBody = new Guid("92380C66-D038-44D7-A6DA-A52A2CD202A0");
        readonly Guid m_AttributeSubjectLine = new Guid("580C5529-5A20-4E2C-B80E-53563E62E1E5");
        readonly Guid m_AttributeAddressCc = new Guid("3FDCF316-51BC-4A81-8C27-E8A1D955C8D6");
        readonly Guid m_AttributeAddressBcc = new Guid("345109CB-2216-4FEE-88B3-ABB78BBC3A73");
        readonly Guid m_AttributeBodyDocument = new Guid("6A6B97F6-8EAA-4CEE-AA82-48A9BA6FDFAA");
        readonly Guid m_AttributeReplyTo = new Guid("8F5A151B-44CB-4552-9AC1-A7519EA5ED2E");
        readonly Guid m_AttributeHeaders = new Guid("24D9BBFB-5D38-423A-A003-774AB8AEB268");
        readonly Guid m_AttributeSanitiseContent = new Guid("2820BB4A-327A-403A-BDFF-DB51ADCFE767");

        /// <summary>
        /// Documents are optional here. When present, one may become the body and the rest become
        /// attachments.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("230DD56C-0018-4D49-945E-5B6E5B08EAF6"),
            Name = "Send Email",
            UsesDocuments = DocumentUsage.Sometimes
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>() {
                new AvailableInput() {
                    // InstanceLimit 0 is set on To, CC, BCC and Headers, which RunAsync reads back
                    // as lists or key/value pairs. The body document input is document-typed but
                    // is read as text and matched either as a Guid or as a display name.
                    Id = m_AttributeAddressTo,
                    Name = "Address To",
                    InstanceLimit = 0,
                    Required = true
                },
                new AvailableInput() {
                    Id = m_AttributeAddressFrom,
                    Name = "Address From"
                },
                new AvailableInput() {
                    Id = m_AttributeAddressFromDisplayName,
                    Name = "Address From Display Name"
                },
                new AvailableInput() {
                    Id = m_AttributeEmailBody,
                    Name = "Email Body"
                },
                new AvailableInput() {
                    Id = m_AttributeSubjectLine,
                    Name = "Subject Line"
                },
                new AvailableInput() {
                    Id = m_AttributeAddressCc,
                    Name = "Address CC",
                    InstanceLimit = 0
                },
                new AvailableInput() {
                    Id = m_AttributeAddressBcc,
                    Name = "Address BCC",
                    InstanceLimit = 0
                },
                new AvailableInput() {
                    Id = m_AttributeBodyDocument,
                    Name = "Body Document (Mht/Html)",
                    ValueType = ValueTypes.Document
                },
                new AvailableInput() {
                    Id = m_AttributeReplyTo,
                    Name = "Reply To"
                },
                new AvailableInput() {
                    Id = m_AttributeHeaders,
                    Name = "Email Headers",
                    InstanceLimit = 0,
                    IsKeyValue = true
                },
                new AvailableInput() {
                    Id = m_AttributeSanitiseContent,
                    Name = "Sanitise Content",
                    ValueType = ValueTypes.Boolean
                },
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

        public override async Task<ActionResult> RunAsync(ActionProperties properties)
        {
            var results = new ActionResult();
            // The result starts as Success and is only ever downgraded to Fail. This lets several
            // validation problems each add their own message before sending is skipped.
            results.Result = Design.ActionResultType.Success;

            try
            {
                var subject = properties.GetInputValue<string>(m_AttributeSubjectLine, "");
                var recipients = properties.GetInputValueList<string>(m_AttributeAddressTo);
                var fromAddress = properties.GetInputValue<string>(m_AttributeAddressFrom, "");
                var fromAddressDisplayName = properties.GetInputValue<string>(m_AttributeAddressFromDisplayName, "");
                var body = properties.GetInputValue<string>(m_AttributeEmailBody, "");
                var cc = properties.GetInputValueList<string>(m_AttributeAddressCc);
                var bcc = properties.GetInputValueList<string>(m_AttributeAddressBcc);
                var documentSource = properties.GetInputValue(m_AttributeBodyDocument, "");
                var replyTo = properties.GetInputValue<string>(m_AttributeReplyTo, "");
                var headers = properties.GetInputKeyValues<string>(m_AttributeHeaders);
                // Defaults to true when unset, so content is sanitised unless explicitly turned
                // off. It only affects the non-mht route.
                var sanitiseContent = properties.GetInputValue<bool>(m_AttributeSanitiseContent, true);

                // A missing subject does not return early; the following checks still run, so all
                // configuration problems are reported together.
                if (string.IsNullOrEmpty(subject))
                {
                    properties.AddMessage("No Subject supplied. Check action properties in Design.", "Send Email Action Error");
                    results.Result = Design.ActionResultType.Fail;
                }

                if (string.IsNullOrEmpty(fromAddress))
                {
                    // Falls back to the business unit's configured sender. The action fails only
                    // if that is also empty.
                    fromAddress = GlobalOptionsController.GetFromEmailAddress(properties.Context.BusinessUnitGuid, false);
                    if (string.IsNullOrEmpty(fromAddress))
                    {
                        properties.AddMessage("No From Address supplied. Check action properties in Design.", "Send Email Action Error");
                        results.Result = Design.ActionResultType.Fail;
                    }
                }

                if (string.IsNullOrEmpty(fromAddressDisplayName))
                {
                    // A missing display name is not an error; the business unit's system name is
                    // used instead.
                    fromAddressDisplayName = GlobalOptionsController.GetSystemName(properties.Context.BusinessUnitGuid, false);
                }

                // Either inline text or a body document satisfies this check. An .mht document
                // replaces the text entirely, and an .html document's contents replace it after
                // being read.
                if (string.IsNullOrEmpty(body) && (string.IsNullOrEmpty(documentSource)))
                {
                    properties.AddMessage("No Email Body supplied. Check action properties in Design.", "Send Email Action Error");
                    results.Result = Design.ActionResultType.Fail;
                }

                if (results.Result != Design.ActionResultType.Fail)
                {
                    Document bodyDoc = null;
                    // documentSource is matched as a Guid against ProjectDocumentGuid if it parses
                    // as one, and otherwise case-insensitively against DisplayName. Either way,
                    // only .mht or .html documents qualify and the first match wins. If nothing
                    // matches, bodyDoc stays null and the inline body is used as it is.
                    if (!string.IsNullOrEmpty(documentSource))
                    {
                        Guid parsedDocumentGuid;
                        if (Guid.TryParse(documentSource, out parsedDocumentGuid))
                        {
                            //Guid should be in the pipeline, search for it...
                            foreach (var d in properties.Documents)
                            {
                                if (d.ProjectDocumentGuid == parsedDocumentGuid && (d.Extension == ".mht" || d.Extension == ".html"))
                                {
                                    bodyDoc = d;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            foreach (var d in properties.Documents)
                            {
                                if (string.Equals(d.DisplayName, documentSource, StringComparison.OrdinalIgnoreCase))
                                {
                                    if (d.Extension == ".mht" || d.Extension == ".html")
                                    {
                                        bodyDoc = d;
                                        break;
                                    }
                                }
                            }
                        }
                    }

                    // On the .mht route the document is the whole message, so the inline body
                    // input is ignored and sanitiseContent is not applied.
                    if (bodyDoc != null && bodyDoc.Extension == ".mht")
                    {
                        // Sets the Aspose license before any Aspose.Email message is loaded or
                        // sent.
                        new Aspose.Email.License().SetLicense("Aspose.Total.lic");

                        Aspose.Email.MailMessage msg;
                        using (var stream = await properties.GetDocumentStreamAsync(bodyDoc))
                        {
                            var loadOptions = new Aspose.Email.MhtmlLoadOptions();
                            // The document is copied into memory and rewound so Aspose loads from
                            // position 0. The source stream is disposed at the end of the using
                            // block.
                            var memoryStream = new MemoryStream();
                            stream.CopyTo(memoryStream);
                            memoryStream.Position = 0;

                            msg = Aspose.Email.MailMessage.Load(memoryStream, loadOptions);

                            // Describes this wizard's business unit, project group, wizard name,
                            // task list and current workflow state. The state name is null when
                            // there is no current state.
                            var link = new ProjectLink(
                                    GlobalOptionsController.GetProduceUrl(properties.Context.BusinessUnitGuid, ssl: true),
                                    BusinessUnitController.GetBusinessUnit(properties.Context.BusinessUnitGuid).IdentifyBusinessUnit,
                                    properties.Context.Wizard.ProjectGroupGuid,
                                    properties.Context.Wizard.WizardModel.Name,
                                    properties.Context.Wizard.Workflow.TaskListStateGuid,
                                    properties.Context.Wizard.Workflow.CurrentState?.WorkflowStateModel.Name,
                                    null);

                            // Placeholders in the loaded HTML body are replaced using the link,
                            // workflow comment, wizard name and wizard. The .html route does no
                            // such replacement here.
                            msg.Body = AnswerExpressionBuilder.ReplaceConstants(
                                msg.Body,
                                link,
                                properties.Context.Wizard.Workflow.Comment, 
                                properties.Context.Wizard.WizardModel.Name,
                                null, null, properties.Context.Wizard);
                        }

                        msg.Subject = subject;
                        msg.From = new Aspose.Email.MailAddress(fromAddress, fromAddressDisplayName);

                        // Each address list is joined into one comma-separated string. Unlike the
                        // other route, empty entries and duplicate To addresses are not removed
                        // first.
                        if (recipients.Count > 0)
                        {
                            msg.To.Add(String.Join(",", recipients));
                        }

                        if (cc.Count > 0)
                        {
                            msg.CC.Add(String.Join(",", cc));
                        }

                        if (bcc.Count > 0)
                        {
                            msg.Bcc.Add(String.Join(",", bcc));
                        }

                        if (!string.IsNullOrEmpty(replyTo))
                        {
                            msg.ReplyToList.Add(new Aspose.Email.MailAddress(replyTo));
                        }

                        // Attaches every other document except the body document and any other
                        // .mht file. Each is copied into its own MemoryStream and named with its
                        // cleaned display name plus extension.
                        foreach (var docFile in properties.Documents)
                        {
                            if (bodyDoc != null && bodyDoc.DocumentId == docFile.DocumentId) continue;
                            if (docFile.Extension != ".mht")
                            {
                                using (var docStream = await properties.GetDocumentStreamAsync(docFile))
                                {
                                    var stream = new MemoryStream();
                                    docStream.CopyTo(stream);
                                    stream.Position = 0;

                                    Aspose.Email.Attachment attachment = new Aspose.Email.Attachment(stream, GetCleanFilename(docFile.DisplayName) + docFile.Extension);
                                    msg.Attachments.Add(attachment);

                                }
                            }
                        }
                        Aspose.Email.Clients.Smtp.SmtpClient client;
                        // SMTP settings come from the web application's root configuration when
                        // running under ASP.NET hosting, and otherwise from the executable's
                        // configuration file.
                        if (HostingEnvironment.IsHosted)
                        {
                            client = new Aspose.Email.Clients.Smtp.SmtpClient(WebConfigurationManager.OpenWebConfiguration("~/"));
                        }
                        else
                        {
                            client = new Aspose.Email.Clients.Smtp.SmtpClient(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None));
                        }

                        try
                        {
                            client.Send(msg);

                            // A transaction log entry is written only after a successful send and
                            // only for business units with a transactional licence. The count is
                            // the sum of the list sizes, for example 2 To + 1 CC + 0 BCC = 3.
                            if (LicenseController.HasTransactionalLicense(properties.Context.BusinessUnitGuid))
                            {
                                TransactionLogController.InsertEmailLog("Email Action (mht)", properties.Context.JobGuid, recipients.Count + cc.Count + bcc.Count, properties.Context.BusinessUnitGuid, properties.Context.Wizard.ProjectGuid);
                            }
                        }
                        catch (Exception ex)
                        {
                            properties.AddMessage(ex.Message, "Send Email Action Error");
                            results.Result = Design.ActionResultType.Fail;
                        }
                        finally
                        {
                            // client and msg are disposed whether or not sending succeeded.
                            if (client != null)
                                client.Dispose();
                            if (msg != null)
                                msg.Dispose();
                        }
                    }
                    else
                    {
                        // An .html body document overrides any inline body text. Its whole stream
                        // is read as text using StreamReader's default UTF-8 decoding with
                        // byte-order-mark detection.
                        if (bodyDoc != null)
                        {
                            using (var stream = await properties.GetDocumentStreamAsync(bodyDoc))
                            using (StreamReader sr = new StreamReader(stream))
                            {
                                body = sr.ReadToEnd();
                            }
                        }

                        // Sanitising runs after the document is read, so it covers both inline
                        // text and .html documents.
                        if (sanitiseContent)
                        {
                            body = HtmlParsing.Sanitize(body);
                        }

                        var attachments = new List<Attachment>();
                        // Attaches every document except the body document, including any .mht
                        // ones. Each goes as application/octet-stream, named with its cleaned
                        // display name plus extension.
                        foreach (var docFile in properties.Documents)
                        {
                            if (bodyDoc != null && bodyDoc.DocumentId == docFile.DocumentId) continue;
                            var attachment = new Attachment(await properties.GetDocumentStreamAsync(docFile), new System.Net.Mime.ContentType("application/octet-stream"));
                            attachment.Name = GetCleanFilename(docFile.DisplayName) + docFile.Extension;
                            attachments.Add(attachment);
                        }

                        try
                        {
                            // To is filtered for empty entries and de-duplicated, while CC and BCC
                            // are only filtered; for example, To ["A", "", "A"] becomes ["A"].
                            await EmailHelper.SendEmailAsync("Email Action", 
                                properties.Context.JobGuid, subject, 
                                recipients.Where(s => !string.IsNullOrEmpty(s)).Distinct().ToArray(), 
                                cc.Where(s => !string.IsNullOrEmpty(s)).ToArray(), 
                                bcc.Where(s => !string.IsNullOrEmpty(s)).ToArray(),
                                fromAddress, 
                                fromAddressDisplayName, 
                                body, 
                                replyTo, 
                                headers, 
                                attachments, 
                                properties.Context.BusinessUnitGuid,
                                properties.Context.Wizard.ProjectGuid);
                        }
                        catch (SmtpException ex)
                        {
                            // SmtpException is caught first so its status code is appended to the
                            // message; any other exception reports only its message.
                            properties.AddMessage(ex.Message + " - Status code:" + ex.StatusCode, "Send Email Action Error");
                            results.Result = Design.ActionResultType.Fail;
                        }
                        catch (Exception ex)
                        {
                            properties.AddMessage(ex.Message, "Send Email Action Error");
                            results.Result = Design.ActionResultType.Fail;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches failures outside the two send blocks, such as document stream or Aspose
                // load errors, so the caller always receives a result.
                properties.AddMessage(ex.Message, "Send Email Action Error");
                results.Result = Design.ActionResultType.Fail;
            }

            return results;
        }

        /// <summary>
        /// Removes every character returned by Path.GetInvalidFileNameChars by escaping them into a
        /// single regex character class. For example, "Q1: Sales/Costs" becomes "Q1 SalesCosts".
        /// The callers append the extension.
        /// </summary>
        private string GetCleanFilename(string name)
        {
            string invalidChars = Regex.Escape(new string(System.IO.Path.GetInvalidFileNameChars()));
            string invalidRegStr = string.Format(@"[{0}]", invalidChars);
            return Regex.Replace(name, invalidRegStr, "");
        }
    }
}
