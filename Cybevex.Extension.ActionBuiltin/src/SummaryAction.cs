/*
 * Builds a printable summary of the current wizard session's answers and returns it as one action
 * document in PDF, DOCX or HTML. RunAsync turns the boolean and page-exclusion inputs into
 * FormSummarySettings and has FormSummarizer render the answers as HTML. It checks the chosen
 * format and falls back to Pdf if needed. HTML is written to the stream as it is; the other
 * formats load the HTML into an Aspose.Words document, add a right-aligned page-count footer and
 * save in the requested format. The rewound stream is attached under the summary document id; on
 * any exception an error message is logged and the result is Fail.
 */
using Aspose.Words;
using Aspose.Words.Fields;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design.Summary;
using Cybevex.QAWizard.Summary;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using ActionDocument = Cybevex.QAWizard.ActionDocument;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;
using Document = Aspose.Words.Document;

namespace Cybevex.Extension.ActionBuiltin
{
    internal class SummaryAction : ActionConnector
    {
        /// <summary>
        /// These GUIDs link the inputs declared in GetAvailableInputs to the values read in
        /// GetActionSettings and RunAsync. m_DocumentSummary also links the declared document to
        /// the one RunAsync produces.
        /// </summary>
        private readonly Guid m_AttributeIncludeAllChoices = new Guid("D9D29F21-5FB0-4BDB-B2E4-61E63AC16F79");
        private readonly Guid m_AttributeShowPasswordText = new Guid("4DFFFAA3-A781-47D5-9B3B-A6C3AE25630B");
        private readonly Guid m_AttributeExcludePages = new Guid("66533903-E7EF-4F37-8F0C-FB76176E5956");
        private readonly Guid m_AttributeOutputFormat = new Guid("8518366D-6BB9-485F-8CCD-7B60F232C858");
        private readonly Guid m_AttributeOutputFilename = new Guid("28FE42B3-FB2C-4BB5-8457-70C53617143A");
        private readonly Guid m_AttributeIncludeComments = new Guid("7EC57831-5F9A-4FDA-A758-EBE13EA15248");
        private readonly Guid m_DocumentSummary = new Guid("7D4884AE-6A73-4FFE-BE56-8C22A78A0351");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } =
            new ExtensionIdentity()
            {
                Id = new Guid("4280DE2E-BE04-4ED4-9C42-285C258396E2"),
                Name = "Form Summary",
                ModuleId = "4723",
                UsesDocuments = DocumentUsage.Never
            };

        /// <summary>
        /// The output format enum values must match the list checked in RunAsync. Pdf and Docx must
        /// also be SaveFormat member names so the parse in RunAsync succeeds.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            List<AvailableInput> result = new List<AvailableInput>
            {
                new AvailableInput()
                {
                    Id = m_AttributeIncludeAllChoices,
                    Name = "Include all multiple choice answers",
                    ValueType = ValueTypes.Boolean
                },
                new AvailableInput()
                {
                    Id = m_AttributeShowPasswordText,
                    Name = "Show password text",
                    ValueType = ValueTypes.Boolean

                },
                new AvailableInput()
                {
                    Id = m_AttributeExcludePages,
                    Name = "Exclude pages [name1|name2]",
                    InstanceLimit = 0
                },
                new AvailableInput()
                {
                    Id = m_AttributeOutputFormat,
                    Name = "Output format",
                    ValueType = ValueTypes.Enum,
                    EnumValues = new string[] { "Pdf", "Docx", "Html" }
                },
                new AvailableInput()
                {
                    Id = m_AttributeOutputFilename,
                    Name = "Output filename"
                },
                new AvailableInput()
                {
                    Id = m_AttributeIncludeComments,
                    Name = "Include comments",
                    ValueType = ValueTypes.Boolean
                }
            };

