/*
 * Builds a JSON output file from a template by loading the template's JSON schema from the project
 * binary store, flattening it into a field list, running the base class's root parse and writing
 * the result as indented JSON to a temporary file. The placeholder overrides resolve a placeholder
 * name to a token in m_Document through SchemaParsing.FindToken, then replace, append or remove
 * that token, converting values to the field's schema type. For a repeat, ExtractContent clones
 * the last array item and InsertFragment appends clones of it. Failures and schema validation
 * errors become wizard session messages instead of exceptions.
 */
using Cybevex.Controller;
using Cybevex.JsonHandling;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Placeholder = Cybevex.QAWizard.Design.Placeholder;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    /// <summary>
    /// Wraps one JSON token as a content node for the base generator; a null Token stands for an
    /// item with no template content.
    /// </summary>
    class JsonContentNode
    {
        public JToken Token { get; set; }

        public JsonContentNode(JToken token)
        {
            Token = token;
        }
    }

    class JsonGeneration : GenerationBase<JsonContentNode>
    {
        /// <summary>
        /// Schema, flattened field list and document under construction, shared by all the
        /// placeholder overrides below and replaced on each call to GenerateFilesInternalAsync.
        /// </summary>
        private JSchema m_Schema;
        private List<JsonField> m_AvailableFields;
        private JToken m_Document;

        #region "Document generation"
        protected override async Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            var sourceFileName = string.Empty;
            var saveFileNames = new List<GeneratedFile>();
            var fileName = m_DisplayName;
            // If the display name expression fails to evaluate, the error is reported and fileName
            // keeps the raw m_DisplayName, so generation still continues.
            try
            {
                fileName = AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, m_Wizard, null, null, false);
            }
            catch(Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred while generating json: " + ex.Message + ex.StackTrace, MessageLevel.Error));
            }
            try
            {
                // Reset per generation so placeholders parsed in an earlier run are not carried
                // over.
                m_ParsedPlaceholders = new HashSet<string>();
                m_DataTableRepeaterQuestions = new List<Guid>();
                var store = ServiceLocator.Current.GetInstance<IProjectBinaryStore>();

                // The stored document object is cast to JSchema, so any other type throws
                // InvalidCastException, which the outer catch reports.
                m_Schema = (JSchema)(await store.GetDocumentObjectAsync(m_Wizard.ProjectGuid, doc.DocumentTemplateModel.DocumentGuid, m_Wizard.WizardModel.Version));
                m_AvailableFields = new List<JsonField>();
                // Fills m_AvailableFields, which OutputValue searches by placeholder name to pick
                // the target schema type.
                SchemaParsing.ParseElement("", m_Schema, m_AvailableFields, "$");
                // Runs only after the schema and field list are in place, because the placeholder
                // overrides in this class read m_AvailableFields and edit m_Document.
                await ParseRootAsync();

                var license = LicenseController.GetLicense(m_Wizard.WizardSession.BusinessUnitGuid);
                if (license.Type == LicenseType.Demo)
                {
                    // For a demo license the generated content is nested under "contents" next to
                    // a stamp message, and this wrapper is what gets written and validated.
                    JObject result = new JObject
                    {
                        ["message"] = GeneratedDocumentStamp(license.Type, " "),
                        ["contents"] = m_Document,
                    };
                    m_Document = result;
                }
                // Each file gets a new GUID name in the temp folder, and FileMode.CreateNew throws
                // instead of overwriting if that path already exists.
                sourceFileName = GeneralFunctions.GetTempFolder() + Guid.NewGuid().ToString() + ".json";
                using (FileStream fs = File.Open(sourceFileName, FileMode.CreateNew))
                using (StreamWriter sw = new StreamWriter(fs))
                using (JsonWriter writer = new JsonTextWriter(sw))
                {
                    writer.Formatting = Formatting.Indented;
                    var result = new JsonSerializer();
                    result.Serialize(writer, m_Document);
                }

                // The evaluated display name is the user-facing name, while sourceFileName is the
                // temporary path holding the content.
                GeneratedFile docEntry = new GeneratedFile(fileName, sourceFileName, doc.DocumentTemplateModel.DocumentGuid, doc.DocumentTemplateModel.HasPlaceholders, null, false, downloadable);
                saveFileNames.Add(docEntry);

                IList<string> messages;
                // Validation runs after the file entry is added, so output that breaks the schema
                // is still returned, with one error message per validation message.
                if (!m_Document.IsValid(m_Schema, out messages))
                {
                    foreach (var message in messages)
                    {
                        m_Wizard.WizardSession.AddMessage(new Message("An error occurred while generating " + fileName + ": " + message, MessageLevel.Error));
                    }
                }
            }
            catch(Exception ex)
            {
                // If the failure comes after the entry was added, for example during validation,
                // the list still holds that file; earlier failures return an empty list.
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred while generating " + fileName + ": " + ex.Message + ex.StackTrace, MessageLevel.Error));
            }
            return saveFileNames;
        }
        #endregion

        #region "Merge"
        /// <summary>
        /// Returns the input list unchanged, so no files are combined.
        /// </summary>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment, List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            // Not required as output is single msg
            return saveFileNames;
        }
        #endregion

        #region "Placeholders"
        /// <summary>
        /// The raw image bytes go through SetPlaceholderText and are converted by the field's
        /// schema type; size, break, alt text and removal flags are ignored.
        /// </summary>
        protected override void AddImage(Placeholder targetPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            SetPlaceholderText(targetPlaceholder, imgBytes, false, false, false);
        }

        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
        }

        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
        }

        /// <summary>
        /// Returns an empty list for a non-JSON placeholder, otherwise exactly one inner list
        /// holding one node.
        /// </summary>
        protected override List<List<JsonContentNode>> ExtractContent(PlaceholderReference placeholder)
        {
            var result = new List<List<JsonContentNode>>();
            if (placeholder.Type == PlaceholderType.Json)
            {
                // Only the last array item is cloned as the template for a repeat. An empty array,
                // a null last item, a missing target or a target that is no array yields a node
                // with a null token.
                var target = SchemaParsing.FindToken(ref m_Document, placeholder.Name);

                JsonContentNode node = new JsonContentNode(null);
                if (target == null)
                {
                    node = new JsonContentNode(null);
                }
                else if (target.Type == JTokenType.Array)
                {
                    var array = (JArray)target;
                    if (array.Count > 0 && array[array.Count - 1] != null)
                    {
                        // A deep clone keeps the template separate from the document, so later
                        // edits to the array do not change it. For example, [1, {"a":2}] yields a
                        // node holding a copy of {"a":2}.
                        node = new JsonContentNode(array[array.Count - 1].DeepClone());
                    }
                    else
                    {
                        node = new JsonContentNode(null);
                    }
                }

                var innerList = new List<JsonContentNode>();
                innerList.Add(node);
                result.Add(innerList);
            }
            return result;
        }

        protected override void FillDataTable(Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
        }

        /// <summary>
        /// Reports no nested placeholders, so nothing inside extracted JSON content is processed as
        /// a placeholder.
        /// </summary>
        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<JsonContentNode>> content, string excludeName)
        {
            return new List<PlaceholderReference>();
        }

        /// <summary>
        /// The fragment is stored as a Base64 string value; extension, formatting and position
        /// flags are ignored.
        /// </summary>
        protected override void InsertDocumentFragmentBinary(Placeholder targetPlaceholder, Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            string base64 = StreamToBase64String(fragmentData);
            SetPlaceholderText(targetPlaceholder, base64,false, false, false);
        }

        /// <summary>
        /// For a property target each node with a token replaces the value, so the last such node
        /// wins. For an array every node is appended, for example [x] with two nodes gives [x, n1,
        /// n2]. Targets of any other type, or a name that resolves to nothing, leave the document
        /// unchanged, and no hint location is returned.
        /// </summary>
        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<JsonContentNode>> sourceContentList, PlaceholderReference targetPlaceholder, bool lastItem)
        {
            var target = SchemaParsing.FindToken(ref m_Document, targetPlaceholder.Name);
            if (target != null)
            {
                foreach (var outerList in sourceContentList)
                {
                    foreach (var node in outerList)
                    {
                        if (target.Type == JTokenType.Property)
                        {
                            if (node.Token != null)
                            {
                                ((JProperty)target).Value = node.Token.DeepClone();
                            }
                        }
                        else if (target.Type == JTokenType.Array)
                        {
                            var array = (JArray)target;
                            if (node.Token != null)
                            {
                                array.Add(node.Token.DeepClone());
                            }
                            else
                            {
                                // A node without a token still adds a null entry, so the array
                                // gains one item per node.
                                array.Add((JToken)null);
                            }
                        }
                    }
                }
            }
            return null;
        }

        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
            RemoveGeneratedContent(placeholderName);
        }

        /// <summary>
        /// Shared by every removal override: it finds the token by placeholder name and removes it
        /// from its container.
        /// </summary>
        private void RemoveGeneratedContent(PlaceholderReference placeholderName)
        {
            var tokenToRemove = SchemaParsing.FindToken(ref m_Document, placeholderName.Name);
            // A missing token, or one with no parent such as the document root, is left as it is.
            if (tokenToRemove == null || tokenToRemove.Parent == null)
            {
                return;
            }

            // Edge case - if the token belongs to a property,
            // the property is what we need to remove
            if (tokenToRemove.Parent.Type == JTokenType.Property)
            {
                tokenToRemove = tokenToRemove.Parent;
            }
            tokenToRemove.Remove();
        }

        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
        }

        /// <summary>
        /// External placeholders are never removed from the generated JSON.
        /// </summary>
        protected override void RemovePlaceholderContents(Placeholder placeholder)
        {
            if (placeholder.External)
            {
                return;
            }

            RemoveGeneratedContent(placeholder.Reference);
        }

        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            RemoveGeneratedContent(placeholderName);
        }

        protected override void SetHTML(Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            SetPlaceholderText(targetPlaceholder, html, false, false, removePlaceholder);
        }

        /// <summary>
        /// Uses the first field whose name equals the placeholder name; with no match a null schema
        /// type is passed to SchemaParsing.ObjectToSchemaValue.
        /// </summary>
        private JValue OutputValue(object setText, string placeholderName)
        {
            var schemaMatch = m_AvailableFields.FirstOrDefault(fld => fld.Name == placeholderName);
            var schemaType = schemaMatch?.GetFieldType();

            return SchemaParsing.ObjectToSchemaValue(setText, schemaType);
        }

        /// <summary>
        /// A property gets its value replaced. For an array the last item is overwritten, or the
        /// value is added when the array is empty, so [1, 2] becomes [1, v]. External placeholders
        /// and other token types are left unchanged.
        /// </summary>
        protected override void SetPlaceholderText(Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null)
        {
            if (placeholder.External)
            {
                return;
            }

            var outputValue = OutputValue(setText, placeholder.Name);

            // Edge Case - When we don't have a value and we've got the skip control - remove the paragraph
            if (outputValue.Type == JTokenType.String && string.IsNullOrWhiteSpace((outputValue.Value as string)) && placeholder.HasCloseGap && placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
            {
                RemoveParagraph(placeholder.CloseGapPlaceholder);
                return;
            }

            var tokenToReplace = SchemaParsing.FindToken(ref m_Document, placeholder.Name);

            if (tokenToReplace != null)
            {
                if (tokenToReplace.Type == JTokenType.Property)
                {
                    ((JProperty)tokenToReplace).Value = outputValue;
                }
                else if (tokenToReplace.Type == JTokenType.Array)
                {
                    var array = (JArray)tokenToReplace;
                    if (array.Count > 0)
                    {
                        array[array.Count - 1] = outputValue;
                    }
                    else
                    {
                        array.Add(outputValue);
                    }
                }
            }
        }

        /// <summary>
        /// Sizes the buffer from the stream length, fills it with a single Read call, then encodes
        /// the bytes as Base64.
        /// </summary>
        private string StreamToBase64String(Stream data)
        {
            byte[] bytes = new byte[data.Length];
            data.Read(bytes, 0, (int)data.Length);

            return Convert.ToBase64String(bytes);
        }
        #endregion
    }
}
