/*
 * Holds the fixed names shared across the program: data source kinds, cookie and claim names,
 * well-known object identifiers, results column names, template (XTF) and answer file tokens, and
 * user profile keys. Nearly every member is const, and C# copies a const's value into each
 * assembly that reads it when that assembly is compiled, so changing a value here means rebuilding
 * those assemblies too, or they keep the old text. The four static fields get their values during
 * type initialisation, and the two Guid lists parse string constants declared above them. Values
 * often differ from their constant names, so use the constant rather than retyping a name.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.Common
{
    /// <summary>
    /// Has only const and static members, which C# does not let code reach through an instance, so
    /// every member is read as ConstantValues.NAME.
    /// </summary>
    public class ConstantValues
    {
        /// <summary>
        /// These are matched as exact text: the three tag values are lowercase while RETURNVALUE is
        /// Pascal case, so an ordinal comparison needs these forms and not a recased name.
        /// </summary>
        public const string FINISHPAGETAG = "finish";
        public const string INPUTSNODETAG = "inputs";
        public const string OUTPUTSNODETAG = "outputs";
        public const string RETURNVALUE = "ReturnValue";

        /// <summary>
        /// The square brackets belong to the value, as with NEW_LINE, REPEATED_SECTION and
        /// REPEATED_PAGE, so an equality test against ErrorPage without them fails.
        /// </summary>
        public const string ERRORPAGE = "[ErrorPage]";

        /// <summary>
        /// Kept as text; compare it through System.Version rather than as a string, since ordinal
        /// order puts "2.10.0" before "2.5.0" because "1" sorts before "5".
        /// </summary>
        public const string XTFFILE_VERSION = "2.5.0";

        /// <summary>
        /// Every name from here to TALRARIX_USER_DOCUMENTS except TALRARIX_ANALYTICS_PROJECTPAGELOG
        /// has a GUID counterpart further down, e.g. TALRARIX_SYSTEM_USER with
        /// TALRARIX_SYSTEM_USERGUID; TALRARIX_ANALYTICS_RESULTS pairs with a Guid field rather than
        /// a string. Values don't always echo the constant name: TALRARIX_FORM_TASKSHISTORY holds
        /// "TalrarixWorkflow", and the TALRARIX_USER_ and TALRARIX_SYSTEM_INPROGRESSTASKS values
        /// drop the Talrarix prefix.
        /// </summary>
        public const string TALRARIX_SYSTEM_USER = "TalrarixUser";
        public const string TALRARIX_SYSTEM_GROUP = "TalrarixGroup";
        public const string TALRARIX_SYSTEM_PROJECT = "TalrarixProject";
        public const string TALRARIX_FORM_TASKSHISTORY = "TalrarixWorkflow";
        public const string TALRARIX_ANALYTICS_RESULTS = "TalrarixResults";
        public const string TALRARIX_ANALYTICS_PROJECTPAGELOG = "TalrarixProjectPageLog";
        public const string TALRARIX_ANALYTICS_DEVICELOG = "TalrarixDeviceLog";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOG = "TalrarixInteractionLog";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOG_DROPOFF = "TalrarixInteractionLogDropOff";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOG_SAVE = "TalrarixInteractionLogSave";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOG_PAGE = "TalrarixInteractionLogPage";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOG_INTERACTIONTIME = "TalrarixInteractionLogInteractionTime";
        public const string TALRARIX_USER_ASSIGNEDTASKS = "UserAssignedTasks";
        public const string TALRARIX_USER_GROUPTASKS = "UserGroupTasks";
        public const string TALRARIX_USER_ASSIGNEDANDGROUPTASKS = "UserAssignedAndGroupTasks";
        public const string TALRARIX_SYSTEM_INPROGRESSTASKS = "SystemInProgressTasks";
        public const string TALRARIX_USER_AVAILABLEFORMS = "UserAvailableForms";
        public const string TALRARIX_USER_FORMACTIVITY = "UserFormActivity";
        public const string TALRARIX_USER_ANSWERFILES = "UserAnswerFiles";
        public const string TALRARIX_USER_DOCUMENTS = "UserDocuments";
        /// <summary>
        /// Data source kind names compared as exact text. Some values carry spaces ("RSS Feed",
        /// "Web Service", and SQLSERVER's "SQL Server" further down), and FUNCTION holds
        /// "DataSourceFunction", so a spelling taken from a constant's name won't match.
        /// </summary>
        public const string STORED_PROCEDURE = "StoredProcedure";
        public const string TABLE_VIEW = "TableView";
        public const string FUNCTION = "DataSourceFunction";
        public const string FILE = "File";
        public const string METHOD = "Method";
        public const string HIERARCHICAL_METHOD = "HierarchicalMethod";
        public const string HIERARCHICAL_XPATH = "HierarchicalXPath";
        public const string XPATH = "XPath";
        public const string OLEDB = "OLEDB";
        public const string ODBC = "ODBC";
        public const string RSSFEED = "RSS Feed";
        public const string WEB_SERVICE = "Web Service";
        public const string XML = "XML";
        public const string CSV = "CSV";
        public const string TALRARIX_SERVICE = "Talrarix";

        /// <summary>
        /// Cookie names. BU_QUERY_STRING is a query-string key, and its value "buIdentifier"
        /// differs from BU_IDENTIFIER_COOKIE's "IxBUIdentifier", so one can't be used to read the
        /// other.
        /// </summary>
        public const string TEMPIDCOOKIE = "TempId";
        public const string TEMPTOKENCOOKIE = "TempToken";
        public const string THEMECOOKIE = "MyTheme";
        public const string CULTURECOOKIE = "Culture";
        public const string LANGUAGECOOKIE = "Language";
        public const string TIMEZONECOOKIE = "Timezone";
        public const string BU_IDENTIFIER_COOKIE = "IxBUIdentifier";
        public const string BU_QUERY_STRING = "buIdentifier";

        public const string TwoFactorRememberBrowserCookie = "TwoFactorRememberBrowser";

        public const string TALRARIX_USERS = "Talrarix Users";
        public const string MOBILE_APP_USERS = "Mobile App Users";

        public const string JSON = "JSON";
        public const string REST = "REST";

        public const string SQLSERVER = "SQL Server";

        public const string GUID_EMPTY = "00000000-0000-0000-0000-000000000000";
        public const string NONEVALUE = "None";
        public const int AUDIO_SAMPLE_RATE = 44100;
        public const string PRODUCT_NAME = "Cybevex Talrarix";
        public const string TRANSACTION_LOG = "Transaction Log";

        /// <summary>
        /// Claim type names, where the value is the claim type itself: ISTEMPUSER_CLAIM is
        /// "IsTemporaryUser" rather than "IsTempUser", and IDPNAMEID_CLAIM and
        /// IDPNAMEIDFORMAT_CLAIM are short lowercase strings.
        /// </summary>
        public const string TIMESTAMP_CLAIM = "Timestamp";
        public const string NOLOGOUT_CLAIM = "NoLogout";
        public const string BUSINESSUNIT_CLAIM = "BusinessUnit";
        public const string ISADMIN_CLAIM = "IsAdmin";
        public const string ISGUEST_CLAIM = "IsGuest";
        public const string HASROLE_CLAIM = "HasRole";
        /// <summary>
        /// This has the same value as TALRARIX_SERVICE. The two constants can change independently
        /// even though they currently match.
        /// </summary>
        public const string ISSUER_CLAIM = "Talrarix";
        public const string ISTEMPUSER_CLAIM = "IsTemporaryUser";
        /// <summary>
        /// Unlike its neighbours it has no _CLAIM suffix, so searching the claim names by that
        /// suffix skips it.
        /// </summary>
        public const string CURRENT_ANSWERFILE_ID = "CurrentAnswerFileID";
        public const string USERID_CLAIM = "UserId";
        public const string ACCESSTOKEN_CLAIM = "AccessToken";
        public const string SESSIONINDEX_CLAIM = "SessionIndex";
        public const string IDPNAMEID_CLAIM = "idpnid";
        public const string IDPNAMEIDFORMAT_CLAIM = "idpnidf";

        /// <summary>
        /// Two independent defaults for the same width in different units; 35 percent equals 150
        /// pixels only in a container about 429 pixels wide (150 / 0.35), and changing one leaves
        /// the other as is.
        /// </summary>
        public const int DEFAULTLEFTQUESTIONWIDTH_PIXELS = 150;
        public const int DEFAULTLEFTQUESTIONWIDTH_PERCENT = 35;

        /// <summary>
        /// An int limit of 100; nothing in this class truncates or checks a value against it.
        /// </summary>
        public const int ANALYTICS_CONTROL_ID_DB_LENGTH = 100;

        public const string CYBEVEX_LIBRARY_PROVIDER = "Cybevex";
        /// <summary>
        /// Key names in Pascal case without brackets, unlike the bracketed row tokens that follow.
        /// </summary>
        public const string PROJECTLINK = "ProjectLink";
        public const string COMMENTS = "Comments";
        public const string PROJECTNAME = "ProjectName";
        public const string STATENAME = "StateName";
        public const string ASSIGNEEFULLNAME = "AssigneeFullName";

        public const string WORKFLOW_ID = "WorkflowId";

        /// <summary>
        /// Each row token comes as a plain form and a bracketed one, the second being the first
        /// wrapped in [ and ]; editing one of a pair without the other breaks that link, e.g.
        /// rowcount must stay the inner text of [rowcount].
        /// </summary>
        public const string ROW_COUNT = "rowcount";
        public const string ROW_COUNT_WITH_BRACKETS = "[rowcount]";

        public const string ROW_NUMBER = "rownumber";
        public const string ROW_NUMBER_WITH_BRACKETS = "[rownumber]";

        public const string ROW_ID = "rowid";
        public const string ROW_ID_WITH_BRACKETS = "[rowid]";

        public const string PRODUCE_URL = "ProduceUrl";
        public const string PROJECT_URL = "ProjectUrl";
        public const string LINK_TEXT = "LinkText";
        public const string LINK_URL = "LinkUrl";
        public const string FILENAME = "FileName";

        /// <summary>
        /// FRAGMENT and XTF_FRAGMENT both hold "Fragment", while ANSWERFILE_FRAGMENT holds
        /// lowercase "fragment"; they are separate constants, so a change to one doesn't reach the
        /// others.
        /// </summary>
        public const string INPUT = "Input";
        public const string FRAGMENT = "Fragment";

        /// <summary>
        /// Same text as PRODUCT_NAME but held in its own constant; editing one leaves the other
        /// unchanged.
        /// </summary>
        public const string SYSTEMNAMETEXT = "Cybevex Talrarix";

        public const string PREVIOUS = "Previous";

        public const string PROTECT = "Protect";
        public const string ACCESSCODE = "AccessCode";
        /// <summary>
        /// The value is upper snake case, "ERROR_BAD_ACCESS_CODE", with more underscores than the
        /// constant name, unlike the Pascal-case PROTECT and ACCESSCODE above.
        /// </summary>
        public const string ERROR_BADACCESSCODE = "ERROR_BAD_ACCESS_CODE";

        /// <summary>
        /// A literal bracketed marker, not a newline character or Environment.NewLine; turning it
        /// into a real line break means replacing this exact text.
        /// </summary>
        public const string NEW_LINE = "[NEW_LINE]";

        /// <summary>
        /// The keys CHOICE_TYPE, CHOICE_TEXT and CHOICE_COMMENTING are lowercase, as are the three
        /// CHOICE_TYPE_ values, so a case-sensitive match needs exactly "button", "urlonly" or
        /// "link".
        /// </summary>
        public const string CHOICE = "Choice";
        public const string CHOICE_TYPE = "type";
        public const string CHOICE_TYPE_BUTTON = "button";
        public const string CHOICE_TYPE_URLONLY = "urlonly";
        public const string CHOICE_TYPE_LINK = "link";
        public const string CHOICE_TEXT = "text";
        public const string CHOICE_COMMENTING = "commenting";

        /// <summary>
        /// Identifiers are kept as strings because C# allows const only for primitive types, enums,
        /// decimal and string, not Guid; each is parsed wherever a Guid is needed, as the two lists
        /// below do.
        /// </summary>
        public const string TALRARIX_SYSTEM_USERGUID = "05137182-CE1F-4F2E-9ABB-9EBBC18A8D44";
        public const string TALRARIX_SYSTEM_GROUPGUID = "1F78A659-E544-47AF-A06D-90EE5E69ECA2";
        public const string TALRARIX_SYSTEM_PROJECTGUID = "CDF6926F-3DAA-440D-99BE-5AFB01BED388";
        public const string TALRARIX_FORM_TASKSHISTORYGUID = "C35843FD-CA4B-4E53-AB48-0BD5ED4B7830";
        public const string TALRARIX_ANALYTICS_DEVICELOGGUID = "7DD5810A-5ABA-4C32-91F4-612699D95158";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOGGUID = "CD48BA11-490F-4764-B3D9-757964262880";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOGDROPOFFGUID = "AD85A774-5BED-48CE-92B0-A6A17D595635";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOGSAVEGUID = "83016F42-6F5F-490E-8256-30DAFECC6737";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOGPAGEGUID = "9F205E54-3A63-456B-9067-98C6C859B9E4";
        public const string TALRARIX_ANALYTICS_INTERACTIONLOGINTERACTIONTIMEGUID = "B439B820-3294-4B6E-8FC7-F62AA5F6EC2C";
        public const string TALRARIX_USER_ASSIGNEDTASKSGUID = "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15";
        public const string TALRARIX_USER_ASSIGNEDANDGROUPTASKSGUID = "6A6E88E3-473B-41B4-B259-2CC3621EF602";
        public const string TALRARIX_USER_GROUPTASKSGUID = "B71E5A69-211B-4BED-B0C3-24AF01F4C783";
        public const string TALRARIX_USER_AVAILABLEFORMSGUID = "25DDE218-5E04-4BDE-B7DB-62C892DD6489";
        public const string TALRARIX_USER_FORMACTIVITYGUID = "312228FA-6C99-421E-BC89-C86E0E72FCB3";
        public const string TALRARIX_USER_ANSWERFILESGUID = "8C248311-8F3E-46AF-99FE-F54DADB4D88E";
        public const string TALRARIX_USER_DOCUMENTSGUID = "99C4B42D-E500-4C01-916D-A7428AAB2AB8";
        public const string TALRARIX_SYSTEM_INPROGRESSTASKSGUID = "AA323C07-4458-4F80-97FE-D5DF583BC681";

        /// <summary>
        /// Seven Guids parsed from the string constants above while the class initialises its
        /// static fields; a malformed string would throw FormatException there, reaching the caller
        /// as TypeInitializationException. The field is neither readonly nor a read-only
        /// collection, so every reader shares this one List and sees any Add or Remove made through
        /// it.
        /// </summary>
        public static List<Guid> TALRARIX_DASHBOARD_DATAOBJECTS = new List<Guid>() {
            Guid.Parse(TALRARIX_USER_ASSIGNEDANDGROUPTASKSGUID),
            Guid.Parse(TALRARIX_USER_GROUPTASKSGUID),
            Guid.Parse(TALRARIX_USER_ASSIGNEDTASKSGUID),
            Guid.Parse(TALRARIX_USER_ANSWERFILESGUID),
            Guid.Parse(TALRARIX_USER_DOCUMENTSGUID),
            Guid.Parse(TALRARIX_USER_FORMACTIVITYGUID),
            Guid.Parse(TALRARIX_SYSTEM_INPROGRESSTASKSGUID)
        };

        /// <summary>
        /// The dashboard list minus TALRARIX_USER_ANSWERFILESGUID and TALRARIX_USER_DOCUMENTSGUID,
        /// keeping the other five in the same relative order; a Guid added to one list is not added
        /// to the other automatically.
        /// </summary>
        public static List<Guid> TALRARIX_TASK_DATAOBJECTS = new List<Guid>() {
            Guid.Parse(TALRARIX_USER_ASSIGNEDANDGROUPTASKSGUID),
            Guid.Parse(TALRARIX_USER_GROUPTASKSGUID),
            Guid.Parse(TALRARIX_USER_ASSIGNEDTASKSGUID),
            Guid.Parse(TALRARIX_USER_FORMACTIVITYGUID),
            Guid.Parse(TALRARIX_SYSTEM_INPROGRESSTASKSGUID)
        };

        public const string TALRARIX_COL_ANSWERFILEGUID = "AnswerFileGuid";
        public const string TALRARIX_COL_TASKLISTSTATEID = "TaskListStateId";

        /// <summary>
        /// Lowercase with a leading dot, the shape Path.GetExtension returns, but GetExtension
        /// keeps the file's case and List.Contains compares case-sensitively, so "PHOTO.JPG" gives
        /// ".JPG" and is found only after lowercasing.
        /// </summary>
        public static List<string> IMAGE_EXTENSIONS = new List<string>() { ".bmp", ".emf", ".gif", ".jpeg", ".jpg", ".png", ".tiff", ".wmf" };

        /// <summary>
        /// EMAIL_SUBJECT_GUID, EMAIL_BODY_GUID, EMAIL_CC_GUID and SEND_TO_ASSIGNEE_GUID are
        /// lowercase while EMAIL_ESCALATION_GUID and the TALRARIX_ ones above are uppercase;
        /// Guid.Parse ignores case, but Guid.ToString() yields lowercase, so ordinal comparison
        /// with ToString() output fails for the uppercase ones.
        /// </summary>
        public const string EMAIL_SUBJECT_GUID = "78587050-bc9d-4f5d-a92a-039ddf3f6b77";
        public const string EMAIL_BODY_GUID = "bf1973a6-3ad2-4fb2-ab6f-23474843f921";
        public const string EMAIL_CC_GUID = "844838b2-99ea-46a2-81df-b40b3177d3f6";
        public const string SEND_TO_ASSIGNEE_GUID = "3c5f829f-b631-45ce-8956-a839157c3bb6";
        public const string EMAIL_ESCALATION_GUID = "9B92350D-1673-473E-BAEF-219780CBB4BC";
        public const string FINISHED_STATE_GUID = "99999999-9999-9999-9999-999999999999";
        public const string START_STATE_GUID = "11111111-1111-1111-1111-111111111111";

        /// <summary>
        /// The only identifier here held as a Guid rather than a string, since Guid can't be const;
        /// it takes its value during static initialisation and has no readonly modifier.
        /// </summary>
        public static Guid TALRARIX_ANALYTICS_RESULTSGUID = new Guid("E6097950-6215-46DF-A8A0-4598A729A861");
        /// <summary>
        /// The start markers end with a dot and END_CHILD_TABLE_NAME begins with one, so a name
        /// placed between them, e.g. Orders, reads StartChildTable.Orders.EndChildTable with no
        /// separator to add.
        /// </summary>
        public const string START_CHILD_TABLE_NAME_GUID_AND_PARENT = "ChildTableNameGuidAndParent.";
        public const string START_CHILD_TABLE_NAME_AND_GUID = "ChildTableNameAndGuid.";
        public const string START_CHILD_TABLE_NAME = "StartChildTable.";
        public const string END_CHILD_TABLE_NAME = ".EndChildTable";
        public const string REPEATED_SECTION = "[RepeatedSection]";
        public const string REPEATED_PAGE = "[RepeatedPage]";
        /// <summary>
        /// Each of the six underscore-prefixed values (_Username, _Completion_Time_UTC, _Completed,
        /// _WorkflowInProgress, _CurrentState, _RunID) has a RESULTS_DB counterpart without
        /// underscores, e.g. "CompletionTimeUTC" and "RunID"; they are separate strings, so
        /// renaming one side doesn't rename the other.
        /// </summary>
        public const string RESULTS_USERNAME = "_Username";
        public const string RESULTS_COMPLETIONDATE = "_Completion_Time_UTC";
        public const string RESULTS_COMPLETED = "_Completed";
        public const string RESULTS_WORKFLOWINPROGRESS = "_WorkflowInProgress";
        public const string RESULTS_CURRENTSTATE = "_CurrentState";
        /// <summary>
        /// These three have no leading underscore and no RESULTS_DB counterpart, and
        /// RESULTS_UNIQUEFIELD contains a space.
        /// </summary>
        public const string RESULTS_UNIQUEFIELD = "Unique Field";
        public const string RESULTS_LATITUDE = "Latitude";
        public const string RESULTS_LONGITUDE = "Longitude";
        public const string RESULTS_RUNID = "_RunID";
        public const string RESULTS_BUSINESSUNITGUID = "Business_Unit_Guid";
        /// <summary>
        /// The trailing underscore is part of the prefix, so prepending it to Orders gives
        /// Results_Orders.
        /// </summary>
        public const string RESULTS_RESULTSPREFIX = "Results_";
        /// <summary>
        /// RESULTS_DBRUNID "RunID" differs in case from ANSWERFILE_RUNID "RunId", so an ordinal
        /// comparison between the two fails.
        /// </summary>
        public const string RESULTS_DBROWID = "RowId";
        public const string RESULTS_DBPARENTROWID = "ParentRowId";
        public const string RESULTS_DBRUNID = "RunID";
        public const string RESULTS_DBUSERNAME = "Username";
        public const string RESULTS_DBCOMPLETIONDATE = "CompletionTimeUTC";
        public const string RESULTS_DBCOMPLETED = "Completed";
        public const string RESULTS_DBWORKFLOWINPROGRESS = "WorkflowInProgress";
        public const string RESULTS_DBCURRENTSTATE = "CurrentState";

        /// <summary>
        /// Template item and property names, mostly Pascal case; several values are shorter or
        /// spelled differently from their constant names (see XTF_TRANSLATION, XTF_STARTPAGE,
        /// XTF_LANGUAGE), and XTF_CYBEVEXTEMPLATEFILE contains an underscore.
        /// </summary>
        public const string XTF_ANSWER = "Answer";
        public const string XTF_BOOKMARKGROUP = "BookmarkGroup";
        public const string XTF_COLUMN = "Column";
        public const string XTF_CONTROL = "Control";
        public const string XTF_CYBEVEXTEMPLATEFILE = "Cybevex_TemplateFile";
        public const string XTF_FRAGMENT = "Fragment";
        public const string XTF_LAYOUT = "Layout";
        public const string XTF_QUESTION = "Question";
        public const string XTF_SECTION = "Section";
        public const string XTF_TABGROUP = "TabGroup";
        public const string XTF_TABPAGE = "TabPage";
        public const string XTF_WIZARDINFO = "WizardInfo";
        public const string XTF_HEADERINFO = "HeaderInfo";
        public const string XTF_COMPLETIONINFO = "CompletionInfo";
        public const string XTF_RULE = "Rule";
        public const string XTF_STATE = "State";
        public const string XTF_TRANSITION = "Transition";
        /// <summary>
        /// The value is the shortened "Trans", and XTF_TRANSLATIONGUID and
        /// XTF_TRANSLATIONDESCRIPTION extend it with an underscore, e.g. "Trans_Guid".
        /// </summary>
        public const string XTF_TRANSLATION = "Trans";
        public const string XTF_ESCALATION = "Escalation";
        public const string XTF_ESCALATIONINPUT = "EscalationInput";
        public const string XTF_ACTIONINPUT = "ActionInput";
        public const string XTF_ANSWERFILELABEL = "AnswerFileLabel";
        public const string XTF_FRAGMENTGUID = "FragmentGuid";
        public const string XTF_GUID = "Guid";
        public const string XTF_ID = "ID";
        public const string XTF_NAME = "Name";
        public const string XTF_PROJECTGUID = "ProjectGuid";
        public const string XTF_PROTECTEDFIELD = "ProtectedField";
        public const string XTF_REFERENCE = "Reference";
        public const string XTF_REPEATED = "Repeated";
        public const string XTF_SAVETOANSWERFILE = "SaveToAnswerFile";
        public const string XTF_SAVETOANSWERFILEBY = "SaveToAnswerFileBy";
        public const string XTF_SELECTIONTYPE = "SelectionType";
        public const string XTF_TEXT = "Text";
        public const string XTF_TITLE = "Title";
        public const string XTF_TYPEID = "TypeId";
        public const string XTF_VALIDATIONTYPE = "ValidationType";
        public const string XTF_VALUEFIELD = "ValueField";
        public const string XTF_REPEATTITLE = "RepeatTitle";
        public const string XTF_DESCRIPTION = "Description";
        public const string XTF_HELPTEXT = "HelpText";
        public const string XTF_FINISHTITLE = "FinishTitle";
        public const string XTF_GENERATEBUTTONTEXT = "GenerateButtonText";
        public const string XTF_GENERATINGTEXT = "GeneratingText";
        public const string XTF_DOWNLOADPAGETITLE = "DownloadPageTitle";
        public const string XTF_REDIRECTTOHOME = "RedirectToHome";
        public const string XTF_WAITFORPROJECT = "WaitForProject";
        public const string XTF_OFFLINEREDIRECTMESSAGE = "OfflineRedirectMessage";
        public const string XTF_ONLINEREDIRECTMESSAGE = "OnlineRedirectMessage";
        public const string XTF_INVALIDPROJECTEXT = "InvalidProjectText";
        public const string XTF_DEFAULTANSWERFILENAME = "DefaultAnswerFileName";
        /// <summary>
        /// The value is "DefaultInProgressFileName", without the Answer that the constant name
        /// carries.
        /// </summary>
        public const string XTF_DEFAULTINPROGRESSANSWERFILENAME = "DefaultInProgressFileName";
        public const string XTF_DEFAULTVALUE = "DefaultValue";
        public const string XTF_WATERMARK = "Watermark";
        public const string XTF_MESSAGE = "Message";
        public const string XTF_DISPLAYTEXT = "DisplayText";
        public const string XTF_TAGVALUE = "TagValue";
        public const string XTF_STATEID = "StateId";
        public const string XTF_PAGETITLE = "PageTitle";
        public const string XTF_DEFAULTCOMMENT = "DefaultComment";
        public const string XTF_SUBMITBUTTONTEXT = "SubmitButtonText";
        public const string XTF_SUBMITTINGTEXT = "SubmittingText";
        public const string XTF_DOWNLOADABLEDOCUMENTS = "DownloadableDocuments";
        /// <summary>
        /// The value says "Responses", plural, where the constant name has RESPONSE.
        /// </summary>
        public const string XTF_RESPONSESUBMITTEDTEXT = "ResponsesSubmittedText";
        public const string XTF_EMAILSUBJECT = "EmailSubject";
        public const string XTF_EMAILTEXT = "EmailText";
        /// <summary>
        /// The value is "StartPageGuid", not "StartPage".
        /// </summary>
        public const string XTF_STARTPAGE = "StartPageGuid";
        public const string XTF_LANGUAGE = "Lang";
        public const string XTF_TRANSLATIONGUID = "Trans_Guid";
        public const string XTF_TRANSLATIONDESCRIPTION = "Trans_Description";
        public const string XTF_ESCALATIONINPUTGUID = "EscalationInputGuid";
        public const string XTF_ESCALATIONINPUTVALUE = "EscalationInputValue";
        public const string XTF_ACTIONATTRIBUTEFIXEDVALUE = "ActionAttributeFixedValue";
        public const string XTF_ACTIONINPUTGUID = "ActionInputGuid";
        public const string XTF_RESPONSEMETADATAFIELD = "ResponseMetadataField";
        public const string XTF_ANONSAVEHELPTEXT = "AnonSaveHelpText";
        public const string XTF_ANONSAVEEMAILSUBJECT = "AnonSaveEmailSubject";
        public const string XTF_ANONSAVEEMAILBODY = "AnonSaveEmailBody";
        public const string XTF_ANONSAVERESUMETEXT = "AnonSaveResumeText";
        public const string XTF_ANONREASSIGNTEXT = "AnonReassignText";
        public const string XTF_ANONRECIPIENTNAMETEXT = "AnonRecipientNameText";

        /// <summary>
        /// All values in this ANSWERFILE_ block are distinct, including "Value" and "Values"; the
        /// a, p and q tokens have plural forms that just add s ("as", "ps", "qs"), and a new token
        /// must not repeat any existing value.
        /// </summary>
        public const string ANSWERFILE_ANSWERFILE = "AnswerFile";
        public const string ANSWERFILE_ANSWERLABELS = "AnswerLabels";
        public const string ANSWERFILE_A = "a";
        public const string ANSWERFILE_AS = "as";
        /// <summary>
        /// Two- and three-letter values that can't be read back from their constant names, so look
        /// them up here rather than guessing.
        /// </summary>
        public const string ANSWERFILE_C_COMMENT = "ct";
        public const string ANSWERFILE_C_COMMENTERNAME = "dn";
        public const string ANSWERFILE_C_TIMESTAMP = "tm";
        public const string ANSWERFILE_C_DELETED = "d";
        public const string ANSWERFILE_C_KEEP = "k";
        public const string ANSWERFILE_C_KEEPFLAGDATE = "kfd";
        public const string ANSWERFILE_C_ID = "cid";
        public const string ANSWERFILE_C_NEW = "nw";
        public const string ANSWERFILE_C_VIEW = "cv";
        public const string ANSWERFILE_C_VIEW_ID = "vid";
        public const string ANSWERFILE_FRAGMENT = "fragment";
        /// <summary>
        /// Same value as XTF_HEADERINFO but a separate constant.
        /// </summary>
        public const string ANSWERFILE_HEADERINFO = "HeaderInfo";
        public const string ANSWERFILE_LABEL = "Label";
        public const string ANSWERFILE_P = "p";
        public const string ANSWERFILE_PS = "ps";
        public const string ANSWERFILE_Q = "q";
        public const string ANSWERFILE_QS = "qs";
        public const string ANSWERFILE_RUNID = "RunId";
        public const string ANSWERFILE_TEMPLATEINFO = "TemplateInfo";
        public const string ANSWERFILE_USERINFO = "UserInfo";
        public const string ANSWERFILE_VALUE = "Value";
        public const string ANSWERFILE_VALUES = "Values";
        public const string ANSWERFILE_WORKFLOW = "Workflow";
        public const string ANSWERFILE_EDITABLE = "ed";
        public const string ANSWERFILE_AID = "aid";
        public const string ANSWERFILE_FRAGMENTID = "fid";
        public const string ANSWERFILE_GUID = "guid";
        public const string ANSWERFILE_I = "i";
        public const string ANSWERFILE_INSTANCEID = "iid";
        public const string ANSWERFILE_NAME = "name";
        public const string ANSWERFILE_QID = "qid";
        public const string ANSWERFILE_REPEAT = "repeat";
        public const string ANSWERFILE_SELECTEDVALUE = "SelectedValue";
        public const string ANSWERFILE_V = "v";

        /// <summary>
        /// Profile keys, all uppercase; there are two address sets, prefixed S and P, each with the
        /// same six fields (ADDRESS1, ADDRESS2, SUBURB, STATE, POSTAL, COUNTRY).
        /// </summary>
        public const string PROFILEUSERNAME = "USERNAME";
        public const string PROFILEGROUPS = "GROUPS";
        public const string PROFILEPREFIX = "PREFIX";
        public const string PROFILEFIRSTNAME = "FIRSTNAME";
        public const string PROFILELASTNAME = "LASTNAME";
        public const string PROFILEFULLNAME = "FULLNAME";
        public const string PROFILEEMAIL = "EMAIL";
        public const string PROFILEJOBTITLE = "JOBTITLE";
        public const string PROFILEORGANISATION = "ORGANISATION";
        public const string PROFILEPHONENUMBER = "PHONENUMBER";
        public const string PROFILEFAXNUMBER = "FAXNUMBER";
        public const string PROFILESADDRESS1 = "SADDRESS1";
        public const string PROFILESADDRESS2 = "SADDRESS2";
        public const string PROFILESSUBURB = "SSUBURB";
        public const string PROFILESSTATE = "SSTATE";
        public const string PROFILESPOSTAL = "SPOSTAL";
        public const string PROFILESCOUNTRY = "SCOUNTRY";
        public const string PROFILEPADDRESS1 = "PADDRESS1";
        public const string PROFILEPADDRESS2 = "PADDRESS2";
        public const string PROFILEPSUBURB = "PSUBURB";
        public const string PROFILEPSTATE = "PSTATE";
        public const string PROFILEPPOSTAL = "PPOSTAL";
        public const string PROFILEPCOUNTRY = "PCOUNTRY";
        public const string PROFILECULTURE = "CULTURE";
        public const string PROFILELANGUAGE = "LANGUAGE";
        public const string PROFILETIMEZONE = "TIMEZONE";
        /// <summary>
        /// One literal string, parentheses and " / " included; nothing here splits it into separate
        /// True and False values.
        /// </summary>
        public const string VARIABLE_CONNECTED = "Connected (True / False)";
    }
}
