/*
 * Holds the state of one question-and-answer run and converts it to and from an XML answer file.
 * WizardToString has each Group serialize its questions into a ps element and an AnswerLabels
 * element, then adds header details and datasource ProvidedData. StringToWizard first folds
 * several answer files together with MergeAnswerFiles and loads ProvidedData. It then hands the
 * root element to the recursive ExtractNode, which resolves pages, questions and answers from
 * attributes, pushes values into them and grows repeating property states as it goes. Label
 * elements go to SetItemByLabel, which matches by answer-file label instead of id. Repeat
 * positions travel through CurrentIndex on shared RepeatingPropertyState objects, so the order in
 * which elements are visited decides which repeat instance receives each value.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using Microsoft.VisualBasic;

using Cybevex.Model;
using Cybevex.Upgrade.Packaging;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Root of the run's object graph. The constructor points Groups and Variables back at this
    /// instance, and MergeWizards re-points merged groups, questions, answers and placeholders the
    /// same way, so anything reachable from Groups can navigate back to this Wizard.
    /// </summary>
    [Serializable()]
    public class Wizard
    {
        private const string MODULE_NAME = "Wizard";

        private Stack m_ReferenceCallStack = new Stack();
        private Groups m_Groups;
        /// <summary>
        /// Written to the TemplateInfo TemplateGroupId attribute on save, but the load path lists
        /// "templategroupid" among the ignored attributes, so loading an answer file never changes
        /// this value.
        /// </summary>
        private int m_TemplateGroupID;
        private Guid m_TemplateGroupGuid;
        private string m_TemplateGroupName;
        /// <summary>
        /// Set together with m_UserGuid only through SetUser, which also copies the id into
        /// Variables.
        /// </summary>
        private int m_UserId;
        private Guid m_UserGuid;
        private int m_UserGroupID;
        private Variables m_Variables;
        private PlaceholderReference m_ContentPlaceholder;
        private bool m_MergeToSingleDoc;
        private bool m_MailMerged;
        private Guid m_BusinessUnitGuid;
        private string m_Name;
        private ProjectType m_TypeId;
        private Guid m_TemplateGuid;
        /// <summary>
        /// Cached result of the depth-first search in RepeatSource; it may legitimately stay null
        /// after the search.
        /// </summary>
        private IRepeatSource m_RepeatSource;
        /// <summary>
        /// Separate flag so that a search that found nothing is not repeated on every read of
        /// RepeatSource.
        /// </summary>
        private bool m_IsRepeatSourceSet;
        private bool m_LayoutQuestionsFirst;
        private MetadataElementCollection m_MetadataElements;
        private RoutingOptionCollection m_RoutingOptions;
        private MetaDatas m_MetaDatas = new MetaDatas();
        /// <summary>
        /// -1 means no page has been shown yet; it matches the initial MaximumVisitedPageIndex of
        /// -1.
        /// </summary>
        private int m_CurrentPageIndex = -1;
        private bool m_AllowPreview;
        private bool m_EnforceValidation;
        private DocumentBinaryCollection m_Documents;
        private string m_FinishTitle;
        private string m_GenerateButtonText;
        private string m_GeneratingText;
        private string m_DownloadPageTitle;
        private string m_InvalidProjectText;
        private GenerateButtonLocation m_GenerateButtonLocation;
        /// <summary>
        /// Both time zone fields stay null until first read, when the getters fill them with the
        /// machine's local zone.
        /// </summary>
        private TimeZoneInfo m_SystemTimezone;
        private TimeZoneInfo m_LocalTimezone;

        public int AnswerFileId { get; set; }
        public int InProgressAnswerFileId { get; set; }
        public bool HideNavigationPane { get; set; }

        /// <summary>
        /// XmlSerializer skips this member because it is derived from Groups on every read rather
        /// than stored.
        /// </summary>
        [XmlIgnore()]
        public List<Question> Questions
        {
            get
            {
                // We need to recalculate this each time, because of website/master pages
                List<Question> questionList = new List<Question>();
                // Flattens in group order, then question order within each group. That order
                // decides which question wins in SetItemByLabel and in the first-match loops. Each
                // read builds a new list, so callers that loop over Questions inside another loop
                // over Questions rebuild it many times.
                foreach (Group g in this.Groups)
                {
                    foreach (Question q in g.Questions)
                    {
                        questionList.Add(q);
                    }
                }

                return questionList;
            }
        }

        public GroupOutputCollection FormatOutputs { get; set; }
        /// <summary>
        /// True only while StringToWizard is applying an answer file; the finally block there
        /// always clears it again.
        /// </summary>
        public bool LoadMode { get; set; }
        public string DefaultAnswerFileName { get; set; }
        public string DefaultInProgressFileName { get; set; }

        public bool FinishPageVisible { get; set; }
        public bool AllowDocumentDownload { get; set; }
        /// <summary>
        /// Searched by FindAction and rewired by UpdateRepeatActionParents; the constructor starts
        /// it empty.
        /// </summary>
        public List<Action> Actions { get; set; }
        public Dictionary<string, object> SessionPropertyBag { get; set; }
        /// <summary>
        /// Only ever raised by the CurrentPageIndex setter, never lowered here, so it records the
        /// furthest page reached.
        /// </summary>
        public int MaximumVisitedPageIndex { get; set; }

		public Guid ProjectLog { get; set; }
		public Workflow Workflow { get; set; }
		/// <summary>
		/// Reset to an empty string by ClearValidationMessages.
		/// </summary>
		public string LastValidationMessage { get; set; }

        public WizardState WizardState { get; set; }

        public Condition FinishPageConditions { get; set; }

        /// <summary>
        /// Every collection is created here, so Groups, Variables, Messages, Documents,
        /// ProvidedData, Actions and the property bag are non-null on a new instance. Timezones,
        /// metadata elements and routing options are instead created lazily by their getters.
        /// </summary>
        public Wizard()
        {
            this.WizardState = new WizardState();
            m_MergeToSingleDoc = false;
            m_Groups = new Groups();
            // Back-references set before any group is added, so groups added later can reach this
            // Wizard through the collection.
            m_Groups.Wizard = this;
            m_Variables = new Variables();
            m_Variables.Wizard = this;
            Messages = new List<Message>();
            m_Documents = new DocumentBinaryCollection();
            ProvidedData = new Dictionary<Guid, object>();
            Actions = new List<Action>();
            SessionPropertyBag = new Dictionary<string, object>();
            FinishPageConditions = new Condition();
            FinishPageVisible = true;
            AllowDocumentDownload = true;
            // Starts at -1 so the first assignment to CurrentPageIndex, even page 0, raises it.
            MaximumVisitedPageIndex = -1;

			Workflow = new Workflow();
		}

        public Groups Groups
        {
            get
            {
                return this.m_Groups;
            }
        }

        /// <summary>
        /// The integer id is still serialized and can be set through SetTemplateGroupID, but both
        /// the header attribute and the "groupid" lookup in ExtractNode are string or integer ids,
        /// while TemplateGroupGuid is the guid form of the same identity.
        /// </summary>
        [Obsolete("Use TemplateGroupGuid")]
        public int TemplateGroupID
        {
            get
            {
                return m_TemplateGroupID;
            }
            set
            {
                m_TemplateGroupID = value;
            }
        }

        // Jacking in directline to Id
        internal void SetTemplateGroupID(int value)
        {
            m_TemplateGroupID = value;
        }

        public Guid TemplateGroupGuid
        {
            get
            {
                return m_TemplateGroupGuid;
            }
            set
            {
                m_TemplateGroupGuid = value;
            }
        }

        public string TemplateGroupName
        {
            get
            {
                // Only null and empty collapse to "", so callers never receive null from this
                // getter.
                if (string.IsNullOrEmpty(m_TemplateGroupName))
                {
                    return "";
                }
                else
                {
                    return m_TemplateGroupName;
                }
            }
            set
            {
                m_TemplateGroupName = value;
            }
        }

        public bool LayoutQuestionsFirst
        {
            get
            {
                return this.m_LayoutQuestionsFirst;
            }
            set
            {
                this.m_LayoutQuestionsFirst = value;
            }
        }

        public int UserID
        {
            get
            {
                return m_UserId;
            }
        }

        public Guid UserGuid
        {
            get
            {
                return m_UserGuid;
            }
        }

        /// <summary>
        /// Only the integer id is pushed into Variables; the guid is kept here alone.
        /// </summary>
        public void SetUser(int userId, Guid userGuid)
        {
            m_UserId = userId;
            m_UserGuid = userGuid;
            m_Variables.UserId = userId;
        }

        public PlaceholderReference ContentPlaceholder
        {
            get
            {
                return m_ContentPlaceholder;
            }
            set
            {
                m_ContentPlaceholder = value;
            }
        }

        public int UserGroupID
        {
            get
            {
                return m_UserGroupID;
            }
            set
            {
                // Variables is only updated when the value actually changes, so repeating the
                // current id is a no-op.
                if (m_UserGroupID != value)
                {
                    m_UserGroupID = value;
                    m_Variables.UserGroupId = value;
                }
            }
        }

        /// <summary>
        /// Keyed by data service guid. WizardToString writes only entries whose value is a
        /// non-empty string, and StringToWizard replaces an existing entry with the text read from
        /// a ProvidedData/Data element.
        /// </summary>
        public Dictionary<Guid, object> ProvidedData
        {
            get;
            set;
        }

        public DocumentBinaryCollection Documents
        {
            get
            {
                return this.m_Documents;
            }
            set
            {
                m_Documents = value;
            }
        }

        public string FinishTitle
        {
            get
            {
                // Only null falls back to the resource default; any assigned string, including an
                // empty one, is returned as is.
                if (m_FinishTitle == null)
                {
                    return My.Resources.Strings.DefaultFinishTitle;
                }
                else
                {
                    return m_FinishTitle;
                }
            }
            set
            {
                m_FinishTitle = value;
            }
        }

        public string GenerateButtonText
        {
            get
            {
                // With no explicit text, the Forms project type gets its own resource string and
                // every other type gets the general one; GeneratingText and DownloadPageTitle
                // below follow the same rule.
                if (m_GenerateButtonText == null)
                {
                    if (TypeId == ProjectType.Forms)
                    {
                        return My.Resources.Strings.FormDefaultGenerateButtonText;
                    }
                    else
                    {
                        return My.Resources.Strings.DefaultGenerateButtonText;
                    }
                }
                else
                {
                    return m_GenerateButtonText;
                }
            }
            set
            {
                m_GenerateButtonText = value;
            }
        }

        public string GeneratingText
        {
            get
            {
                if (m_GeneratingText == null)
                {
                    if (TypeId == ProjectType.Forms)
                    {
                        return My.Resources.Strings.FormDefaultGeneratingText;
                    }
                    else
                    {
                        return My.Resources.Strings.DefaultGeneratingText;
                    }
                }
                else
                {
                    return m_GeneratingText;
                }
            }
            set
            {
                m_GeneratingText = value;
            }
        }

        public string DownloadPageTitle
        {
            get
            {
                if (m_DownloadPageTitle == null)
                {
                    if (TypeId == ProjectType.Forms)
                    {
                        return My.Resources.Strings.FormDefaultDownloadPageTitle;
                    }
                    else
                    {
                        return My.Resources.Strings.DefaultDownloadPageTitle;
                    }
                }
                else
                {
                    return m_DownloadPageTitle;
                }
            }
            set
            {
                m_DownloadPageTitle = value;
            }
        }

        public string InvalidProjectText
        {
            get
            {
                if (m_InvalidProjectText == null)
                {
                    return My.Resources.Strings.DefaultInvalidProjectText;
                }
                else
                {
                    return m_InvalidProjectText;
                }
            }
            set
            {
                m_InvalidProjectText = value;
            }
        }

        public GenerateButtonLocation GenerateButtonLocation
        {
            get
            {
                return m_GenerateButtonLocation;
            }
            set
            {
                m_GenerateButtonLocation = value;
            }
        }

        public int CurrentPageIndex
        {
            get
            {
                return m_CurrentPageIndex;
            }
            set
            {
                // Raises the high-water mark before storing. For example, visiting pages 0, 1, 3
                // and then going back to 1 leaves CurrentPageIndex at 1 and
                // MaximumVisitedPageIndex at 3.
                if (value > MaximumVisitedPageIndex)
                {
                    MaximumVisitedPageIndex = value;
                }
                m_CurrentPageIndex = value;
            }
        }

        public TimeZoneInfo SystemTimezone
        {
            get
            {
                // Lazily defaults to the machine's local zone; assigning null makes the next read
                // fall back to it again.
                if (m_SystemTimezone == null)
                    m_SystemTimezone = TimeZoneInfo.Local;

                return m_SystemTimezone;
            }
            set
            {
                m_SystemTimezone = value;
            }
        }

        public TimeZoneInfo LocalTimezone
        {
            get
            {
                // Same lazy default as SystemTimezone. This zone is what TryParseDate receives
                // when answer-file dates are loaded in ExtractNode and SetItemByLabel.
                if (m_LocalTimezone == null)
                    m_LocalTimezone = TimeZoneInfo.Local;

                return m_LocalTimezone;
            }
            set
            {
                m_LocalTimezone = value;
            }
        }

        public string WizardToString()
        {
            // The overloads below all funnel into the five-argument form. The defaults are: not in
            // progress, group 0, invisible items excluded, defaults included and Minimal format.
            // includeInvisibleItems is accepted but not passed on to Group.SerializeData by the
            // full overload.
            return WizardToString(false, 0, false, true, AnswerFileFormat.Minimal);
        }

        public string WizardToString(AnswerFileFormat format)
        {
            return WizardToString(false, 0, false, true, format);
        }

        public string WizardToString(bool includeInvisibleItems)
        {
            return WizardToString(false, 0, includeInvisibleItems, true, AnswerFileFormat.Minimal);
        }

        public string WizardToString(bool saveInProgress, int currentGroupId, bool includeInvisibleItems)
        {
            return WizardToString(saveInProgress, currentGroupId, includeInvisibleItems, true, AnswerFileFormat.Minimal);
        }

        public string WizardToString(bool saveInProgress, int currentGroupId, bool includeInvisibleItems, bool includeDefaults)
        {
            return WizardToString(saveInProgress, currentGroupId, includeInvisibleItems, includeDefaults, AnswerFileFormat.Minimal);
        }

        /// <summary>
        /// Builds the answer file as AnswerFile, then HeaderInfo, then ps, then AnswerLabels, then
        /// ProvidedData. Any exception is recorded as a Warning message and an empty string is
        /// returned instead of partial XML.
        /// </summary>
        public string WizardToString(bool saveInProgress, int currentGroupId, bool includeInvisibleItems, bool includeDefaults, AnswerFileFormat format)
        {
            string STRDump = "";

            XmlDocument objXMLDOM = null;
            XmlElement objXMLDocumentElement = null;
            XmlElement objXMLMainTag = null;
            XmlElement tmpXMLMainTag = null;
            // Shared with every Group.SerializeData call so groups can report datasource data they
            // resolved. It later becomes the ProvidedData section, keyed by datasource guid.
            Dictionary<Guid, string> resolvedQuestions = new Dictionary<Guid, string>();

            try
            {
                objXMLDOM = new XmlDocument();
                objXMLDocumentElement = objXMLDOM.CreateElement("AnswerFile");
                // ExtractNode switches to the invariant culture when it reads Version "2", so
                // values written here must be culture-neutral for dates to load back.
                objXMLDocumentElement.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("Version")).Value = "2";
                objXMLMainTag = objXMLDOM.CreateElement("HeaderInfo");

                // Save the Group Information
                tmpXMLMainTag = objXMLDOM.CreateElement("TemplateInfo");
                tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("TemplateGroupId")).Value = m_TemplateGroupID.ToString();
                tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("TemplateGroupGuid")).Value = m_TemplateGroupGuid.ToString();
                tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("MergeToSingleDoc")).Value = MergeToSingleDoc.ToString();
                objXMLMainTag.AppendChild(tmpXMLMainTag);

                // Save the User Information
                tmpXMLMainTag = objXMLDOM.CreateElement("UserInfo");
                tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("UserId")).Value = m_UserId.ToString();
                tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("UserGroupId")).Value = m_UserGroupID.ToString();

                // CreatorId is omitted when zero. On load the "creatorid" case copies it back into
                // Variables.
                if (m_Variables.CreatorId != 0)
                {
                    tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("CreatorId")).Value = m_Variables.CreatorId.ToString();
                }

                objXMLMainTag.AppendChild(tmpXMLMainTag);

                // Save the In Progress Information

                if (saveInProgress)
                {
                    // ExtractNode has no case for this element or its attribute, so a load ignores
                    // the saved current group.
                    tmpXMLMainTag = objXMLDOM.CreateElement("CurrentGroup");
                    tmpXMLMainTag.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("CurrentGroupId")).Value = currentGroupId.ToString();
                    objXMLMainTag.AppendChild(tmpXMLMainTag);
                }

                objXMLDocumentElement.AppendChild(objXMLMainTag);

                // Save the Group Information
                objXMLMainTag = objXMLDOM.CreateElement("ps");
                // Created up front and passed to every group, which may append label entries; it
                // is attached only if some group did.
                XmlElement objAnswerLabels = objXMLDOM.CreateElement("AnswerLabels");
                foreach (Group objWizardGroup in this.Groups)
                {
                    // Only the first element of the returned collection is used, and a null first
                    // element means the group contributed nothing.
                    XmlElement objGroup = objWizardGroup.SerializeData(format, saveInProgress, includeDefaults,
                                                                       objXMLDOM, objAnswerLabels, resolvedQuestions)[0];

                    if (objGroup != null)
                        objXMLMainTag.AppendChild(objGroup);
                }
                // Flags test: for a format containing LabelsOnly, for example LabelsOnly combined
                // with another flag, the ps element is dropped and only AnswerLabels and
                // ProvidedData remain. An empty ps is dropped as well.
                if ((format & AnswerFileFormat.LabelsOnly) != AnswerFileFormat.LabelsOnly && objXMLMainTag.HasChildNodes)
                {
                    objXMLDocumentElement.AppendChild(objXMLMainTag);
                }

                if (objAnswerLabels.HasChildNodes)
                {
                    objXMLDocumentElement.AppendChild(objAnswerLabels);
                }

                // Save provided data
                foreach (Guid datasourceGuid in ProvidedData.Keys)
                {
                    // The "as string" cast turns non-string values into null, so they are skipped
                    // along with empty strings.
                    string data = ProvidedData[datasourceGuid] as string;

                    if (!string.IsNullOrEmpty(data))
                    {
                        // Values already reported by groups take precedence; ProvidedData only
                        // fills guids the groups did not resolve.
                        if (!resolvedQuestions.ContainsKey(datasourceGuid))
                        {
                            resolvedQuestions.Add(datasourceGuid, data);
                        }
                    }
                }

                if (resolvedQuestions.Count > 0)
                {
                    XmlElement pdNode = objXMLDOM.CreateElement("ProvidedData");
                    foreach (Guid guid in resolvedQuestions.Keys)
                    {
                        XmlElement questionData = objXMLDOM.CreateElement("Data");
                        questionData.Attributes.SetNamedItem(objXMLDOM.CreateAttribute("Id")).Value = guid.ToString();
                        // Stored as CDATA so the data can contain markup characters;
                        // StringToWizard reads it back through InnerText.
                        questionData.AppendChild(objXMLDOM.CreateCDataSection(resolvedQuestions[guid]));
                        pdNode.AppendChild(questionData);
                    }

                    objXMLDocumentElement.AppendChild(pdNode);
                }

                objXMLDOM.AppendChild(objXMLDocumentElement);
                STRDump = objXMLDOM.InnerXml;
            }
            catch (Exception e)
            {
                // AddMessage drops the message if an equal one is already in Messages.
                AddMessage(new Message("Wizard to Answer File: " + e.Message, MessageLevel.Warning));
                STRDump = "";
            }
            return STRDump;
        }

        /// <summary>
        /// Folds the list into one document: element 0 is the base, and each later string is merged
        /// into the running result in list order. Because MergeAnswerFilesQuestions replaces a
        /// question with the same qid, a later string's answer overrides an earlier one. An empty
        /// list passes an empty string on, whose LoadXml fails, so the result is false with a
        /// Severe message.
        /// </summary>
        public bool StringToWizard(IList<string> answerStrings)
        {
            string answerString = "";
            if (answerStrings.Count > 0)
            {
                // Start with the first group profile
                answerString = answerStrings[0];
                // Merge with the remainder (if any)
                // They will be processed from last to first, so order is important
                for (int answerFileId = 1; answerFileId <= (answerStrings.Count - 1); answerFileId++)
                {
                    // For three files A, B and C, this runs merge(merge(A, B), C).
                    answerString = MergeAnswerFiles(answerString, answerStrings[answerFileId]);
                }
            }

            return StringToWizard(answerString);
        }

        /// <summary>
        /// Order matters throughout. Logic answers are cleared, ProvidedData is loaded and
        /// datasources refreshed, and only then are the XML values applied. After that, deferred
        /// datasource values are resolved and unanswered group-logic questions are reset. Failures
        /// before or after ExtractNode add a Severe message and return false.
        /// </summary>
        internal bool StringToWizard(string answerString)
        {
            XmlDocument objXMLDOM = null;
            XmlNode node = null;
			bool returnValue = false;
			// Taken once, so every pass below works on the same flattened list rather than
			// rebuilding it.
			List<Question> questionList = this.Questions;

            try
            {
                // Set before anything is touched so question code can tell values are being
                // loaded; the finally block clears it even on failure.
                LoadMode = true;
                objXMLDOM = new XmlDocument();
                objXMLDOM.LoadXml(answerString);

				// Reset checkboxes that relied on any 'False' result
				foreach(Question q in questionList)
				{
					// Checkbox-style answers are cleared first because an answer file may only
					// store selected answers; without this, selections from an earlier state would
					// survive a load.
					if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic || q.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic)
					{
						foreach (Answer a in q.Answers)
						{
							a.Selected = false;
						}
                    }
                }

                // Collect datasource provided data and set question so can be used later
                foreach (XmlNode child in objXMLDOM.DocumentElement.SelectNodes("ProvidedData/Data"))
                {
                    node = child;
                    // Throws FormatException for an Id that is not a guid, which aborts the whole
                    // load through the outer catch.
                    Guid datasourceGuid = new Guid(node.Attributes["Id"].Value);

                    // BWP-425 - Support old format when no guid specified
                    if (datasourceGuid == Guid.Empty)
                    {
                        // set the design time answer file values
                        foreach (Question question in questionList)
                        {
                            // For a data entry with an empty Id, each datasource question's
                            // provider is asked whether the stored text fits that data object's
                            // schema. Providers that do not implement IQueryProvidedData are
                            // passed over.
                            if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                            {
                                DataObject dataObject = Cybevex.Controller.DataObjectController.GetDataObject(((DatasourceQuestion)question).DataObjectGuid);
                                DataService dataService = Cybevex.Controller.DataServiceController.GetDataService(((DatasourceQuestion)question).DataSourceGuid);
                                // Provider chosen by the data service's ProviderName.
                                var provider = Datasource.DatasourceService.Providers.ItemBase(dataService.ProviderName);

                                if (provider is Datasource.IQueryProvidedData 
                                    && ((Datasource.IQueryProvidedData)provider).SchemaMatches(dataService.ConnectionString, node.InnerText, dataObject.Name))
                                {
                                        // Found the current answer stored in ProvidedData
                                        datasourceGuid = dataService.DataServiceGuid;
                                        // The first matching datasource question decides the guid,
                                        // so earlier questions in Questions order win.
                                        break;
                                    
                                }
                            }
                        }
                    }

                    // Blank Guid means not already set in answer file and no match above - use whatever we have loaded from the XML
                    if (datasourceGuid != Guid.Empty)
                    {
                        // Remove-then-Add lets data from the answer file overwrite a value already
                        // present for that guid.
                        if (ProvidedData.ContainsKey(datasourceGuid))
                        {
                            ProvidedData.Remove(datasourceGuid);
                        }
                        ProvidedData.Add(datasourceGuid, node.InnerText);
                    }
                }

                // Second pass over the same nodes: datasource questions whose DataSourceGuid
                // equals the Id attribute re-read their provided data now that ProvidedData has
                // been filled.
                foreach (XmlNode child in objXMLDOM.DocumentElement.SelectNodes("ProvidedData/Data"))
                {
                    node = child;
                    Guid datasourceGuid = new Guid(node.Attributes["Id"].Value);
                    foreach (Question question in questionList)
                    {
                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                        {
                            // The provided data from answer file needs to overwrite whatever the
                            // datasource actually returns
                            if (((DatasourceQuestion)question).DataSourceGuid == datasourceGuid)
                            {
                                ((DatasourceQuestion)question).DataSource.RefreshProvidedData();
                            }
                        }
                    }
                }

                // Only a root named AnswerFile is walked. It starts with no current object, the
                // wizard-level state and the thread's culture, which the Version attribute may
                // switch to invariant.
                foreach (XmlNode child in objXMLDOM.ChildNodes)
                {
                    node = child;
                    if (node.Name == "AnswerFile")
                        ExtractNode(node, null, this.WizardState, System.Threading.Thread.CurrentThread.CurrentCulture);
                }

                //From answer file, may have been loaded after the questions, so wizard repeaters need to refresh
                //Used by merge file functionality
                foreach (Question question in questionList)
                {
                    if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                    {
                        DataSource questionDataSource = ((DatasourceQuestion)question).DataSource;

                        // Runs once per repeat path of the question, so each repeat instance
                        // resolves its own stored value. Values stored as "selectedvalue" or by
                        // label are kept in TempValue during extraction and resolved here through
                        // SetIndexByValue, then cleared.
                        questionDataSource.PropertyStateStore.ForEachPathFull(() =>
                            {
                                if (questionDataSource.TempValue != null)
                                {
                                    // This should have come from a provider - set the index from the provider by value rather than forcing it
                                    questionDataSource.SetIndexByValue(questionDataSource.TempValue);
                                    questionDataSource.TempValue = null;
                                }
                            });
                    }
                }

				// Cleared before the reset pass below, so ResetValue runs outside load mode.
				this.LoadMode = false;

                // For every non-static group-logic question, each repeat instance that ended the
                // load with no selected answer gets ResetValue.
                foreach (Question question in questionList)
                {
					if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic)
					{
                        if (question.DisplayType != QuestionDisplayType.Static)
                        {
                            GroupLogicQuestion groupLogicQuestion = (GroupLogicQuestion)question;

                            groupLogicQuestion.PropertyStateStore.ForEachPathFull(() =>
                                {
                                    bool isValueSet = false;
                                    foreach(Answer ans in groupLogicQuestion.Answers)
                                    {
                                        if (ans.Selected)
                                        {
                                            isValueSet = true;
                                            break;
                                        }
                                    }

                                    if (!isValueSet)
                                    {
                                        groupLogicQuestion.ResetValue();
                                    }
                                });
                        }
					}
                }

                returnValue = true;
            }
            catch (Exception e)
            {
                AddMessage(new Message("Answer File to Wizard: " + e.Message, MessageLevel.Severe));

                returnValue = false;
            }
            finally
            {
                // Runs after both success and failure, so a failed load never leaves the wizard
                // stuck in load mode.
                LoadMode = false;
            }
            return returnValue;
        }

        /// <summary>
        /// Recursive walker. Attributes are handled before child elements. currentObject is set by
        /// id attributes such as pid, qid or aid and then used by later attributes on the same
        /// element and by its children; wizardObject is the object passed down by the parent
        /// element. Attribute order matters: an id attribute must come before the value attribute
        /// it qualifies. Any exception ends processing of this element, and the caller continues
        /// with the next sibling.
        /// </summary>
        private void ExtractNode(XmlNode xmlNode, object wizardObject, IWizardPropertyStateAccess currentState, IFormatProvider formatProvider)
        {
            XmlNode node;
            XmlAttribute attr = null;
            object currentObject = null;

            try
            {
                // "continue" inside this switch skips to the next attribute, leaving the rest of
                // the element to be processed.
                foreach (XmlAttribute attribute in xmlNode.Attributes)
                {
                    attr = attribute;

                    //
                    // If adding a new retrieving for object don't forget to add to ToolTipExample

                    switch (Strings.LCase(attr.Name))
                    {
                        //owner collections
                        case "version":
                            // formatProvider is a parameter, so the switch to invariant culture
                            // reaches every recursive call made for this element's children.
                            if (attr.Value == "2")
                            {
                                formatProvider = System.Globalization.CultureInfo.InvariantCulture;
                            }
                            break;
                        case "creatorid":
                            // Convert.ToInt32 throws on non-numeric text, which abandons the rest
                            // of this element through the catch below.
                            this.m_Variables.CreatorId = Convert.ToInt32(attr.Value);
                            break;
                        case "mergetosingledoc":
                            this.MergeToSingleDoc = attr.Value.ToBool();
                            break;
                        case "groupid":
                            // Legacy lookup through the Groups string indexer; it sets the current
                            // object but not the property state.
                            currentObject = this.Groups[Convert.ToString(attr.Value)];
                            break;
                        case "pid":
                            // Looks the page up by Guid. When its property store supports
                            // IWizardPropertyStateAccess, that store becomes the state for all
                            // children, which is how a "repeat" child directly under a "p" element
                            // finds its repeater.
                            Guid pageGuid = new Guid(attr.Value);
                            currentObject = this.Groups.SingleOrDefault(g => g.Guid == pageGuid);
                            if (((Group)currentObject).PropertyStateStore is IWizardPropertyStateAccess)
                            {
                                currentState = (IWizardPropertyStateAccess)((Group)currentObject).PropertyStateStore;
                            }
                            break;
                        case "questionid":
                            // Numeric id lookup limited to questions of this template; see
                            // FindQuestion(string, Guid) for the matching rules.
                            currentObject = FindQuestion(attr.Value, this.TemplateGuid);
                            break;
                        case "questionguid":
                        case "qid":
                            // A qid that matches no question skips only this attribute, so later
                            // value attributes on the element find no question and are skipped
                            // too.
                            Question q = FindQuestion(new Guid(attr.Value));
                            if (q == null) continue;
                            currentObject = q;

                            // Group-logic questions get their calculated default and are marked as
                            // set before their answer elements are applied, so answers listed in
                            // the file overwrite the default.
                            if (q is GroupLogicQuestion)
                            {
                                ((GroupLogicQuestion)q).SetCalculatedDefault();
                                q.IsValueSet = true;
                            }

                            break;
                        //collection values
                        case "addressid":
                        case "emailaddress":
                        case "faxnumber":
                        case "firstname":
                        case "fullname":
                        case "lastname":
                        case "organisation":
                        case "phonenumber":
                        case "postaladdress1":
                        case "postaladdress2":
                        case "postalcountry":
                        case "postalpostcode":
                        case "postalstate":
                        case "postalsuburb":
                        case "prefix":
                        case "salutation":
                        case "streetaddress1":
                        case "streetaddress2":
                        case "streetcountry":
                        case "streetpostcode":
                        case "streetstate":
                        case "streetsuburb":
                        case "title":
                            // Address fields only apply inside an element whose parent passed an
                            // AddressQuestion down, such as SelectedAddress.
                            if (!(wizardObject is AddressQuestion))
                                continue;
                            // The attribute name is passed in its original case; SetAddressValue
                            // lowercases it for the switch.
                            SetAddressValue(((AddressQuestion)wizardObject).SelectedAddress, attr.Name, Convert.ToString(attr.Value));
                            break;
                        case "addtoaddressbook":
                            if (!(wizardObject is AddressQuestion))
                                continue;
                            ((AddressQuestion)wizardObject).AddToAddressBook = attr.Value.ToBool();
                            break;
                        case "fieldid":
                            // A field element starts a new UserFilter holding the numeric FieldId,
                            // which the following FieldValue attribute completes. The pair matches
                            // the Field elements CreateFieldsElement writes.
                            if (!(wizardObject is Question))
                                continue;
                            currentObject = new UserFilter();
                            ((UserFilter)currentObject).Id = Convert.ToInt32(attr.Value);
                            break;
                        case "fieldvalue":
                            // Empty field values are skipped, so no filter is added. The field
                            // name is taken from the key field of the question's data object with
                            // the same id.
                            if (!(currentObject is UserFilter) || String.IsNullOrEmpty(Convert.ToString(attr.Value)))
                                continue;

                            ((UserFilter)currentObject).Value = Convert.ToString(attr.Value);
                            ((UserFilter)currentObject).FieldName = Controller.KeyFieldController.GetKeyFields(((DatasourceQuestion)wizardObject).DataObjectGuid).Where(kf => kf.KeyFieldId == ((UserFilter)currentObject).Id).SingleOrDefault().Name;

                            // An empty filter list is replaced by a fresh list before the filter
                            // is added.
                            if (((DatasourceQuestion)wizardObject).UserFilters.Count == 0)
                                ((DatasourceQuestion)wizardObject).UserFilters = new List<UserFilter>();

                            ((DatasourceQuestion)wizardObject).UserFilters.Add((UserFilter)currentObject);
                            break;
                        case "signoffspacing":
                            // Spacing applies only inside a SignoffQuestion.
                            if (!(wizardObject is SignoffQuestion))
                                continue;
                            ((SignoffQuestion)wizardObject).Signoffs.Spacing = Convert.ToInt16(attr.Value);
                            break;
                        case "signoffid":
                            // SignOffId loads the sign-off through the controller; the following
                            // SignOffValue attribute supplies OtherDetail and adds it to the
                            // question's list.
                            currentObject = Controller.SignOffController.GetSignOff(Convert.ToInt32(attr.Value));
                            break;
                        case "signoffvalue":
                            if (!(currentObject is SignOff))
                                continue;

                            ((SignOff)currentObject).OtherDetail = Convert.ToString(attr.Value);
                            if (!(wizardObject is SignoffQuestion))
                                continue;
                            ((SignoffQuestion)wizardObject).Signoffs.Add((SignOff)currentObject);
                            break;
                        case "answerid":
                            // Legacy lookup through the Answers string indexer of the question
                            // passed in by the parent.
                            if (!(wizardObject is Question))
                                continue;
                            currentObject = ((Question)wizardObject).Answers[Convert.ToString(attr.Value)];
                            break;
                        case "answerguid":
                        case "aid":
                            // Scans the parent question's answers by guid. With no match,
                            // currentObject keeps whatever it held, so a following "v" attribute
                            // targets that earlier object.
                            Guid answerGuid = new Guid(attr.Value);
                            if (!(wizardObject is Question))
                                continue;
                            foreach (Answer answer in ((Question)wizardObject).Answers)
                            {
                                if (answer.AnswerGuid == answerGuid)
                                {
                                    currentObject = answer;
                                    break;
                                }
                            }
                            break;
                        case "answervalue":
                        case "v":
                            // The target question comes from the current answer when there is one,
                            // otherwise from the current question. With neither, the attribute is
                            // skipped.
                            Question wizardQuestion = null;
                            Answer answerObject = null;

                            if (currentObject is Answer)
                            {
                                wizardQuestion = ((Answer)currentObject).Question;
                                answerObject = (Answer)currentObject;
                            }
                            else if (currentObject is Question)
                            {
                                wizardQuestion = (Question)currentObject;
                                answerObject = null;
                            }

                            if (wizardQuestion == null) continue;

                            // Group-logic answers are stored per answer, so the flag goes on the
                            // answer itself.
                            if (wizardQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic)
                            {
                                answerObject.Selected = attr.Value.ToBool();
                            }
                            else if (wizardQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic)
                            {
                                // An empty stored value for a simple-logic question is read as
                                // false rather than passed to ToBool.
                                if (String.IsNullOrEmpty(attr.Value))
                                {
                                    wizardQuestion.Value = false;
                                    continue;
                                }
                                wizardQuestion.Value = attr.Value.ToBool();
                            }
                            else if (wizardQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.ConstantValue)
                            {
                                // Constant values live on the answer, not on the question.
                                answerObject.ConstantValue = attr.Value;
                            }
                            else if (wizardQuestion.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt)
                            {
                                object originalValue = wizardQuestion.Value;
                                // User prompts convert by validation type. Dates go through
                                // TryParseDate with LocalTimezone and formatProvider, and a failed
                                // parse leaves the previous value untouched. Decimals always use
                                // the invariant number format, so "1234.5" loads as 1234.5
                                // whatever the thread culture. Empty text becomes an empty string
                                // for both types.
                                switch (wizardQuestion.ValidationType)
                                {
                                    case Cybevex.Model.ValidationType.Date:
                                        DateTime dt = new DateTime();
                                        if (String.IsNullOrEmpty(attr.Value))
                                        {
                                            wizardQuestion.Value = "";
                                        }
                                        else if (Common.DateHelper.TryParseDate(attr.Value, ref dt, LocalTimezone, formatProvider))
                                        {
                                            wizardQuestion.Value = dt;
                                        }
                                        break;
                                    case Cybevex.Model.ValidationType.Decimal:
                                        if (String.IsNullOrEmpty(attr.Value))
                                        {
                                            wizardQuestion.Value = "";
                                            continue;
                                        }
                                        else
                                        {
                                            wizardQuestion.Value = Convert.ToDecimal(attr.Value, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                        }
                                        break;
                                    default:
                                        wizardQuestion.Value = attr.Value;
                                        break;
                                }
                            }
                            else
                            {
                                // Do not use BaseQuestion.OldValue
                                // Some reporting/queries require the old value to not be modified.
                                object originalValue = wizardQuestion.Value;
                                // Every other question type receives the raw attribute text as its
                                // value.
                                wizardQuestion.Value = attr.Value;
                            }
                            break;
                        case "selectedindex":
                            // Datasource attributes may sit on the question's own element or on a
                            // child element; when no id attribute came first, the parent's object
                            // is used.
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is DatasourceQuestion))
                                continue;
                            ((DatasourceQuestion)currentObject).DataSource.SelectedIndex = Convert.ToInt32(attr.Value);
                            break;
                        case "selectedvalue":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            // The value is kept in TempValue instead of being applied now, because
                            // the datasource may not have its rows yet; StringToWizard resolves it
                            // after extraction.
                            if (!(currentObject is DatasourceQuestion))
                                continue;

                            ((DatasourceQuestion)currentObject).DataSource.TempValue = attr.Value;
                            break;
                        case "selectedindices":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            // "0,2,5" becomes the string list "0", "2", "5"; the entries are not
                            // converted to numbers here.
                            if (!(currentObject is DatasourceQuestion) || String.IsNullOrEmpty(attr.Value))
                                continue;

                            var indexList = new List<string>();
                            indexList.AddRange(attr.Value.Split(','));
                            ((DatasourceQuestion)currentObject).DataSource.SelectedIndices = indexList;
                            break;
                        case "contentvalue":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            Boolean setValue = false;

                            // For List and Image display types, text that parses as a guid selects
                            // a content item; any other text, or any other display type, is stored
                            // as the question's value.
                            switch (((Question)currentObject).DisplayType) {
                                case QuestionDisplayType.List:
                                case QuestionDisplayType.Image:
                                    Guid parsedGuid;
                                    if (Guid.TryParse(attr.Value, out parsedGuid)) {
                                        ((ContentLibraryQuestion)currentObject).ContentItemGuid = new Guid(attr.Value);
                                        setValue = true;
                                    }
                                    break;

                                default:
                                    break;
                            }

                            if (!setValue)
                                ((Question)currentObject).Value = Convert.ToString(attr.Value);

                            break;
                        case "addtocontentlibrary":
                            // The content-library attributes below share the same fallback to the
                            // parent's object and are skipped for other question types.
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            ((ContentLibraryQuestion)currentObject).AddToContentLibrary = attr.Value.ToBool();
                            break;
                        case "newcontentname":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            ((ContentLibraryQuestion)currentObject).NewContentName = Convert.ToString(attr.Value);
                            break;
                        case "contentitemguid":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            ((ContentLibraryQuestion)currentObject).ContentItemGuid = new Guid(attr.Value);
                            // new Guid throws on non-guid text, which ends processing of this
                            // element.
                            break;
                        case "uploadedfilename":
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            ((ContentLibraryQuestion)currentObject).UploadedFileName = Convert.ToString(attr.Value);
                            break;
                        // Header identity attributes are read elsewhere or not at all, so they are
                        // deliberately left alone here.
                        case "templategroupid":
                        case "templategroupguid":
                        case "userid":
                        case "usergroupid":
                            //do nothing
                            break;
                        default:
                            // Custom address fields are written as Custom_ followed by the custom
                            // field id, and only apply inside an AddressQuestion.
                            if (attr.Name.StartsWith("Custom_") && wizardObject is AddressQuestion)
                            {
                                SetAddressValue(((AddressQuestion)wizardObject).SelectedAddress, attr.Name, Convert.ToString(attr.Value));
                            }
                            break;
                    }
                }

                // Children are processed after all attributes, so currentObject here is the object
                // this element's attributes resolved.
                foreach (XmlNode child in xmlNode.ChildNodes)
                {
                    node = child;
                    switch (Strings.LCase(node.Name))
                    {
                        case "answerlabels":
                            // Labels are matched by name rather than position, so no current
                            // object is passed down.
                            ExtractNode(node, null, currentState, formatProvider);
                            break;
                        case "label":
                            SetItemByLabel(node, formatProvider);
                            break;
                        //owner collections
                        case "answerfle":
                        case "headerinfo":
                        case "groups":
                        case "ps":
                        case "group":
                        case "p":
                        case "question":
                        case "q":
                        case "questions":
                        case "qs":
                        case "userinfo":
                        case "templateinfo":
                            // Structural elements are descended with no object, so each nested
                            // page, question or answer element resolves its own target from its
                            // attributes. currentState passes through unchanged.
                            ExtractNode(node, null, currentState, formatProvider);
                            break;
                        case "answers":
                        case "as":
                        case "signoffs":
                        case "fields":
                            // Answer, sign-off and field collections need the question resolved on
                            // this element; it becomes the wizardObject for their children.
                            if (!(currentObject is Question))
                                continue;
                            ExtractNode(node, currentObject, currentState, formatProvider);
                            break;
                        case "selectedaddress":
                            if (!(currentObject is AddressQuestion))
                                continue;
                            // The address values are applied first and then RaiseValueChanged is
                            // called once for the whole address, not once per field.
                            ExtractNode(node, currentObject, currentState, formatProvider);
                            ((AddressQuestion)currentObject).RaiseValueChanged();
                            break;
                        case "customdata":
                            // Attributes on the element are applied by the recursive call, and
                            // then its text becomes the content data.
                            if (currentObject == null && wizardObject != null)
                            {
                                currentObject = wizardObject;
                            }

                            if (!(currentObject is ContentLibraryQuestion))
                                continue;

                            ExtractNode(node, currentObject, currentState, formatProvider);
                            ExtractContentData(node, (ContentLibraryQuestion)currentObject);
                            break;
                        //collection values
                        case "answer":
                        case "a":
                        case "signoff":
                        case "field":
                            // Item elements pass the collection's question down unchanged, so an
                            // aid attribute on them resolves among that question's answers.
                            if (!(wizardObject is Question))
                                continue;
                            ExtractNode(node, wizardObject, currentState, formatProvider);
                            break;
                        case "values":
                        case "datasources":
                        case "addresses":
                        case "content":
                            //Even AnswerFiles for 5.5 should have this attribute, but to keep backwards compatibility we preserve the old 
                            //behaviour, when no count was saved.
                            if (currentObject == null)
                                continue;

                            // The expected number of repeat instances comes from the "c"
                            // attribute. Without it, the count of one kind of item child is used,
                            // checked in the listed order. With neither, it stays 0 and nothing is
                            // grown.
                            var expectedCount = 0;
                            if (node.Attributes.GetNamedItem("c") != null)
                                expectedCount = Convert.ToInt32(node.Attributes.GetNamedItem("c").Value);
                            else if (node.SelectNodes("Datasource").Count > 0)
                                expectedCount = node.SelectNodes("Datasource").Count;
                            else if (node.SelectNodes("Value").Count > 0)
                                expectedCount = node.SelectNodes("Value").Count;
                            else if (node.SelectNodes("SelectedIndex").Count > 0 || node.SelectNodes("SelectedValue").Count > 0)
                                expectedCount = node.SelectNodes("SelectedIndex").Count + node.SelectNodes("SelectedValue").Count;
                            else if (node.SelectNodes("SelectedIndices").Count > 0)
                                expectedCount = node.SelectNodes("SelectedIndices").Count;
                            else if (node.SelectNodes("Address").Count > 0)
                                expectedCount = node.SelectNodes("Address").Count;
                            else if (node.SelectNodes("ContentData").Count > 0)
                                expectedCount = node.SelectNodes("ContentData").Count;

                            // The property store is assumed to be a RepeatingPropertyState.
                            // Example: c="3" with Count 1 skips i=1, then grows Count to 2
                            // (CurrentIndex 1) and to 3 (CurrentIndex 2), calling ResetLayout for
                            // each new instance.
                            if (currentObject is Answer)
                            {
                                for (var i = 1; i <= expectedCount; i++)
                                {
                                    if (((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).Count < i)
                                    {
                                        ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).Count++;
                                        ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).CurrentIndex = ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).Count - 1;
                                        ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).AssociatedQANode.ResetLayout();
                                    }
                                }

                                ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).CurrentIndex = -1;
                                // CurrentIndex was set to -1 just before, so child items without
                                // an "i" attribute land on 0, 1, 2 through SetCurrentRepeatIndex.
                                // Afterwards the index is put back to 0.
                                ExtractNode(node, currentObject, currentState, formatProvider);
                                ((RepeatingPropertyState)((Answer)currentObject).Question.PropertyStateStore).CurrentIndex = 0;
                            }
                            else if (currentObject is Question)
                            {
                                // Same growth and indexing as the answer branch, applied to the
                                // question's own repeating state.
                                for (var i = 1; i <= expectedCount; i++)
                                {
                                    if (((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).Count < i)
                                    {
                                        ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).Count++;
                                        ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).CurrentIndex = ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).Count - 1;
                                        ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).AssociatedQANode.ResetLayout();
                                    }
                                }

                                ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).CurrentIndex = -1;
                                ExtractNode(node, currentObject, currentState, formatProvider);
                                ((RepeatingPropertyState)((Question)currentObject).PropertyStateStore).CurrentIndex = 0;
                            }
                            break;
                        case "value":
                            // Reached inside a Values element, where wizardObject is the answer.
                            // The repeat index is set first so the value lands in the right
                            // instance.
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Answer)wizardObject).Question.PropertyStateStore);
                            // The question is marked as set before the selection, so the reset
                            // pass in StringToWizard does not clear it.
                            if (((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic)
                            {
                                ((Answer)wizardObject).Question.IsValueSet = true;
                                ((Answer)wizardObject).Selected = node.InnerText.ToBool();
                            }
                            else if (((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.UserPrompt)
                            {
                                // Same conversion rules as the "v" attribute: dates use
                                // LocalTimezone and formatProvider, decimals use the invariant
                                // format, and empty text becomes an empty string.
                                object originalValue = ((Answer)wizardObject).Question.Value;
                                switch (((Answer)wizardObject).Question.ValidationType)
                                {
                                    case Cybevex.Model.ValidationType.Date:
                                        if (String.IsNullOrEmpty(node.InnerText))
                                        {
                                            ((Answer)wizardObject).Question.Value = "";
                                        }
                                        else
                                        {
                                            DateTime dt = new DateTime();
                                            if (Common.DateHelper.TryParseDate(node.InnerText, ref dt, LocalTimezone, formatProvider))
                                            {
                                                ((Answer)wizardObject).Question.Value = dt;
                                            }
                                        }
                                        break;
                                    case Cybevex.Model.ValidationType.Decimal:
                                        if (String.IsNullOrEmpty(node.InnerText))
                                        {
                                            ((Answer)wizardObject).Question.Value = "";
                                        }
                                        else
                                        {
                                            ((Answer)wizardObject).Question.Value = Convert.ToDecimal(node.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                        }
                                        break;
                                    default:
                                        ((Answer)wizardObject).Question.Value = node.InnerText;
                                        break;
                                }
                            }
                            else if (((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.SimpleLogic)
                            {
                                ((Answer)wizardObject).Question.Value = node.InnerText.ToBool();
                            }
                            else if (((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.Label ||
                                     ((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.Barcode ||
                                     ((Answer)wizardObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.RichText)
                            {
                                // DIRTY
                                object originalValue = ((Answer)wizardObject).Question.Value;
                                //set the over-loaded value from the a/ instead of d/
                                ((Answer)wizardObject).Question.Value = node.InnerText;
                            }
                            break;
                        case "selectedindex":
                            // In these datasource elements wizardObject is the question passed
                            // down from the enclosing collection; each sets the repeat index and
                            // then the value.
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            ((DatasourceQuestion)wizardObject).DataSource.SelectedIndex = Convert.ToInt32(node.InnerText);
                            break;
                        case "selectedvalue":
                            // Stored in TempValue for later resolution by value, as with the
                            // attribute form.
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            ((DatasourceQuestion)wizardObject).DataSource.TempValue = node.InnerText;
                            break;
                        case "selectedindices":
                            // The repeat index still advances for an empty element, so the
                            // following siblings keep their positions.
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            if (string.IsNullOrEmpty(node.InnerText))
                                continue;

                            var indexList = new List<string>();
                            indexList.AddRange(node.InnerText.Split(','));
                            ((DatasourceQuestion)wizardObject).DataSource.SelectedIndices = indexList;
                            break;
                        // The nested element's attributes, such as SelectedIndex or Fields, are
                        // applied to the same question at the chosen repeat index.
                        case "datasource":
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            ExtractNode(node, wizardObject, currentState, formatProvider);
                            break;
                        case "address":
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            ExtractNode(node, wizardObject, currentState, formatProvider);
                            break;
                        case "contentdata":
                            // Casts to ContentLibraryQuestion; the element's attributes go through
                            // the recursive call and its text becomes the content data.
                            SetCurrentRepeatIndex((XmlElement)node, (RepeatingPropertyState)((Question)wizardObject).PropertyStateStore);
                            ExtractNode(node, wizardObject, currentState, formatProvider);
                            ExtractContentData(node, (ContentLibraryQuestion)wizardObject);
                            break;
                        case "repeat":
                            RepeatingPropertyState repeater = null;
                            // Directly under a "p" element the repeater is the page's own state.
                            // Elsewhere it is the child repeat of the current state whose layout
                            // node has the "guid" attribute's id. With no match the element is
                            // skipped.
                            if (xmlNode.Name == "p")
                            {
                                repeater = (RepeatingPropertyState)currentState;
                            }
                            else
                            {
                                Guid repeatGuid = new Guid(node.Attributes["guid"].Value);
                                foreach (RepeatingPropertyState childRepeat in currentState.ChildRepeats)
                                {
                                    if (childRepeat.AssociatedQANode.ObjectId == repeatGuid)
                                    {
                                        repeater = childRepeat;
                                        break;
                                    }
                                }
                            }

                            if (repeater != null)
                            {
                                // Grows the repeater to the saved count, as in the collection case
                                // above. Example: c="2" on a fresh one-instance repeater adds a
                                // second instance.
                                var repeatCount = Convert.ToInt32(node.Attributes["c"].Value);
                                //ForeEach in case of even more levels of repeat
                                for (var i = 1; i <= repeatCount; i++)
                                {
                                    if (repeater.Count < i)
                                    {
                                        repeater.Count++;
                                        repeater.CurrentIndex = repeater.Count - 1;
                                        repeater.AssociatedQANode.ResetLayout();
                                    }
                                }

                                // Each "qs" child names its instance in "i". The repeater becomes
                                // the current state for that subtree, so nested repeats are looked
                                // up among its own ChildRepeats.
                                foreach (XmlElement questionCollection in node.SelectNodes("qs"))
                                {
                                    repeater.CurrentIndex = Convert.ToInt32(questionCollection.Attributes["i"].Value);
                                    ExtractNode(questionCollection, wizardObject, repeater, formatProvider);
                                }
                            }
                            break;
                        // Old address format with the custom field in "id" and "v" attributes,
                        // converted to the Custom_ naming that SetAddressValue understands.
                        case "custom":
                            //deprecated
                            if (wizardObject is AddressQuestion)
                            {
                                //Converts custom fields serialized with Attributes to new format in UDAdressptr
                                //Still need to have both CustomProperty Collection and CustomField Collection as AnswerFiles may contain both formats
                                //and CustomPropertyCollection has changed to {DataName, Value} pair from {DataName, Lable, DataType, Required, Value}
                                SetAddressValue(((AddressQuestion)wizardObject).SelectedAddress, "Custom_" + node.Attributes["id"].Value, node.Attributes["v"].Value);
                            }
                            break;
                    }
                }
            }
            catch 
            {
                
            }
        }

        /// <summary>
        /// Applies one label element to the first question, in Questions order, whose answer-file
        /// label matches case-insensitively. Failing that, it applies to the first answer saved by
        /// a matching label. Only one target is ever set per label, and every exception is
        /// swallowed, so a bad label changes nothing further.
        /// </summary>
        private void SetItemByLabel(XmlNode labelNode, IFormatProvider formatProvider)
        {
            try
            {
                // Labels are compared in lower case on both sides.
                string labelName = labelNode.Attributes["name"].InnerText.ToLower();

                bool answerValueSet = false;

                foreach (Question question in Questions)
                {
                    // A question-level label carries content-library data; the question is cast to
                    // ContentLibraryQuestion in the repeating branch.
                    if (question.SaveToAnswerFile && question.SaveToAnswerFileLabel.ToLower() == labelName)
                    {
                        if (question.PropertyStateStore is RepeatingPropertyState)
                        {
                            XmlNodeList valueNodes = null;
                            int valueIndex = -1;

                            // Each ContentData node gives its instance. An explicit "i" sets it,
                            // and otherwise the index counts on from the previous one, so
                            // unindexed nodes get 0, 1, 2 starting from -1.
                            valueNodes = labelNode.SelectNodes(".//ContentData");
                            foreach (XmlElement content in valueNodes)
                            {
                                if (content.HasAttribute("i"))
                                {
                                    valueIndex = Convert.ToInt32(content.Attributes["i"].Value);
                                }
                                else
                                {
                                    valueIndex++;
                                }
                                // Grows the repeating state, and any enclosing Content levels,
                                // before the values are written.
                                SetItemByLabelSetIndex((RepeatingPropertyState)question.PropertyStateStore, (XmlElement)content.ParentNode, valueIndex, "Content");
                                ExtractNode(content, question, null, formatProvider);
                                ExtractContentData(content, (ContentLibraryQuestion)question);
                            }
                        }
                        else
                        {
                            XmlElement contentNode = null;
                            // When the label wraps its data in a Content element, the enclosing
                            // element of the first ContentData is used; otherwise the label
                            // element itself holds the attributes.
                            if (labelNode.HasChildNodes && labelNode.FirstChild.Name.ToLower() == "content" && labelNode.FirstChild.HasChildNodes)
                            {
                                contentNode = (XmlElement)labelNode.SelectSingleNode(".//ContentData").ParentNode;
                            }
                            else
                            {
                                contentNode = (XmlElement)labelNode;
                            }
                            ExtractNode(contentNode, question, null, formatProvider);
                        }

                        // Stops at the first matching question, before its answers are examined.
                        break;
                    }

                    foreach (Answer answer in question.Answers)
                    {
                        // Answer-level labels are only honoured when the answer saves by label.
                        if (answer.SaveToAnswerFileBy == Answer.SaveAnswerByEnum.SaveByLabel && answer.SaveToAnswerFileLabel.ToLower() == labelName)
                        {
                            answerValueSet = true;

                            if (question.PropertyStateStore is RepeatingPropertyState)
                            {
                                XmlNodeList valueNodes = null;
                                int valueIndex = -1;

                                // Same indexing as the content case, over Value nodes and the
                                // Values collection name.
                                valueNodes = labelNode.SelectNodes(".//Value");
                                foreach (XmlElement value in valueNodes)
                                {
                                    if (value.HasAttribute("i"))
                                    {
                                        valueIndex = Convert.ToInt32(value.Attributes["i"].Value);
                                    }
                                    else
                                    {
                                        valueIndex++;
                                    }
                                    // Grows any nested Values levels, then selects this value's
                                    // instance.
                                    SetItemByLabelSetIndex((RepeatingPropertyState)question.PropertyStateStore, (XmlElement)value.ParentNode, valueIndex, "Values");

                                    // Per-instance conversion by question type. Group logic marks
                                    // the question set and selects the answer. Datasources defer
                                    // to TempValue, and user prompts use the same date and decimal
                                    // rules as ExtractNode.
                                    switch (question.QuestionTypeID)
                                    {
                                        case QuestionType.QuestionTypeEnum.GroupLogic:
                                            ((GroupLogicQuestion)question).SetCalculatedDefault();
                                            question.IsValueSet = true;

                                            answer.Selected = value.InnerText.ToBool();
                                            break;

                                        case QuestionType.QuestionTypeEnum.ConstantValue:
                                            answer.ConstantValue = value.InnerText;
                                            break;

                                        case QuestionType.QuestionTypeEnum.UserPrompt:
                                            object originalValue = question.Value;
                                            switch (question.ValidationType)
                                            {
                                                case Cybevex.Model.ValidationType.Date:
                                                    if (String.IsNullOrEmpty(value.InnerText))
                                                    {
                                                        question.Value = "";
                                                    }
                                                    else
                                                    {
                                                        DateTime dt = new DateTime();
                                                        if (Common.DateHelper.TryParseDate(value.InnerText, ref dt, LocalTimezone, formatProvider))
                                                        {
                                                            question.Value = dt;
                                                        }
                                                    }
                                                    break;

                                                case Cybevex.Model.ValidationType.Decimal:
                                                    if (String.IsNullOrEmpty(value.InnerText))
                                                    {
                                                        question.Value = "";
                                                    }
                                                    else
                                                    {
                                                        question.Value = Convert.ToDecimal(value.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                                    }
                                                    break;

                                                default:
                                                    question.Value = value.InnerText;
                                                    break;
                                            }

                                            break;

                                        case QuestionType.QuestionTypeEnum.Datasource:
                                            ((DatasourceQuestion)question).DataSource.TempValue = value.InnerText;
                                            break;

                                        default:
                                            // DIRTY
                                            originalValue = question.Value;
                                            question.Value = value.InnerText;
                                            break;
                                    }
                                }
                                ((RepeatingPropertyState)question.PropertyStateStore).CurrentIndex = 0;
                            }
                            else
                            {
                                string newValue = "";
                                // A non-repeating label may hold its text directly or inside a
                                // Values/Value wrapper; only the first Value is used.
                                if (labelNode.HasChildNodes && labelNode.FirstChild.Name == "Values" && labelNode.FirstChild.HasChildNodes)
                                {
                                    newValue = labelNode.SelectSingleNode(".//Value").InnerText;
                                }
                                else
                                {
                                    newValue = labelNode.InnerText;
                                }

                                // Types that hold no loadable value are left untouched. Address
                                // prompts route the text to the address field named by the
                                // answer's DataField.
                                switch (question.QuestionTypeID)
                                {
                                    case QuestionType.QuestionTypeEnum.DataField:
                                    case QuestionType.QuestionTypeEnum.Image:
                                    case QuestionType.QuestionTypeEnum.SignOff:
                                    case QuestionType.QuestionTypeEnum.AutoLogic:
                                    case QuestionType.QuestionTypeEnum.Chart:
                                        // Nothing to set
                                        break;

                                    case QuestionType.QuestionTypeEnum.AddressPrompt:
                                        SetAddressValue(((AddressQuestion)question).SelectedAddress, answer.DataField, newValue);
                                        break;

                                    case QuestionType.QuestionTypeEnum.ConstantValue:
                                        answer.ConstantValue = newValue;
                                        break;

                                    case QuestionType.QuestionTypeEnum.GroupLogic:
                                        ((GroupLogicQuestion)question).SetCalculatedDefault();
                                        question.IsValueSet = true;

                                        answer.Selected = newValue.ToBool();
                                        break;

                                    case QuestionType.QuestionTypeEnum.SimpleLogic:
                                        question.Value = newValue.ToBool();
                                        break;

                                    case QuestionType.QuestionTypeEnum.UserPrompt:
                                        object originalValue = question.Value;
                                        if (question.ValidationType == Cybevex.Model.ValidationType.Date)
                                        {
                                            if (String.IsNullOrEmpty(newValue))
                                            {
                                                question.Value = "";
                                            }
                                            else
                                            {
                                                DateTime dt = new DateTime();
                                                if (Common.DateHelper.TryParseDate(newValue, ref dt, LocalTimezone, formatProvider))
                                                {
                                                    question.Value = dt;
                                                }
                                            }
                                        }
                                        else if (question.ValidationType == Cybevex.Model.ValidationType.Decimal)
                                        {
                                            if (String.IsNullOrEmpty(newValue))
                                            {
                                                question.Value = "";
                                            }
                                            else
                                            {
                                                question.Value = Convert.ToDecimal(newValue, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                            }
                                        }
                                        else
                                        {
                                            question.Value = newValue;
                                        }

                                        break;

                                    case QuestionType.QuestionTypeEnum.Datasource:
                                        DatasourceQuestion datasourceQuestion = (DatasourceQuestion)question;
                                        // A datasource value is taken only when nothing is
                                        // selected yet or when this answer's field is the
                                        // datasource's value field, so labels on other columns do
                                        // not override the selection.
                                        if (datasourceQuestion.DataSource.SelectedIndex == -1 || datasourceQuestion.ValueField == answer.DataField) //BWP-110
                                        {
                                            datasourceQuestion.DataSource.TempValue = newValue;
                                        }
                                        break;

                                    case QuestionType.QuestionTypeEnum.Label:
                                    case QuestionType.QuestionTypeEnum.Barcode:
                                    case QuestionType.QuestionTypeEnum.RichText:
                                        // DIRTY
                                        originalValue = question.Value;
                                        question.Value = newValue;
                                        break;
                                }
                            }
                        }

                        // Both checks end the search as soon as one answer has taken the value.
                        if (answerValueSet) break;
                    }
                    if (answerValueSet) break;
                }
            }
            catch 
            {
                // Ignore all errors
            }
        }

        /// <summary>
        /// Makes sure the repeating state has enough instances for a Values element and selects one
        /// of them. Nested collections are handled parent-first. Example: label, then Values with
        /// c="2", then Values with i="1" and c="3", then Value. The outer call grows the parent
        /// state to 2 and selects instance 1; this state then grows to 3 and gets index.
        /// </summary>
        private void SetItemByLabelSetIndex(RepeatingPropertyState state, XmlElement valuesNode, int index, string collectionName)
        {
            int count = 0;
            // When the Values element sits inside another element of the same collection name, the
            // parent's instance is fixed first, using this element's "i" as that index.
            if (valuesNode.ParentNode.Name == collectionName)
            {
                SetItemByLabelSetIndex((RepeatingPropertyState)state.ParentState, (XmlElement)valuesNode.ParentNode, Convert.ToInt32(valuesNode.Attributes["i"].Value), collectionName);
            }

            // Without "c", the number of child nodes is taken as the instance count.
            if (valuesNode.HasAttribute("c"))
            {
                count = Convert.ToInt32(valuesNode.Attributes["c"].Value);
            }
            else
            {
                count = valuesNode.ChildNodes.Count;
            }

            // Only grows and never shrinks. Each new instance becomes current briefly so
            // ResetLayout lays out that instance.
            for (int nextIndex = 1; nextIndex <= count; nextIndex++)
            {
                if (state.Count < nextIndex)
                {
                    state.Count++;
                    state.CurrentIndex = state.Count - 1;
                    state.AssociatedQANode.ResetLayout();
                }
            }

            state.CurrentIndex = index;
        }

        /// <summary>
        /// Maps a field name, in any case, to the matching AddressBookItem property. AddressId is
        /// parsed as an integer, and names starting with "Custom_" address custom fields by numeric
        /// id. Unknown names without that prefix are ignored.
        /// </summary>
        private void SetAddressValue(AddressBookItem destAddress, string addressField, string value)
        {
            bool foundCustomField;

            switch (Strings.LCase(addressField))
            {
                case "addressid":
                    destAddress.AddressId = Convert.ToInt32(value);
                    break;
                case "emailaddress":
                    destAddress.EmailAddress = value;
                    break;
                case "faxnumber":
                    destAddress.FaxNumber = value;
                    break;
                case "firstname":
                    destAddress.FirstName = value;
                    break;
                case "fullname":
                    destAddress.FullName = value;
                    break;
                case "lastname":
                    destAddress.LastName = value;
                    break;
                case "organisation":
                    destAddress.Organisation = value;
                    break;
                case "phonenumber":
                    destAddress.PhoneNumber = value;
                    break;
                case "postaladdress1":
                    destAddress.PostalAddress.Address1 = value;
                    break;
                case "postaladdress2":
                    destAddress.PostalAddress.Address2 = value;
                    break;
                case "postalcountry":
                    destAddress.PostalAddress.Country = value;
                    break;
                case "postalpostcode":
                    destAddress.PostalAddress.Postcode = value;
                    break;
                case "postalstate":
                    destAddress.PostalAddress.State = value;
                    break;
                case "postalsuburb":
                    destAddress.PostalAddress.Suburb = value;
                    break;
                case "prefix":
                    destAddress.Prefix = value;
                    break;
                case "salutation":
                    destAddress.Salutation = value;
                    break;
                case "streetaddress1":
                    destAddress.StreetAddress.Address1 = value;
                    break;
                case "streetaddress2":
                    destAddress.StreetAddress.Address2 = value;
                    break;
                case "streetcountry":
                    destAddress.StreetAddress.Country = value;
                    break;
                case "streetpostcode":
                    destAddress.StreetAddress.Postcode = value;
                    break;
                case "streetstate":
                    destAddress.StreetAddress.State = value;
                    break;
                case "streetsuburb":
                    destAddress.StreetAddress.Suburb = value;
                    break;
                case "title":
                    destAddress.Title = value;
                    break;
                default:
                    foundCustomField = false;
                    // The prefix check uses the original, unlowered name, so only the exact
                    // "Custom_" spelling is recognised.
                    if (addressField.StartsWith("Custom_"))
                    {
                        addressField = addressField.Replace("Custom_", "");
                        foreach (AddressCustomField customField in destAddress.CustomFields)
                        {
                            // Every custom field with this id is updated, not just the first.
                            if (customField.CustomFieldId.ToString() == addressField)
                            {
                                customField.Value = value;
                                foundCustomField = true;
                            }
                        }

                        if (!foundCustomField)
                        {
                            AddressCustomField fld = new AddressCustomField();
                            // A field that does not exist yet is added with its custom field id
                            // and the negated id as its own id. For example, "Custom_7" with value
                            // "x" adds a field with CustomFieldId 7 and AddressCustomFieldId -7. A
                            // non-numeric suffix throws here.
                            fld.AddressCustomFieldId = -Convert.ToInt32(addressField);
                            fld.CustomFieldId = Convert.ToInt32(addressField);
                            fld.Value = value;
                            destAddress.CustomFields.Add(fld);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Marks inactive questions with Inactive="1"; active ones get no attribute at all. The
        /// overload below does the same for answers.
        /// </summary>
        private void AppendActiveState(XmlElement element, Question q)
        {
            if (!q.IsActive)
            {
                XmlAttribute tempAttribute = null;
                tempAttribute = element.OwnerDocument.CreateAttribute("Inactive");
                tempAttribute.Value = "1";
                element.Attributes.Append(tempAttribute);
            }
        }

        private void AppendActiveState(XmlElement element, Answer a)
        {
            if (!a.IsActive)
            {
                XmlAttribute tempAttribute = null;
                tempAttribute = element.OwnerDocument.CreateAttribute("Inactive");
                tempAttribute.Value = "1";
                element.Attributes.Append(tempAttribute);
            }
        }

        /// <summary>
        /// Writes the repeat count as "c", the attribute ExtractNode and SetItemByLabelSetIndex
        /// read back. It is skipped when the repeater is the same object as the group's own
        /// repeater.
        /// </summary>
        private void AppendRepeatCount(XmlElement element, RepeatingPropertyState repeater, PropertyState groupRepeater)
        {
            XmlAttribute tempAttribute = null;
            // Only Save non-group repeaters
            if (!ReferenceEquals(repeater, groupRepeater))
            {
                tempAttribute = element.OwnerDocument.CreateAttribute("c");
                tempAttribute.Value = repeater.Count.ToString();
                element.Attributes.Append(tempAttribute);
            }
        }

        /// <summary>
        /// Writes the current instance as "i", and only for repeating states; SetCurrentRepeatIndex
        /// reads it back.
        /// </summary>
        private void AppendRepeatIndex(XmlElement element, PropertyState repeater)
        {
            XmlAttribute tempAttribute = null;
            if (repeater is RepeatingPropertyState)
            {
                tempAttribute = element.OwnerDocument.CreateAttribute("i");
                tempAttribute.Value = ((RepeatingPropertyState)repeater).CurrentIndex.ToString();
                element.Attributes.Append(tempAttribute);
            }
        }

        /// <summary>
        /// Reading the other way: with no "i" the index advances by one. Callers set CurrentIndex
        /// to -1 before walking a collection, so unindexed items fill 0, 1, 2 in document order.
        /// </summary>
        private void SetCurrentRepeatIndex(XmlElement element, RepeatingPropertyState repeater)
        {
            if (element.Attributes.GetNamedItem("i") != null)
            {
                repeater.CurrentIndex = Convert.ToInt32(element.Attributes.GetNamedItem("i").Value);
            }
            else
            {
                repeater.CurrentIndex += 1;
            }
        }

        /// <summary>
        /// The same Variables instance for the life of the wizard; SetUser and UserGroupID keep its
        /// user fields in step.
        /// </summary>
        public Variables Variables
        {
            get
            {
                return (m_Variables);
            }
        }

        public bool MailMerged
        {
            get
            {
                return this.m_MailMerged;
            }
            set
            {
                this.m_MailMerged = value;
            }
        }

        public bool MergeToSingleDoc
        {
            get
            {
                return m_MergeToSingleDoc;
            }
            set
            {
                m_MergeToSingleDoc = value;
            }
        }

        internal Stack ReferenceCallStack
        {
            get
            {
                return m_ReferenceCallStack;
            }
        }

        /// <summary>
        /// For each datasource that allows writeback, every answer in every question that names a
        /// WritebackField is written to that datasource. The value is taken according to the
        /// answering question's type. CommitWriteback follows once anything has been written. With
        /// several writeback datasources, each one receives every writeback answer.
        /// </summary>
        public void DoWritebacks()
        {
            bool doCommit = false;

            foreach (Question question in Questions)
            {
                if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                {
                    if (((DatasourceQuestion)question).DataSource.AllowWriteback)
                    {
                        // Nested walk over all questions again, which rebuilds the Questions list
                        // for each writeback datasource.
                        foreach (Question answerQuestion in Questions)
                        {
                            foreach (Answer answer in answerQuestion.Answers)
                            {
                                // Blank or whitespace-only field names are treated as no
                                // writeback.
                                if (!string.IsNullOrEmpty(Strings.Trim(answer.WritebackField)))
                                {
                                    switch (answerQuestion.QuestionTypeID)
                                    {
                                        case QuestionType.QuestionTypeEnum.Datasource:
                                            ((DatasourceQuestion)question).DataSource.Writeback(answer.WritebackField, Convert.ToString(((DatasourceQuestion)answerQuestion).DataSource.ColumnValue(answer.DataField)));
                                            doCommit = true;
                                            break;
                                        // Sign-off questions write the OtherDetail of their first
                                        // sign-off, so an empty Signoffs list throws here.
                                        case QuestionType.QuestionTypeEnum.SignOff:
                                            ((DatasourceQuestion)question).DataSource.Writeback(answer.WritebackField, ((SignoffQuestion)answerQuestion).Signoffs[0].OtherDetail);
                                            doCommit = true;
                                            break;
                                        // Logic types write the Selected flag as its string form.
                                        case QuestionType.QuestionTypeEnum.GroupLogic:
                                        case QuestionType.QuestionTypeEnum.AutoLogic:
                                            ((DatasourceQuestion)question).DataSource.Writeback(answer.WritebackField, Convert.ToString(answer.Selected));
                                            doCommit = true;
                                            break;

                                        case QuestionType.QuestionTypeEnum.Image:
                                        case QuestionType.QuestionTypeEnum.Label:
                                        // All other types write the answer's output value, cast to
                                        // string.
                                        default:
                                            ((DatasourceQuestion)question).DataSource.Writeback(answer.WritebackField, (string)answer.OutputValue(false));
                                            doCommit = true;
                                            break;
                                    }
                                }
                            }
                        }
                        if (doCommit)
                        {
                            ((DatasourceQuestion)question).DataSource.CommitWriteback();
                        }
                    }
                }
            }
        }

        public Guid BusinessUnitGuid
        {
            get
            {
                return m_BusinessUnitGuid;
            }
            set
            {
                m_BusinessUnitGuid = value;
            }
        }

        /// <summary>
        /// Created on first read, so callers such as MergeWizards can add to it without a null
        /// check; RoutingOptions works the same way.
        /// </summary>
        public MetadataElementCollection MetadataElements
        {
            get
            {
                if (m_MetadataElements == null)
                    m_MetadataElements = new MetadataElementCollection();

                return m_MetadataElements;
            }
            set
            {
                m_MetadataElements = value;
            }
        }

        public RoutingOptionCollection RoutingOptions
        {
            get
            {
                if (m_RoutingOptions == null)
                    m_RoutingOptions = new RoutingOptionCollection();

                return m_RoutingOptions;
            }
            set
            {
                m_RoutingOptions = value;
            }
        }

        /// <summary>
        /// Excluded from XmlSerializer output, like Name below.
        /// </summary>
        [XmlIgnore()]
        public MetaDatas Metadata
        {
            get
            {
                return this.m_MetaDatas;
            }
            set
            {
                m_MetaDatas = value;
            }
        }

        [XmlIgnore()]
        public string Name
        {
            get
            {
                return m_Name;
            }
            set
            {
                m_Name = value;
            }
        }

        public ProjectType TypeId
        {
            get
            {
                return m_TypeId;
            }
            set
            {
                m_TypeId = value;
            }
        }

        public Guid TemplateGuid
        {
            get
            {
                return m_TemplateGuid;
            }
            set
            {
                m_TemplateGuid = value;
            }
        }

        /// <summary>
        /// Takes another wizard's groups and adds them to this one. Matching questions gain the
        /// other wizard's answers, and placeholders that pointed at the other wizard's first
        /// document are cleared. The other wizard must have at least one document, and its group,
        /// question and answer objects are modified and reused rather than copied.
        /// </summary>
        internal void MergeWizards(Wizard content)
        {
            Guid resultFileGuid;
            int groupOrderPos = -1;
            // Placeholders that target this document are set to Guid.Empty further down.
            resultFileGuid = content.Documents[0].DocumentGuid;

            foreach (Group objGroup in content.Groups)
            {
                groupOrderPos += 1;
                // An ID clash is resolved by offsetting the incoming group. For example, ID 5
                // already present becomes 100005.
                if (Groups.Contains(objGroup.ID.ToString()))
                {
                    objGroup.ID = objGroup.ID + 100000;
                }

                foreach (Question question in objGroup.Questions)
                {
                    var objWizardQuestion = FindQuestion(question.QuestionGuid);
                    if (objWizardQuestion != null)
                    {
                        // Answers of a question that already exists here, matched by guid, are
                        // appended to the existing question as well as staying on the incoming
                        // one.
                        foreach (Answer answer in question.Answers)
                        {
                            objWizardQuestion.Answers.Add(answer);
                        }
                    }
                }

                // With LayoutQuestionsFirst the incoming groups go to positions 0, 1, 2 and so on,
                // ahead of the existing ones; otherwise they are appended.
                if (content.LayoutQuestionsFirst)
                {
                    this.Groups.Insert(groupOrderPos, objGroup);
                }
                else
                {
                    this.Groups.Add(objGroup);
                }

                // Back-references are re-pointed after insertion so the moved objects navigate to
                // this wizard.
                objGroup.Wizard = this;
                foreach (Question question in objGroup.Questions)
                {
                    question.Wizard = this;
                    foreach (Answer answer in question.Answers)
                    {
                        answer.Wizard = this;
                        answer.Question = question;
                        foreach (Placeholder ph in answer.Placeholders)
                        {
                            ph.Answer = answer;
                            // Placeholders aimed at the merged wizard's first document are cleared
                            // to Guid.Empty, while those aimed at any other document are kept.
                            if (ph.DocumentGuid == resultFileGuid)
                            {
                                ph.DocumentGuid = Guid.Empty;
                            }
                        }
                    }
                }
            }
            // The incoming workflow replaces this one only when it defines at least one state.
            if (content.Workflow.States != null && content.Workflow.States.Count > 0)
            {
                this.Workflow = content.Workflow;
            }

            foreach (MetadataElement element in content.MetadataElements)
            {
                this.MetadataElements.Add(element);
            }

            foreach (RoutingOption option in content.RoutingOptions)
            {
                this.RoutingOptions.Add(option);
            }
        }

        /// <summary>
        /// Linear search in group then question order returning the first match. Guid.Empty always
        /// gives null, and any exception during the walk also gives null.
        /// </summary>
        public Question FindQuestion(Guid questionGuid)
        {
            Question result = null;
            if (questionGuid == Guid.Empty)
            {
                return null;
            }

            try
            {
                foreach (Group page in this.Groups)
                {
                    foreach (Question question in page.Questions)
                    {
                        if (question.QuestionGuid == questionGuid)
                        {
                            result = question;
                            break;
                        }
                    }
                    if (result != null)
                        break;
                }
            }
            catch (Exception ex)
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Numeric-id lookup with no stop question and no current answer.
        /// </summary>
        public Question FindQuestion(string id, Guid projectGuid)
        {
            return FindQuestion(id, Guid.Empty, projectGuid, null);
        }

        /// <summary>
        /// Looks up a question by numeric id. Questions of the current answer's own group come
        /// first. After that comes the first match in layout order on a page of the given project;
        /// pages with an empty project guid count as any project. The search ends with null at the
        /// stop question, so only questions laid out before it are visible.
        /// </summary>
        public Question FindQuestion(string id, Guid stopQuestionGuid, Guid projectGuid, Answer currentAnswer = null)
        {
            Question result = null;
            Question dataSourceResult = null;
            int questionId = 0;

            // VB's IsNumeric accepts more than plain digits; anything it accepts is still passed
            // to Convert.ToInt32 below.
            if (!Information.IsNumeric(id))
            {
                return null;
            }

            questionId = Convert.ToInt32(id);

            // A reference to the answer's own question wins immediately.
            if (currentAnswer != null)
            {
                if (currentAnswer.Question.ID == questionId)
                {
                    return currentAnswer.Question;
                }

                // A match in the answer's own group is remembered and later preferred over any
                // other page's match. This only happens when no stop question is given.
                if (stopQuestionGuid == Guid.Empty)
                {
                    foreach (Question question in currentAnswer.Question.Group.Questions)
                    {
                        if (question.ID == questionId)
                        {
                            dataSourceResult = question;
                            break;
                        }
                    }
                }
            }

            foreach (Group page in this.Groups)
            {
                bool isCurrentProject = false;
                // An empty projectGuid argument, or a page with no project guid, matches every
                // project.
                isCurrentProject = page.ProjectGuid == projectGuid || projectGuid == Guid.Empty ||
                                    page.ProjectGuid == Guid.Empty;

                foreach (Question question in page.Questions)
                {
                    bool isStopQuestion = false;
                    
                    // A stop question of any type other than Datasource or Variable ends the
                    // search before its own id is checked. A Datasource or Variable stop question
                    // can itself be returned, but nothing after it.
                    isStopQuestion = stopQuestionGuid != Guid.Empty && stopQuestionGuid == question.QuestionGuid;
                    if (isStopQuestion
                        && question.QuestionTypeID != QuestionType.QuestionTypeEnum.Datasource
                        && question.QuestionTypeID != QuestionType.QuestionTypeEnum.Variable)
                    {
                        return null; // reached a stop question
                    }

                    // Id matches on pages of other projects are passed over, and the search goes
                    // on.
                    if (question.ID == questionId)
                    {
                        if (isCurrentProject)
                        {
                            result = question;
                            break;
                        }
                    }
                    if (isStopQuestion)
                    {
                        return null; // reached a stop question
                    }
                }
                if (result != null)
                    break;
            }

            // The same-group match takes precedence over the layout-order match.
            if (dataSourceResult != null)
                return dataSourceResult;

            return result;

        }

        /// <summary>
        /// Computed once, on first read: the first document-enabled repeat source found depth-first
        /// across the groups, or null. The flag is set even when nothing is found.
        /// </summary>
        public IRepeatSource RepeatSource
        {
            get
            {
                if (!m_IsRepeatSourceSet)
                {
                    m_IsRepeatSourceSet = true;
                    foreach (Group a in this.Groups)
                    {
                        m_RepeatSource = FindRepeatSource(a);
                        if (m_RepeatSource != null) break;
                    }
                }
                return m_RepeatSource;
            }
        }

        /// <summary>
        /// Depth-first search for the first IRepeatSource with IsDocumentEnabled. A hit that is a
        /// Section or Group has its repeating state flagged as the repeat source, and the cast
        /// assumes that state is a RepeatingPropertyState.
        /// </summary>
        private IRepeatSource FindRepeatSource(ILayoutNode currentNode)
        {
            IRepeatSource result = null;
            
            if (currentNode is IRepeatSource && ((IRepeatSource)currentNode).IsDocumentEnabled)
            {
                // Force repeat at all container/structure levels
                if (currentNode is Section)
                {
                    ((RepeatingPropertyState)((Section)currentNode).PropertyStateStore).IsRepeatSource = true;
                }
                else if (currentNode is Group)
                {
                    ((RepeatingPropertyState)((Group)currentNode).PropertyStateStore).IsRepeatSource = true;
                }
                return (IRepeatSource)currentNode;
            }
            
            // A node that is both a structure and a container is searched through Items only.
            if (currentNode is ILayoutStructure)
            {    
                foreach (ILayoutNode child in ((ILayoutStructure)currentNode).Items)
                {
                    result = FindRepeatSource(child);
                    if (result != null)
                    {
                        break;
                    }
                }
            }
            else if (currentNode is ILayoutContainer)
            {
                foreach (ILayoutNode child in ((ILayoutContainer)currentNode).Layout)
                {
                    result = FindRepeatSource(child);
                    if (result != null)
                    {
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Steps back over invisible groups. For example, with pages 0 to 3 and page 2 hidden,
        /// PreviousPage(3) is 1; -1 means there is no visible page before.
        /// </summary>
        public int PreviousPage(int currentPage)
        {
            for (int page = currentPage - 1; page >= 0; page += -1)
            {
                if (this.Groups[page].IsVisible) return page;
            }

            return -1;
        }

        /// <summary>
        /// Steps forward over invisible groups. For example, with page 2 hidden, NextPage(1) is 3,
        /// and -1 means none remains.
        /// </summary>
        public int NextPage(int currentPage)
        {
            for (int page = currentPage + 1; page <= this.Groups.Count - 1; page++)
            {
                if (this.Groups[page].IsVisible) return page;
            }

            return -1;
        }

        public bool AllowPreview
        {
            get
            {
                return this.m_AllowPreview;
            }
            set
            {
                this.m_AllowPreview = value;
            }
        }

        public bool EnforceValidation
        {
            get
            {
                return m_EnforceValidation;
            }
            set
            {
                m_EnforceValidation = value;
            }
        }

        /// <summary>
        /// Writes one Field element per user filter that has a value, using the FieldId and
        /// FieldValue attributes that ExtractNode reads back. Filters with a null value are left
        /// out.
        /// </summary>
        private XmlElement CreateFieldsElement(XmlDocument xmlDOM, List<UserFilter> fields)
        {
            XmlElement fieldsElement = null;
            XmlElement fieldElement = null;

            fieldsElement = xmlDOM.CreateElement("Fields");
            foreach (UserFilter field in fields)
            {
                if (field.Value != null)
                {
                    fieldElement = xmlDOM.CreateElement("Field");
                    fieldElement.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FieldId")).Value = field.Id.ToString();
                    fieldElement.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FieldValue")).Value = field.Value;
                    fieldsElement.AppendChild(fieldElement);
                }
            }
            return fieldsElement;
        }

        /// <summary>
        /// Repeated groups are checked once per repeat instance through ForEach, and others once.
        /// The IsValid results are not used here.
        /// </summary>
        public void Validate()
        {
            foreach(Group group in this.Groups)
            {
                if (group.IsRepeated)
                {
                    Group currentGroup = group;
                    ((RepeatingPropertyState)group.PropertyStateStore).ForEach(() =>
                        {
                            currentGroup.IsValid();
                        });
                }
                else
                {
                    group.IsValid();
                }
            }
        }

        public List<Message> Messages
        {
            get;
            set;
        }

        /// <summary>
        /// True when any message has Severe level, for example after StringToWizard failed.
        /// </summary>
        public bool HasSevereError()
        {
            foreach (Message message in Messages)
            {
                if (message.Severity == MessageLevel.Severe)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Maps each document guid to its display name: the document name when there is no file
        /// name, otherwise the file name. With resolveReferences the file name is first evaluated
        /// as an expression against this wizard. A repeated document guid throws on Add.
        /// </summary>
        public Dictionary<Guid, string> DocumentDisplayNames(bool resolveReferences)
        {
            Dictionary<Guid, string> nameList = new Dictionary<Guid, string>();
            string tempName = null;

            foreach (DocumentBinary doc in Documents)
            {
                if (String.IsNullOrEmpty(doc.FileName))
                {
                    nameList.Add(doc.DocumentGuid, doc.Name);
                }
                else
                {
                    if (resolveReferences)
                    {
                        tempName = (string)AnswerExpressionBuilder.EvaluateValidReferences(doc.FileName, this, null, this.TemplateGuid);
                    }
                    else
                    {
                        tempName = doc.FileName;
                    }
                    nameList.Add(doc.DocumentGuid, tempName);
                }
            }

            return nameList;
        }

        /// <summary>
        /// First document with the guid, or null.
        /// </summary>
        public DocumentBinary FindDocumentByGuid(Guid docGuid)
        {
            foreach(DocumentBinary doc in Documents)
            {
                if (doc.DocumentGuid == docGuid) return doc;
            }
            return null;
        }

        /// <summary>
        /// Applies a content element's text to a content-library question. List and button-list
        /// questions take non-empty text as their value. An image with neither an upload nor a
        /// content item takes guid text as its value, and an image with a content item ignores the
        /// text. Everything else becomes content data: plain text for text-only content, otherwise
        /// Base64-decoded bytes.
        /// </summary>
        private void ExtractContentData(XmlNode contentNode, ContentLibraryQuestion q)
        {
            switch (q.DisplayType)
            {
                case QuestionDisplayType.List:
                case QuestionDisplayType.ButtonList:
                    if (!String.IsNullOrEmpty(contentNode.InnerText))
                    {
                        q.Value = contentNode.InnerText;
                    }
                    return;
                case QuestionDisplayType.Image:
                    // Guid text here means the question is now set up for content selection, so it
                    // is treated as a chosen item rather than file data.
                    if (q.UploadedFileName == null && q.ContentItemGuid == Guid.Empty)
                    {
                        Guid parsedGuid;
                        // Converted from file upload to content selection by settings.  Treat guid as content selection!
                        if (Guid.TryParse(contentNode.InnerText, out parsedGuid))
                        {
                            q.Value = contentNode.InnerText;
                            return;
                        }
                    }
                    else if (q.ContentItemGuid != Guid.Empty)
                    {
                        return;
                    }

                    // else intentional fall through for image uploads
                    break;
            }

            // Non-text content must be valid Base64; Convert.FromBase64String throws otherwise.
            if (q.ContentTypeRestriction == ContentType.Text)
            {
                q.ContentData = contentNode.InnerText;
            }
            else
            {
                q.ContentData = Convert.FromBase64String(contentNode.InnerText);
            }
        }

        /// <summary>
        /// Skips messages already present, as judged by the Message type's own equality.
        /// </summary>
        public void AddMessage(Message message)
        {
            if (!Messages.Contains(message))
            {
                Messages.Add(message);
            }
        }

        /// <summary>
        /// Merges the second answer file into the first and returns the combined XML. Pages, that
        /// is "p" elements keyed by pid, missing from the main file are inserted in this wizard's
        /// group order. For pages present in both, repeats and questions are merged one level at a
        /// time, and a question present in both is replaced by the merge file's version. Both
        /// strings must be well-formed XML.
        /// </summary>
        internal string MergeAnswerFiles(string xmlFileMain, string xmlFileMerge)
        {
            XmlDocument domMain = new XmlDocument();
            XmlDocument domMerge = new XmlDocument();

            domMain.LoadXml(xmlFileMain);
            domMerge.LoadXml(xmlFileMerge);

            // Ensures there is a ps element to insert into, even when the main file had none.
            if (domMain.DocumentElement.SelectSingleNode("ps") == null)
                domMain.DocumentElement.AppendChild(domMain.CreateElement("ps"));

            foreach (XmlElement nodePageMerge in domMerge.DocumentElement.SelectNodes("ps/p"))
            {
                XmlElement nodePageMain = null;
                string pageId = null;
                int insertIndex = 0;
                int nodePageOrder = 0;

                pageId = nodePageMerge.Attributes["pid"].Value;
                // The pid is compared as text, so both files must write the guid in the same
                // format.
                nodePageMain = (XmlElement)domMain.DocumentElement.SelectSingleNode("ps/p[@pid=\"" + pageId + "\"]");
                if (nodePageMain == null)
                {
                    // The page's position in Groups, or 0 if the guid is not one of this wizard's
                    // groups.
                    nodePageOrder = GetGroupIndex(new Guid(pageId));
                    IList<string> ids = (from XmlNode xn
                                             in domMain.DocumentElement.SelectNodes("ps/p/@pid")
                                         select xn.Value).ToList();

                    // Returns the list position after the last already-present page that comes
                    // earlier in Groups, for example 1 when the main file holds pages at group
                    // positions 0 and 3 and the new page is at 2.
                    insertIndex = GetGroupListIndex(ids, nodePageOrder);
                    // XPath positions are 1-based, hence the +1. When there is no page at that
                    // position, the page is appended instead of inserted.
                    XmlElement rightNode = (XmlElement)domMain.DocumentElement.SelectSingleNode("ps/p[" + (insertIndex + 1).ToString() + "]");
                    if (rightNode == null)
                    {
                        domMain.DocumentElement.SelectSingleNode("ps").AppendChild(domMain.ImportNode(nodePageMerge, true));
                    }
                    else
                    {
                        rightNode.ParentNode.InsertBefore(domMain.ImportNode(nodePageMerge, true), rightNode);
                    }
                }
                else
                {
                    Group currentPage = null;

                    // The page must exist in this wizard; a null here throws when its Guid is read
                    // below.
                    currentPage = Groups.SingleOrDefault(p => p.Guid == new Guid(pageId));

                    foreach (XmlElement node in nodePageMerge.ChildNodes)
                    {
                        if (node.Name == "repeat")
                        {
                            //pass the full tree down from here
                            MergeAnswerFilesRepeat(domMain, nodePageMain, node, currentPage);
                        }
                        else
                        {
                            // The page's first child is taken as its question collection, and the
                            // page guid is the level whose layout order decides insert positions.
                            MergeAnswerFilesQuestions(domMain, (XmlElement)nodePageMain.FirstChild, node, currentPage, currentPage.Guid);
                        }
                    }
                }
            }

            return domMain.OuterXml;
        }

        /// <summary>
        /// Merges one repeat element of the merge file into the given parent of the main file. A
        /// repeat missing there is inserted at its layout position. An existing repeat merges its
        /// "qs" instances by "i" and then raises its count to cover the highest index.
        /// </summary>
        private void MergeAnswerFilesRepeat(XmlDocument domMain, XmlElement pageNodeMain, XmlElement repeatNodeMerge, Group currentPage)
        {
            XmlElement repeatNodeMain = null;
            int insertIndex = 0;
            //we need to merge indent if multiple levels of repeat
            string thisRepeatGuid = repeatNodeMerge.Attributes["guid"].Value;

            //find the repeat in the original file
            repeatNodeMain = (XmlElement)pageNodeMain.SelectSingleNode("repeat[@guid='" + thisRepeatGuid + "']");
            // Insert position comes from the layout order of question ids and repeated-section ids
            // at the repeat's level, compared with the qid and guid attributes already present.
            if (repeatNodeMain == null)
            {
                List<Guid> unorderedIds = null;
                XmlElement rightNode = null;

                //get all of the ids here
                IList<string> ids = (from XmlNode xn
                                         in pageNodeMain.SelectNodes("*/@qid|*/@guid")
                                     select xn.Value).ToList();

                //need to know which order to insert, so need to get the id list of all QAs at the same level
                unorderedIds = GetQAIdsAtGivenLevel(new Guid(repeatNodeMerge.Attributes["guid"].Value), currentPage);

                insertIndex = GetObjectListIndex(ids, unorderedIds, thisRepeatGuid);
                // 1-based XPath position over all child elements; no element there means append.
                rightNode = (XmlElement)pageNodeMain.SelectSingleNode("*[" + (insertIndex + 1).ToString() + "]");
                if (rightNode == null)
                {
                    pageNodeMain.AppendChild(domMain.ImportNode(repeatNodeMerge, true));
                }
                else
                {
                    pageNodeMain.InsertBefore(domMain.ImportNode(repeatNodeMerge, true), rightNode);
                }
            }
            else
            {
                int maxIndex = 0;
                foreach (XmlElement node in repeatNodeMerge.ChildNodes)
                {
                    XmlElement repeatQuestionCollectionMain = null;
                    // Instances are matched on the "i" attribute. An instance missing from the
                    // main file is copied whole, and one present in both is merged question by
                    // question.
                    repeatQuestionCollectionMain = (XmlElement)repeatNodeMain.SelectSingleNode("qs[@i=" + node.Attributes["i"].Value + "]");
                    if (repeatQuestionCollectionMain == null)
                    {
                        repeatNodeMain.AppendChild(domMain.ImportNode(node, true));
                    }
                    else
                    {
                        MergeAnswerFilesQuestions(domMain, repeatQuestionCollectionMain, node, currentPage, new Guid(repeatNodeMerge.Attributes["guid"].Value));
                    }

                    if (Convert.ToInt32(node.Attributes["i"].Value) > maxIndex)
                    {
                        maxIndex = Convert.ToInt32(node.Attributes["i"].Value);
                    }
                }

                // For example, a main c="2" merged with instances 0 and 3 ends with c="4". A count
                // already high enough is left as it was.
                if (Convert.ToInt32(repeatNodeMain.Attributes["c"].Value) < maxIndex + 1)
                {
                    //set the new repeat count
                    repeatNodeMain.Attributes["c"].Value = (maxIndex + 1).ToString();
                }
            }
        }

        /// <summary>
        /// Merges the children of one question collection into the main file's matching collection.
        /// Repeats recurse, and questions are matched by qid. A new question is inserted at its
        /// layout position, and an existing one is replaced outright by the merge file's node.
        /// </summary>
        private void MergeAnswerFilesQuestions(XmlDocument domMain, XmlElement questionCollectionMain, XmlElement questionCollectionMerge, Group currentPage, Guid levelId)
        {
            List<Guid> unorderedIds = null;
            int insertIndex = 0;

            //need to know which order to insert, so need to get the id list of all QAs at the same level
            unorderedIds = GetQAIdsAtGivenLevel(levelId, currentPage);

            // Layout order is computed once for the level, before any child is merged.
            foreach (XmlElement node in questionCollectionMerge.ChildNodes)
            {
                XmlElement questionNodeMain = null;
                string questionId = null;
                if (node.Name == "repeat")
                {
                    MergeAnswerFilesRepeat(domMain, questionCollectionMain, node, currentPage);
                }
                else
                {
                    questionId = node.Attributes["qid"].Value;
                    // The qid is compared as text, so both files must format the guid identically.
                    questionNodeMain = (XmlElement)questionCollectionMain.SelectSingleNode("q[@qid=\"" + questionId + "\"]");
                    if (questionNodeMain == null)
                    {
                        XmlElement rightNode = null;

                        IList<string> ids = (from XmlNode xn
                                                 in questionCollectionMain.SelectNodes("*/@qid|*/@guid")
                                             select xn.Value).ToList();

                        // Position before the first existing item that comes later in layout
                        // order, or the end of the list.
                        insertIndex = GetObjectListIndex(ids, unorderedIds, questionId);
                        rightNode = (XmlElement)questionCollectionMain.SelectSingleNode("*[" + (insertIndex + 1).ToString() + "]");
                        if (rightNode == null)
                        {
                            questionCollectionMain.AppendChild(domMain.ImportNode(node, true));
                        }
                        else
                        {
                            questionCollectionMain.InsertBefore(domMain.ImportNode(node, true), rightNode);
                        }
                    }
                    else
                    {
                        // The imported node takes the old node's place, so the merge file's values
                        // win completely for that question.
                        questionNodeMain.ParentNode.ReplaceChild(domMain.ImportNode(node, true), questionNodeMain);
                    }
                }
            }
        }

        /// <summary>
        /// Position of the group with this guid in Groups. An unknown guid gives 0, so it sorts
        /// like the first page.
        /// </summary>
        private int GetGroupIndex(Guid pageGuid)
        {
            for (int pageIndex = 0; pageIndex <= this.Groups.Count - 1; pageIndex++)
            {
                if (this.Groups[pageIndex].Guid == pageGuid) return pageIndex;
            }

            return 0;
        }

        /// <summary>
        /// Scans the present page ids from last to first for one whose group position is below
        /// stopIndex, and returns the slot after it. The first outer pass already finds any such
        /// page, and later passes only apply stricter limits, so otherwise the result is 0, meaning
        /// insert at the front.
        /// </summary>
        private int GetGroupListIndex(IList<string> pageIds, int stopIndex)
        {
            for (int pageIndex = stopIndex; pageIndex >= 0; pageIndex += -1)
            {
                for (int j = pageIds.Count - 1; j >= 0; j += -1)
                {
                    int pageId = GetGroupIndex(new Guid(pageIds[j]));
                    if (pageId < pageIndex)
                    {
                        return j + 1;
                    }
                }
            }

            return 0;
        }

        /// <summary>
        /// Example: layout order Q1, Q2, Q3, Q4 with Q1 and Q4 present. Inserting Q3 (layout
        /// position 2) returns 1, the slot of Q4, the first present item laid out later. An id not
        /// in the layout gives 0, and present ids not in the layout never count as later.
        /// </summary>
        private int GetObjectListIndex(IList<string> existingIds, List<Guid> objectIds, string insertObjectId)
        {
            int insertIndex = 0;
            insertIndex = objectIds.IndexOf(new Guid(insertObjectId));
            if (insertIndex == -1)
            {
                return 0;
            }
            //find an item with index greater than our index and return it's place
            for (int i = 0; i <= existingIds.Count - 1; i += 1)
            {
                int currentIdIndex = objectIds.IndexOf(new Guid(existingIds[i]));
                if (currentIdIndex > insertIndex)
                {
                    return i;
                }
            }

            //no match shows to insert at end
            return existingIds.Count;
        }

        /// <summary>
        /// Finds the layout node with the given id on the page and lists, in layout order, the ids
        /// of the question-level items beneath it. An id not found on the page gives an empty list,
        /// which GetObjectListIndex turns into position 0.
        /// </summary>
        private List<Guid> GetQAIdsAtGivenLevel(Guid qaLevelId, Group currentPage)
        {
            List<Guid> unorderedIds = new List<Guid>();

            //find in current page the object -might need to go a bit deeper here
            ILayoutNode layoutNode = currentPage.FindChildObject(qaLevelId, null);
            //get ordered QA ids at that level
            if (layoutNode != null)
            {
                if (layoutNode is ILayoutContainer)
                {
                    foreach (ILayoutNode node in ((ILayoutContainer)layoutNode).Layout)
                    {
                        GetQAIdsAtGivenLevelRecursive(unorderedIds, (node));
                    }
                }
                else if (layoutNode is ILayoutStructure)
                {
                    foreach (ILayoutNode node in ((ILayoutStructure)layoutNode).Items)
                    {
                        GetQAIdsAtGivenLevelRecursive(unorderedIds, (node));
                    }
                }
            }

            return unorderedIds;
        }

        /// <summary>
        /// A repeated section counts as one item because it is merged as a whole repeat element;
        /// non-repeated sections and other containers are flattened into their children.
        /// </summary>
        private void GetQAIdsAtGivenLevelRecursive(List<Guid> ids, ILayoutNode currentNode)
        {
            // Added IsRepeated to Section otherwise repeating sections were returning their child questions rather than themselves
            // (the section at this level is the one that needs to be replaced, not the questions within)
            if (currentNode is Section && ((Section)currentNode).IsRepeated)
            {
                ids.Add(currentNode.ObjectId);
            }
            else if (currentNode is Question)
            {
                ids.Add(currentNode.ObjectId);
            }
            else if (currentNode is ILayoutContainer)
            {
                foreach (ILayoutNode child in ((ILayoutContainer)currentNode).Layout)
                {
                    GetQAIdsAtGivenLevelRecursive(ids, child);
                }
            }
            else if (currentNode is ILayoutStructure)
            {
                foreach (ILayoutNode child in ((ILayoutStructure)currentNode).Items)
                {
                    GetQAIdsAtGivenLevelRecursive(ids, child);
                }
            }
        }

        /// <summary>
        /// First action with the guid. Guid.Empty, no match or an exception during the loop all
        /// give null.
        /// </summary>
        public Action FindAction(Guid actionGuid)
        {
            if (actionGuid == Guid.Empty) return null;

            try
            {
                foreach (Action action in Actions)
                {
                    if (action.ID == actionGuid) return action;
                }
            }
            catch
            {
                return null;
            }

            return null;
        }

        /// <summary>
        /// Walks backwards so RemoveAt does not shift unvisited items. For example, with validation
        /// messages at 1 and 3, removing 3 first leaves 1 at its place.
        /// </summary>
        public void ClearValidationMessages()
        {
            LastValidationMessage = "";

            for (int i = Messages.Count - 1; i >= 0; i += -1)
            {
                if (Messages[i].Name == "ValidationMessage")
                {
                    Messages.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Walks up from the destination's parent and gives each repeated Section or Group the next
        /// index from the end of repeatPath. For path "2","0" the nearest repeated ancestor gets 0
        /// and the next one out gets 2. There must be at least one entry per repeated ancestor, and
        /// non-repeated ancestors consume none.
        /// </summary>
        public void SetRepeatPath(ILayoutNode destinationObject, string[] repeatPath)
        {
            int currentLevel = repeatPath.Count() - 1;
            ILayoutNode currentObject = destinationObject.LayoutParent;

            while (currentObject != null)
            {
                if (currentObject is Section)
                {
                    if (((Section)currentObject).IsRepeated)
                    {
                        ((Section)currentObject).CurrentRepeatIndex = Convert.ToInt32(repeatPath[currentLevel]);
                        currentLevel--;
                    }
                }
                else if (currentObject is Group)
                {
                    if (((Group)currentObject).IsRepeated)
                    {
                        ((Group)currentObject).CurrentRepeatIndex = Convert.ToInt32(repeatPath[currentLevel]);
                        currentLevel--;
                    }

                }

                currentObject = currentObject.LayoutParent;
            }
        }

        /// <summary>
        /// Returns the group with the id or the first matching descendant found through
        /// FindChildObject, in group order. The found node is cast to IRepeatSource, so the guid
        /// must belong to a repeat source.
        /// </summary>
        public IRepeatSource FindRepeater(Guid repeatGuid)
        {
            // Does group have our repeat?
            foreach (Group group in this.Groups)
            {
                if (((ILayoutNode)group).ObjectId == repeatGuid)
                {
                    return group;
                }
                else
                {
                    IRepeatSource result = (IRepeatSource)group.FindChildObject(repeatGuid, null);
                    if (result != null)
                    {
                        return result;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Every repeated action bound to this repeater guid gets SetParents called again with this
        /// wizard.
        /// </summary>
        public void UpdateRepeatActionParents(Guid repeatGuid)
        {
            foreach (Action objAction in Actions)
            {
                if (objAction.IsRepeated && objAction.RepeaterGuid == repeatGuid)
                {
                    objAction.SetParents(this); //this will be slower than required - loop round actions each time a new repeater added
                }
            }
        }
    }

}