            return result;
        }

        /// <summary>
        /// Declares the document as Pdf, but RunAsync may produce Docx or Html; it records the
        /// actual type in the document's Extension.
        /// </summary>
        public override List<AvailableDocument> GetAvailableDocuments()
        {
            return new List<AvailableDocument>
            {
                new AvailableDocument()
                {
                    Id = m_DocumentSummary,
                    TemplateName = "Summary",
                    Format = OutputType.Pdf
                }
            };
        }

        /// <summary>
        /// All work is synchronous and wrapped with Task.FromResult. The result starts as Success,
        /// so only the catch block can change it.
        /// </summary>
        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            ActionResult result = new ActionResult() { Result = QAWizard.Design.ActionResultType.Success };

            try
            {
                var summarySettings = GetActionSettings(properties);
                // These two settings are fixed after the inputs are read, so no input can enable
                // page links or change the separator.
                summarySettings.IncludePageLinks = false;
                summarySettings.ListSeparator = ", ";

                var formSummarizer = new FormSummarizer(
                    properties.Context.Wizard, summarySettings, null);
                string output = formSummarizer.GenerateSummary(
                    FormSummarizer.SummaryType.Print);

                // The display name defaults to the wizard model's name. The extension is stored
                // separately and is not appended to DisplayName.
                string filename = properties.GetInputValue<string>(
                    m_AttributeOutputFilename,
                    properties.Context.Wizard.WizardModel.Name);
                string outputFormat = properties.GetInputValue<string>(
                    m_AttributeOutputFormat, "Pdf");
                // The check is case-sensitive: "pdf" is rejected, logged as a Warning and replaced
                // with "Pdf". After the check, "Docx" produces the extension ".docx".
                if (!new List<string> { "Pdf", "Docx", "Html" }.Contains(outputFormat))
                {
                    LogMessage("Invalid value for setting [Output format]. Using default 'Pdf'.",
                        properties.Context.Wizard);
                    outputFormat = "Pdf";
                }
                string extension = "." + outputFormat.ToLowerInvariant();

                // The stream is not disposed here because it becomes the returned document's
                // content.
                MemoryStream outputStream = new MemoryStream();
                var isHtml = string.Equals(outputFormat, "Html",
                    StringComparison.OrdinalIgnoreCase);

                if (isHtml)
                {
                    // leaveOpen is true, so disposing the writer flushes the UTF-8 text without
                    // closing outputStream.
                    using (var writer = new StreamWriter(outputStream,
                        Encoding.UTF8, 1024, true))
                    {
                        writer.Write(output);
                    }

                    // Rewinding lets whoever reads the document start from the first byte instead
                    // of the end of the written data.
                    outputStream.Position = 0;
                }
                else
                {
                    SaveFormat saveFormat = SaveFormat.Pdf;
                    // After validation, only "Pdf" or "Docx" reach this point, and both parse to
                    // SaveFormat members of the same name.
                    Enum.TryParse<SaveFormat>(outputFormat, out saveFormat);

                    var doc = new Document();
                    var builder = new DocumentBuilder(doc);
                    builder.InsertHtml(output);

                    // Switches the builder to the primary footer, after the body HTML has been
                    // inserted, and writes page fields such as "3 / 7" in grey 10pt Arial.
                    builder.MoveToHeaderFooter(HeaderFooterType.FooterPrimary);
                    builder.Font.Color = Color.DarkGray;
                    builder.Font.Name = "Arial";
                    builder.Font.Size = 10;
                    builder.ParagraphFormat.Alignment = ParagraphAlignment.Right;
                    builder.InsertField(FieldType.FieldPage, true);
                    builder.Write(" / ");
                    builder.InsertField(FieldType.FieldNumPages, true);

                    doc.Save(outputStream, saveFormat);
                    outputStream.Position = 0;
                }

                // A new DocumentId is generated on every run, even when the filename and format
                // repeat.
                result.Documents.Add(new ActionDocument()
                {
                    ActionDocumentGuid = m_DocumentSummary,
                    DisplayName = filename,
                    DocumentId = Guid.NewGuid(),
                    Extension = extension,
                    Document = outputStream
                });
            }
            catch (Exception ex)
            {
                // Errors are written to the wizard's messages as Error and no document is
                // added.
                LogError(ex, properties.Context.Wizard);
                result.Result = QAWizard.Design.ActionResultType.Fail;
            }

            return Task.FromResult(result);
        }

        /// <summary>
        /// Each boolean defaults to false when its input is unset, and excluded pages are read as a
        /// list of values.
        /// </summary>
        private FormSummarySettings GetActionSettings(ActionProperties properties)
        {
            FormSummarySettings result = new FormSummarySettings()
            {
                IncludeAllChoices = properties.GetInputValue<bool>(m_AttributeIncludeAllChoices, false),
                ShowPasswordText = properties.GetInputValue<bool>(m_AttributeShowPasswordText, false),
                IncludeComments = properties.GetInputValue<bool>(m_AttributeIncludeComments, false),
                ExcludedPageNames = properties
                    .GetInputValueList<string>(m_AttributeExcludePages)
            };
            return result;
        }

        /// <summary>
        /// Messages default to Warning level and are tagged "Form Summary" as their source.
        /// </summary>
        private void LogMessage(string message, WizardSession wizard,
            MessageLevel level = MessageLevel.Warning)
        {
            wizard.Messages.Add(new Model.Message(message, level, "Form Summary"));
        }

        /// <summary>
        /// Only the exception message is recorded, at Error level; the stack trace is not kept.
        /// </summary>
        private void LogError(Exception ex, WizardSession wizard)
        {
            LogMessage(ex.Message, wizard, MessageLevel.Error);
        }

        public override bool SupportsRun()
        {
            return true;
        }

        public override bool SupportsUI()
        {
            return false;
        }
    }
}
