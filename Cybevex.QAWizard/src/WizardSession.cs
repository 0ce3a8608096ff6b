/*
 * Holds the live state of one wizard run and moves it between the design model, the page list and
 * answer file XML. A constructor calls Init, which builds the model and the shared collections,
 * then CreateFromProjectGroup, which loads the fragment, the workflow and the layout, flattens the
 * pages, picks a repeat source and applies defaults from zero, one or several answer files.
 * WizardToXml does the reverse and writes pages, labels, provided data and workflow into one
 * AnswerFile document, and the Merge methods fold several such documents into one before a load.
 * Navigation, validation, messages, property and page events and a re-entrant event queue all work
 * on the same Pages, Variables, Messages and ProvidedData held by this object.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Cybevex.QAWizard.Extensions;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using Cybevex.QAWizard.Design;
using ProjectGroup = Cybevex.Model.ProjectGroup;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The session is also the root fragment of its own tree: InitFragment receives this object as
    /// both fragment and session, and WizardSession points back to itself, so inherited members
    /// such as Children, Documents and LayoutFragment act on the whole wizard.
    /// </summary>
    [Serializable]
    public class WizardSession : 
		WizardFragment,
		INotifyPropertyChanged
	{
        /// <summary>
        /// Starts at -1 so no page counts as current until the setter of CurrentPageIndex is first
        /// called; MaximumVisitedPageIndex starts at the same value in Init.
        /// </summary>
        private int m_CurrentPageIndex = -1;
        /// <summary>
        /// Numeric id of the project group, copied from the model in Init, written to the
        /// TemplateGroupId attribute and exposed only through the obsolete TemplateGroupID.
        /// </summary>
        private int m_ProjectGroupId;
        private string m_LastValidationMessage;
        /// <summary>
        /// Both timezones stay null until CreateFromProjectGroup stores what the data service
        /// returned; a null value makes the matching getter fall back to the machine's local zone.
        /// </summary>
        private TimeZoneInfo m_SystemTimezone;
        private TimeZoneInfo m_LocalTimezone;
        /// <summary>
        /// Null means the user has not chosen a name, so the SaveAnswerFileName getter builds a
        /// default on each read.
        /// </summary>
        private string m_SaveAnswerFileName;
        /// <summary>
        /// Guid.Empty means no log id yet; the ProjectLog getter creates and keeps one on first
        /// read.
        /// </summary>
        private Guid m_ProjectLog;
        private bool m_IsSavingAnswerFile;
        /// <summary>
        /// Set in SetDefaults once an answer file has been parsed; with the Auto format it makes
        /// WizardToXml write the Full format instead of Minimal.
        /// </summary>
        private bool m_IsLoadedFromAnswerFile;
        /// <summary>
        /// Copied from the load properties in Init and handed to Workflow.DeserializeData when the
        /// answer file has a Workflow element.
        /// </summary>
        private bool m_ForceWorkflowLoad;

        /// <summary>
        /// Pending callbacks and their arguments. The default equality of KeyValuePair compares
        /// both the delegate (same target and method) and the argument, so AddToEventQueue skips a
        /// pair that is already waiting.
        /// </summary>
        private Queue<KeyValuePair<Action<object>, object>> m_WaitingEvents;

        /// <summary>
        /// True while TriggerEventQueue is draining the queue; a nested call sees it and returns,
        /// leaving new items to the running loop.
        /// </summary>
        private bool m_QueueRunning = false;
		
		/// <summary>
		/// Backing delegates for the public events, whose add accessors below refuse a handler that
		/// is already subscribed.
		/// </summary>
		event PropertyChangedEventHandler m_PropertyChanged;
        event EventHandler m_PageVisibleChanged;
        event EventHandler m_ConnectionChanged;
        
        /// <summary>
        /// Gets the list of all pages on the wizard.
        /// </summary>
        /// <value>The pages.</value>
        public IList<Page> Pages { get; private set; }

        /// <summary>
        /// Gets or sets the unique ID for this project group.
        /// </summary>
        /// <value>The project group GUID.</value>
        public Guid ProjectGroupGuid { get; set; }

        /// <summary>
        /// Gets the UserID for the user using the wizard.
        /// </summary>
        /// <value>The user ID.</value>
        public int UserID { get; private set; }
        /// <summary>
        /// Gets the UserGuid for the user using the wizard.
        /// </summary>
        /// <value>The user guid.</value>
        public Guid UserGuid { get; private set; }

        /// <summary>
        /// Gets the wizard variables.
        /// </summary>
        /// <value>The variables.</value>
        public Variables Variables { get; private set; }

        /// <summary>
        /// Gets or sets a value indicating whether [merge to single doc].
        /// If True, all documents produced by the wizard will be merged into a single document.
        /// </summary>
        public bool MergeToSingleDoc { get; set; }

        /// <summary>
        /// Gets or sets the business unit GUID.
        /// </summary>
        /// <value>The business unit GUID.</value>
        public Guid BusinessUnitGuid { get; set; }

        /// <summary>
        /// Gets or sets the GUID of the answer file row in the database.
        /// </summary>
        /// <value>The answer file GUID.</value>
        public Guid AnswerFileGuid { get; set; }

        /// <summary>
        /// Subsequent saves of the answer file overwrite this file.
        /// </summary>
        /// <value>The answer file GUID.</value>
        public Guid InProgressAnswerFileGuid { get; set; }

        /// <summary>
        /// True for answer file load. Used to bypass some settings. Eg, allow execution of a wrap-up action.
        /// </summary>
        public bool AnswerFileLoadMode { get; set; }
        
        /// <summary>
        /// Bag to store things like the current selected ArcGis state across page requests, used mostly by mobile implementations
        /// </summary>
        public Dictionary<string, object> SessionPropertyBag { get; set; }

        /// <summary>
        /// Highest page index ever made current. Init sets it to -1 and the CurrentPageIndex setter
        /// only raises it, but it can also be set directly.
        /// </summary>
        public int MaximumVisitedPageIndex { get; set; }

        /// <summary>
        /// Built in CreateFromProjectGroup from the model's workflow; WizardToXml, SetDefaults and
        /// CanAutoTransitionToNextState read it without a null check, so they rely on construction
        /// through Init.
        /// </summary>
        public Workflow Workflow { get; set; }
        /// <summary>
        /// Built in Init with no parents; its parents are set to this session at the end of
        /// SetDefaults, after all defaults are applied.
        /// </summary>
        public Condition FinishPageConditions { get; set; }

        public int CurrentPageRepeatIndex { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether wizard is currently generating.
        /// </summary>
        /// <value><c>true</c> if this instance is generating; otherwise, <c>false</c>.</value>
        public bool IsGenerating { get; set; }

        /// <summary>
        /// Init sets AllowTimeout to false; TimeoutPeriod is not assigned anywhere in this class.
        /// </summary>
        public bool AllowTimeout { get; set; }
        public int TimeoutPeriod { get; set; }
        /// <summary>
        /// Set to the current UTC time in Init, replaced by the FirstLaunchTimeUtc header attribute
        /// when an answer file has one, and written back in every answer file, so it keeps the
        /// start of the first run across saves.
        /// </summary>
        public DateTime FirstLaunchTimeUtc { get; set; }
        /// <summary>
        /// Init turns this off for Dashboard projects whatever the load properties ask for.
        /// </summary>
        public bool ShowOptional { get; set; }
        /// <summary>
        /// The CurrentLaunchTime is set when the wizard is loaded and not assigned a database id. 
        /// The database will assign an ID after the first refresh.
        /// </summary>
        public DateTime CurrentLaunchTimeUtc { get; set; }

        /// <summary>
        /// Taken from the project group record in Init; stays false when the data service finds no
        /// project group.
        /// </summary>
        public bool OfflineDataSources { get; set; }

        public string GoogleAnalyticsCode { get; set; }

        /// <summary>
        /// Both logging flags come from the project group's LogPageTransition setting;
        /// LogInteractions also needs the analytics licence from the load properties.
        /// </summary>
        public bool LogPageTransition { get; set; }
        public bool LogInteractions { get; set; }
        public bool ReadOnly { get; set; }
        public bool EnableCommentsPurge { get; set; }
        /// <summary>
        /// Built in Init from the model's temporary-save settings.
        /// </summary>
        public TemporaryUserSave TemporaryUserSave { get; set; }

        /// <summary>
        /// Copied from the load properties in Init.
        /// </summary>
        public TroubleshootingMode Troubleshooting { get; set; }

        /// <summary>
        /// Init starts this as an empty list.
        /// </summary>
        public List<PendingWorkflow> PendingWorkflows { get; set; }

        public WizardDisplayMode WizardDisplay { get; set; }

        public bool IsHomePage { get; set; }
        public bool HasManualSaved { get; set; }

        /// <summary>
        /// Set by SetDefaultRepeatSource from the first document that has a repeat source; stays
        /// null when no document has one.
        /// </summary>
        public IRepeatSource RepeatSource { get; set; }
        
        #region Obsolete Properties

        /// <summary>
        /// Returns NoTroubleshooting whatever Troubleshooting holds.
        /// </summary>
        [Obsolete("Use Troubleshooting instead")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public TroubleshootingType TroubleshootingType
        {
            get { return TroubleshootingType.NoTroubleshooting; }
        }
        
        /// <summary>
        /// Reads and writes ProjectGroupGuid, so both names always give the same value.
        /// </summary>
        [Obsolete("Use ProjectGroupGuid instead")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public Guid TemplateGroupGuid 
        { 
            get { return ProjectGroupGuid; }
            set { ProjectGroupGuid = value; }
        }
        #endregion
        
        #region Events
        /// <summary>
        /// A handler whose delegate equals one already in the invocation list (same target and
        /// method) is ignored, so subscribing twice still gives one call per raise. Removing goes
        /// through plain delegate removal.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                if (m_PropertyChanged == null || !m_PropertyChanged.GetInvocationList().Contains(value))
                    m_PropertyChanged += value;
            }
            remove { m_PropertyChanged -= value; }
        }
        /// <summary>
        /// Same single-subscription rule as PropertyChanged; raised by OnPageVisibleChanged.
        /// </summary>
        public event EventHandler PageVisibleChanged
        {
            add
            {
                if (m_PageVisibleChanged == null || !m_PageVisibleChanged.GetInvocationList().Contains(value))
                    m_PageVisibleChanged += value;
            }
            remove { m_PageVisibleChanged -= value; }
        }

        /// <summary>
        /// Same single-subscription rule; raised by OnConnectionChanged.
        /// </summary>
        public event EventHandler ConnectionChanged
        {
            add
            {
                if (m_ConnectionChanged == null || !m_ConnectionChanged.GetInvocationList().Contains(value))
                    m_ConnectionChanged += value;
            }
            remove { m_ConnectionChanged -= value; }
        }
        #endregion

        #region Properties

        /// <summary>
        /// Raises PropertyChanged only when the value really changes, so setting true twice gives
        /// one notification.
        /// </summary>
        public bool IsSavingAnswerFile
        {
            get { return m_IsSavingAnswerFile; } 
            set
            {
                if (m_IsSavingAnswerFile != value)
                {
                    m_IsSavingAnswerFile = value;
                    OnPropertyChanged("IsSavingAnswerFile");
                }
            }
        }
        
        /// <summary>
        /// Message from the last error or validation.  Used to update the global footer panel.
        /// </summary>
        public string LastValidationMessage
        {
            get { return m_LastValidationMessage; }
            // Unlike IsSavingAnswerFile, this raises PropertyChanged on every set, even with the
            // same text. ClearValidationMessageNoEvent empties the field without any notification.
            set { m_LastValidationMessage = value; OnPropertyChanged("LastValidationMessage"); }
        }

        /// <summary>
        /// SaveAnswerFileName - used for the file saved by the user.  If SaveAnswerFileName has not been
        /// set, will use the default.
        /// </summary>
        /// <value>The name of the save answer file.</value>
        public string SaveAnswerFileName
        {
            get
            {
                // Only null selects the default; an empty string set by a caller is returned as it
                // is. Without a user name, a blank DefaultAnswerFileName gives the model name, and
                // otherwise the pattern is evaluated against this session's answers on each read,
                // so it follows answer changes.
                if (m_SaveAnswerFileName == null)
                {
                    if (string.IsNullOrEmpty(WizardModel.DefaultAnswerFileName))
                        return WizardModel.Name;
                    else
                        return AnswerExpressionBuilder.EvaluateValidReferences(WizardModel.DefaultAnswerFileName, this);
                }
                else
                    return m_SaveAnswerFileName;

            }
            set { m_SaveAnswerFileName = value; }
        }

        public Guid ProjectLog
        {
            get { 
                // Setting Guid.Empty clears the id, and the next read creates a fresh one.
                if (m_ProjectLog == Guid.Empty)
                    m_ProjectLog = Guid.NewGuid();
                return m_ProjectLog; 
            }
            set { m_ProjectLog = value; }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Sets only the self reference and skips Init, so Pages, Variables, Messages, ProvidedData
        /// and the event queue stay null until something assigns them.
        /// </summary>
        public WizardSession()
        {
            this.WizardSession = this;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WizardSession"/> class.
        /// </summary>
        /// <param name="loadProperties">Loading options for the wizard.</param>
        /// <param name="wizardModel">Wizard definition.</param>
        [Obsolete("Use WizardSession(WizardLoadProperties) and set properties on loadProperties object")]
        public WizardSession(Design.Wizard wizardModel, WizardLoadProperties loadProperties)
        {
            // Writes the model into the caller's load properties object before the shared Init
            // path.
            loadProperties.ProvidedModel = wizardModel;
            Init(loadProperties);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WizardSession"/> class.
        /// </summary>
        /// <param name="loadProperties">Loading options for the wizard.</param>
        public WizardSession(WizardLoadProperties loadProperties)
        {
            Init(loadProperties);
        }

        /// <summary>
        /// Order matters: the model must exist before InitFragment, the collections before anything
        /// reads them, and the user group and header values from the answer file must be in
        /// loadProperties before CreateFromProjectGroup reads them.
        /// </summary>
        private void Init(WizardLoadProperties loadProperties)
        {
            Design.Wizard wizardModel;
            // A model given by the caller wins; otherwise one is built from the project group,
            // tenant and publisher in the load properties.
            if (loadProperties.ProvidedModel != null)
                wizardModel = loadProperties.ProvidedModel;
            else
                wizardModel = new Design.WizardController(loadProperties.BusinessUnitGuid).CreateFromProjectGroup(loadProperties.ProjectGroupGuid, loadProperties.TenantKey, loadProperties.PublishedBy);

            // The session is passed as both fragment and session with no parent, and the self
            // reference is set again afterwards.
            InitFragment(wizardModel, this, null);
            this.WizardSession = this;

            MergeToSingleDoc = false;

            Pages = new List<Page>();

            // Variables keeps a back reference to this session, which the user and group
            // properties below rely on.
            Variables = new Variables();
            Variables.Wizard = this;

            Messages = new List<Message>();

            ProvidedData = new Dictionary<Guid, string>();

            SessionPropertyBag = new Dictionary<string, object>();
            // Created from the model's finish page conditions with no parents yet; SetDefaults
            // attaches them later.
            FinishPageConditions = new Condition(wizardModel.FinishPageConditions, null, null);
            MaximumVisitedPageIndex = -1;

            // Get ProjectGroupGuid
            ProjectGroupGuid = wizardModel.ProjectGroupGuid;
            m_ProjectGroupId = wizardModel.ProjectGroupId;
            BusinessUnitGuid = wizardModel.BusinessUnitGuid;

            AllowTimeout = false;
            FirstLaunchTimeUtc = DateTime.UtcNow;
            // Example: ShowOptional true in the load properties and a Dashboard project type gives
            // false; any other type keeps the requested value.
            ShowOptional = loadProperties.ShowOptional && wizardModel.TypeId != ProjectType.Dashboard;
            EnableCommentsPurge = loadProperties.EnableCommentsPurge;
            m_ForceWorkflowLoad = loadProperties.ForceWorkflowLoad;

            // Both launch times start equal; only FirstLaunchTimeUtc can later be replaced from an
            // answer file, so CurrentLaunchTimeUtc keeps this run's start.
            CurrentLaunchTimeUtc = FirstLaunchTimeUtc;

            ReadOnly = loadProperties.ReadOnly;

            m_WaitingEvents = new Queue<KeyValuePair<Action<object>, object>>();
            TemporaryUserSave = new TemporaryUserSave(wizardModel.TemporaryUserSaveSettings);
            Troubleshooting = loadProperties.Troubleshooting;

            PendingWorkflows = new List<PendingWorkflow>();

            // The data service comes from the global service locator, so one must be registered
            // before any session is built through Init.
            IDataService dataService = ServiceLocator.Current.GetInstance<IDataService>();

            var projectGroup = dataService.GetProjectGroup(ProjectGroupGuid);
            // With no project group record, OfflineDataSources, LogPageTransition and
            // LogInteractions keep their default false.
            if (projectGroup != null)
            {
                OfflineDataSources = projectGroup.OfflineDataSources;
                LogPageTransition = projectGroup.LogPageTransition;
                LogInteractions = projectGroup.LogPageTransition && loadProperties.HasAnalyticsLicense;
            }
            
            // A group id of 0 means none was supplied. The user's default group is looked up and
            // written into loadProperties, with Key as the numeric id and Value as the guid, so
            // CreateFromProjectGroup copies it into Variables.
            if (loadProperties.UserGroupId == 0)
            {
                var defaultGroup = dataService.GetDefaultGroup(loadProperties.UserGuid);
                loadProperties.UserGroupId = defaultGroup.Key;
                loadProperties.UserGroupGuid = defaultGroup.Value;
            }
            
            // We only need to process the attributes on the answer file 
            // when there's a valid task list state
            if (loadProperties.TaskListStateGuid != Guid.Empty && 
                loadProperties.HasAnswerFile)
            {
                // Only CreatorId and RunId are read here, so that CreateFromProjectGroup can
                // derive Variables.CreatorId from the stored creator. LoadAnswerFileHeader reads
                // the same header again later during SetDefaults. An in-memory AnswerXml is
                // preferred; otherwise only the first answer string is parsed.
                XDocument partialAnswer;
                if (loadProperties.AnswerXml != null)
                    partialAnswer = loadProperties.AnswerXml;
                else
                    partialAnswer = XDocument.Parse(loadProperties.AnswerFiles.First());

                var headerInfo = partialAnswer.Root.Element("HeaderInfo");
                var userInfo = headerInfo.Element("UserInfo");
                if (userInfo != null)
                {
                    if (userInfo.Attribute("CreatorId") != null)
                        loadProperties.CreatorId = Convert.ToInt32(userInfo.Attribute("CreatorId").Value);
                }

                var templateInfo = headerInfo.Element("TemplateInfo");
                if (templateInfo != null)
                {
                    if (templateInfo.Attribute("RunId") != null)
                        Variables.RunId = new Guid(templateInfo.Attribute("RunId").Value);
                }
            }
            
            // Everything above must be in place first, because this step loads pages and applies
            // the answer file.
            CreateFromProjectGroup(wizardModel, loadProperties);
        }

        /// <summary>
        /// Flattens the page tree depth first: a FragmentPage adds its fragment's pages in order
        /// where it stands. Example: pages A, F(B, C), D give A, B, C, D.
        /// </summary>
        private void CopyPages(Pages fragmentPages)
        {
            foreach (Page page in fragmentPages)
            {
                if (page is FragmentPage)
                {
                    CopyPages(((FragmentPage)page).ProjectFragment.Children);
                }
                else
                {
                    Pages.Add(page);
                }
            }
        }

        /// <summary>
        /// Fills the session in a fixed order: timezones and user, pages and objects from the
        /// model, workflow and its state, layout, the flattened Pages list, the repeat source, then
        /// defaults and answer file values, which may need everything before them.
        /// </summary>
        private void CreateFromProjectGroup(Design.Wizard wizard, WizardLoadProperties loadProperties)
        {
            TimeZoneInfo localTimezone = null;
            TimeZoneInfo systemTimezone = null;

            IDataService dataService = ServiceLocator.Current.GetInstance<IDataService>();

            // Without a user guid the service is not asked, both zones stay null, and the getters
            // fall back to the machine's local zone.
            if (loadProperties.UserGuid != Guid.Empty)
            {
                dataService.GetUserTimezone(loadProperties.UserGuid, ref localTimezone, ref systemTimezone);
            }

            LocalTimezone = localTimezone;
            SystemTimezone = systemTimezone;

            // SetUser also copies the ids into Variables, and the group values go only into
            // Variables through the properties below.
            SetUser(loadProperties.UserId, loadProperties.UserGuid);
            this.UserGroupID = loadProperties.UserGroupId;
            this.UserGroupGuid = loadProperties.UserGroupGuid;
            // A CreatorId of 0 means no creator is known, so the current user counts as the
            // creator. Example: UserId 12 with CreatorId 0 gives 12; CreatorId 7 from an answer
            // file gives 7.
            Variables.CreatorId = loadProperties.CreatorId == 0 ? loadProperties.UserId : loadProperties.CreatorId;
            
            //Fills the WizardSession with pages, screen objects, etc.
            LoadSessionFromWizard(wizard); 
            // SetWorkflow sets the model's starting state first; a task list state in the load
            // properties then replaces it with the stored state.
            Workflow = new Workflow(wizard.Workflow);
            SetWorkflow();
            if (loadProperties.TaskListStateGuid != Guid.Empty)
            {
                Workflow.TaskListStateGuid = loadProperties.TaskListStateGuid;
                Workflow.SetCurrentState(loadProperties.WorkflowState);
            }

            // Set layout
            SetLayout();
            // We've populated the layout, layout questions come first
            if (LayoutFragment != null && LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                // Layout pages go before or after the regular pages as the layout model says;
                // ContentLayoutPages and SetDefaults follow the same order.
                CopyPages(LayoutFragment.Children);
            }

            // Regular questions
            CopyPages(Children);

            // We've populated the layout, layout questions come last
            if (LayoutFragment != null && !LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                CopyPages(LayoutFragment.Children);
            }

            // Must run after the pages exist, because finding the data driver searches this
            // session.
            SetDefaultRepeatSource();

            //Processes a provided answer file (if given) to set defaults and skip pages
            SetDefaults(loadProperties);
            
        }

        /// <summary>
        /// Walks documents in model order and stops at the first one whose repeat source type is
        /// not None; later documents are ignored, and with none RepeatSource is left unchanged.
        /// </summary>
        private void SetDefaultRepeatSource()
        {
            foreach (Design.DocumentTemplate doc in WizardModel.Documents)
            {
                // This doc has a compatible repeat source
                if (doc.RepeatSourceType != RepeatSourceType.None)
                {
                    RepeatSource = RepeatRowHelper.FindDataDriver(this, doc.RepeatSourceType, doc.RepeatSourceGuid, doc.RepeatSourceAttributeGuid, null);
                    break;
                }
            }
        }

        private void SetDefaults(WizardLoadProperties loadProperties)
        {
            // NewStyle starts true and is turned off only when an old flat Groups layout is found.
            // SetValue is always true for a load.
            DefaultInfo defaultInfo = new DefaultInfo();
            defaultInfo.NewStyle = true;
            defaultInfo.SetValue = true;
            XDocument answerXml = null;

            // Answer sources are tried in order: an in-memory document, a single answer string,
            // then several strings merged into one document.
            if (loadProperties.HasAnswerFile)
            {
                if (loadProperties.AnswerXml != null)
                {
                    answerXml = loadProperties.AnswerXml;
                    defaultInfo.PartialAnswerFile = loadProperties.PartialAnswerFile;
                }
                else if (loadProperties.AnswerFiles.Count == 1)
                {
                    // A parse error of a single file is recorded as an Error message and the load
                    // goes on with no answers.
                    try
                    {
                        answerXml = XDocument.Parse(loadProperties.AnswerFiles[0]);
                        defaultInfo.PartialAnswerFile = loadProperties.PartialAnswerFile;
                    }
                    catch (Exception ex)
                    {
                        answerXml = null;
                        AddMessage(new Message(
                            "Answer File to Wizard: " + ex.Message,
                            MessageLevel.Error));
                    }
                }
                else
                {
                    // Multi-file scenario
                    answerXml = PrepareAnswerFiles(loadProperties.AnswerFiles);
                    // A merged document is treated as complete rather than partial.
                    // PrepareAnswerFiles returns null for an empty list, and its parse errors are
                    // not caught here.
                    defaultInfo.PartialAnswerFile = false;
                }
            }
            else
            {
                //If the wizard is started with no answers (Current user, LP, PDF Answer), it still needs to trip over
                //logic steps, this will force the hidden page steps.
                defaultInfo.PartialAnswerFile = true;
            }

            // From here on the session counts as loaded from an answer file, which changes the
            // Auto format in WizardToXml. AnswerFileLoadMode stays true only until the end of this
            // method.
            if (answerXml != null)
            {
                m_IsLoadedFromAnswerFile = true;
                AnswerFileLoadMode = true;
                IFormatProvider formatProvider;
                // The header pass fills ProvidedData, user-entered document names, RunId,
                // CreatorId and FirstLaunchTimeUtc, and returns the ProvidedData entries with an
                // empty Id, which become the unmatched data. The culture it picks decides how
                // stored values are parsed.
                defaultInfo.UnmatchedProvidedData = LoadAnswerFileHeader(
                    answerXml,
                    out formatProvider);
                defaultInfo.FormatProvider = formatProvider;
                // An XDocument has at most one top-level element, so this loop runs at most once
                // and only when the root is named AnswerFile; for any other root the XmlNode stays
                // unset.
                foreach (XElement node in answerXml.Elements())
                {
                    if (node.Name == "AnswerFile")
                    {
                        //Check if Labels are present in answer file, if so, the variable will be changed
                        if (answerXml.Root.Element("AnswerLabels") != null)
                        {
                            // Labels are keyed by their name attribute, ignoring case; two labels
                            // whose names differ only by case make ToDictionary throw.
                            defaultInfo.LabelsDictionary =
                                answerXml.Root.Element("AnswerLabels").Elements("Label")
                                    .ToDictionary(l => (String) l.Attribute("name"), l => l, StringComparer.OrdinalIgnoreCase);
                        }

                        // New style - nested layout
                        defaultInfo.XmlNode = answerXml.Root.Element("ps");

                        // Old style - flat layout
                        if (defaultInfo.XmlNode == null)
                        {
                            // Nested ps comes first. Without it, a flat Groups node sets NewStyle
                            // to false; with neither, NewStyle stays true and XmlNode is null.
                            defaultInfo.XmlNode = answerXml.Root.Element("Groups");
                            defaultInfo.NewStyle = defaultInfo.XmlNode == null;
                        }
                    }
                }
            }

            // Defaults go through layout and regular pages in the same order as the Pages list, so
            // answers are applied in page order.
            if (LayoutFragment != null && LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                LayoutFragment.SetDefaults(defaultInfo);
            }

            SetDefaults(defaultInfo);

            if (LayoutFragment != null && !LayoutFragment.WizardModel.LayoutQuestionsFirst)
            {
                LayoutFragment.SetDefaults(defaultInfo);
            }
            //Do special processing for state transitions from the answer file
            WorkflowState currentState = Workflow.CurrentState;
            // Transition conditions of the current state get their parents only after all
            // questions hold their loaded values.
            if (currentState != null && currentState.Transitions != null)
            {
                foreach (StateTransition st in currentState.Transitions)
                {
                    st.Conditions.SetParents(this);
                }
            }

            // Workflow data is read after the answers; with no answer file this does nothing.
            LoadWorkflowNextSteps(answerXml);

            FinishPageConditions.SetParents(this);
            // Ends the load mode set above, so settings bypassed during a load apply again.
            AnswerFileLoadMode = false;
        }

        private void SetWorkflow()
        {
            // Only a model that has a workflow gets a starting state here.
            if (Workflow.WorkflowModel.HasWorkflow)
            {
                Workflow.SetCurrentState();
            }
        }

        public List<Question> Questions
        {
            get
            {
                // Builds a new list from every page's questions on each read, so callers that need
                // it in a loop, such as LoadAnswerFileHeader, keep it in a local.
                List<Question> questions = new List<Question>();
                foreach (Page page in Pages)
                {
                    questions.AddRange(page.GetAllChildQuestions());
                }
                return questions;
            }
        }
        
        [Obsolete("Use ProjectGroupGuid")]
        public int TemplateGroupID
        {
            get { return m_ProjectGroupId; }
            set { m_ProjectGroupId = value; }
        }

        /// <summary>
        /// Keeps the session's user ids and the copies in Variables the same; the setters of UserID
        /// and UserGuid are private, so this is the way to change them.
        /// </summary>
        public void SetUser(int userId, Guid userGuid)
        {
            UserID = userId;
            UserGuid = userGuid;
            Variables.UserId = userId;
            Variables.UserGuid = userGuid;
        }

        /// <summary>
        /// No field of its own: group id and guid live only in Variables.
        /// </summary>
        public int UserGroupID
        {
            set { Variables.UserGroupId = value; }
            get { return Variables.UserGroupId; }
        }

        public Guid UserGroupGuid
        {
            set { Variables.UserGroupGuid = value; }
            get { return Variables.UserGroupGuid; }
        }

        /// <summary>
        /// Shared list of errors and notices; AddMessage removes some duplicates, and
        /// ClearValidationMessages deletes entries named ValidationMessage.
        /// </summary>
        public List<Message> Messages { get; set; }
        /// <summary>
        /// Question guid to raw provided value. A header load replaces an existing key, and
        /// WizardToXml writes non-empty values that pages did not already supply.
        /// </summary>
        public Dictionary<Guid, string> ProvidedData { get; set; }

        /// <summary>
        /// Gets the download page title formatted.
        /// </summary>
        /// <value>The download page title formatted.</value>
        public string DownloadPageTitleFormatted
        {
            // The title is evaluated against the current answers on every read.
            get { return (AnswerExpressionBuilder.EvaluateValidReferences(WizardModel.DownloadPageTitle, this)); }
        }

        public string OnlineRedirectMessageFormatted
        {
            get
            {
                // Null when the model does not redirect home or the message is blank or
                // whitespace; otherwise the message is evaluated against the current answers.
                return !WizardModel.RedirectToHome || string.IsNullOrWhiteSpace(WizardModel.OnlineRedirectMessage)
                    ? null
                    : (AnswerExpressionBuilder.EvaluateValidReferences(WizardModel.OnlineRedirectMessage, this));
            }
        }

        public string OfflineRedirectMessageFormatted
        {
            get
            {
                // Same rule as OnlineRedirectMessageFormatted, using the offline message.
                return !WizardModel.RedirectToHome || string.IsNullOrWhiteSpace(WizardModel.OfflineRedirectMessage)
                    ? null
                : (AnswerExpressionBuilder.EvaluateValidReferences(WizardModel.OfflineRedirectMessage, this));
            }
        }

        public bool WaitForProjectSubmission { get { return WizardModel.WaitForProject; } }

        /// <summary>
        /// Gets or sets the index of the active page.
        /// </summary>
        /// <value>The index of the current page.</value>
        public int CurrentPageIndex
        {
            get { return m_CurrentPageIndex; }
            set
            {
                // The maximum only grows. Example: with a maximum of 3, setting 1 leaves it at 3
                // and setting 5 raises it to 5.
                if (value > MaximumVisitedPageIndex)
                    MaximumVisitedPageIndex = value;
                m_CurrentPageIndex = value;
            }
        }

        /// <summary>
        /// Gets or sets the system timezone.
        /// </summary>
        /// <value>The system timezone.</value>
        public TimeZoneInfo SystemTimezone
        {
            get 
            {
                // Reads after a null assignment fall back to the machine's local zone and keep it.
                if (m_SystemTimezone == null)
                    m_SystemTimezone = TimeZoneInfo.Local;

                return m_SystemTimezone; 
            }
            set { m_SystemTimezone = value; }
        }

        public TimeZoneInfo LocalTimezone
        {
            get
            {
                // Same fallback as SystemTimezone.
                if (m_LocalTimezone == null)
                    m_LocalTimezone = TimeZoneInfo.Local;

                return m_LocalTimezone;
            }
            set { m_LocalTimezone = value; }
        }
        #endregion
        #region Public Methods

        /// <summary>
        /// Every WizardToString overload ends in the five-argument version, which calls
        /// WizardToXml. Missing values are not saving in progress, no current page, no invisible
        /// items, defaults included and the Minimal format.
        /// </summary>
        public string WizardToString()
        {
            return WizardToString(false, Guid.Empty, false);
        }

        public string WizardToString(AnswerFileFormat format)
        {
            return WizardToString(false, Guid.Empty, false, true, format);
        }

        public string WizardToString(bool includeInvisibleItems)
        {
            return WizardToString(false, Guid.Empty, includeInvisibleItems);
        }

        public string WizardToString(bool saveInProgress, Guid currentPageGuid, bool includeInvisibleItems)
        {
            return WizardToString(saveInProgress, currentPageGuid, includeInvisibleItems, true, AnswerFileFormat.Minimal);
        }

        /// <summary>
        /// Wizards to string.
        /// </summary>
        /// <param name="saveInProgress">if set to <c>true</c> [save in progress].</param>
        /// <param name="currentPageGuid">The current page GUID.</param>
        /// <param name="includeInvisibleItems">if set to <c>true</c> [include invisible items].</param>
        /// <param name="includeDefaults">if set to <c>true</c> [include defaults].</param>
        /// <returns></returns>
        public string WizardToString(bool saveInProgress, Guid currentPageGuid, bool includeInvisibleItems,
            bool includeDefaults)
        {
            return WizardToString(saveInProgress, currentPageGuid, includeInvisibleItems, includeDefaults, AnswerFileFormat.Minimal);
        }

        public string WizardToString(bool saveInProgress, Guid currentPageGuid, bool includeInvisibleItems,
            bool includeDefaults, AnswerFileFormat format)
        {
            // DisableFormatting writes the XML without indentation or line breaks.
            return WizardToXml(saveInProgress, currentPageGuid, includeInvisibleItems, includeDefaults, format).ToString(SaveOptions.DisableFormatting);
        }

        public XDocument WizardToXml(AnswerFileFormat format)
        {
            return WizardToXml(false, Guid.Empty, false, true, format);
        }

        //writes out the entire wizard as an xml document
        public XDocument WizardToXml(bool saveInProgress, Guid currentPageGuid, bool includeInvisibleItems,
            bool includeDefaults, AnswerFileFormat format)
        {
            // Collects question values that pages report while they serialize; the session's
            // ProvidedData is added afterwards only for ids not already here, so page values win.
            Dictionary<Guid, string> provided = new Dictionary<Guid, string>();

            // Auto picks VisibleOnly when a workflow is bound to a task list state, otherwise Full
            // after a load from an answer file and Minimal for a fresh run.
            if (format == AnswerFileFormat.Auto)
            {
                //Pro wizard
                if (Workflow.WorkflowModel.HasWorkflow &&
                    Workflow.TaskListStateGuid != Guid.Empty)
                {
                    format = AnswerFileFormat.VisibleOnly;
                }
                else
                {
                    format = m_IsLoadedFromAnswerFile ? AnswerFileFormat.Full : AnswerFileFormat.Minimal;
                }
            }

            // Any exception is recorded as a Fatal message and an empty XDocument with no root is
            // returned, so callers get no partial file.
            try
            {
                XDocument xml = new XDocument();
                XElement answerFile = new XElement("AnswerFile");
                // Version 2 tells LoadAnswerFileHeader to parse stored values with the invariant
                // culture.
                answerFile.Add(new XAttribute("Version","2"));
                XElement headerInfo = new XElement("HeaderInfo");

                //Template Group Information
                XElement node = new XElement("TemplateInfo");
                node.Add(new XAttribute("TemplateGroupId", m_ProjectGroupId.ToString()));
                node.Add(new XAttribute("TemplateGroupGuid", ProjectGroupGuid.ToString()));
                node.Add(new XAttribute("MergeToSingleDoc", MergeToSingleDoc.ToString()));
                node.Add(new XAttribute("RunId", Variables.RunId.ToString()));
                // XAttribute writes a DateTime in XML round-trip form; LoadAnswerFileHeader reads
                // it back with Convert.ToDateTime and converts it to UTC.
                node.Add(new XAttribute("FirstLaunchTimeUtc", FirstLaunchTimeUtc));
                headerInfo.Add(node);

                //User Info
                node = new XElement("UserInfo");
                node.Add(new XAttribute("UserId", UserID.ToString()));
                node.Add(new XAttribute("UserGroupId", Variables.UserGroupId.ToString()));
                // A creator id of 0 is left out, so a load leaves Variables.CreatorId as it was.
                if (Variables.CreatorId != 0)
                    node.Add(new XAttribute("CreatorId", Variables.CreatorId.ToString()));
                headerInfo.Add(node);

                //This group of information only needs to be saved when saving in progress
                if (saveInProgress)
                {

                    //Current Group
                    node = new XElement("CurrentGroup");
                    node.Add(new XAttribute("CurrentGroupGuid", currentPageGuid.ToString()));
                    headerInfo.Add(node);

                    //User entered doc names
                    if (DocumentUserEnteredNames != null && DocumentUserEnteredNames.Count > 0)
                    {
                        node = new XElement("Files");
                        foreach (Guid docGuid in DocumentUserEnteredNames.Keys)
                        {
                            XElement docNode = new XElement("File");
                            docNode.Add(new XAttribute("DocumentGuid", docGuid.ToString()));
                            docNode.Add(new XAttribute("FileName", DocumentUserEnteredNames[docGuid]));
                            node.Add(docNode);
                        }
                        headerInfo.Add(node);
                    }
                }

                answerFile.Add(headerInfo);

                // Pages write into ps, and any labels they produce go into the shared AnswerLabels
                // list.
                node = new XElement("ps");
                XElement labelList = new XElement("AnswerLabels");

                // Pages are visited in layout order without flattening fragments; only the first
                // element of what each page returns is used, and a null result is skipped.
                foreach (Page page in ContentLayoutPages)
                {
                    XElement pageNode = page.SerializeData(format, saveInProgress, includeDefaults, xml, labelList,
                        provided)[0];
                    if (pageNode != null)
                    {
                        node.Add(pageNode);
                    }
                }

                // The session itself writes into the label list after all its pages.
                SerializeData(labelList);

                // Format is a flag set: with the LabelsOnly bit the page data is dropped; an empty
                // ps is left out in any format.
                if ((format & AnswerFileFormat.LabelsOnly) != AnswerFileFormat.LabelsOnly)
                {
                    if (node.HasElements)
                    {
                        answerFile.Add(node);
                    }
                }

                if (labelList.HasElements)
                {
                    answerFile.Add(labelList);
                }

                // Now handle provided data
                foreach (Guid id in ProvidedData.Keys)
                {
                    if (!string.IsNullOrEmpty(ProvidedData[id]) && !provided.ContainsKey(id))
                    {
                        provided.Add(id, ProvidedData[id]);
                    }
                }

                if (provided.Count > 0)
                {
                    node = new XElement("ProvidedData");

                    foreach (Guid id in provided.Keys)
                    {
                        XElement data = new XElement("Data");
                        data.Add(new XAttribute("Id", id.ToString()));
                        // Values are kept in CDATA so markup inside them survives as text.
                        data.Add(new XCData(provided[id]));
                        node.Add(data);
                    }

                    answerFile.Add(node);
                }


                // The workflow writes its part into the answer file before the file is attached to
                // the document.
                Workflow.SerializeData(answerFile);

                xml.Add(answerFile);
                return xml;
            }
            catch (Exception e)
            {
                AddMessage(new Message("Wizard to Answer File: " + e.Message, MessageLevel.Fatal));
                return new XDocument();
            }
        }


        /// <summary>
        /// Prepare multiple answer files for load by combining them into one File.
        /// </summary>
        /// <param name="answerStrings">List of answer file strings</param>
        /// <returns></returns>
        private XDocument PrepareAnswerFiles(IList<string> answerStrings)
        {
            // The first string is the base document and each later one is merged into it in list
            // order, so later files override earlier ones where they match. An empty list gives
            // null.
            if (answerStrings.Count > 0)
            {
                XDocument retVal = XDocument.Parse(answerStrings[0]);

                for (int i = 1; i < answerStrings.Count; i++)
                {
                    XDocument nextFile = XDocument.Parse(answerStrings[i]);
                    MergeAnswerFiles(retVal, nextFile);
                }

                return retVal;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Loads header data into session state and returns the ProvidedData entries whose Id is
        /// the empty guid. Other entries are stored in ProvidedData by question id.
        /// </summary>
        private List<XElement> LoadAnswerFileHeader(XDocument answerFile, out IFormatProvider formatProvider)
        {
            List<XElement> fragmentNodes = new List<XElement>();

            if (answerFile.Root.Element("ProvidedData") != null)
            {
                List<Question> questions = Questions;
                foreach (XElement node in answerFile.Root.Element("ProvidedData").Elements("Data"))
                {
                    // An entry with an empty guid id cannot be tied to a question here, so it is
                    // passed back to SetDefaults rather than stored.
                    Guid questionId = new Guid(node.Attribute("Id").Value);
                    if (questionId == Guid.Empty)
                    {
                        fragmentNodes.Add(node);
                    }
                    else
                    {
                        // Removing before adding makes the last entry for an id win instead of
                        // throwing on a duplicate key.
                        if (ProvidedData.ContainsKey(questionId))
                        {
                            ProvidedData.Remove(questionId);
                        }
                        ProvidedData.Add(questionId, node.Value);
                    }
                }
            }

            // Every "File" element under all "Files" elements is collected. A repeated
            // DocumentGuid makes Add throw, and a missing HeaderInfo yields no names.
            List<XElement> userEnteredDocNameNodes =
                answerFile.Root.Element("HeaderInfo")?.Elements("Files").SelectMany(files => files.Elements("File"), (files, file) => file).ToList() ?? new List<XElement>();
            if (userEnteredDocNameNodes.Count > 0)
            {
                DocumentUserEnteredNames = new Dictionary<Guid, string>();

                foreach (XElement node in userEnteredDocNameNodes)
                {
                    DocumentUserEnteredNames.Add(new Guid(node.Attribute("DocumentGuid").Value),
                                                 node.Attribute("FileName").Value);
                }
            }

            // A missing Version attribute or any value other than "2" selects the current culture.
            if (answerFile.Root.Attribute("Version")?.Value == "2")
            {
                formatProvider = CultureInfo.InvariantCulture;
            }
            else
            {
                formatProvider = CultureInfo.CurrentCulture;
            }

            XElement headerInfo = answerFile.Root.Element("HeaderInfo");
            if (headerInfo != null)
            {
                XElement templateInfo = headerInfo.Element("TemplateInfo");
                if (templateInfo != null)
                {
                    XAttribute value = templateInfo.Attribute("MergeToSingleDoc");
                    if (value != null)
                    {
                        MergeToSingleDoc = GeneralFunctions.ToBool(value.Value);
                    }

                    value = templateInfo.Attribute("RunId");
                    if (value != null)
                    {
                        Variables.RunId = new Guid(value.Value);
                    }

                    value = templateInfo.Attribute("FirstLaunchTimeUtc");
                    if (value != null)
                    {
                        // The stored round-trip time is parsed and converted to UTC, replacing the
                        // launch time set in Init.
                        FirstLaunchTimeUtc = Convert.ToDateTime(value.Value).ToUniversalTime();
                    }
                }

                XElement userInfo = headerInfo.Element("UserInfo");
                if (userInfo != null)
                {
                    XAttribute value = userInfo.Attribute("CreatorId");
                    if (value != null)
                    {
                        // Overrides the CreatorId already derived in CreateFromProjectGroup with
                        // the stored creator.
                        Variables.CreatorId = Convert.ToInt32(value.Value);
                    }
                }
            }


            return fragmentNodes;
        }

        /// <summary>
        /// Needs a non-null document; with no Workflow element the workflow keeps the state set
        /// during construction.
        /// </summary>
        private void LoadWorkflowNextSteps(XDocument answerFile)
        {
            if (answerFile != null)
            {
                XElement workflow = answerFile.Root.Element("Workflow");
                if (workflow != null)
                {
                    Workflow.DeserializeData(workflow, m_ForceWorkflowLoad);
                }
            }
        }

        /// <summary>
        /// Based on the current page, returns the page before the current index that is visible.
        /// If no page is visible before the current index, returns -1.
        /// </summary>
        /// <param name="currentPage">The current index.</param>
        /// <returns></returns>
        public int PreviousPage(int currentPage)
        {
            // Scans backwards from the page before the given one. Example: visibility [true,
            // false, true] and currentPage 2 gives 0; currentPage 0 gives -1.
            for (int i = currentPage - 1; i >= 0; i--)
            {
                if (Pages[i].IsVisible)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Based on the current page, returns the page after the current index that is visible.
        /// If no page is visible after the current index, returns -1.
        /// </summary>
        /// <param name="currentPage">The current index.</param>
        /// <returns></returns>
        public int NextPage(int currentPage)
        {
            // Scans forwards from the page after the given one. Example: visibility [true, false,
            // true] and currentPage 0 gives 2; currentPage -1 gives 0, the first visible page.
            for (int i = currentPage + 1; i < Pages.Count; i++)
            {
                if (Pages[i].IsVisible)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Run validation on all pages.
        /// </summary>
        public void Validate()
        {
            // Runs validation on every flattened page, hidden ones included.
            foreach (Page page in Pages)
            {
                page.Validate();
            }
        }

        public bool HasSevereError()
        {
            // Counts only messages at Error level; a Fatal message, such as the one WizardToXml
            // records, does not make this return true.
            return Messages.Any(err => err.Severity == MessageLevel.Error);
        }

        /// <summary>
        /// Passes null as the second argument of the two-argument overload.
        /// </summary>
        public Dictionary<Guid, string> DocumentDisplayNames(bool resolveReferences)
        {
            return DocumentDisplayNames(resolveReferences, null);
        }

        /// <summary>
        /// Returns the names of the documents whose name the user may change, keyed by DocumentGuid.
        /// </summary>
        public Dictionary<Guid, string> DocumentDisplayNamesChangeable()
        {
            // Names are taken unresolved and evaluated here only for documents that allow
            // renaming, pass their conditions, have no placeholders, and are either downloadable
            // or needed by an action.
            Dictionary<Guid, string> changeableNames = new Dictionary<Guid, string>();
            Dictionary<Guid, string> displayNames = DocumentDisplayNames(false);

            foreach (Guid docGuid in displayNames.Keys)
            {
                DocumentTemplate doc = FindDocumentByGuid(docGuid);
                if (doc.DocumentTemplateModel.AllowNameChange && doc.Conditions.CheckCondition(false) && !doc.DocumentTemplateModel.HasPlaceholders)
                {
                    // Example: DownloadableDocuments set to "ALL" accepts every document;
                    // otherwise the document's guid must appear in that text or an action must
                    // need it.
                    if (CollectionHasDocument(WizardModel.DownloadableDocuments, docGuid, null) ||
                        DeriveWhetherActionRequiresDocument(docGuid, WizardModel.Actions))
                    {
                        changeableNames.Add(docGuid, AnswerExpressionBuilder.EvaluateValidReferences(displayNames[docGuid], this));
                    }
                }
            }

            return changeableNames;
        }

        /// <summary>
        /// Null until an answer file header with File entries or a caller sets it; WizardToXml
        /// writes it only when saving in progress.
        /// </summary>
        public Dictionary<Guid, string> DocumentUserEnteredNames { get; set; }

        public DocumentTemplate FindDocumentByGuid(Guid docGuid)
        {
            // Returns null when no document of this session has the given guid.
            var doc = Documents.FirstOrDefault(d => d.DocumentTemplateModel.DocumentGuid == docGuid);
            if (doc != null)
                return doc;

            return doc;
        }

        private void ExtractContentData(XElement contentNode, ContentLibraryQuestion q)
        {
            switch (q.QuestionModel.DisplayType)
            {
                case QuestionDisplayType.TextBox:
                case QuestionDisplayType.Search:
                    if (!string.IsNullOrEmpty(contentNode.Value))
                        q.Value = contentNode.Value;
                    return;
                case QuestionDisplayType.UploadOrSearch:
                    if (q.UploadedFileName == null && q.ContentItemGuid == Guid.Empty)
                    {
                        Guid guid;
                        if (Guid.TryParse(contentNode.Value, out guid))
                        {
                            q.Value = contentNode.Value;
                            return;
                        }
                    }
                    else if (q.ContentItemGuid != Guid.Empty)
                    {
                        return;
                    }
                    break;
            }

            if (!string.IsNullOrEmpty(contentNode.Value))
            {
                if (((Design.ContentLibraryQuestion)q.QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
                {
                    q.ContentData = contentNode.Value;
                }
                else
                {
                    q.ContentData = System.Convert.FromBase64String(contentNode.Value);
                }
            }
        }

        /// <summary>
        /// ActionFailedMessage entries are always appended, so each failure is kept; any other
        /// message is skipped when List.Contains, using the Message type's equality, finds it
        /// already present.
        /// </summary>
        public void AddMessage(Message message)
        {
            if (message is ActionFailedMessage)
            {
                this.Messages.Add(message);
            }
            else if (!this.Messages.Contains(message))
            {
                this.Messages.Add(message);
            }
        }

        /// <summary>
        /// Changes domMain in place: a ps node is ensured so pages can be merged into it, labels
        /// are merged first, and pages only when the merged file has a ps.
        /// </summary>
        internal void MergeAnswerFiles(XDocument domMain, XDocument domMerge)
        {
            if (domMain.Root.Element("ps") == null)
            {
                domMain.Root.Add(new XElement("ps"));
            }

            XElement labelsNode = domMerge.Root.Element("AnswerLabels");
            if (labelsNode != null)
            {
                //Redone since XSLT can't handle CData
                MergeAnswerLabels(domMain, labelsNode);
            }

            if (domMerge.Root.Element("ps") != null)
            {
                MergeAnswerFilesPages(domMain.Root.Element("ps"), domMerge.Root.Element("ps"));
            }
        }

        /// <summary>
        /// Pages are matched by pid. A page missing from the main document is added at the end. For
        /// a match, repeat children merge into the main page and any other child merges into the
        /// main page's first child node.
        /// </summary>
        private void MergeAnswerFilesPages(XElement pagesNodeMain, XElement pagesNodeMerge)
        {
            foreach (XElement pageNodeMerge in pagesNodeMerge.Elements())
            {
                if (pageNodeMerge.Name.LocalName == "p")
                {
                    string pageId = pageNodeMerge.Attribute("pid").Value;
                    XElement pageNodeMain =
                        pagesNodeMain.Elements("p").Where(p => (string)p.Attribute("pid") == pageId).FirstOrDefault();

                    //Page doesn't exist in master
                    if (pageNodeMain == null)
                    {
                        //             <p>  (under master/ps)
                        pagesNodeMain.Add(pageNodeMerge);
                    }
                    else
                    {
                        Page page = Pages.FirstOrDefault(p => p.PageGuid == new Guid(pageId));

                        foreach (var node in pageNodeMerge.Elements())
                        {
                            //Repeatable Section
                            if (node.Name.LocalName == "repeat")
                            {
                                MergeAnswerFilesRepeat(pageNodeMain, node);
                            }

                                //Question Collection
                            else
                            {
                                MergeAnswerFilesQuestions((XElement) pageNodeMain.FirstNode, node);
                            }
                        }
                    }
                }
                else if (pageNodeMerge.Name.LocalName == "fragment")
                {
                    MergeAnswerFilesFragment(pagesNodeMain, pageNodeMerge);
                }
            }
        }

        /// <summary>
        /// Fragments are matched by fid first. If that attribute is missing or matches nothing, a
        /// fragment is matched by guid and its position among same-guid siblings: the second
        /// fragment with guid G in the merged file pairs with the second one with G in the main
        /// file.
        /// </summary>
        private void MergeAnswerFilesFragment(XElement pagesNodeMain, XElement fragmentNodeMerge)
        {
            XElement fragmentNodeMain = null;

            XAttribute fragmentIdNode = fragmentNodeMerge.Attribute("fid");
            if (fragmentIdNode != null)
            {
                fragmentNodeMain =
                pagesNodeMain.Elements("fragment").Where(frag => (string)frag.Attribute("fid") == fragmentIdNode.Value).
                    FirstOrDefault();
            }

            if (fragmentNodeMain == null)
            {
                string projectGuid = fragmentNodeMerge.Attribute("guid").Value;
                int indexOfSameFragment =
                    ((XElement) fragmentNodeMerge.Parent).Elements("fragment").Where(
                        frag => (string) frag.Attribute("guid") == projectGuid).ToList().IndexOf(fragmentNodeMerge);
                fragmentNodeMain =
                    pagesNodeMain.Elements("fragment").Where(frag => (string) frag.Attribute("guid") == projectGuid).
                        Skip(indexOfSameFragment).FirstOrDefault();
            }

            // An unmatched fragment is added whole; a matched one gets a ps if needed and its
            // pages are merged recursively.
            if (fragmentNodeMain == null)
            {
                //             <fragment>  (under master/ps)
                pagesNodeMain.Add(fragmentNodeMerge);
            }
            else
            {
                if (fragmentNodeMain.Element("ps") == null)
                {
                    fragmentNodeMain.Add(new XElement("ps"));
                }
                if (fragmentNodeMerge.Element("ps") != null)
                {
                    MergeAnswerFilesPages(fragmentNodeMain.Element("ps"), fragmentNodeMerge.Element("ps"));
                }
            }
        }

        /// <summary>
        /// Repeats are matched by fid when the merged repeat has one, otherwise by guid. An
        /// unmatched repeat is added whole.
        /// </summary>
        private void MergeAnswerFilesRepeat(XElement pageNodeMain, XElement repeatNodeMerge)
        {
            XElement repeatNodeMain;
            XAttribute fragmentIdNode = repeatNodeMerge.Attribute("fid");

            if (fragmentIdNode != null)
            {
                repeatNodeMain = pageNodeMain.Elements("repeat").FirstOrDefault(x => (string)x.Attribute("fid") == fragmentIdNode.Value);
            }
            else
            {
                string objectId = repeatNodeMerge.Attribute("guid").Value;
                repeatNodeMain = pageNodeMain.Elements("repeat").FirstOrDefault(x => (string)x.Attribute("guid") == objectId);
            }

            if (repeatNodeMain == null)
            {
                //  <repeat> doesn't exist under master/ps/p[pid], merge directly
                pageNodeMain.Add(repeatNodeMerge);
            }
            else
            {
                int questionCollectionCount = 0;
                bool isGuidBased = true;

                // Rows are guid based unless some existing qs row in the main repeat has no guid,
                // in which case rows are matched by their i index.
                if (repeatNodeMain.Elements().Count() > 0)
                {
                    if (repeatNodeMain.Elements("qs").Count(qs => qs.Attribute("guid") == null) > 0)
                    {
                        isGuidBased = false;
                    }
                }

                // With guid-based rows the merged file is the full list: main rows whose guid does
                // not appear in the merged file are removed, going from the end so the removals do
                // not shift earlier indexes.
                if (isGuidBased)
                {
                    //If answer file is question guid based figure out which ones have been removed.
                    List<XElement> existingRepeats = repeatNodeMain.Elements().ToList();
                    for (int i = existingRepeats.Count() - 1; i >= 0; i--)
                    {
                        if (repeatNodeMerge.Elements("qs").FirstOrDefault(qs => qs.Attribute("guid").Value == existingRepeats[i].Attribute("guid").Value) == null)
                            existingRepeats[i].Remove();
                    }
                }

                foreach (XElement questionCollectionMerge in repeatNodeMerge.Elements())
                {

                    XElement questionCollectionMain;

                    if (isGuidBased)
                    {
                        //             <qs> already exists under master/ps/p/repeat[i], merge to Master scheme
                        questionCollectionMain =
                            repeatNodeMain.Elements("qs").Where(
                            q => (string)q.Attribute("guid") == questionCollectionMerge.Attribute("guid").Value).FirstOrDefault();
                    }
                    else
                    {
                        //             <qs> already exists under master/ps/p/repeat[i], merge to Master scheme
                        questionCollectionMain =
                            repeatNodeMain.Elements("qs").Where(
                            q => (string)q.Attribute("i") ==
                                 questionCollectionMerge.Attribute("i").Value).FirstOrDefault();
                    }

                    // A new row is added as it is; in index mode its guid is removed so the main
                    // repeat stays index based.
                    if (questionCollectionMain == null)
                    {
                        //             question repeat (<qs>) doesn't exist under master/ps/p/repeat, merge directly
                        if (!isGuidBased && questionCollectionMerge.Attribute("guid") != null)
                        {
                            questionCollectionMerge.Attribute("guid").Remove();
                        }
                        repeatNodeMain.Add(questionCollectionMerge);
                    }
                    else
                    {
                        // A matched row takes the merged row's index before its questions are
                        // merged.
                        questionCollectionMain.Attribute("i").Value = questionCollectionMerge.Attribute("i").Value;
                        MergeAnswerFilesQuestions(questionCollectionMain, questionCollectionMerge);
                    }

                    // Tracks the highest row index seen in the merged file, used for the count in
                    // index mode.
                    if (Convert.ToInt32(questionCollectionMerge.Attribute("i").Value) > questionCollectionCount)
                    {
                        questionCollectionCount = Convert.ToInt32(questionCollectionMerge.Attribute("i").Value);
                    }
                }

                // Guid mode copies the merged count. Index mode only raises it: merged rows with i
                // 0 and 2 give a maximum of 2, so a main count below 3 becomes 3.
                if (isGuidBased)
                {
                    repeatNodeMain.Attribute("c").Value = repeatNodeMerge.Attribute("c").Value;
                }
                else
                {
                    if (Convert.ToInt32(repeatNodeMain.Attribute("c").Value) < questionCollectionCount + 1)
                    {
                        repeatNodeMain.Attribute("c").Value = (questionCollectionCount + 1).ToString();
                    }
                }
            }
        }

        /// <summary>
        /// Questions are matched by qid; nested repeats and fragments go to their own merge
        /// methods, and an unmatched question is added.
        /// </summary>
        private void MergeAnswerFilesQuestions(XElement questionCollectionMain, XElement questionCollectionMerge)
        {
            foreach (XElement questionNodeMerge in questionCollectionMerge.Elements())
            {
                if (questionNodeMerge.Name == "repeat")
                {
                    MergeAnswerFilesRepeat(questionCollectionMain, questionNodeMerge);
                }
                else if (questionNodeMerge.Name == "fragment")
                {
                    MergeAnswerFilesFragment(questionCollectionMain, questionNodeMerge);
                }
                else
                {
                    string questionId = questionNodeMerge.Attribute("qid").Value;
                    XElement questionNodeMain = questionCollectionMain.Elements("q")
                        .Where(q => (string)q.Attribute("qid") == questionId).FirstOrDefault();

                    if (questionNodeMain == null)
                    {
                        //               <q>  (under master/ps/p[pid]/repeat[i]/qs)
                        //               master/ps/p/repeat[i], merge directly
                        questionCollectionMain.Add(questionNodeMerge);
                    }
                    else
                    {
                        // With ed equal to "False" the main question stays and only the merged
                        // comments are folded into it. Otherwise the main comments are first
                        // folded into the merged question, which then takes the main node's place;
                        // adding it before removing the main node keeps its position.
                        XAttribute encrypted = questionNodeMerge.Attribute("ed");
                        if (encrypted != null && encrypted.Value == "False")
                        {
                            MergeAnswerFilesComments(questionNodeMain, questionNodeMerge);
                        }
                        else
                        {
                            MergeAnswerFilesComments(questionNodeMerge, questionNodeMain);
                            questionNodeMain.AddAfterSelf(questionNodeMerge);
                            questionNodeMain.Remove();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Comments are matched by cid, and the one with the later tm timestamp is kept. With
        /// EnableCommentsPurge, keep flags are reconciled first, so they are updated even when the
        /// main comment wins.
        /// </summary>
        private void MergeAnswerFilesComments(XElement questionNodeMaster, XElement questionNodeMerge)
        {
            //scan for comments in master and merge node. 
            foreach (XElement commentNodeMerge in questionNodeMerge.Elements("ct"))
            {
                Guid commentId = new Guid(commentNodeMerge.Attribute("cid").Value);
                XElement commentNodeMaster =
                    questionNodeMaster.Elements("ct").Where(
                        c => new Guid(c.Attribute("cid").Value) == commentId).FirstOrDefault();

                if (commentNodeMaster == null)
                {
                    questionNodeMaster.Add(commentNodeMerge);
                }
                else
                {
                    if (EnableCommentsPurge)
                    {
                        MergeAnswerFilesCommentsKeepFlags(commentNodeMaster, commentNodeMerge);
                    }

                    //master comment is older than merge, update master
                    if (long.Parse(commentNodeMaster.Attribute("tm").Value)
                        < long.Parse(commentNodeMerge.Attribute("tm").Value))
                    {
                        commentNodeMaster.Remove();
                        questionNodeMaster.Add(commentNodeMerge);
                    }
                }
            }

            //scan for comment votes in master and merge node. 
            foreach (XElement commentNodeMerge in questionNodeMerge.Elements("cv"))
            {
                // Votes carry their timestamp as element text. Example: main vote at 50 and merged
                // vote at 40 keep the main vote; a merged vote at 60 removes the main one and is
                // added.
                Guid commentId = new Guid(commentNodeMerge.Attribute("vid").Value);
                long commentTimestamp = long.Parse(commentNodeMerge.Value);
                bool dropNew = true;

                foreach (XElement commentNodeMaster in questionNodeMaster.Elements("cv"))
                {
                    if (new Guid(commentNodeMaster.Attribute("vid").Value) == commentId)
                    {
                        //master comment is older than merge, update master
                        long commentMasterTimestamp = long.Parse(commentNodeMaster.Value);

                        if (commentTimestamp < commentMasterTimestamp)
                        {
                            dropNew = false;
                        }
                        else
                        {
                            commentNodeMaster.Remove();
                        }
                    }
                }

                if (dropNew)
                {
                    questionNodeMaster.Add(commentNodeMerge);
                }
            }
        }

        /// <summary>
        /// The comment with the larger kfd time gives its keep flag to the other; with equal times
        /// the main comment's flag is copied. When only one side has kfd, that side's flag is
        /// copied to the other.
        /// </summary>
        private static void MergeAnswerFilesCommentsKeepFlags(XElement commentNodeMaster, XElement commentNodeMerge)
        {
            if (commentNodeMaster.Attribute("kfd") != null && commentNodeMerge.Attribute("kfd") != null)
            {
                if (long.Parse(commentNodeMaster.Attribute("kfd").Value)
                    < long.Parse(commentNodeMerge.Attribute("kfd").Value))
                {
                    UpdateKeepFlag(commentNodeMaster, commentNodeMerge);
                }
                else
                {
                    UpdateKeepFlag(commentNodeMerge, commentNodeMaster);
                }
            }
            else if (commentNodeMaster.Attribute("kfd") != null)
            {
                UpdateKeepFlag(commentNodeMerge, commentNodeMaster);
            }
            else if (commentNodeMerge.Attribute("kfd") != null)
            {
                UpdateKeepFlag(commentNodeMaster, commentNodeMerge);
            }
        }

        /// <summary>
        /// The first argument receives the second's kfd and k; a missing k on the source removes k
        /// from the target, because SetAttributeValue with null deletes the attribute.
        /// </summary>
        private static void UpdateKeepFlag(XElement masterNode, XElement mergeNode)
        {
            masterNode.SetAttributeValue("kfd", mergeNode.Attribute("kfd").Value);
            masterNode.SetAttributeValue("k",
                mergeNode.Attribute("k") == null ? 
                null :
                mergeNode.Attribute("k").Value);
        }

        /// <summary>
        /// Labels are matched by exact, case-sensitive name. A matching label is replaced in place
        /// by the merged one, and a new name is appended; without an AnswerLabels element in the
        /// main document the merged one is added whole.
        /// </summary>
        private void MergeAnswerLabels(XDocument domMain, XElement labelsNode)
        {
            XElement labelsMainNode = domMain.Root.Element("AnswerLabels");
            if (labelsMainNode == null)
            {
                //             answer label collection doesn't exist under master, merge directly
                domMain.Root.Add(labelsNode);
            }
            else
            {
                foreach (XElement labelNodeMerge in labelsNode.Elements())
                {
                    string labelName = labelNodeMerge.Attribute("name").Value;
                    XElement labelNodeMain = labelsMainNode.Elements().Where(q => (string)q.Attribute("name") == labelName).FirstOrDefault();

                    if (labelNodeMain == null)
                    {
                        //               <label>  (under Master/AnswerLabels)
                        labelsMainNode.Add(labelNodeMerge);
                    }
                    else
                    {
                        //Master/AnswerLabels/Label, merge there
                        labelNodeMain.AddAfterSelf(labelNodeMerge);
                        labelNodeMain.Remove();
                    }
                }
            }
        }

        /// <summary>
        /// Finds an action based on its guid.  Used to insert pass by reference in the hopes of avoiding a deep cloning.
        /// </summary>
        /// <param name="actionGuid">The unique action guid.</param>
        /// <returns></returns>
        internal Action FindAction(Guid actionGuid)
        {
            // The empty guid never matches. The search goes through the session's actions, then
            // the transition actions of every workflow state, then the actions of run-action
            // button questions, and returns the first match. Any exception while searching gives
            // null.
            if (actionGuid == Guid.Empty)
            {
                return null;
            }

            try
            {
                foreach (Action action in Actions)
                {
                    if (action.ID == actionGuid)
                    {
                        return action;
                    }
                }

                if (Workflow != null && Workflow.WorkflowModel.HasWorkflow)
                {
                    foreach (WorkflowState state in Workflow.States)
                    {
                        foreach (StateTransition transition in state.Transitions)
                        {
                            foreach (Action action in transition.Actions)
                            {
                                if (action.ID == actionGuid)
                                {
                                    return action;
                                }
                            }
                        }
                    }
                }
                foreach (Question question in Questions)
                {
                    RunActionButtonQuestion raq = question as RunActionButtonQuestion;
                    if (raq != null)
                    {
                        foreach (Action action in raq.Actions)
                        {
                            if (action.ID == actionGuid)
                            {
                                return action;
                            }
                        }
                    }
                }
            }
            catch
            {
                return null;
            }
            return null;
        }


        /// <summary>
        /// Clears all messages with the <i>Name</i> set to ValidationMessage.  These messages are produced during
        /// answer file checks.  This method is used to clean these up prior to start of generation.
        /// </summary>
        public void ClearValidationMessages()
        {
            // Going from the end keeps RemoveAt from skipping the entry after each removed one.
            // Clearing LastValidationMessage through its setter raises PropertyChanged.
            LastValidationMessage = "";
            for (int i = Messages.Count - 1; i >= 0; i--)
            {
                if (Messages[i].Name == "ValidationMessage")
                {
                    Messages.RemoveAt(i);
                }
            }
        }

        public void ClearValidationMessageNoEvent()
        {
            // Writes the field directly so no PropertyChanged event is raised.
            m_LastValidationMessage = "";
        }

        public object GetWorkflowQuestionReferenceValue(Guid questionGuid, Guid answerGuid, RepeatRow referenceRow = null)
        {
            // Null when no question with that guid is found for the given repeat row.
            Question q = FindQuestion(questionGuid, referenceRow);
            if (q != null)
                return q.WorkflowReferenceValue(answerGuid);
            else
                return null;
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// Raised only when a handler is subscribed, with the property name as given.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            if (m_PropertyChanged != null)
                m_PropertyChanged(this, new PropertyChangedEventArgs(name));
        }
        #endregion
        
        #region Internal Methods
        internal void OnPageVisibleChanged()
        {
            if (m_PageVisibleChanged != null)
                m_PageVisibleChanged(this, new EventArgs());
        }
        #endregion

        public void OnConnectionChanged()
        {
            if (m_ConnectionChanged != null)
                m_ConnectionChanged(this, new EventArgs());
        }

        /// <summary>
        /// Yields the top-level pages in the same layout order as CopyPages, without flattening
        /// fragment pages. The order is worked out again on each enumeration.
        /// </summary>
        public IEnumerable<Page> ContentLayoutPages
        {
            get
            {
                if (LayoutFragment != null && LayoutFragment.WizardModel.LayoutQuestionsFirst)
                {
                    foreach (var page in LayoutFragment.Children)
                        yield return page;
                }

                foreach (var page in this.Children)
                    yield return page;

                if (LayoutFragment != null && !LayoutFragment.WizardModel.LayoutQuestionsFirst)
                {
                    foreach (var page in LayoutFragment.Children)
                        yield return page;
                }
            }
        }

        /// <summary>
        /// An equal pending pair is not queued twice, and the queue is drained at once. When this
        /// is called from inside a running callback, the nested trigger returns at once and the
        /// outer loop runs the new item after the current one.
        /// </summary>
        internal void AddToEventQueue(Action<object> newEvent, object parameter = null)
        {
            var newPair = new KeyValuePair<Action<object>, object>(newEvent, parameter);
            if (!m_WaitingEvents.Contains(newPair))
            {
                m_WaitingEvents.Enqueue(newPair);
            }

            TriggerEventQueue();
        }

        internal void TriggerEventQueue()
        {
            if (!m_QueueRunning)
            {
                m_QueueRunning = true;

                // Items queued while draining run in the same loop, a failing callback is skipped,
                // and the flag is cleared only when the queue is empty.
                while (m_WaitingEvents.Count > 0)
                {
                    try
                    {
                        var nextEvent = m_WaitingEvents.Dequeue();

                        nextEvent.Key.Invoke(nextEvent.Value);
                    }
                    catch
                    {
                        //Don't let failed validation break everything
                    }
                }

                m_QueueRunning = false;
            }
        }
        /// <summary>
        /// Needs a workflow. The candidate is the explicitly selected next state, else the only
        /// available one, else the first when all available states share a parallel section. It
        /// passes when it leaves the current parallel section, or when the next state is not the
        /// finish and the transition's finish page is not visible.
        /// </summary>
        public bool CanAutoTransitionToNextState(StateTransition nextStateTransition)
        {
            if (Workflow.WorkflowModel.HasWorkflow)
            {
                if (Workflow.NextSelectedState != null &&
                    (Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid != Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid ||
                    !Workflow.IsNextStateFinish() && !nextStateTransition.StateTransitionModel.FinishPageVisible()) ||
                    Workflow.AvailableNextStates.Count == 1 &&
                    (Workflow.AvailableNextStates[0].WorkflowStateModel.ParallelSectionGuid != Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid ||
                    !Workflow.IsNextStateFinish() && !nextStateTransition.StateTransitionModel.FinishPageVisible()) ||
                    Workflow.AllAvailableStatesSameParallel() &&
                    (Workflow.AvailableNextStates[0].WorkflowStateModel.ParallelSectionGuid != Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid ||
                    !Workflow.IsNextStateFinish() && !nextStateTransition.StateTransitionModel.FinishPageVisible()))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Works by text search. Empty gives false and "ALL" gives true. With a fragment list the
        /// text must contain the pair written as the document guid, a colon and the fragment list;
        /// otherwise any occurrence of the guid's standard string form counts.
        /// </summary>
        public bool CollectionHasDocument(string documentCollection, Guid documentGuid, string fragmentList)
        {
            if (string.IsNullOrEmpty(documentCollection))
                return false;

            if (documentCollection == "ALL")
                return true;

            if (!string.IsNullOrEmpty(fragmentList))
                return documentCollection.Contains(
                    string.Format("{0}:{1}", documentGuid, fragmentList));
            else if (documentCollection.Contains(documentGuid.ToString()))
                return true;

            return false;
        }

        /// <summary>
        /// Any action whose stage is not Submit needs the document when it has no custom document
        /// list, which counts as needing every document, or when its list names this document guid.
        /// </summary>
        private bool DeriveWhetherActionRequiresDocument(
            Guid documentGuid, 
            List<Design.Action> Actions)
        {
            if (Actions != null)
            {
                foreach (var action in Actions)
                {
                    if (action.SubmissionStage != SubmissionStage.Submit)
                    {
                        if (!action.HasCustomDocuments)
                        {
                            return true;
                        }

                        if (action.CustomDocuments.Count > 0)
                        {
                            foreach (var customDoc in action.CustomDocuments)
                            {
                                if (customDoc.DocumentGuid == documentGuid)
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Builds a small answer file holding only labels: each property set by the transition to
        /// nextState, when found in the model by id, becomes a label named after the model
        /// property. The value is evaluated against this session and the transition, and a null
        /// result is stored as an empty string. Null is returned without a workflow, without a
        /// matching transition, or when the transition sets no properties.
        /// </summary>
        public XDocument WizardToTransitionXml(WorkflowState nextState)
        {
            if (WizardSession.Workflow.WorkflowModel.HasWorkflow && nextState != null)
            {
                StateTransition st = WizardSession.Workflow.CurrentState.Transitions.Find(
                    delegate(StateTransition s)
                    {
                        return s.StateId == nextState.Id;
                    });

                if (st != null && st.StateTransitionModel.Properties.Count > 0)
                {
                    XElement node;
                    XElement answerFile = new XElement("AnswerFile");
                    XElement headerInfo = new XElement("HeaderInfo");
                    XDocument xml = new XDocument();

                    answerFile.Add(headerInfo);
                    xml.Add(answerFile);
                    XElement labelList = new XElement("AnswerLabels");
                    AnswerExpressionBuilder builder = new AnswerExpressionBuilder();
                    foreach (AlterProperty prop in st.StateTransitionModel.Properties)
                    {
                        Design.ProjectProperty inputProp =
                            WizardModel.Properties.FirstOrDefault(model => model.Id == prop.Id);

                        if (inputProp != null)
                        {
                            SetXmlLabelValue(inputProp.Name, builder.Evaluate(
                                        prop.Value,
                                        this,
                                        (Answer)null,
                                        true,
                                        null,
                                        false,
                                        "",
                                        st,
                                        null)?.ToString() ?? "", labelList);
                        }
                    }
                    xml.Root.Add(labelList);

                    return xml;
                }
            }

            return null;
        }
    }
}
