/*
 * Holds a content-library answer for a wizard question in one of three forms: a selected library
 * item GUID, uploaded bytes kept in the data service as an asset ID, or inline text held in
 * memory. Most getters first hide their value when the fragment passes the compatibility check and
 * the question is inactive, and then resolve content through the data service obtained from the
 * service locator. SerializeDataInternal writes these fields as attributes and CDATA on a
 * CustomData element, under either a shared label or the question node. DeserializeDataInternal
 * reads them back by calling DeserializeContentLibraryData and then ExtractContentData, in that
 * order, because the second step looks at what the first has set. For unformatted text, GetValue
 * loads the library item's text as the default before returning the base value.
 */
using System.Text.RegularExpressions;
using System;
using System.Linq;
using System.IO;
using System.Collections.Generic;
using System.Xml.Linq;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Question retrieving content from Content Library
    /// </summary>
    [System.Serializable()]
    public sealed class ContentLibraryQuestion : Question
    {
        #region Constructors
        /// <summary>
        /// Create new instance
        /// </summary>
        public ContentLibraryQuestion() { }

        /// <summary>
        /// Create new instance
        /// </summary>
        public ContentLibraryQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent) { }
        #endregion
        #region Properties                  
        /// <summary>
        /// Backing field for UploadedFileName; Clone copies it directly, so the copy skips the
        /// getter's item lookup and compatibility check.
        /// </summary>
        private string m_UploadedFileName;
        /// <summary>
        /// Uploaded file name
        /// </summary>
        public string UploadedFileName
        {
            get
            {
                // An inactive question that passes the compatibility check reports an empty name,
                // but the stored field is kept.
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return string.Empty;

                // A selected library item takes priority over an uploaded name, and the name is
                // rebuilt on every read from the item's Name and Extension, e.g. "Logo" and ".png"
                // give "Logo.png".
                if (ContentItemGuid != Guid.Empty)
                {
                    Cybevex.Model.ContentItem item = ServiceLocator.Current.GetInstance<IDataService>().GetContentItem(ContentItemGuid);
                    return item.Name + item.Extension;
                }

                return m_UploadedFileName;
            }
            set
            {
                // For Image and DocumentFragment restrictions that have an attachment file name
                // configured, the incoming name is replaced instead of being stored as given.
                if ((((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == Cybevex.Model.ContentType.Image) ||
                    (((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == Cybevex.Model.ContentType.DocumentFragment))
                {
                    if (value != null)
                    {
                        if (!string.IsNullOrEmpty(((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).AttachmentFileName))
                        {
                            // The attachment-name expression is evaluated against the fragment and
                            // repeat row, and only the extension of the incoming value is kept: an
                            // expression that yields "Report" with value "scan.pdf" stores
                            // "Report" followed by the extension from SafeGetExtension. This
                            // branch returns without raising a value-changed event.
                            m_UploadedFileName = AnswerExpressionBuilder.EvaluateValidReferences(((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).AttachmentFileName, WizardFragment,
                                LayoutRepeatParent, false) + Functions.SafeGetExtension(value);
                            return;
                        }
                    }
                }

                // The value is stored and an event raised only on a real change, so setting the
                // same name twice raises one event.
                if (m_UploadedFileName != value)
                {
                    m_UploadedFileName = value;
                    ValueChangedEventArgs e = new ValueChangedEventArgs(this, value);
                    OnValueChanged(e);
                }
            }
        }
        
        /// <summary>
        /// Inline content. In this class the setter stores only strings here; byte arrays are sent
        /// to the asset store and this field is set to null.
        /// </summary>
        private object m_ContentData;
        /// <summary>
        /// Content data (image data, answer file)
        /// </summary>
        public object ContentData
        {
            get
            {
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return null;

                // In-memory text takes priority over any asset.
                if (m_ContentData != null)
                    return m_ContentData;

                var dataService = ServiceLocator.Current.GetInstance<IDataService>();
                object retVal;
                int assetSize;

                // With neither inline data nor an asset ID there is no content, so the getter
                // returns null.
                if (ContentAssetId != null)
                {
                    using (Stream asset = dataService.GetAsset(ContentAssetId, out assetSize))
                    {
                        // An asset ID that yields no stream is raised as a missing asset, not
                        // returned as null.
                        if (asset == null)
                            throw new Cybevex.Common.Extensions.AssetNotFoundException();

                        // Read is repeated until the buffer is full or the stream ends.
                        byte[] output = new byte[assetSize];
                        int offset = 0, read;
                        // For example, with assetSize 10000 and reads of 4096, 4096 and 1808
                        // bytes, the loop stops at offset 10000; if the stream ends early, the
                        // rest of output stays zero.
                        while (offset < assetSize && (read = asset.Read(output, offset, assetSize - offset)) > 0)
                            offset += read;
                        retVal = output;
                    }
                }
                else
                    return null;

                return retVal;
            }
            set
            {
                // Text stays in memory and clears any asset ID, so the two sources never both hold
                // a value.
                if (value is string)
                {
                    m_ContentData = value;
                    ContentAssetId = null;
                }
                else if (value == null)
                {
                    // Null clears both sources, which makes HasContentData return false.
                    ContentAssetId = null;
                    m_ContentData = null;
                }
                else
                {
                    // Any other value must be a byte array, or the cast throws. It is stored as a
                    // new asset under the session's business unit and run ID, and only the
                    // returned ID is kept.
                    var dataService = ServiceLocator.Current.GetInstance<IDataService>();

                    ContentAssetId = dataService.StoreAsset(
                            WizardFragment.WizardSession.BusinessUnitGuid, 
                            (byte[])value, 
                            WizardFragment.WizardSession.Variables.RunId);

                    m_ContentData = null;
                }
            }
        }

        /// <summary>
        /// Content data (image data, answer file) as stream
        /// </summary>
        public Stream ContentDataStream
        {
            get
            {
                // Each call returns a new stream that the caller must dispose.
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return null;

                if (m_ContentData != null)
                {
                    // Text content has no binary form, so it yields no stream.
                    if (m_ContentData is string)
                        return null;
                    else
                        return new MemoryStream((byte[])m_ContentData);
                }
                if (ContentAssetId != null)
                {
                    int assetSize;
                    // The data service's stream is returned as is, whereas ContentData copies it
                    // into an array.
                    return ServiceLocator.Current.GetInstance<IDataService>().GetAsset(ContentAssetId, out assetSize);
                }

                return null;
            }
        }

        /// <summary>
        /// Returns length of uploaded data in bytes
        /// </summary>
        public long FileSize
        {
            get
            {
                // Text is measured in UTF-8 bytes, e.g. "héllo" counts 6 bytes for 5 characters.
                if (m_ContentData is string)
                    return System.Text.Encoding.UTF8.GetByteCount((string)m_ContentData);

                // The stream from ContentDataStream is owned here and disposed after it is
                // measured.
                using (Stream s = ContentDataStream)
                {
                    if (s != null)
                    {
                        // Seekable streams report their length. Otherwise the stream is drained in
                        // 4096-byte chunks, e.g. reads of 4096 and 904 bytes sum to 5000.
                        if (s.CanSeek)
                            return s.Length;
                        else
                        {
                            var buffer = new byte[4096];
                            long sum = 0;      // This is the total size

                            int read;
                            while ((read = s.Read(buffer, 0, 4096)) > 0)
                            {
                                sum += read;
                            }

                            return sum;
                        }
                    }
                }

                // With no inline or asset content, the size comes from the selected item's binary,
                // fetched with the wizard model's business unit and publisher; the whole binary is
                // loaded just to read its length.
                if (ContentItemGuid != Guid.Empty)
                {
                    return ServiceLocator.Current.GetInstance<IDataService>().GetContentItemBinary(ContentItemGuid,
                        WizardFragment.WizardSession.WizardModel.BusinessUnitGuid, WizardFragment.WizardSession.WizardModel.PublishedBy).Length;
                }

                // Nothing selected or uploaded gives a size of 0.
                return 0;
            }
        }

        private bool m_AddToContentLibrary;
        /// <summary>
        /// Indicates if uploaded content should be stored into content library
        /// </summary>
        public bool AddToContentLibrary
        {
            get
            {
                // Returning false for inactive questions also makes validation skip the new-name
                // checks.
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return false;
                return m_AddToContentLibrary;
            }
            set { m_AddToContentLibrary = value; }
        }

        private string m_NewContentName;
        /// <summary>
        /// Name of content library entry for uploaded content
        /// </summary>
        public string NewContentName
        {
            get
            {
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return string.Empty;
                    
                return m_NewContentName;
            }
            set { m_NewContentName = value; }
        }
        
        private Guid m_ContentItemGuid;
        /// <summary>
        /// GUID of existing content item
        /// </summary>
        public Guid ContentItemGuid
        {
            get
            {
                if (WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive)
                    return Guid.Empty;
                return m_ContentItemGuid;
            }
            set
            {
                // The event is raised only on a change, and its arguments are built from the
                // fragment rather than from this question.
                if (m_ContentItemGuid != value)
                {
                    m_ContentItemGuid = value;
                    OnValueChanged(new ValueChangedEventArgs(WizardFragment));
                }
            }
        }

        /// <summary>
        /// Reference to bytes held by the data service. The ContentData setter sets it and clears
        /// it when text or null is assigned, and answer files read it back. Unlike most properties
        /// here, it has no compatibility guard.
        /// </summary>
        public string ContentAssetId { get; set; }

        /// <summary>
        /// Default text of the content item
        /// </summary>
        public string DefaultContentText
        {
            // Returns the cached default without the library lookup that GetContentText performs.
            get { return m_DefaultContentText; }
        }
        #endregion

        /// <summary>
        /// Runs three checks in order and stops at the first failure, setting
        /// LastValidationMessage: mandatory input for the display type, a unique name when adding
        /// to the library, and then the validation rules for editable unformatted text.
        /// </summary>
        internal override bool CheckValidityQuestion()
        {
            bool retVal = true;
            if (IsMandatory)
            {
                var isInvalid = false;
                switch (QuestionModel.DisplayType)
                {
                    case QuestionDisplayType.Search:
                        if (ContentItemGuid == Guid.Empty)
                            isInvalid = true;
                        break;
                    case QuestionDisplayType.Upload:
                        // Only null counts as missing here, so an empty string passes.
                        if (UploadedFileName == null)
                            isInvalid = true;
                        break;
                    case QuestionDisplayType.UploadOrSearch:
                        // UploadOrSearch needs either a selected item or an uploaded name.
                        if (ContentItemGuid == Guid.Empty && UploadedFileName == null)
                            isInvalid = true;
                        break;
                    case QuestionDisplayType.TextBox:
                        // The cast assumes Value is a string or null.
                        if (string.IsNullOrEmpty((string)Value))
                            isInvalid = true;
                        break;
                }

                if (isInvalid)
                {
                    LastValidationMessage = Resources.Strings.RequiredField;
                    return false;
                }
            }
            if (AddToContentLibrary)
            {
                if (string.IsNullOrEmpty(NewContentName))
                {
                    LastValidationMessage = Resources.Strings.ContentItemNameRequired;
                    return false;
                }
                
                // Uniqueness is checked within the session's business unit, and a taken name is
                // inserted into the error message.
                if (!ServiceLocator.Current.GetInstance<IDataService>().ConfirmUniqueContentName(WizardFragment.WizardSession.BusinessUnitGuid, Guid.Empty, NewContentName))
                {
                    LastValidationMessage = string.Format(Resources.Strings.MsgNameInUse, NewContentName);
                    return false;
                }
            }

            // Rules run only for editable unformatted text with a non-empty value; otherwise
            // retVal stays true.
            if (QuestionModel.HasValidationRules &&
                ((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == Cybevex.Model.ContentType.UnformattedText &&
                ((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).AllowEdit &&
                !string.IsNullOrEmpty(Convert.ToString(Value)))
            {
                retVal = ValidateRules(Value, QuestionModel.Validations, Resources.Strings.Value);

            }
            return retVal;
        }

        /// <summary>
        /// Serialize the specific data for this question into specified node. 
        /// Implementations should call SerializeData on Answer types
        /// </summary>
        /// <param name="format">Serialization format</param>
        /// <param name="inProgress">Indicates if wizard still in progress</param>
        /// <param name="includeDefaults">Indicates if data which is equal to the default should be serialized</param>
        /// <param name="xmlDom">xml node to add data to</param>
        /// <param name="labelsNode">Labels node to add output to</param>
        /// <param name="providedData">Data provided via web services</param>
        /// <param name="questionNode">Node to write output to</param>
        /// <param name="forceQuestion">is question forced to be included</param>
        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            // A plain text box with no content-type restriction writes nothing here; every other
            // combination writes a CustomData element.
            if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction != Cybevex.Model.ContentType.None ||
                QuestionModel.DisplayType != QuestionDisplayType.TextBox)
            {
                XElement xmlData;

                // With SaveToAnswerFile set and neither MinimalNoLabels nor VisibleOnly in the
                // format, the data goes under a Label element named by SaveToAnswerFileLabel. That
                // element is created on first use, so questions that share a label share one node.
                if (QuestionModel.SaveToAnswerFile
                    && !format.HasFlag(AnswerFileFormat.MinimalNoLabels)
                    && !format.HasFlag(AnswerFileFormat.VisibleOnly))
                {
                    var labelNode = labelsNode.Elements("Label").Where(label => (string)label.Attribute("name") == QuestionModel.SaveToAnswerFileLabel).FirstOrDefault();

                    if (labelNode == null)
                    {
                        labelNode = new XElement("Label");
                        labelNode.Add(new XAttribute("name", QuestionModel.SaveToAnswerFileLabel));
                        labelsNode.Add(labelNode);
                    }

                    // Inside a repeat row, EnsureLabelPath builds the per-row path under the
                    // label, using the "Content" and "CustomData" element names.
                    if (LayoutRepeatParent != null)
                    {
                        xmlData = AnswerFileHelper.EnsureLabelPath(LayoutRepeatParent,
                            labelNode,
                            "Content",
                            "CustomData");
                    }
                    else
                    {
                        xmlData = new XElement("CustomData");
                        labelNode.Add(xmlData);
                    }
                }
                else
                {
                    // Otherwise the data sits directly under the question node.
                    xmlData = new XElement("CustomData");
                    questionNode.Add(xmlData);
                }

                // An asset is written as a reference, except in Export format, where the next
                // branch embeds the content itself.
                if (!string.IsNullOrEmpty(ContentAssetId) && !format.HasFlag(AnswerFileFormat.Export))
                {
                    xmlData.Add(new XAttribute("ContentAssetId", ContentAssetId));
                }
                else if (HasContentData())
                {
                    var imageString = "";

                    // When only an asset ID exists, the getter reads the whole asset from the data
                    // service.
                    var contentData = ContentData;
                    // Text is written unchanged. Bytes are Base64-encoded with a CRLF after each
                    // full 76-character run, so 200 characters become lines of 76, 76 and 48.
                    if (contentData is string)
                        imageString = (string)contentData;
                    else
                        imageString = Regex.Replace(Convert.ToBase64String((byte[])contentData), ("(.{76})"), "$1\r\n");

                    if (!string.IsNullOrEmpty(imageString))
                    {
                        // The text or Base64 goes into the element body as CDATA rather than into
                        // an attribute.
                        xmlData.Add(new XCData(imageString));
                    }
                }

                // The cast assumes Value is a string or null.
                var val = (string)Value;
                
                if (val != null)
                {
                    // An empty string is written only for editable unformatted text in a TextBox,
                    // which keeps a cleared edit across a save and load; elsewhere an empty value
                    // is left out.
                    if (val != "" || 
                        (QuestionModel.DisplayType == QuestionDisplayType.TextBox &&
                        ((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == Cybevex.Model.ContentType.UnformattedText &&
                        ((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).AllowEdit))
                    {
                        xmlData.Add(new XAttribute("ContentValue", val));
                    }
                }

                if (!string.IsNullOrEmpty(UploadedFileName))
                {
                    xmlData.Add(new XAttribute("UploadedFileName", XmlHelper.GetString(UploadedFileName)));
                }

                if (ContentItemGuid != Guid.Empty)
                {
                    xmlData.Add(new XAttribute("ContentItemGuid", ContentItemGuid.ToString()));
                }

                if (AddToContentLibrary)
                {
                    // The flag is written as Boolean.ToString, i.e. "True", and always together
                    // with the name.
                    xmlData.Add(new XAttribute("AddToContentLibrary", true.ToString()));
                    xmlData.Add(new XAttribute("NewContentName", XmlHelper.GetString(NewContentName)));
                }
            }
        }
        
        /// <summary>
        /// Deserialize data for this question from node
        /// </summary>
        /// <param name="questionNode">Question Xml node</param>
        /// <param name="defaultInfo">Default question information for repeat tables</param>
        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            // Label-based data is applied first; any CustomData under the question node is then
            // applied over it.
            if (defaultInfo.LabelsDictionary != null && QuestionModel.SaveToAnswerFile &&
                defaultInfo.LabelsDictionary.ContainsKey(QuestionModel.SaveToAnswerFileLabel))
            {
                var labelNode = defaultInfo.LabelsDictionary[QuestionModel.SaveToAnswerFileLabel];

                if (LayoutRepeatParent != null)
                {
                    // In a repeat row, this question's element is found from the label's first
                    // child by the question's item index.
                    XElement xmlData = AnswerFileHelper.GetLabelByItemIndex(this, (XElement)labelNode.FirstNode);
                    DeserializeContentLibraryData(xmlData);
                    ExtractContentData(xmlData);
                }
                else
                {
                    XElement xmlData = null;
                    // If the label's first child is a "content" element (compared
                    // case-insensitively) with children, the data element is the parent of the
                    // first ContentData descendant, or of the first CustomData descendant when
                    // there is no ContentData; First throws if neither exists. Otherwise the
                    // label's direct CustomData child is used, which may be null.
                    if (labelNode.HasElements && ((XElement)labelNode.FirstNode).Name.LocalName.EqualsIgnoreCase("content") && ((XElement)labelNode.FirstNode).HasElements)
                    {
                        if (labelNode.Descendants("ContentData").Count() == 0)
                            xmlData = labelNode.Descendants("CustomData").First().Parent;
                        else
                            xmlData = labelNode.Descendants("ContentData").First().Parent;
                    }
                    else
                        xmlData = labelNode.Element("CustomData");

                    DeserializeContentLibraryData(xmlData);
                    ExtractContentData(xmlData);
                }
            }

            if (questionNode != null)
            {
                DeserializeContentLibraryData(questionNode.Element("CustomData"));
                ExtractContentData(questionNode.Element("CustomData"));
            }
        }

        /// <summary>
        /// Attributes are applied through the property setters, so UploadedFileName's renaming and
        /// the change events run while loading; unknown attribute names are ignored.
        /// </summary>
        private void DeserializeContentLibraryData(XElement xmlNode)
        {
            
            if (xmlNode == null)
                return;

            //From XML format
            for (var attr = xmlNode.FirstAttribute; attr != null; attr = attr.NextAttribute)
            {
                string strName = attr.Name.LocalName;

                switch (strName)
                {
                    case "AddToContentLibrary":
                        AddToContentLibrary = GeneralFunctions.ToBool(attr.Value);
                        break;

                    case "NewContentName":
                        NewContentName = attr.Value;
                        break;

                    case "ContentItemGuid":
                        // The Guid constructor throws FormatException on malformed text.
                        ContentItemGuid = new Guid(attr.Value);
                        break;

                    case "UploadedFileName":
                        UploadedFileName = attr.Value;
                        break;

                    case "ContentValue":
                        break;
                    case "ContentAssetId":
                        ContentAssetId = attr.Value;
                        break;
                }

                // For Search and UploadOrSearch, a ContentValue that parses as a GUID selects that
                // library item. Any other text, or any value for other display types, becomes
                // Value.
                if (strName == "ContentValue")
                {
                    bool isContentItem = false;
                    switch (QuestionModel.DisplayType)
                    {
                        case QuestionDisplayType.Search:
                        case QuestionDisplayType.UploadOrSearch:
                            Guid contentGuid;
                            if (Guid.TryParse(attr.Value, out contentGuid))
                            {
                                ContentItemGuid = new Guid(attr.Value);
                                isContentItem = true;
                            }
                            break;
                        default:
                            break;
                    }
                    if (!isContentItem)
                        Value = attr.Value;
                }
            }

            
        }

        /// <summary>
        /// Reads the element's text, which holds the CDATA written during serialization. It depends
        /// on the attributes having already been applied by DeserializeContentLibraryData.
        /// </summary>
        private void ExtractContentData(XElement contentNode)
        {
            if (contentNode == null)
                return;

            switch (QuestionModel.DisplayType)
            {
                // For TextBox and Search, non-empty text becomes Value and is never treated as
                // content data.
                case QuestionDisplayType.TextBox:
                case QuestionDisplayType.Search:
                    if (!string.IsNullOrEmpty(contentNode.Value))
                        Value = contentNode.Value;
                    return;

                case QuestionDisplayType.UploadOrSearch:
                    //Only use when there is no file data
                    if (UploadedFileName == null && ContentItemGuid == Guid.Empty)
                    {
                        Guid existingFile;
                        if (Guid.TryParse(contentNode.Value, out existingFile))
                        {
                            Value = contentNode.Value;
                            return;
                        }
                    }
                    else if (ContentItemGuid != Guid.Empty)
                        return; //only for legacy where content item was represented as int.
                    break;
            }

            // Content is decoded only when no asset ID was read. Unformatted text stays a string;
            // anything else is Base64-decoded, which throws FormatException on invalid input, and
            // the ContentData setter then stores the bytes as a new asset.
            if (string.IsNullOrEmpty(ContentAssetId) && !string.IsNullOrEmpty(contentNode.Value))
            {
                if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
                    ContentData = contentNode.Value;
                else
                    ContentData = Convert.FromBase64String(contentNode.Value);
            }
        }

        /// <summary>
        /// Remove all content from this question
        /// </summary>
        public void ClearContent()
        {
            Value = null;
            // Assigning null also clears ContentAssetId.
            ContentData = null;
            NewContentName = "";
            AddToContentLibrary = false;
            // Null skips the attachment-name rewrite in the setter, so the name is cleared and an
            // event is raised only if a name was set.
            UploadedFileName = null;    //Clear out uploaded file name
            ContentItemGuid = Guid.Empty;
        }

        /// <summary>
        /// Clone this question
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, System.Action<ILayoutNode> addFunction)
        {
            ContentLibraryQuestion retVal = new ContentLibraryQuestion();
            // Base state is copied first because the setters below read QuestionModel and
            // WizardFragment.
            Clone(retVal, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            retVal.UploadedFileName = m_UploadedFileName;
            // Bytes read from the asset are stored again, so the copy gets its own asset ID; text
            // stays in memory.
            retVal.ContentData = ContentData;
            retVal.AddToContentLibrary = AddToContentLibrary;
            retVal.NewContentName = NewContentName;
            retVal.ContentItemGuid = ContentItemGuid;
            return retVal;
        }

        /// <summary>
        /// Indicates if this question has content data specified in memory or ContentAssetId
        /// </summary>
        public bool HasContentData()
        {
            // Reads the field and the ID directly, so it ignores the compatibility check.
            return (ContentAssetId != null || m_ContentData != null);
        }

        /// <summary>
        /// Notify this question that underlying value has changed
        /// </summary>
        public override void OnValueChanged(ValueChangedEventArgs e)
        {
            // The flag blocks re-entry: if a child answer's notification calls back here, the
            // nested call does nothing.
            if (!m_NotifyingChildren)
            {
                m_NotifyingChildren = true;
                if (IsParentQuestion)
                {
                    foreach (Answer a in this.Answers)
                    {
                        a.OnValueChanged(new ValueChangedEventArgs(a));
                    }
                }
                this.RaiseValueChanged(e);
                m_NotifyingChildren = false;
            }
        }

        /// <summary>
        /// return the text from the content library
        /// </summary>
        public string GetContentText()
        {
            // Only unformatted text has text to return; other restrictions give null.
            if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
            {
                if (!HasContentData())
                {
                    // The item text is fetched only when no default is cached and no value is set,
                    // and it becomes the new default through ResetDefault. A missing item returns
                    // the not-found message in place of the value.
                    if (string.IsNullOrEmpty(m_DefaultContentText) && !IsValueSet)
                    {
                        var text = ServiceLocator.Current.GetInstance<IDataService>().GetContentItemText(((Cybevex.QAWizard.Design.ContentLibraryQuestion)QuestionModel).ExistingContentItemGuid, this.WizardFragment.WizardSession.WizardModel.PublishedBy);
                        if (text != null)
                            ResetDefault(text);
                        else
                            return Resources.Strings.ContentItemNotFound;
                    }
                    // The result comes from the base value, read after the default may have been
                    // loaded.
                    return base.GetValue() as string;
                }
                else
                    return ContentData as string;
            }
            return null;
        }

        internal override object GetValue()
        {
            // Called for its side effect of loading the default text before the base value is
            // read.
            GetContentText();

            return base.GetValue();
        }

        private string m_DefaultContentText;

        /// <summary>
        /// Caches the text that GetDefault returns, then lets the base reset apply it.
        /// </summary>
        public void ResetDefault(string newDefault)
        {
            m_DefaultContentText = newDefault;
            ResetDefault();
        }

        internal override string GetDefault()
        {
            // Null until a default has been loaded through ResetDefault.
            return m_DefaultContentText;
        }
    }
}
