/*
 * Reads template XML (XTF) into a Wizard object graph and writes a Wizard back out as XTF text. A
 * load goes through CreateFromXTF or CreateFromProjectGroup, which pass an XmlDocument to
 * LoadTemplateFromXml. That method upgrades the DOM and starts ExtractNode, a recursive walk that
 * builds one model object per element and fills its fields from the attributes. SetLayout,
 * SetActive and SetParents then finish the model. During the walk the methods exchange data
 * through fields rather than parameters: the entry points set m_Wizard and m_EditMode first, and
 * m_NodeGroup changes as section elements are met. A save goes through SerializeToXTF into
 * SerializeTemplate and its helpers for conditions, rules, filters, actions, layout and repeat
 * placeholders, which write the attribute and element names the loader's switches recognise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using System.IO;
using System.Text;
using System.Xml;
using Cybevex.Controller;
using Cybevex.Datasource;
using Cybevex.Library;
using Cybevex.Model;

namespace Cybevex.QAWizard
{

    /// <summary>
    /// Turns template XML into a Wizard model and back. m_Wizard, m_NodeGroup and m_EditMode are
    /// per-load state shared across calls, so one instance must not run two loads at the same time.
    /// </summary>
    [Serializable()]
    public class WizardController
    {
        /// <summary>
        /// Written as the root "version" attribute by SerializeTemplate. The loader never reads it
        /// back; it relies on UpgradeXtf to bring older files forward instead.
        /// </summary>
        private const string TEMPLATEFILE_VERSION = "2.3.1";
        /// <summary>
        /// The model the current load writes into. ExtractNode receives it as a parameter only
        /// under CompletionInfo. Wizard-level elements such as DefaultAnswerFileName,
        /// MetadataElement or RoutingOption write to this field directly. After a project group
        /// load it is left pointing at the merged result.
        /// </summary>
        private Wizard m_Wizard;
        /// <summary>
        /// The lower-cased name of the last section element entered (headerinfo, wizardinfo and so
        /// on). Header-only children such as TemplateGuid and Name take effect only while this is
        /// "headerinfo". It is never reset between templates, so it carries over from whichever
        /// section was seen last.
        /// </summary>
        private string m_NodeGroup;
        /// <summary>
        /// When true, the template is loaded for editing. LoadDatasource and LoadContentItem then
        /// skip their lookups, and CreateFromXTF skips SetActive and SetParents.
        /// </summary>
        private bool m_EditMode;
        /// <summary>
        /// Captured once for each controller. CreateFromProjectGroup stamps it on the returned
        /// Wizard as BusinessUnitGuid. CreateFromXTF leaves the new Wizard's BusinessUnitGuid as
        /// the Wizard itself set it.
        /// </summary>
        private Guid m_BusinessUnitGuid;

        /// <summary>
        /// Only the business unit is taken here. m_Wizard and m_NodeGroup start as null and
        /// m_EditMode as false until a load sets them, so the private helpers must not run before
        /// one of the Create methods has started a load.
        /// </summary>
        public WizardController(Guid businessUnitGuid)
        {
            m_BusinessUnitGuid = businessUnitGuid;
        }

        /// <summary>
        /// Builds a single-template Wizard from XTF text. In edit mode the questions with no
        /// answers are kept and parent links are not wired, so the returned model is only fit for
        /// editing and re-serialising.
        /// </summary>
        public Wizard CreateFromXTF(string xtf, bool editMode)
        {
            // A new document for each call, so nothing from an earlier template can stay in the
            // tree that UpgradeXtf and ExtractNode walk.
            XmlDocument DOM = new XmlDocument();
            // A null resolver stops the parser from fetching external DTDs or entities that the
            // XML refers to.
            DOM.XmlResolver = null;
            // A malformed string throws XmlException here, before m_EditMode or m_Wizard are
            // touched. The fields then keep whatever the previous load left in them.
            DOM.LoadXml(xtf);

            // Stored on the instance instead of being passed down, because LoadDatasource and
            // LoadContentItem are reached several ExtractNode levels deep and read it there.
            m_EditMode = editMode;
            // Unlike the project group path, no timezone, user, user group or CreatorId is set on
            // this Wizard before parsing. It carries whatever defaults the Wizard constructor
            // gives it.
            m_Wizard = new Wizard();
            // LoadTemplateFromXml swallows every exception. Malformed content below the root
            // therefore gives a partly filled Wizard instead of an error, whereas a LoadXml
            // failure still throws.
            LoadTemplateFromXml(DOM);
            // SetLayout must run before SetActive. SetActive removes questions from the layout
            // lists that SetLayout fills in when a group has no Layout element.
            SetLayout();

            if (!m_EditMode)
            {
                // SetActive drops every question that has no answers and then every group left
                // with no questions. The Wizard returned here can therefore have fewer groups than
                // the XML declared.
                SetActive();
                // Runs after SetActive, so only the questions and groups still in the model are
                // wired to their parents and to m_Wizard.
                SetParents();
            }

            // The same object stays in m_Wizard. A later load on this controller replaces the
            // field but not the reference the caller holds.
            return m_Wizard;
        }

        /// <summary>
        /// Loads every template in a project group, merges them into one Wizard, and prefills it
        /// from the saved answer files. The order matters: the merge must come first, because
        /// workflow and answers are applied to the merged model.
        /// </summary>
        public Wizard CreateFromProjectGroup(Guid projectGroupGuid, WizardLoadProperties loadProperties)
        {
            // Assigned by the inner overload below. Every later statement in this method uses it
            // without a null check.
            Wizard result = null;

            // A zero group id means the caller gave no group, so the user's default group is used.
            if (loadProperties.UserGroupId == 0)
            {
                // The value is stored on loadProperties so that the inner overload copies it into
                // each template's UserGroupID.
                loadProperties.UserGroupId = UserController.GetDefaultGroup(loadProperties.UserGuid);
            }

            // When resuming a task, the creator is taken from the first answer file's header, so
            // CreatorId shows the original author rather than the current user. This step is
            // skipped when the first file is missing or empty.
            if (loadProperties.TaskListStateGuid != Guid.Empty && loadProperties.AnswerFiles != null && loadProperties.AnswerFiles.Count > 0 && !string.IsNullOrEmpty(loadProperties.AnswerFiles[0]))
            {
                // A separate document is used for the answer file, so the template DOM built by
                // the inner overload is not affected.
                XmlDocument DOM = new XmlDocument();
                XmlElement xmlInfo = null;
                DOM.XmlResolver = null;
                // Unlike template content, a malformed first answer file throws XmlException from
                // here, before any template is loaded.
                DOM.LoadXml(loadProperties.AnswerFiles[0]);
                // The XPath is relative to the root element, so any root name works as long as the
                // root has a HeaderInfo child holding a UserInfo child. SelectSingleNode returns
                // null otherwise, and casting null to XmlElement is allowed.
                xmlInfo = (XmlElement)DOM.DocumentElement.SelectSingleNode("HeaderInfo/UserInfo");

                // With no UserInfo, or no CreatorId attribute on it, CreatorId keeps the value the
                // caller passed. The inner overload uses the current user instead when that value
                // is zero.
                if (xmlInfo != null)
                {
                    if (xmlInfo.HasAttribute("CreatorId"))
                    {
                        // Convert.ToInt32 throws on a non-numeric CreatorId, and this code does
                        // not catch it.
                        loadProperties.CreatorId = Convert.ToInt32(xmlInfo.Attributes["CreatorId"].Value);
                    }
                }
            }

            // CreatorId has to be set before this call, because the inner overload copies it into
            // each template's Variables.
            result = CreateFromProjectGroup(ProjectController.GetProjectDefinitionsByGroup(projectGroupGuid), loadProperties);


            // TemplateGroupGuid must be stored before the next line, because GetGroupOutput reads
            // it back from result rather than from the parameter.
            result.TemplateGroupGuid = projectGroupGuid;
            result.BusinessUnitGuid = m_BusinessUnitGuid;
            // Output formats are fetched for the group as a whole and replace any value the merged
            // templates carried.
            result.FormatOutputs = GroupOutputController.GetGroupOutput(result.TemplateGroupGuid);

            // SetOptions dereferences the group that comes back, so an unknown projectGroupGuid
            // throws here.
            SetOptions(result, projectGroupGuid);

            // SetWorkflow works on m_Wizard, which the inner overload has left pointing at the
            // same merged object as result.
            SetWorkflow();

            // An explicit state from the task list overrides the default state chosen by
            // SetWorkflow.
            if (loadProperties.TaskListStateGuid != Guid.Empty)
            {
                // The Guid is stored before SetCurrentState is called with the state the caller
                // recorded in WorkflowState.
                result.Workflow.TaskListStateGuid = loadProperties.TaskListStateGuid;
                result.Workflow.SetCurrentState(loadProperties.WorkflowState);
            }

            // A single answer file uses the string overload and is skipped when empty. Two or more
            // files go through the list overload, and empty entries are not filtered out.
            if (loadProperties.AnswerFiles != null && loadProperties.AnswerFiles.Count > 0)
            {
                // Answers are applied after merge, options and workflow state, so they land on the
                // final combined model.
                if (loadProperties.AnswerFiles.Count == 1)
                {
                    if (!string.IsNullOrEmpty(loadProperties.AnswerFiles[0]))
                    {
                        result.StringToWizard(loadProperties.AnswerFiles[0]);
                    }
                }
                else
                {
                    // The list passed here still includes the first file, which was also read
                    // above, but only for CreatorId.
                    result.StringToWizard(loadProperties.AnswerFiles);
                }
            }

            // m_Wizard now refers to this same object, through the assignment at the end of the
            // inner overload.
            return result;
        }

        /// <summary>
        /// Parses each XTF into its own Wizard and folds every later one into the first. Example:
        /// with three templates, T0 becomes the result, and T1 and T2 are merged into it in order.
        /// </summary>
        internal Wizard CreateFromProjectGroup(List<string> xtfList, WizardLoadProperties loadProperties)
        {
            // One XmlDocument is reused. LoadXml replaces its whole content on each pass.
            XmlDocument DOM = new XmlDocument();
            // Wizard is a reference type, so this starts as null and is set by the first pass of
            // the loop.
            Wizard mergedWizard = default(Wizard);
            // Both are filled through ref by GetUserTimezone and then shared by every per-template
            // Wizard created in the loop.
            TimeZoneInfo localTimezone = null;
            TimeZoneInfo systemTimezone = null;

            DOM.XmlResolver = null;
            // Project group loads are never edit mode, so data sources and content items are
            // always looked up.
            m_EditMode = false;
            // The user's timezones are fetched once, before the loop, not once for each template.
            UserController.GetUserTimezone(loadProperties.UserGuid, ref localTimezone, ref systemTimezone);

            // An empty xtfList leaves mergedWizard null, and SetActive would then fail on
            // m_Wizard.
            for (int i = 0; i <= xtfList.Count - 1; i++)
            {
                // A template whose text is not well-formed XML throws here and stops the whole
                // group load. Errors inside a well-formed template are absorbed by
                // LoadTemplateFromXml instead.
                DOM.LoadXml(xtfList[i]);

                // Each template is parsed into its own fresh Wizard because ExtractNode always
                // writes into m_Wizard. The merge happens afterwards.
                m_Wizard = new Wizard();
                // The timezones and user settings must be on m_Wizard before LoadTemplateFromXml,
                // because model objects built during parsing are tied to this wizard's state.
                m_Wizard.LocalTimezone = localTimezone;
                m_Wizard.SystemTimezone = systemTimezone;
                // User identity is set for each template, so every Wizard that is later merged
                // carries the same user and group.
                m_Wizard.SetUser(loadProperties.UserId, loadProperties.UserGuid);
                m_Wizard.UserGroupID = loadProperties.UserGroupId;
                // A CreatorId of zero means none was found in the answer file, so the current user
                // counts as creator.
                m_Wizard.Variables.CreatorId = loadProperties.CreatorId == 0 ? loadProperties.UserId : loadProperties.CreatorId;
                // Each template goes through UpgradeXtf and ExtractNode separately. m_NodeGroup
                // carries over from the last section of the previous template until the next
                // section element resets it.
                LoadTemplateFromXml(DOM);
                // Layout and repeat stores are set up for each template before merging, so each
                // template's groups keep their own property state.
                SetLayout();

                // The first parsed Wizard becomes the target of every later merge, so its header
                // values such as Name, TemplateGuid and TypeId are what the merged model starts
                // from.
                if (i == 0)
                {
                    mergedWizard = m_Wizard;
                }
                else
                {
                    // Which values survive when two templates define the same item is decided
                    // inside MergeWizards. This loop only fixes the order: the first template
                    // first, then the rest in list order.
                    mergedWizard.MergeWizards(m_Wizard);
                }
            }

            // m_Wizard is pointed back at the merged result so that SetActive, SetParents and a
            // later SetWorkflow all work on the combined model.
            m_Wizard = mergedWizard;
            // SetActive and SetParents run once on the combined model, so empty groups are pruned
            // only after all templates have added their questions.
            SetActive();
            SetParents();

            // Returns the merged Wizard, which stays in m_Wizard for the SetWorkflow call made by
            // the public overload.
            return m_Wizard;
        }

        /// <summary>
        /// Writes the model as indented UTF-8 XML text with no XML declaration. If
        /// SerializeTemplate fails partway, its exception is passed on to the caller.
        /// </summary>
        public string SerializeToXTF(Wizard source)
        {
            // A new, empty document is needed because SerializeTemplate appends a root element,
            // and an XmlDocument can hold only one.
            XmlDocument xmlDom = new XmlDocument();

            // The return value is ignored because xmlDom is not null, so SerializeTemplate fills
            // in this same instance.
            SerializeTemplate(xmlDom, source);

            // The XML is written to memory as bytes and then decoded back into a string, which is
            // how the writer settings below take effect.
            MemoryStream updatedXmlStream = new MemoryStream();
            XmlWriterSettings xws = new XmlWriterSettings();
            // Indentation makes the text larger but changes no element, attribute or text value
            // that SerializeTemplate produced.
            xws.Indent = true;
            xws.Encoding = Encoding.UTF8;
            xws.OmitXmlDeclaration = true;
            // CloseOutput stays at its default of false, so closing this writer leaves the
            // MemoryStream open for the reader below.
            XmlWriter xmlWriter = XmlWriter.Create(updatedXmlStream, xws);
            // WriteTo writes the whole document, root element included, through the configured
            // writer.
            xmlDom.WriteTo(xmlWriter);
            xmlWriter.Close();

            // The stream is rewound after the writer is closed so the reader starts at the first
            // byte. Closing the writer flushes its buffer into the stream.
            updatedXmlStream.Position = 0;
            // StreamReader decodes UTF-8 by default, which matches the encoding given to the
            // writer.
            StreamReader sr = new StreamReader(updatedXmlStream);

            // ReadToEnd returns all the text from the rewound position to the end of the stream.
            return sr.ReadToEnd();
        }

        #region Parse XML to Wizard

        /// <summary>
        /// Upgrades the DOM in place, then reads the template root. TemplateBinary documents are
        /// read before everything else so that later Bookmark parsing can see Documents.Count.
        /// </summary>
        private void LoadTemplateFromXml(XmlDocument xmlDOM)
        {
            try
            {
                // Runs before any element is read, so the parser below only has to understand the
                // current layout.
                Upgrade.Packaging.UpgradePackage.UpgradeXtf(xmlDOM);

                // A document's ChildNodes can also hold a declaration, comments or processing
                // instructions. Those fail the name test below and are passed over.
                foreach (XmlNode xmlNode in xmlDOM.ChildNodes)
                {
                    // Only the root with this exact name is parsed. Any other root leaves the
                    // Wizard empty, without an error.
                    if (xmlNode.Name == "Cybevex_TemplateFile")
                    {
                        // A relative name in SelectSingleNode matches only a direct child of the
                        // root, so a BinaryInfo nested deeper is not read in this pass.
                        XmlNode binaryNode = xmlNode.SelectSingleNode("BinaryInfo");
                        if (binaryNode != null)
                        {

                            // Enumerating an XmlNode walks its child nodes. Comments or whitespace
                            // under BinaryInfo fail the TemplateBinary test.
                            foreach (XmlNode childNode in binaryNode)
                            {
                                if (childNode.Name == "TemplateBinary")
                                {
                                    DocumentBinary doc = new DocumentBinary();
                                    // Each document gets a default Condition on the wizard state.
                                    // SetParents and the serialiser cast doc.Conditions without a
                                    // null check, so a TemplateBinary with no Conditions child
                                    // still needs one.
                                    doc.Conditions = new Condition();
                                    ((Condition)doc.Conditions).PropertyStateStore = m_Wizard.WizardState.State;
                                    // Reads the document's attributes and, if present, its
                                    // Conditions child. That child replaces the default Condition
                                    // created above, through the DocumentBinary branch of the
                                    // clause case.
                                    ExtractNode(childNode, doc);
                                    // Documents keep file order. That order decides which one is
                                    // Documents[0] for the bookmark default and for the
                                    // serialiser's DocumentGuid comparison.
                                    m_Wizard.Documents.Add(doc);
                                }
                            }
                        }

                        // The root is walked again with a null target. BinaryInfo is met a second
                        // time there, but with a null target, so its TemplateBinary children are
                        // not added twice.
                        ExtractNode(xmlNode, null);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Recursive reader. Attributes fill templateObject according to its runtime type, then
        /// each child element builds or finds its model object and recurses. parent is the owning
        /// object, and currentPage is the Group whose questions Layout Control elements point to.
        /// </summary>
        private void ExtractNode(XmlNode xmlNode, object templateObject, object parent = null, Group currentPage = null)
        {
            // attr, child and item are declared outside the loops so the finally block can clear
            // them however the method exits.
            XmlAttribute attr = null;
            XmlNode child = null;
            object item = null;

            // The catch for this try sits outside both loops. An exception from any child case
            // stops processing of this node's remaining child elements, while attributes and
            // children already handled stay applied.
            try
            {
                // Attribute names are matched case-insensitively through LCase, but element names
                // in the child switch are sometimes compared with exact case (for example "And",
                // "Filters", "VisibleConditions").
                foreach (XmlAttribute attr_loopVariable in xmlNode.Attributes)
                {
                    attr = attr_loopVariable;
                    // This inner try covers one attribute at a time. A bad Guid or enum value
                    // loses only that attribute, and the loop moves on to the next one.
                    try
                    {
                    // Each case tests templateObject's runtime type, so one attribute name can
                    // fill different fields on different owners. A name on an owner that no case
                    // handles is ignored without error.
                    switch (Strings.LCase(attr.Name))
                    {
                        #region Common
                        case "guid":
                            // For a Group, an empty Guid attribute gets a fresh Guid. For the
                            // other types, an empty value makes new Guid throw, and that
                            // attribute is skipped.
                            if (templateObject is Group)
                            {
                                if (string.IsNullOrEmpty(attr.InnerText))
                                {
                                    ((Group)templateObject).Guid = Guid.NewGuid();
                                }
                                else
                                {
                                    ((Group)templateObject).Guid = new Guid(attr.InnerText);
                                }
                            }
                            else if (templateObject is Question)
                            {
                                ((Question)templateObject).QuestionGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Answer)
                            {
                                ((Answer)templateObject).AnswerGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Section)
                            {
                                ((Section)templateObject).SectionGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Column)
                            {
                                ((Column)templateObject).ColumnGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is TabGroup)
                            {
                                ((TabGroup)templateObject).TabGroupGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is TabPage)
                            {
                                ((TabPage)templateObject).TabPageGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // On a List<PlaceholderReference> target, which the repeatplaceholder
                        // element case passes, each Name attribute appends one reference built
                        // from this element's Name and TypeId.
                        case "name":
                            if (templateObject is Group)
                            {
                                ((Group)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is Answer)
                            {
                                ((Answer)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is Placeholder)
                            {
                                ((Placeholder)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is SortField)
                            {
                                ((SortField)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is Action)
                            {
                                ((Action)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).Name = attr.InnerText;
                            }
                            else if (templateObject is List<PlaceholderReference>)
                            {
                                // The TypeId attribute is read from the same element. Without it
                                // the reference keeps the enum's default value.
                                PlaceholderType placeholderType = default(PlaceholderType);
                                if (xmlNode.Attributes["TypeId"] != null)
                                {
                                    placeholderType = (PlaceholderType)Enum.Parse(typeof(PlaceholderType), xmlNode.Attributes["TypeId"].Value);
                                }
                                ((List<PlaceholderReference>)templateObject).Add(new PlaceholderReference() { Name = attr.InnerText, Type = placeholderType });
                            }
                            break;
                        // Text belongs only to questions. Sections, columns and tab pages use
                        // Title instead.
                        case "text":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).Text = attr.InnerText;
                            }
                            break;
                        // TypeId has four meanings here. For a Question it was already used by
                        // QuestionFactory to pick the class, so this sets QuestionTypeID again
                        // from the same attribute value.
                        case "typeid":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).QuestionTypeID = (QuestionType.QuestionTypeEnum)Enum.Parse(typeof(QuestionType.QuestionTypeEnum), attr.InnerText);
                            }
                            else if (templateObject is AutoLogicAnswer)
                            {
                                ((AutoLogicAnswer)templateObject).AnswerType = (AnswerType)Enum.Parse(typeof(AnswerType), attr.InnerText);
                            }
                            else if (templateObject is Action)
                            {
                                ((Action)templateObject).Type.RoutingTypeId = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Placeholder)
                            {
                                ((Placeholder)templateObject).PlaceholderType = (PlaceholderType)Enum.Parse(typeof(PlaceholderType), attr.InnerText);
                            }
                            break;
                        // Enum.Parse accepts numeric strings as well as names, so the integer the
                        // serialiser writes reads back to the same member.
                        case "validationtype":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).ValidationType = (ValidationType)Enum.Parse(typeof(ValidationType), attr.InnerText);
                            }
                            break;
                        case "helptext":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).HelpText = attr.InnerText;
                            }
                            else if (templateObject is Column)
                            {
                                ((Column)templateObject).HelpText = attr.InnerText;
                            }
                            break;
                        // The serialiser writes Mandatory only when it is true, so an absent
                        // attribute leaves the value the question was created with.
                        case "mandatory":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).Mandatory = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser always writes DisplayType as an integer, and it is parsed
                        // back here.
                        case "displaytype":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).DisplayType = (QuestionDisplayType)Enum.Parse(typeof(QuestionDisplayType), attr.InnerText);
                            }
                            break;
                        // The serialiser leaves out NotSpecified, so an absent attribute keeps the
                        // question's constructed selection type.
                        case "selectiontype":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).SelectionType = (SelectionType)Enum.Parse(typeof(SelectionType), attr.InnerText);
                            }
                            break;
                        // Questions and chart legends share this name. The serialiser writes
                        // Visibility on every question, but on a legend only when it is hidden.
                        case "visibility":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).Visibility = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is Legend)
                            {
                                ((Legend)templateObject).IsVisible = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // There is no empty check here. An empty RepeatParentGuid value throws in
                        // new Guid and only this attribute is skipped. The serialiser writes it
                        // only when it is set.
                        case "repeatparentguid":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).RepeatParent = new Guid(attr.InnerText);
                            }
                            break;
                        case "repeatparentanswerguid":
                            // These two attributes apply only to ContentLibraryQuestion. On other
                            // question types they are ignored.
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).RepeatParentAnswer = new Guid(attr.InnerText);
                            }
                            break;
                        case "repeatparentfieldname":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).RepeatParentField = attr.InnerText;
                            }
                            break;
                        case "constantvalue":
                            // A constant value clears every parent reference, so a filter compares
                            // against either a constant or a parent question, never both. If
                            // ParentQuestionGuid comes after it in the attribute list, it sets the
                            // parent again.
                            if (templateObject is Filter)
                            {
                                ((Filter)templateObject).ParentQuestionGuid = Guid.Empty;
                                ((Filter)templateObject).ParentAnswerGuid = Guid.Empty;
                                ((Filter)templateObject).ParentFieldName = "";
                                ((Filter)templateObject).IsAggregate = false;
                                ((Filter)templateObject).ConstantValue = attr.InnerText;
                            }
                            break;
                        // An empty value is skipped and leaves Guid.Empty. The serialiser treats
                        // that as a filter with no parent question and writes ConstantValue for
                        // it.
                        case "parentquestionguid":
                            if (templateObject is Filter && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                ((Filter)templateObject).ParentQuestionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "parentanswerguid":
                            if (templateObject is Filter && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                ((Filter)templateObject).ParentAnswerGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // ConstantValue clears this field, so whichever of ParentFieldName and
                        // ConstantValue comes later in the attribute list decides the result.
                        case "parentfieldname":
                            if (templateObject is Filter)
                            {
                                ((Filter)templateObject).ParentFieldName = attr.InnerText;
                            }
                            break;
                        // The serialiser writes IsAggregate only when the filter has a parent
                        // question and the flag is true. A ConstantValue attribute read later
                        // resets it to false.
                        case "isaggregate":
                            if (templateObject is Filter)
                            {
                                ((Filter)templateObject).IsAggregate = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // ChildField is stored as FieldName. CreateFilters writes FieldName back
                        // under the ChildField name when it is not empty.
                        case "childfield":
                            if (templateObject is Filter)
                            {
                                ((Filter)templateObject).FieldName = attr.InnerText;
                            }
                            break;
                        case "comparisontype":
                            // Filter comparison types are only accepted in numeric form. A
                            // non-numeric value is skipped and is not passed to Enum.Parse.
                            if (templateObject is Filter && Information.IsNumeric(attr.InnerText))
                            {
                                ((Filter)templateObject).ComparisonType = (ComparisonType)Enum.Parse(typeof(ComparisonType), attr.InnerText);
                            }
                            else if (templateObject is ValidationRule)
                            {
                                ((ValidationRule)templateObject).ComparisonType = (ComparisonType)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // Empty values are skipped. The serialiser leaves DataServiceGuid out when
                        // it is Guid.Empty, so on both sides an absent attribute means none.
                        case "dataserviceguid":
                            if (templateObject is DatasourceQuestion && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                ((DatasourceQuestion)templateObject).DataSourceGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "dataobjectguid":
                            if (templateObject is DatasourceQuestion && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                ((DatasourceQuestion)templateObject).DataObjectGuid = new Guid(attr.InnerText);
                                // The data source metadata is fetched as soon as the object Guid
                                // is known. DataServiceGuid must come before DataObjectGuid in the
                                // attributes, or the service lookup uses whatever DataSourceGuid
                                // held before.
                                LoadDatasource((DatasourceQuestion)templateObject);
                            }
                            break;
                        // DisplayField and ValueField are plain strings copied as written. The
                        // serialiser leaves them out when they are empty.
                        case "displayfield":
                            if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).DisplayField = attr.InnerText;
                            }
                            break;
                        case "valuefield":
                            if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).ValueField = attr.InnerText;
                            }
                            break;
                        // For an Action, RepeatSource carries the repeater's Guid rather than a
                        // flag. This matches CreateActions, which writes RepeaterGuid under this
                        // name for repeated actions.
                        case "repeatsource":
                            if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is Group)
                            {
                                ((Group)templateObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is Section)
                            {
                                ((Section)templateObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is Action)
                            {
                                ((Action)templateObject).RepeaterGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // Convert.ToInt32 accepts only whole-number text, so a value such as 10.5
                        // throws and this attribute is skipped.
                        case "maxlength":
                            if (templateObject is UserPromptQuestion)
                            {
                                ((UserPromptQuestion)templateObject).MaxLength = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // User prompt and rich text questions share TextRows. The serialiser
                        // writes it only when it is greater than zero.
                        case "textrows":
                            if (templateObject is UserPromptQuestion)
                            {
                                ((UserPromptQuestion)templateObject).TextRows = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).TextRows = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "datatablerepeatbookmark":
                            if (templateObject is DatasourceQuestion && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                DatasourceQuestion datasource = (DatasourceQuestion)templateObject;
                                // A comma-separated legacy list. Every name becomes a
                                // Bookmark-type reference, and the spaces around commas are kept.
                                string[] repeatPlaceholders = attr.InnerText.Split(',');

                                // This replaces the whole list, so it also drops any
                                // RepeatPlaceholder children read earlier for the same object.
                                datasource.RepeatPlaceholders = new List<PlaceholderReference>(repeatPlaceholders.Select(name => new PlaceholderReference() { Name = name, Type = PlaceholderType.Bookmark }));
                            }
                            break;
                        // The serialiser writes AllowUserUpload only when it is true, as the
                        // bool's ToString text.
                        case "allowuserupload":
                            if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).AllowUserUpload = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser writes any restriction other than Text as its integer
                        // value, which Enum.Parse reads back.
                        case "contenttyperestriction":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).ContentTypeRestriction = (ContentType)System.Enum.Parse(typeof(ContentType), attr.InnerText);
                            }
                            break;
                        // The serialiser writes FormatString before FieldName on each Answer
                        // element. The FieldName case below depends on that order for Datasource
                        // answers.
                        case "formatstring":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).FormatString = attr.InnerText;
                            }
                            break;
                        // On an Answer, the DefaultValue attribute fills ConstantValue. The
                        // serialiser writes ConstantValue back under the DefaultValue name.
                        case "defaultvalue":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).DefaultValue = attr.InnerText;
                            }
                            else if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ConstantValue = attr.InnerText;
                            }
                            break;
                        // Read for GroupLogic questions. The serialiser drops the reference when
                        // the question displays as a ComboBox.
                        case "defaultquestionreference":
                            if (templateObject is GroupLogicQuestion)
                            {
                                ((GroupLogicQuestion)templateObject).DefaultQuestionReference = new Guid(attr.InnerText);
                            }
                            break;
                        // These content library flags are read for every ContentLibraryQuestion,
                        // although the serialiser writes some of them only for visible questions
                        // of certain display types.
                        case "allowaddtocontentlibrary":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).AllowAddToContentLibrary = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // A Guid with no empty check. An empty value throws and leaves
                        // ContentFolder as it was.
                        case "contentfolder":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).ContentFolder = new Guid(attr.InnerText);
                            }
                            break;
                        // The serialiser always writes the barcode attributes together for barcode
                        // questions, with type and code location as integers.
                        case "barcodetype":
                            if (templateObject is BarcodeQuestion)
                            {
                                ((BarcodeQuestion)templateObject).BarcodeType = (BarcodeType)Enum.Parse(typeof(BarcodeType), attr.InnerText);
                            }
                            break;
                        case "allowedit":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).AllowEdit = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser writes ContentItemGuid for visible ExistingContent
                        // questions even when it is Guid.Empty. The parse then succeeds and stores
                        // the empty Guid.
                        case "contentitemguid":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).ExistingContentItemGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "restrictionfolder":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).ContentFolderRestriction = new Guid(attr.InnerText);
                            }
                            break;
                        case "attachmentfilename":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).AttachmentFileName = attr.InnerText;
                            }
                            break;
                        // ValidExtensions is stored as the single string that was written, without
                        // splitting it.
                        case "validextensions":
                            if (templateObject is ContentLibraryQuestion)
                            {
                                ((ContentLibraryQuestion)templateObject).ValidExtensions = attr.InnerText;
                            }
                            break;
                        // BarcodeSubType is a plain integer, with no enum check.
                        case "barcodesubtype":
                            if (templateObject is BarcodeQuestion)
                            {
                                ((BarcodeQuestion)templateObject).BarcodeSubType = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "barcodecodelocation":
                            if (templateObject is BarcodeQuestion)
                            {
                                ((BarcodeQuestion)templateObject).BarcodeCodeLocation = (BarcodeCodeLocation)Enum.Parse(typeof(BarcodeCodeLocation), attr.InnerText);
                            }
                            break;
                        // Parsed with the invariant culture, so a value like 1.5 reads the same
                        // whatever the machine's locale. The serialiser writes Rotation with the
                        // same culture.
                        case "rotation":
                            if (templateObject is BarcodeQuestion)
                            {
                                ((BarcodeQuestion)templateObject).Rotation = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        // Answers and auto-logic rules both carry a Formula string. CreateRules
                        // writes a rule's Formula only when it is not empty.
                        case "formula":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).Formula = attr.InnerText;
                            }
                            else if (templateObject is Rule)
                            {
                                ((Rule)templateObject).Formula = attr.InnerText;
                            }
                            break;
                        // TagValue exists only on LogicAnswer. The serialiser checks the same type
                        // before writing it.
                        case "tagvalue":
                            if (templateObject is LogicAnswer)
                            {
                                ((LogicAnswer)templateObject).TagValue = attr.InnerText;
                            }
                            break;
                        // Image sizes use the invariant culture. The serialiser leaves them out
                        // when they are zero, so zero and absent mean the same.
                        case "imagemaxheight":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ImageMaxHeight = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        case "imagemaxwidth":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ImageMaxWidth = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        // The serialiser writes ImageStretchToFit only when it is true.
                        case "imagestretchtofit":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ImageStretchToFit = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser leaves this out when the unit is -1, so an absent
                        // attribute leaves the unit the Answer was created with.
                        case "imageunitofmeasure":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ImageUnitOfMeasure = (UnitsOfMeasure)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        #endregion
                        #region Answer
                        case "fieldname":
                            if (templateObject is Answer)
                            {
                                // parent is cast to Question before its null check below, so an
                                // Answer always has to be parsed with its owning question as
                                // parent.
                                switch (((Question)parent).QuestionTypeID)
                                {
                                    // AddressPrompt and Datasource answers share this branch. Only
                                    // Datasource answers go on to the concatenation check below.
                                    case QuestionType.QuestionTypeEnum.AddressPrompt:
                                    case QuestionType.QuestionTypeEnum.Datasource:
                                        ((Answer)templateObject).DataField = attr.InnerText;
                                        // For Datasource answers, an empty FieldName with a
                                        // bracketed FormatString such as "[First] [Last]" marks a
                                        // concatenated answer. Any non-empty field name turns
                                        // concatenation off.
                                        if (parent != null && ((Question)parent).QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                                        {
                                            // Example: an empty FieldName with FormatString First
                                            // (no brackets) leaves Concatenate untouched. If
                                            // FormatString is null, the ToString call throws.
                                            // DataField has already been set by then, so only the
                                            // Concatenate step is lost.
                                            if (string.IsNullOrEmpty(((Answer)templateObject).DataField))
                                            {
                                                // This uses FormatString as it stands at this point,
                                                // so a FormatString attribute that comes later in
                                                // the list is not taken into account.
                                                if (((Answer)templateObject).FormatString.ToString().StartsWith("[") && ((Answer)templateObject).FormatString.ToString().EndsWith("]"))
                                                {
                                                    ((DatasourceAnswer)templateObject).Concatenate = true;
                                                }
                                            }
                                            else
                                            {
                                                ((DatasourceAnswer)templateObject).Concatenate = false;
                                            }
                                        }
                                        break;
                                    // Variable answers keep the field name with no concatenation
                                    // handling. FieldName on any other question type is ignored.
                                    case QuestionType.QuestionTypeEnum.Variable:
                                        ((Answer)templateObject).DataField = attr.InnerText;
                                        break;
                                    }
                            }
                            break;
                        case "hidevalue":
                            if (templateObject is LogicAnswer)
                            {
                                switch (Strings.LCase(attr.InnerText))
                                {
                                    case "y":
                                    // Only values starting with y, t or 1 count as true. Any other
                                    // value, "yes" included, sets false.
                                    case "t":
                                    case "1":
                                        ((LogicAnswer)templateObject).HideValue = true;
                                        break;
                                    default:
                                        ((LogicAnswer)templateObject).HideValue = false;
                                        break;
                                }
                            }
                            break;
                        // The serialiser writes WritebackField only when it is not empty.
                        case "writebackfield":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).WritebackField = attr.InnerText;
                            }
                            break;
                        // DisplayText is copied as written, and the serialiser leaves it out when
                        // it is empty.
                        case "displaytext":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).DisplayText = attr.InnerText;
                            }
                            break;
                        // Answers and questions share this flag. The serialiser always writes it
                        // on answers, but on questions only when the question is visible and the
                        // flag is set.
                        case "savetoanswerfile":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).SaveToAnswerFile = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is Question)
                            {
                                ((Question)templateObject).SaveToAnswerFile = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // Read as an integer. The serialiser leaves it out for SaveByName and
                        // writes a label only for SaveByLabel.
                        case "savetoanswerfileby":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).SaveToAnswerFileBy = (Answer.SaveAnswerByEnum)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // AnswerFileLabel fills SaveToAnswerFileLabel on answers and questions
                        // alike.
                        case "answerfilelabel":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).SaveToAnswerFileLabel = attr.InnerText;
                            }
                            else if (templateObject is Question)
                            {
                                ((Question)templateObject).SaveToAnswerFileLabel = attr.InnerText;
                            }
                            break;
                        // Only DatasourceAnswer has conversion settings. The serialiser writes
                        // DataConvertType and DataConvertPattern together, and only when the type
                        // is not None.
                        case "dataconverttype":
                            if (templateObject is DatasourceAnswer)
                            {
                                ((DatasourceAnswer)templateObject).DataConvertType = (DataConvertType)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "dataconvertpattern":
                            if (templateObject is DatasourceAnswer)
                            {
                                ((DatasourceAnswer)templateObject).DataConvertPattern = attr.InnerText;
                            }
                            break;
                        // The serialiser writes DefaultSelected as 1, and only for selected
                        // GroupLogic answers.
                        case "defaultselected":
                            if (templateObject is GroupLogicAnswer)
                            {
                                ((GroupLogicAnswer)templateObject).IsDefaultSelected = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        #endregion
                        #region Bookmark
                        // CloseGap and CloseGapType are matched only so they are ignored.
                        // CloseGapType is read directly while handling CloseGapBookmark.
                        case "closegap":
                            break;
                        // CloseGapType is read straight from the element's attributes, so its
                        // position relative to CloseGapBookmark does not matter. Example:
                        // CloseGapBookmark=X with no CloseGapType gives a reference to X with the
                        // enum's default type.
                        case "closegapbookmark":
                            if (templateObject is Placeholder)
                            {
                                PlaceholderType placeholderType = default(PlaceholderType);
                                if (xmlNode.Attributes["CloseGapType"] != null)
                                {
                                    placeholderType = (PlaceholderType)Enum.Parse(typeof(PlaceholderType), xmlNode.Attributes["CloseGapType"].Value);
                                }
                                ((Placeholder)templateObject).CloseGapPlaceholder = new PlaceholderReference() { Name = attr.InnerText, Type = placeholderType };
                            }
                            break;
                        case "closegaptype":
                            break;
                        case "external":
                            if (templateObject is Placeholder)
                            {
                                ((Placeholder)templateObject).External = GeneralFunctions.ToBool(attr.InnerText);
                                // An external placeholder never keeps a document Guid. This check,
                                // together with the one on DocumentGuid, clears it whichever of
                                // the two attributes is read first.
                                if (((Placeholder)templateObject).External)
                                {
                                    ((Placeholder)templateObject).DocumentGuid = Guid.Empty;
                                }
                            }
                            break;
                        // The serialiser writes ReverseHideValue only when it is true.
                        case "reversehidevalue":
                            if (templateObject is Placeholder)
                            {
                                ((Placeholder)templateObject).ReverseHideValue = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // Empty or non-numeric values leave ContentImageScale unchanged. The
                        // serialiser leaves the attribute out when the scale is zero.
                        case "contentimagesizescale":
                            if (templateObject is Placeholder && !string.IsNullOrEmpty(attr.InnerText) && Information.IsNumeric(attr.InnerText))
                            {
                                ((Placeholder)templateObject).ContentImageScale = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        #endregion
                        // The Id attribute is shared. Content definitions, content items, workflow
                        // states and actions each read it into their own Guid field, and only the
                        // content item starts a lookup.
                        case "id":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).ContentDefinitionGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).ContentItemGuid = new Guid(attr.InnerText);

                                // The library entry is looked up as soon as the id is known,
                                // outside edit mode. Attributes read later, such as ContentTypeId,
                                // overwrite what the library returned.
                                LoadContentItem((ContentItem)templateObject);
                            }
                            else if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).Id = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Action)
                            {
                                ((Action)templateObject).ID = new Guid(attr.InnerText);
                            }
                            break;
                        // On a Bookmark, InstanceId fills ContentId. The serialiser writes
                        // ContentId back under this name only when it is not Guid.Empty.
                        case "instanceid":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).ContentInstanceId = new Guid(attr.InnerText);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).ContentInstanceId = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Placeholder)
                            {
                                ((Placeholder)templateObject).ContentId = new Guid(attr.InnerText);
                            }
                            break;
                        // Only ContentItem owners take AnswerGuid in this case.
                        case "answerguid":
                            if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).AnswerGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // BusinessUnitGuid comes from the template element, not from the
                        // controller's m_BusinessUnitGuid.
                        case "businessunitguid":
                            if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).BusinessUnitGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "contenttypeid":
                            if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).ContentTypeId = (ContentType)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // Description applies only to sections. The serialiser leaves it out when
                        // it is empty.
                        case "description":
                            if (templateObject is Section)
                            {
                                ((Section)templateObject).Description = attr.InnerText;
                            }
                            break;
                        // Content definitions and items share the size attributes, parsed with the
                        // invariant culture. The serialiser always writes them for definitions,
                        // but for items only when the content type is Image.
                        case "maxheight":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).MaxHeight = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).MaxHeight = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        case "maxwidth":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).MaxWidth = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).MaxWidth = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        // Units are stored as integers and cast to UnitsOfMeasure without a range
                        // check.
                        case "unitofmeasure":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).UnitOfMeasure = (UnitsOfMeasure)Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).UnitOfMeasure = (UnitsOfMeasure)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // StretchToFit is written as the bool's ToString text and read back with
                        // ToBool.
                        case "stretchtofit":
                            if (templateObject is ContentDefinition)
                            {
                                ((ContentDefinition)templateObject).StretchToFit = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            else if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).StretchToFit = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser writes AttachmentName only for items whose content type
                        // is Attachment.
                        case "attachmentname":
                            if (templateObject is ContentItem)
                            {
                                ((ContentItem)templateObject).AttachmentName = attr.InnerText;
                            }
                            break;
                        // TemplateGuid is stamped from m_Wizard as soon as MetadataGuid is read,
                        // not from any attribute of this element.
                        case "metadataguid":
                            if (templateObject is MetadataElement)
                            {
                                ((MetadataElement)templateObject).MetadataGuid = new Guid(attr.InnerText);
                                ((MetadataElement)templateObject).TemplateGuid = m_Wizard.TemplateGuid;
                            }
                            break;
                        case "metadataname":
                            if (templateObject is MetadataElement)
                            {
                                ((MetadataElement)templateObject).Name = attr.InnerText;
                            }
                            break;
                        // An integer element type, stored without conversion to an enum.
                        case "metadatatypeid":
                            if (templateObject is MetadataElement)
                            {
                                ((MetadataElement)templateObject).ElementTypeId = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "metadatatext":
                            if (templateObject is MetadataElement)
                            {
                                ((MetadataElement)templateObject).FixedValue = attr.InnerText;
                            }
                            break;
                        case "metadataanswerguid":
                            if (templateObject is MetadataElement)
                            {
                                ((MetadataElement)templateObject).AnswerGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "routingoptionguid":
                        // The Routing… and ActionAttribute… names fill the same RoutingOption
                        // fields. Action inputs reuse the routing option shape.
                        case "actioninputguid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).RoutingOptionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // Only RoutingOption elements under RoutingInfo carry RoutingTypeId.
                        // CreateActions writes no type for action inputs.
                        case "routingtypeid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).RoutingTypeId = new Guid(attr.InnerText);
                            }
                            break;
                        case "routingelementtypeid":
                        case "actionattributeid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).ElementTypeId = new Guid(attr.InnerText);
                            }
                            break;
                        case "routingsourcetypeid":
                        case "actionattributesourcetypeid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).SourceType = (RoutingSourceType)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "routingquestionguid":
                        case "actionattributequestionguid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).QuestionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "routinganswerguid":
                        case "actionattributeanswerguid":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).AnswerGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "routingfieldname":
                        case "actionattributefieldname":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).FieldName = attr.InnerText;
                            }
                            break;
                        case "routingfixedvalue":
                        case "actionattributefixedvalue":
                            if (templateObject is RoutingOption)
                            {
                                ((RoutingOption)templateObject).FixedValue = attr.InnerText;
                            }
                            break;
                        // A TemplateBinary's DocumentGuid is read in LoadTemplateFromXml's first
                        // pass, before any Bookmark is parsed. The single-document bookmark
                        // default depends on that.
                        case "documentguid":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).DocumentGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Placeholder)
                            {
                                if (((Placeholder)templateObject).External)
                                {
                                    ((Placeholder)templateObject).DocumentGuid = Guid.Empty;
                                }
                                else
                                {
                                    ((Placeholder)templateObject).DocumentGuid = new Guid(attr.InnerText);
                                }
                            }
                            else if (templateObject is Cybevex.Model.ActionDocument)
                            {
                                ((Cybevex.Model.ActionDocument)templateObject).DocumentGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // DocumentName fills Name on the document binary.
                        case "documentname":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).Name = attr.InnerText;
                            }
                            break;
                        // FormatType is written as an integer and parsed back with Enum.Parse.
                        case "formattype":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).FormatType = (TemplateFormatType)Enum.Parse(typeof(TemplateFormatType), attr.InnerText);
                            }
                            break;
                        case "filename":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).FileName = attr.InnerText;
                            }
                            break;
                        // AllowNameChange is written as the bool's ToString text and read back
                        // with ToBool.
                        case "allownamechange":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).AllowNameChange = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "colour":
                            if (templateObject is DocumentBinary)
                            {
                                ((DocumentBinary)templateObject).Colour = (PlaceholderColour)Enum.Parse(typeof(PlaceholderColour), attr.InnerText);
                            }
                            break;
                        // Unlike ContentImageSizeScale, there is no numeric guard, so a bad value
                        // throws and only this attribute is skipped.
                        case "imagesizescale":
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ImageSizeScale = Single.Parse(attr.InnerText, System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            break;
                        case "providername":
                            // ProviderName is matched so it is ignored.
                            if (templateObject is DataSource)
                            {

                            }
                            break;
                        // Validation rule fields use integer casts. A rule's ID attribute is read
                        // by the rule element case, not by the id case above, which has no
                        // ValidationRule branch.
                        case "ruletype":
                            if (templateObject is ValidationRule)
                            {
                                ((ValidationRule)templateObject).RuleType = (ValidationRuleType)Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "expression":
                            if (templateObject is ValidationRule)
                            {
                                ((ValidationRule)templateObject).Expression = attr.InnerText;
                            }
                            break;
                        // Expression and Message are copied as written. The serialiser always
                        // writes both.
                        case "message":
                            if (templateObject is ValidationRule)
                            {
                                ((ValidationRule)templateObject).Message = attr.InnerText;
                            }
                            break;
                        // Title is shared by five owner types, and the serialiser writes each one
                        // back only when it is not empty.
                        case "title":
                            if (templateObject is Section)
                            {
                                ((Section)templateObject).Title = attr.InnerText;
                            }
                            else if (templateObject is Column)
                            {
                                ((Column)templateObject).Title = attr.InnerText;
                            }
                            else if (templateObject is TabPage)
                            {
                                ((TabPage)templateObject).Title = attr.InnerText;
                            }
                            else if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).Title = attr.InnerText;
                            }
                            else if (templateObject is Axis)
                            {
                                ((Axis)templateObject).Title = attr.InnerText;
                            }
                            break;
                        // TextPosition is written by name through Enum.GetName and parsed back by
                        // name.
                        case "textposition":
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).TextPosition = (TextPosition)System.Enum.Parse(typeof(TextPosition), attr.InnerText);
                            }
                            break;
                        // Column width and the text box width of prompt and datasource questions
                        // share this name. The serialiser writes Width only when it is greater
                        // than zero.
                        case "width":
                            if (templateObject is Column)
                            {
                                ((Column)templateObject).Width = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is UserPromptQuestion)
                            {
                                ((UserPromptQuestion)templateObject).TextBoxWidth = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).TextBoxWidth = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // WidthType is written by name, and only when the column has a width.
                        case "widthtype":
                            if (templateObject is Column)
                            {
                                ((Column)templateObject).WidthType = (WidthType)System.Enum.Parse(typeof(WidthType), attr.InnerText);
                            }
                            break;
                        case "repeated":
                            // Boolean.Parse accepts only "True" or "False" in any case. A value
                            // such as "1" throws and that attribute is skipped, unlike the ToBool
                            // flags.
                            if (templateObject is Section)
                            {
                                ((Section)templateObject).IsRepeated = Boolean.Parse(attr.InnerText);
                            }
                            else if (templateObject is Group)
                            {
                                ((Group)templateObject).IsRepeated = Boolean.Parse(attr.InnerText);
                            }
                            break;
                        // Uses the same comma split as DataTableRepeatBookmark. Example: A,B gives
                        // Bookmark references named A and B, while A, B gives A and a name that
                        // starts with a space.
                        case "repeatbookmark":
                            if (templateObject is Section && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                Section section = (Section)templateObject;
                                string[] repeatPlaceholders = attr.InnerText.Split(',');

                                section.RepeatPlaceholders = new List<PlaceholderReference>(repeatPlaceholders.Select(name => new PlaceholderReference() { Name = name, Type = PlaceholderType.Bookmark }));
                            }
                            else if (templateObject is Group && !string.IsNullOrEmpty(attr.InnerText))
                            {
                                Group group = (Group)templateObject;
                                string[] repeatPlaceholders = attr.InnerText.Split(',');

                                group.RepeatPlaceholders = new List<PlaceholderReference>(repeatPlaceholders.Select(name => new PlaceholderReference() { Name = name, Type = PlaceholderType.Bookmark }));
                            }
                            break;
                        // RepeatTitle is written whenever the group is repeated, even when it is
                        // empty.
                        case "repeattitle":
                            if (templateObject is Group)
                            {
                                ((Group)templateObject).RepeatTitle = attr.InnerText;
                            }
                            break;
                        // GroupBy is written only when it is true.
                        case "groupby":
                            if (templateObject is Column)
                            {
                                ((Column)templateObject).GroupBy = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // Conditions and auto-logic rules share QID and AID. The serialiser writes
                        // each one only when it is not Guid.Empty.
                        case "qid":
                            if (templateObject is Condition)
                            {
                                ((Condition)templateObject).QuestionGuid = new Guid(attr.InnerText);
                            }
                            else if (templateObject is Rule)
                            {
                                ((Rule)templateObject).QuestionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "aid":
                            // An empty AID is allowed, and the condition then keeps its default
                            // answer Guid.
                            if (!string.IsNullOrEmpty(attr.InnerText))
                            {
                                // Inside the non-empty check, Condition and Rule are the only
                                // owners. An AID on any other element is ignored.
                                if (templateObject is Condition)
                                {
                                    ((Condition)templateObject).AnswerGuid = new Guid(attr.InnerText);
                                }
                                else if (templateObject is Rule)
                                {
                                    ((Rule)templateObject).AnswerGuid = new Guid(attr.InnerText);
                                }
                            }
                            break;
                        // Empty values are skipped. This matches the serialiser, which writes
                        // ActionID and ActionOutput only when they are not Guid.Empty.
                        case "actionid":
                            if (!string.IsNullOrEmpty(attr.InnerText) && templateObject is Condition)
                            {
                                ((Condition)templateObject).ActionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "actionoutput":
                            if (!string.IsNullOrEmpty(attr.InnerText) && templateObject is Condition)
                            {
                                ((Condition)templateObject).ActionOutputGuid = new Guid(attr.InnerText);
                            }
                            break;
                        // CreateConditions and CreateRules write Compare as the enum name. A
                        // numeric string parses as well.
                        case "compare":
                            if (templateObject is Condition)
                            {
                                ((Condition)templateObject).ComparisonType = (ClauseComparisonType)Enum.Parse(typeof(ClauseComparisonType), attr.InnerText);
                            }
                            else if (templateObject is Rule)
                            {
                                ((Rule)templateObject).ComparisonType = (ClauseComparisonType)Enum.Parse(typeof(ClauseComparisonType), attr.InnerText);
                            }
                            break;
                        // The comparison value is copied as text. The serialiser always writes it.
                        case "value":
                            if (templateObject is Condition)
                            {
                                ((Condition)templateObject).CompareTo = attr.InnerText;
                            }
                            else if (templateObject is Rule)
                            {
                                ((Rule)templateObject).CompareTo = attr.InnerText;
                            }
                            break;
                        // DisplayDirection is written as an integer, and only when it is not
                        // Vertical.
                        case "displaydirection":
                            if (templateObject is GroupLogicQuestion)
                            {
                                ((GroupLogicQuestion)templateObject).DisplayDirection = (DisplayDirection)Enum.Parse(typeof(DisplayDirection), attr.InnerText);
                            }
                            break;
                        // Sort directions are always written as integers.
                        case "direction":
                            if (templateObject is SortField)
                            {
                                ((SortField)templateObject).Direction = (SortFieldDirection)Enum.Parse(typeof(SortFieldDirection), attr.InnerText);
                            }
                            break;
                        // Conditions and rules use separate parent type enums under the same
                        // attribute name. CreateConditions leaves it out for NotSpecified, while
                        // CreateRules always writes it.
                        case "parenttype":
                            if (templateObject is Condition)
                            {
                                ((Condition)templateObject).ParentType = (ConditionParentType)Enum.Parse(typeof(ConditionParentType), attr.InnerText);
                            }
                            else if (templateObject is Rule)
                            {
                                ((Rule)templateObject).ParentType = (RuleParentType)Enum.Parse(typeof(RuleParentType), attr.InnerText);
                            }
                            break;
                        // The serialiser leaves RepChoice out when it is Every and writes other
                        // values as integers.
                        case "repchoice":
                            if (templateObject is Rule)
                            {
                                ((Rule)templateObject).EveryOrOneOf = (RepeaterChoice)Enum.Parse(typeof(RepeaterChoice), attr.InnerText);
                            }
                            break;
                        // The serialiser writes a series palette only when the chart's own palette
                        // is not Default.
                        case "colourpalette":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).ColourPalette = (ChartColourPalette)Enum.Parse(typeof(ChartColourPalette), attr.InnerText);
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).ColourPalette = (ChartColourPalette)Enum.Parse(typeof(ChartColourPalette), attr.InnerText);
                            }
                            break;
                        // Colours are plain integers. The serialiser treats -1 as unset for the
                        // chart, chart area and axes, but always writes the series and legend
                        // colours.
                        case "backcolour":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).BackColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).BackColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Legend)
                            {
                                ((Legend)templateObject).BackColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is ChartArea)
                            {
                                ((ChartArea)templateObject).BackColour = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "borderlinecolour":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).BorderlineColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).BorderlineColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Legend)
                            {
                                ((Legend)templateObject).BorderlineColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is ChartArea)
                            {
                                ((ChartArea)templateObject).BorderlineColour = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Axis)
                            {
                                ((Axis)templateObject).BorderlineColour = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // Dash styles are written as integers, and only when they differ from
                        // Solid.
                        case "borderlinedashstyle":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Enum.Parse(typeof(ChartBorderlineDashStyle), attr.InnerText);
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Enum.Parse(typeof(ChartBorderlineDashStyle), attr.InnerText);
                            }
                            else if (templateObject is Legend)
                            {
                                ((Legend)templateObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Enum.Parse(typeof(ChartBorderlineDashStyle), attr.InnerText);
                            }
                            else if (templateObject is ChartArea)
                            {
                                ((ChartArea)templateObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Enum.Parse(typeof(ChartBorderlineDashStyle), attr.InnerText);
                            }
                            else if (templateObject is Axis)
                            {
                                ((Axis)templateObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Enum.Parse(typeof(ChartBorderlineDashStyle), attr.InnerText);
                            }
                            break;
                        // Borderline widths are written only when they differ from 1.
                        case "borderlinewidth":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).BorderlineWidth = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Series)
                            {
                                ((Series)templateObject).BorderlineWidth = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Legend)
                            {
                                ((Legend)templateObject).BorderlineWidth = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is ChartArea)
                            {
                                ((ChartArea)templateObject).BorderlineWidth = Convert.ToInt32(attr.InnerText);
                            }
                            else if (templateObject is Axis)
                            {
                                ((Axis)templateObject).BorderlineWidth = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        // ChartType is written only when it is not Column.
                        case "charttype":
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).ChartType = (ChartType)Enum.Parse(typeof(ChartType), attr.InnerText);
                            }
                            break;
                        // The serialiser always writes DataQuestionGuid, CategoriesAnswer and
                        // ValueAnswer for the first series, even when they are empty.
                        case "dataquestionguid":
                            if (templateObject is Series)
                            {
                                ((Series)templateObject).DataQuestionGuid = new Guid(attr.InnerText);
                            }
                            break;
                        case "categoriesanswer":
                            if (templateObject is Series)
                            {
                                ((Series)templateObject).CategoriesAnswer = new Guid(attr.InnerText);
                            }
                            break;
                        case "valueanswer":
                            if (templateObject is Series)
                            {
                                ((Series)templateObject).ValueAnswer = new Guid(attr.InnerText);
                            }
                            break;
                        // The serialiser always writes legend Docking and Alignment as integers.
                        case "docking":
                            if (templateObject is Legend)
                            {
                                ((Legend)templateObject).Docking = (Docking)Enum.Parse(typeof(Docking), attr.InnerText);
                            }
                            break;
                        // Legend and axis alignment share this attribute name and enum.
                        case "alignment":
                            if (templateObject is Legend)
                            {
                                ((Legend)templateObject).Alignment = (StringAlignment)Enum.Parse(typeof(StringAlignment), attr.InnerText);
                            }
                            else if (templateObject is Axis)
                            {
                                ((Axis)templateObject).Alignment = (StringAlignment)Enum.Parse(typeof(StringAlignment), attr.InnerText);
                            }
                            break;
                        // The axis Hide flags are written only when they are true.
                        case "hidetitle":
                            if (templateObject is Axis)
                            {
                                ((Axis)templateObject).HideTitle = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "hidelabels":
                            if (templateObject is Axis)
                            {
                                ((Axis)templateObject).HideLabels = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "hidefirstandlastlabels":
                            if (templateObject is Axis)
                            {
                                ((Axis)templateObject).HideFirstAndLastLabels = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // StyleName is written only when it is not empty.
                        case "stylename":
                            if (templateObject is AutoLogicAnswer)
                            {
                                ((AutoLogicAnswer)templateObject).StyleName = attr.InnerText;
                            }
                            break;
                        // The serialiser always writes DisplayImportOptions for sections, as the
                        // bool's text.
                        case "displayimportoptions":
                            if (templateObject is Section)
                            {
                                ((Section)templateObject).DisplayImportOptions = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The rich text toolbar flags are written only when true, as the bool's
                        // text.
                        case "showbullets":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowBullets = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "showcopyandpaste":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowCopyAndPaste = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "showhyperlink":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowHyperlink = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "showspellcheck":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowSpellCheck = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "showstyles":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowStyles = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        case "showtables":
                            if (templateObject is RichTextQuestion)
                            {
                                ((RichTextQuestion)templateObject).ShowTables = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // The serialiser leaves TransitionType out for OnSpecifiedConditions and
                        // writes other values as integers.
                        case "transitiontype":
                            if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).TransitionType = (StateTransitionType)Enum.Parse(typeof(StateTransitionType), attr.InnerText);
                            }
                            break;
                        // Expires is written as 1, and the three expiry settings are written only
                        // together with it.
                        case "expires":
                            if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).Expires = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // ExpireAfter is a whole number. Non-integer text throws and the attribute
                        // is skipped.
                        case "expireafter":
                            if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).ExpireAfter = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                        case "expiryemailsubject":
                            if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).ExpiryEmailSubject = attr.InnerText;
                            }
                            break;
                        case "expiryemailbody":
                            if (templateObject is WorkflowState)
                            {
                                ((WorkflowState)templateObject).ExpiryEmailBody = attr.InnerText;
                            }
                            break;
                        // StateId names the target state by Guid. The link to the state object is
                        // not resolved here.
                        case "stateid":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).StateId = new Guid(attr.InnerText);
                            }
                            break;
                        // SendTo is written as an integer.
                        case "sendto":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendTo = (StateTransitionSendTo)Enum.Parse(typeof(StateTransitionSendTo), attr.InnerText);
                            }
                            break;
                        // SendToUser and SendToGroup are written only when they are not
                        // Guid.Empty.
                        case "sendtouser":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToUser = new Guid(attr.InnerText);
                            }
                            break;
                        case "sendtogroup":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToGroup = new Guid(attr.InnerText);
                            }
                            break;
                        case "sendtoname":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToName = attr.InnerText;
                            }
                            break;
                        case "senttorestrictsearch":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToRestrictSearch = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // SendToRestrictGroup is written only when SentToRestrictSearch is set,
                        // and then even when the group is Guid.Empty.
                        case "sendtorestrictgroup":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToRestrictGroup = new Guid(attr.InnerText);
                            }
                            break;
                        case "senttorestrictname":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).SendToRestrictName = attr.InnerText;
                            }
                            break;
                        // AllowReassign is written as 1, and only when it is true.
                        case "allowreassign":
                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).AllowReassign = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // Actions use IsRepeated with ToBool, whereas sections and groups use
                        // Repeated with Boolean.Parse.
                        case "isrepeated":
                            if (templateObject is Action)
                            {
                                ((Action)templateObject).IsRepeated = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // HasCustomDocuments is written as 1, and only when it is true.
                        case "hascustomdocuments":
                            if (templateObject is Action)
                            {
                                ((Action)templateObject).HasCustomDocuments = GeneralFunctions.ToBool(attr.InnerText);
                            }
                            break;
                        // Format is written as an integer, and only when it is not NotSet.
                        case "format":
                            if (templateObject is Cybevex.Model.ActionDocument)
                            {
                                ((Cybevex.Model.ActionDocument)templateObject).Format = (OutputType)Enum.Parse(typeof(OutputType), attr.InnerText);
                            }
                            break;
                        // Type is written by name through ToString and parsed back by name.
                        case "type":
                            if (templateObject is Cybevex.Model.ActionDocument)
                            {
                                ((Cybevex.Model.ActionDocument)templateObject).Type = (ActionDocumentType)Enum.Parse(typeof(ActionDocumentType), attr.InnerText);
                            }
                            break;
                        case "maximum":
                            if (templateObject is Section)
                            {
                                ((Section)templateObject).MaximumRepeats = Convert.ToInt32(attr.InnerText);
                            }
                            // This is a plain if, not else-if, unlike the rest of the switch. The
                            // two types are checked independently.
                            if (templateObject is Group)
                            {
                                ((Group)templateObject).MaximumRepeats = Convert.ToInt32(attr.InnerText);
                            }
                            break;
                    }
                    }
                    catch (Exception)
                    {
                    }
                }

                // Child elements are handled after all attributes, so a child's handler can rely
                // on the fields set from its parent's attributes (for example QuestionTypeID
                // before Answer).
                foreach (XmlNode child_loopVariable in xmlNode.ChildNodes)
                {
                    child = child_loopVariable;
                    // Lower-casing lets the case labels match any capitalisation, but the clause
                    // handling below still tests the original child.Name and ParentNode.Name.
                    switch (Strings.LCase(child.Name))
                    {
                        case "headerinfo":
                        case "wizardinfo":
                        case "datasources":
                        case "binaryinfo":
                        case "xmlinfo":
                        case "metadatainfo":
                        case "routinginfo":
                            // Section elements are read with a null target. Their children then
                            // use m_NodeGroup and m_Wizard instead of a model object.
                            m_NodeGroup = Strings.LCase(child.Name);
                            ExtractNode(child, null);
                            break;
                        case "completioninfo":
                            m_NodeGroup = Strings.LCase(child.Name);
                            // CompletionInfo passes the Wizard itself so that a Conditions child
                            // inside it becomes FinishPageConditions.
                            ExtractNode(child, m_Wizard);
                            break;
                        // TemplateGuid is taken only inside HeaderInfo. Groups, metadata elements
                        // and routing options copy m_Wizard.TemplateGuid when they are parsed, so
                        // they get it only if HeaderInfo was read before them.
                        case "templateguid":
                            if (m_NodeGroup == "headerinfo" && !string.IsNullOrEmpty(child.InnerText))
                            {
                                m_Wizard.TemplateGuid = new Guid(child.InnerText);
                            }
                            break;
                        // Name sets both the wizard name and the template group name. A Name
                        // element read while m_NodeGroup holds anything else matches this case and
                        // changes nothing.
                        case "name":
                            if (m_NodeGroup == "headerinfo")
                            {
                                m_Wizard.Name = child.InnerText;
                                m_Wizard.TemplateGroupName = child.InnerText;
                            }
                            break;
                        // TemplateTypeId is written as an integer and parsed back with Enum.Parse.
                        case "templatetypeid":
                            if (m_NodeGroup == "headerinfo")
                            {
                                m_Wizard.TypeId = (Model.ProjectType)Enum.Parse(typeof(Model.ProjectType), child.InnerText);
                            }
                            break;
                        case "contentbookmark":
                            // The type is read from a sibling ContentBookmarkType element. It must
                            // sit under the same HeaderInfo, and it defaults when missing.
                            PlaceholderType placeholderType = default(PlaceholderType);
                            if (xmlNode.SelectSingleNode("ContentBookmarkType") != null)
                            {
                                placeholderType = (PlaceholderType)Enum.Parse(typeof(PlaceholderType), xmlNode.SelectSingleNode("ContentBookmarkType").InnerText);
                            }

                            if (m_NodeGroup == "headerinfo")
                            {
                                m_Wizard.ContentPlaceholder = new PlaceholderReference() { Name = child.InnerText, Type = placeholderType };
                            }
                            break;
                        // LayoutQuestionsFirst is read with ToBool. The serialiser writes the
                        // bool's text.
                        case "layoutquestionsfirst":
                            if (m_NodeGroup == "headerinfo")
                            {
                                m_Wizard.LayoutQuestionsFirst = GeneralFunctions.ToBool(child.InnerText);
                            }
                            break;
                        // Neither file name is gated on m_NodeGroup, so these elements take effect
                        // in any section.
                        case "defaultanswerfilename":
                            m_Wizard.DefaultAnswerFileName = child.InnerText;
                            break;
                        case "defaultinprogressfilename":
                            m_Wizard.DefaultInProgressFileName = child.InnerText;
                            break;
                        case "bookmarkgroup":
                            // The Guid and ID attributes are required. A missing one raises a null
                            // reference, and the outer catch then stops the walk over the
                            // remaining siblings.
                            if (string.IsNullOrEmpty(child.Attributes["Guid"].Value))
                            {
                                // The group shares the wizard-wide property state until SetLayout
                                // gives repeated groups their own store.
                                item = new Group(Guid.NewGuid(), (PropertyState)m_Wizard.WizardState.State);
                            }
                            else
                            {
                                item = new Group(new Guid(child.Attributes["Guid"].Value), (PropertyState)m_Wizard.WizardState.State);
                            }
                            ((Group)item).ID = Convert.ToInt32(Math.Abs(Convert.ToInt64(child.Attributes["ID"].Value)));
                            ((Group)item).ProjectGuid = m_Wizard.TemplateGuid;
                            // The ID above is read as a 64-bit value and made non-negative before
                            // narrowing. Example: -5 becomes 5, and a magnitude above
                            // Int32.MaxValue throws in Convert.ToInt32.
                            m_Wizard.Groups.Add((Group)item);
                            // The group's parent is passed as templateObject, which is null at
                            // this level.
                            ExtractNode(child, item, templateObject);
                            break;
                        case "question":
                            // QuestionFactory picks the concrete question class from TypeId, so
                            // the type-specific attribute cases above can match it.
                            item = QuestionFactory.Create(new Guid(child.Attributes["Guid"].Value), (QuestionType.QuestionTypeEnum)Enum.Parse(typeof(QuestionType.QuestionTypeEnum), child.Attributes["TypeId"].Value), m_Wizard.WizardState.State);
                            ((Question)item).ID = Convert.ToInt32(Math.Abs(Convert.ToInt64(child.Attributes["ID"].Value)));

                            // A Question outside a BookmarkGroup is still parsed but is attached
                            // to nothing.
                            if (templateObject is Group)
                            {
                                ((Group)templateObject).Questions.Add((Question)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        // DynamicParent elements are matched so that the walk skips them without
                        // descending into them.
                        case "dynamicparent":
                            break;
                        case "validationrules":
                            // With no owner, or an owner that is neither Question nor Answer, item
                            // keeps its earlier value and the rules are read into that object.
                            if (!(templateObject == null))
                            {
                                if (templateObject is Question)
                                {
                                    // The question's existing ValidationRules collection becomes
                                    // the target, so rules are added to it rather than replacing
                                    // it.
                                    item = ((Question)templateObject).ValidationRules;
                                }
                                else if (templateObject is Answer)
                                {
                                    item = ((Answer)templateObject).ValidationRules;
                                }
                                ExtractNode(child, item, templateObject);
                            }
                            break;
                        // The ID attribute must be a Guid. A Rule outside a ValidationRules owner
                        // is parsed but kept nowhere.
                        case "rule":
                            item = new ValidationRule();
                            ((ValidationRule)item).Id = new Guid(child.Attributes["ID"].Value);
                            if (templateObject is ValidationRules)
                            {
                                ((ValidationRules)templateObject).Add((ValidationRule)item);
                            }
                            ExtractNode(child, item, templateObject);
                            break;
                        case "answer":
                            // The answer class depends on the owning question's type. An Answer
                            // outside a Question fails the cast and ends the loop for the rest of
                            // the siblings.
                            item = AnswerFactory.Create(((Question)templateObject).QuestionTypeID);
                            ((Answer)item).ID = Convert.ToInt32(Math.Abs(Convert.ToInt64(child.Attributes["ID"].Value)));
                            ((Answer)item).AnswerGuid = new Guid(child.Attributes["Guid"].Value);
                            if (templateObject is Question)
                            {
                                ((Question)templateObject).Answers.Add((Answer)item);
                            }

                            // Answers are read with the question as parent, which the FieldName
                            // case requires.
                            ExtractNode(child, item, templateObject);
                            break;
                        case "contentdefinition":
                            // A content definition outside an Answer is parsed but kept nowhere.
                            item = new ContentDefinition();
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ContentDefinitions.Add((ContentDefinition)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        // A fresh Guid is set first. If an Id attribute is present it replaces the
                        // Guid and, outside edit mode, starts the library lookup. Otherwise the
                        // item keeps the random Guid.
                        case "contentitem":
                            item = new ContentItem();
                            ((ContentItem)item).ContentItemGuid = Guid.NewGuid();
                            if (templateObject is Answer)
                            {
                                ((Answer)templateObject).ContentItems.Add((ContentItem)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        case "bookmark":
                            item = new Placeholder();
                            if (templateObject is Answer)
                            {
                                // With exactly one document, bookmarks default to it. This matches
                                // the serialiser, which leaves DocumentGuid out for
                                // single-document templates.
                                if (m_Wizard.Documents.Count == 1)
                                {
                                    ((Placeholder)item).DocumentGuid = m_Wizard.Documents[0].DocumentGuid;
                                }
                                ((Answer)templateObject).Placeholders.Add((Placeholder)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        // The element is added after its attributes are read, whatever its owner.
                        // Under MetadataInfo the owner is null.
                        case "metadataelement":
                            item = new MetadataElement();
                            ExtractNode(child, item, templateObject);
                            m_Wizard.MetadataElements.Add((MetadataElement)item);
                            break;
                        // TemplateGuid is set before the attributes are read, and every routing
                        // option joins m_Wizard.RoutingOptions whatever its owner.
                        case "routingoption":
                            item = new RoutingOption();
                            ((RoutingOption)item).TemplateGuid = m_Wizard.TemplateGuid;
                            ExtractNode(child, item, templateObject);
                            m_Wizard.RoutingOptions.Add((RoutingOption)item);
                            break;
                        case "actioninput":
                            if (!(templateObject is Action))
                            {
                                // An ActionInput outside an Action is skipped.
                                continue;
                            }
                            // ActionInput also takes TemplateGuid from m_Wizard, and its
                            // attributes are read through the RoutingOption cases.
                            item = new ActionInput();
                            ((ActionInput)item).TemplateGuid = m_Wizard.TemplateGuid;
                            ExtractNode(child, item, templateObject);
                            ((Action)templateObject).ActionInputs.Add((ActionInput)item);
                            break;
                        case "layout":
                            // templateObject must implement ILayoutContainer. A Layout under
                            // anything else throws and stops the walk over this node's remaining
                            // children.
                            item = ((ILayoutContainer)templateObject).Layout;
                            // At the first Layout level the Group becomes the page, and nested
                            // layouts keep that same page for Control lookups.
                            ExtractNode(child, item, templateObject, currentPage == null ? (Group)templateObject : currentPage);
                            break;
                        // The Guid must name a question already in currentPage.Questions, so
                        // Question elements must come before the Layout that refers to them.
                        case "control":
                            ((List<ILayoutNode>)templateObject).Add((Question)currentPage.Questions.ItemById(new Guid(child.Attributes["Guid"].InnerText)));
                            break;
                        // A section starts on the page's property store, and SetLayout later
                        // reassigns stores, giving repeated sections their own. The section joins
                        // the layout list only after its attributes and children are read.
                        case "section":
                            item = new Section(currentPage.PropertyStateStore);
                            ExtractNode(child, item, templateObject, currentPage);
                            ((Section)item).Wizard = m_Wizard;
                            ((List<ILayoutNode>)templateObject).Add((Section)item);
                            break;
                        // Columns are added to the Section passed as templateObject, not to a
                        // layout list.
                        case "column":
                            item = new Column(currentPage.PropertyStateStore);
                            ExtractNode(child, item, templateObject, currentPage);
                            ((Section)templateObject).Columns.Add((Column)item);
                            break;
                        // Like sections, tab groups join the current layout list and get a
                        // reference to m_Wizard.
                        case "tabgroup":
                            item = new TabGroup(currentPage.PropertyStateStore) ;
                            ExtractNode(child, item, templateObject, currentPage);
                            ((TabGroup)item).Wizard = m_Wizard;
                            ((List<ILayoutNode>)templateObject).Add((TabGroup)item);
                            break;
                        // Tab pages are added to the TabGroup passed as templateObject.
                        case "tabpage":
                            item = new TabPage(currentPage.PropertyStateStore);
                            ExtractNode(child, item, templateObject, currentPage);
                            ((TabGroup)templateObject).TabPages.Add((TabPage)item);
                            break;
                        case "conditions":
                        case "visibleconditions":
                            // These wrapper elements add no model object. Their clause children
                            // are attached straight to templateObject, and the wrapper's name is
                            // checked through ParentNode.Name.
                            ExtractNode(child, templateObject, parent);
                            break;
                        // Rules and Filters wrappers pass through to the owner in the same way.
                        // The clause case then picks Rule or Filter from the owner's type and the
                        // wrapper's name.
                        case "rules":
                            ExtractNode(child, templateObject, parent);
                            break;
                        case "filters":
                            ExtractNode(child, templateObject, parent);
                            break;
                        case "cond":
                        case "or":
                        case "and":
                        case "alrule":
                        case "filter":
                            // Clause elements become Rule, Filter or Condition objects depending
                            // on the owner. Here an AutoLogic answer or a nested Rule yields
                            // Rules.
                            if (templateObject is Rule || templateObject is Answer && ((Answer)templateObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic)
                            {
                                // Auto-logic clauses nest. The first one becomes
                                // AutoLogicAnswer.Rules, and each deeper clause is added to its
                                // parent Rule.
                                item = new Rule();
                                // The element name is matched with exact case. "and" or "or"
                                // written in lower case fall to the default branch and become
                                // single conditions.
                                switch (child.Name)
                                {
                                    case "And":
                                        ((Rule)item).Type = ClauseType.And;
                                        break;
                                    case "Or":
                                        ((Rule)item).Type = ClauseType.Or;
                                        break;
                                    default:
                                        ((Rule)item).Type = ClauseType.Condition;
                                        break;
                                }
                                if (templateObject is Rule)
                                {
                                    ((Rule)templateObject).Add((Rule)item);
                                }
                                else if (templateObject is AutoLogicAnswer)
                                {
                                    ((AutoLogicAnswer)templateObject).Rules = (Rule)item;
                                }
                            }
                            else if (templateObject is Filter || (templateObject is Question && ((Question)templateObject).QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && child.ParentNode.Name == "Filters"))
                            {
                                // A Filter is created for clauses under another Filter, or
                                // directly under the Filters wrapper of a Datasource question.
                                item = new Filter();

                                switch (child.Name)
                                {
                                    case "And":
                                        ((Filter)item).Type = ClauseType.And;
                                        break;
                                    case "Or":
                                        ((Filter)item).Type = ClauseType.Or;
                                        break;
                                    default:
                                        ((Filter)item).Type = ClauseType.Condition;
                                        break;
                                }

                                // Nested filters copy the owning question from their parent
                                // filter, so every filter in one tree refers to the same
                                // DatasourceQuestion.
                                if (templateObject is Filter)
                                {
                                    ((Filter)item).Question = ((Filter)templateObject).Question;
                                    ((Filter)templateObject).Add((Filter)item);
                                }
                                else if (templateObject is DatasourceQuestion)
                                {
                                    ((Filter)item).Question = (DatasourceQuestion)templateObject;
                                    ((DatasourceQuestion)templateObject).Filters = (Filter)item;
                                }
                            }
                            else
                            {
                                // Everything else becomes a Condition, including clauses under a
                                // Datasource question that are wrapped in Conditions rather than
                                // Filters.
                                item = new Condition();

                                switch (child.Name)
                                {
                                    case "And":
                                        ((Condition)item).Type = ClauseType.And;
                                        break;
                                    case "Or":
                                        ((Condition)item).Type = ClauseType.Or;
                                        break;
                                    default:
                                        ((Condition)item).Type = ClauseType.Condition;
                                        break;
                                }

                                // Conditions wrapped in VisibleConditions go to VisibleConditions.
                                // Otherwise they go to ActiveConditions. The VisibleConditions
                                // branches must come before the ActiveConditions ones for each
                                // type.
                                if (templateObject is Condition)
                                {
                                    ((Condition)templateObject).Add((Condition)item);
                                }
                                else if (templateObject is Question && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((Question)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is TabGroup && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((TabGroup)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is TabPage && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((TabPage)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is Section && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((Section)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is Column && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((Column)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is Question)
                                {
                                    ((Question)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is TabGroup)
                                {
                                    ((TabGroup)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is TabPage)
                                {
                                    ((TabPage)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is Section)
                                {
                                    ((Section)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is Column)
                                {
                                    ((Column)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is Group && child.ParentNode.Name == "VisibleConditions")
                                {
                                    ((Group)templateObject).VisibleConditions = (Condition)item;
                                }
                                else if (templateObject is Group)
                                {
                                    ((Group)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is Answer)
                                {
                                    ((Answer)templateObject).ActiveConditions = (Condition)item;
                                }
                                else if (templateObject is DocumentBinary)
                                {
                                    ((Condition)item).PropertyStateStore = m_Wizard.WizardState.State;
                                    ((DocumentBinary)templateObject).Conditions = (Condition)item;
                                }
                                else if (templateObject is StateTransition)
                                {
                                    ((Condition)item).PropertyStateStore = m_Wizard.WizardState.State;
                                    ((StateTransition)templateObject).Conditions = (Condition)item;
                                }
                                else if (templateObject is Action)
                                {
                                    ((Condition)item).PropertyStateStore = m_Wizard.WizardState.State;
                                    ((Action)templateObject).Conditions = (Condition)item;
                                }
                                else if (templateObject is Wizard)
                                {
                                    ((Condition)item).PropertyStateStore = m_Wizard.WizardState.State;
                                    // The Wizard branch writes to m_Wizard rather than to
                                    // templateObject. Under CompletionInfo the two are the same
                                    // object.
                                    m_Wizard.FinishPageConditions = (Condition)item;
                                }
                            }

                            // The clause's children are read with the new clause as target, so
                            // nested And and Or elements build a tree.
                            ExtractNode(child, item, templateObject);
                            break;
                        // Sort fields are kept only for Datasource questions, in file order.
                        case "sortfield":
                            item = new SortField();
                            if (templateObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)templateObject).SortFields.Add((SortField)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        case "chartproperties":
                            item = new ChartProperties();
                            if (templateObject is ChartQuestion)
                            {
                                ((ChartQuestion)templateObject).Chart = (ChartProperties)item;
                            }
                            // The chart is read into the question's Chart even if it was not just
                            // assigned. A non-chart owner makes this cast throw.
                            ExtractNode(child, ((ChartQuestion)templateObject).Chart, templateObject);
                            break;
                        // Series, Legend, ChartArea and both axes attach to the ChartProperties
                        // passed as templateObject.
                        case "series":
                            item = new Series();
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).Series.Add((Series)item);
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        case "legend":
                            item = new Legend();
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).Legend = (Legend)item;
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        case "chartarea":
                            item = new ChartArea();
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).ChartArea = (ChartArea)item;
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        // AxisX and AxisY create separate Axis objects that share every attribute
                        // case.
                        case "axisx":
                            item = new Axis();
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).AxisX = (Axis)item;
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        case "axisy":
                            item = new Axis();
                            if (templateObject is ChartProperties)
                            {
                                ((ChartProperties)templateObject).AxisY = (Axis)item;
                            }

                            ExtractNode(child, item, templateObject);
                            break;
                        // Completion elements write straight to m_Wizard and are not gated on
                        // m_NodeGroup.
                        case "finishtitle":
                            m_Wizard.FinishTitle = child.InnerText;
                            break;
                        // FinishPageVisible is written as 0, and only when false. It is read back
                        // with ToBool.
                        case "finishpagevisible":
                            m_Wizard.FinishPageVisible = GeneralFunctions.ToBool(child.InnerText);
                            break;
                        case "generatebuttontext":
                            m_Wizard.GenerateButtonText = child.InnerText;
                            break;
                        case "generatingtext":
                            m_Wizard.GeneratingText = child.InnerText;
                            break;
                        // AllowDocumentDownload is written only for non-Forms templates, as 0 when
                        // false.
                        case "allowdocumentdownload":
                            m_Wizard.AllowDocumentDownload = GeneralFunctions.ToBool(child.InnerText);
                            break;
                        case "downloadpagetitle":
                            m_Wizard.DownloadPageTitle = child.InnerText;
                            break;
                        case "invalidprojecttext":
                            m_Wizard.InvalidProjectText = child.InnerText;
                            break;
                        case "generatebuttonlocation":
                            GenerateButtonLocation location = GenerateButtonLocation.BottomMiddle_Default;
                            // An unknown location falls back to the default rather than throwing.
                            if (!Enum.TryParse(child.InnerText, out location))
                            {
                                location = GenerateButtonLocation.BottomMiddle_Default;
                            }

                            m_Wizard.GenerateButtonLocation = location;
                            break;
                        case "action":
                            item = new Action();
                            // null is passed as parent, so an action's content never depends on
                            // where the Action element sits. Its owner is chosen afterwards.
                            ExtractNode(child, item, null);

                            if (templateObject is StateTransition)
                            {
                                ((StateTransition)templateObject).Actions.Add((Action)item);
                            }
                            else
                            {
                                // Actions under anything other than a StateTransition, including
                                // those directly under the root, join the wizard-level list.
                                m_Wizard.Actions.Add((Action)item);
                            }
                            break;
                        case "workflow":
                            // A Workflow element always starts a new workflow, discarding any
                            // earlier one.
                            m_Wizard.Workflow = new Workflow();
                            // The Workflow element's children keep the same owner, so State
                            // elements reach the state case with the wizard-level templateObject.
                            ExtractNode(child, templateObject, parent);
                            break;
                        case "state":
                            // The fixed start and finish ids map to their special state classes.
                            // Every other id is a plain state.
                            if (new Guid(child.Attributes["ID"].Value) == StartWorkflowState.FixedId)
                            {
                                item = new StartWorkflowState();
                            }
                            else if (new Guid(child.Attributes["ID"].Value) == FinishWorkflowState.FixedId)
                            {
                                item = new FinishWorkflowState();
                            }
                            else
                            {
                                item = new WorkflowState();
                            }

                            // Read with no parent or page. The state's Transition children get
                            // this state as templateObject.
                            ExtractNode(child, item);

                            // The list is created on the first State if the new Workflow does not
                            // already have one.
                            if (m_Wizard.Workflow.States == null)
                            {
                                m_Wizard.Workflow.States = new List<WorkflowState>();
                            }
                            m_Wizard.Workflow.States.Add((WorkflowState)item);
                            break;
                        // Each transition starts with an empty Condition on the wizard state. A
                        // Conditions child replaces it through the StateTransition branch of the
                        // clause case.
                        case "transition":
                            item = new StateTransition();
                            ((StateTransition)item).Conditions = new Condition();
                            ((StateTransition)item).Conditions.PropertyStateStore = m_Wizard.WizardState.State;
                            ExtractNode(child, item, templateObject);

                            // templateObject must be a WorkflowState. Transitions come only as
                            // children of a State element.
                            if (((WorkflowState)templateObject).Transitions == null)
                            {
                                ((WorkflowState)templateObject).Transitions = new List<StateTransition>();
                            }
                            ((WorkflowState)templateObject).Transitions.Add((StateTransition)item);
                            break;
                        // The owner's list is passed as the target, so the Name attribute case
                        // appends to it. Attributes are read before child elements, so these
                        // references are added to any list that a legacy RepeatBookmark attribute
                        // built.
                        case "repeatplaceholder":
                            if (templateObject is Group)
                            {
                                ExtractNode(child, ((Group)templateObject).RepeatPlaceholders, parent);
                            }
                            else if (templateObject is Section)
                            {
                                ExtractNode(child, ((Section)templateObject).RepeatPlaceholders, parent);
                            }
                            else if (templateObject is DatasourceQuestion)
                            {
                                ExtractNode(child, ((DatasourceQuestion)templateObject).RepeatPlaceholders, parent);
                            }
                            break;
                        // Document elements count only inside an Action and are skipped anywhere
                        // else.
                        case "document":
                            if (templateObject is Action)
                            {
                                item = new Cybevex.Model.ActionDocument();
                                ExtractNode(child, item, templateObject);
                                ((Action)templateObject).CustomDocuments.Add((Cybevex.Model.ActionDocument)item);
                            }
                            break;
                    }
                }
            }
            catch (Exception e1)
            {
            }
            finally
            {
                // These reset the locals only. Objects already added to the model keep their
                // references.
                item = null;
                attr = null;
                child = null;
            }
        }

        /// <summary>
        /// Wires back-references across the whole model after loading. Conditions and actions need
        /// these links to evaluate, and it runs only outside edit mode.
        /// </summary>
        private void SetParents()
        {
            // Each group is wired through its own SetParents, and then its layout tree is walked
            // separately.
            foreach (Group group in m_Wizard.Groups)
            {
                group.SetParents();
                // ToArray hands the recursive walk a copy of the group's layout list.
                SetParentsLayout(group.Layout.ToArray());
            }

            // Documents loaded by LoadTemplateFromXml always have a Condition, either the default
            // one or a parsed one, so the cast has an object to call.
            foreach (DocumentBinary doc in m_Wizard.Documents)
            {
                ((Condition)doc.Conditions).SetParents(m_Wizard);
            }

            // A template without a Workflow element leaves States null, which is why it is
            // checked. m_Wizard.Workflow itself is dereferenced without a check.
            if (m_Wizard.Workflow.States != null)
            {
                foreach (WorkflowState state in m_Wizard.Workflow.States)
                {
                    // Transitions can be null, because the loader creates the list only when a
                    // Transition element arrives.
                    if (state.Transitions != null)
                    {
                        foreach (StateTransition transition in state.Transitions)
                        {
                            transition.Conditions.SetParents(m_Wizard);
                        }
                    }
                }
            }

            // Only wizard-level actions are wired here. Actions read under a Transition sit in
            // that transition's Actions list.
            foreach (Action action in m_Wizard.Actions)
            {
                action.SetParents(m_Wizard);
            }

            // FinishPageConditions is dereferenced without a check, so it must be non-null on
            // every loaded Wizard.
            m_Wizard.FinishPageConditions.SetParents(m_Wizard);
        }

        /// <summary>
        /// Recurses through a layout tree. Containers are walked through Layout and structures
        /// through Items.
        /// </summary>
        private void SetParentsLayout(ILayoutNode[] nodes)
        {
            foreach (ILayoutNode item in nodes)
            {
                // The checks form an else-if chain. A Question is handled only as a question, and
                // a container only as a container, even if it is also a structure.
                if (item is Question)
                {
                    ((Question)item).SetParents();

                    // Set Datasource to top item if not visible initially
                    if (((Question)item).QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && !((Question)item).Visibility)
                    {
                        // Any exception while selecting the first row is ignored, and the
                        // selection stays as it was.
                        try
                        {
                            ((DatasourceQuestion)item).DataSource.SelectedIndex = 0;
                        }
                        catch (Exception ex)
                        {
                        }
                    }
                }
                else if (item is ILayoutContainer)
                {
                    // Among containers, only Column and TabPage get their own SetParents call. Any
                    // other container is only descended into.
                    if (item is Column)
                    {
                        ((Column)item).SetParents();
                    }
                    else if (item is TabPage)
                    {
                        ((TabPage)item).SetParents();
                    }

                    SetParentsLayout(((ILayoutContainer)item).Layout.ToArray());
                }
                else if (item is ILayoutStructure)
                {
                    // Section and TabGroup are the structures wired here. Items is passed as it
                    // is, whereas container Layout lists are copied with ToArray first.
                    if (item is Section)
                    {
                        ((Section)item).SetParents();
                    }
                    else if (item is TabGroup)
                    {
                        ((TabGroup)item).SetParents();
                    }

                    SetParentsLayout(((ILayoutStructure)item).Items);
                }
            }
        }

        /// <summary>
        /// Resets each question's value, then removes questions with no answers from both Questions
        /// and the layout, and drops groups left empty. Both loops run backwards so RemoveAt does
        /// not shift entries not yet visited.
        /// </summary>
        private void SetActive()
        {
            List<ILayoutNode> activeControls = null;

            // Example: a group with questions A (two answers) and B and C (none) ends with only A,
            // in both Questions and its layout. A group whose questions all lack answers is
            // removed from Groups.
            for (int i = m_Wizard.Groups.Count - 1; i >= 0; i += -1)
            {
                Group group = m_Wizard.Groups[i];

                // Backwards due to structure modification
                for (int j = group.Questions.Count - 1; j >= 0; j += -1)
                {
                    Question question = group.Questions[j];

                    // ResetValue runs on every question, including the ones removed just below.
                    question.ResetValue();

                    // Remove from display if not in asset list ie. language checking
                    if (question.Answers.Count == 0)
                    {
                        group.Questions.RemoveAt(j);
                        // FindLayout returns null when the question is not placed in any layout
                        // list, and the Remove call below would then throw.
                        activeControls = FindLayout(group.Layout, question);
                        activeControls.Remove(question);
                    }
                }

                // Remove group from display if no questions
                if (group.Questions.Count == 0)
                {
                    // RemoveAt(i) only shifts the groups after i, which the backward loop has
                    // already passed.
                    m_Wizard.Groups.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Templates with no Layout element get a flat layout in question order. Each group's
        /// property state is then assigned, with repeated groups getting their own store.
        /// </summary>
        private void SetLayout()
        {
            // Each group's layout is filled before its stores are assigned, so a flat layout built
            // here also gets stores.
            foreach (Group group in m_Wizard.Groups)
            {
                // (re)Initialise layout for non-layout questions or previous templates
                if (group.Layout.Count == 0 && group.Questions.Count > 0)
                {
                    // Questions are added in Questions order. The layout holds the same objects,
                    // not copies.
                    foreach (Question question in group.Questions)
                    {
                        group.Layout.Add(question);
                    }
                }

                if (group.IsRepeated)
                {
                    // Each repeated group gets its own RepeatingPropertyState, registered under
                    // the wizard state, so every repeat keeps its own answers.
                    RepeatingPropertyState propStore = new RepeatingPropertyState(group);
                    m_Wizard.WizardState.AddChildRepeat(propStore);
                    group.PropertyStateStore = propStore;
                    // Unlike the non-repeated branch, this goes through
                    // SetRepeatingPropertiesNode. It sets the group's own PropertyStateStore again
                    // and then every layout node below it.
                    SetRepeatingPropertiesNode(group, group.PropertyStateStore);
                }
                else
                {
                    // A non-repeated group's own store is not changed here. Only its layout nodes
                    // are assigned the wizard state, except repeated sections, which get their own
                    // store.
                    SetRepeatingPropertiesContainer(group, m_Wizard.WizardState.State);
                }
            }

            foreach (Action action in m_Wizard.Actions)
            {
                // This runs after the groups' stores are set, so an action can find a repeat
                // source among them.
                action.SetActionRepeatSource(m_Wizard);
            }
        }

        /// <summary>
        /// Returns the layout list that directly holds findQuestion, compared by reference, or
        /// null. Structure items are cast to ILayoutContainer, so every structure child must be a
        /// container.
        /// </summary>
        private List<ILayoutNode> FindLayout(List<ILayoutNode> findContainer, Question findQuestion)
        {
            // Example: for a group Layout [Q1, Column C [Q2]], Q1 gives the group's own list, Q2
            // gives C.Layout, and a question placed nowhere gives null.
            List<ILayoutNode> found = null;
            ILayoutContainer layoutContain = default(ILayoutContainer);

            foreach (ILayoutNode node in findContainer)
            {
                // The comparison is by reference, so a different question object with the same
                // Guid is not found.
                if (object.ReferenceEquals(node, findQuestion))
                {
                    return findContainer;
                }
                else if (node is ILayoutContainer)
                {
                    found = FindLayout(((ILayoutContainer)node).Layout, findQuestion);
                    if (found != null)
                    {
                        return found;
                    }
                }
                else if (node is ILayoutStructure)
                {
                    // Each item of a structure is treated as a container and searched through its
                    // Layout, recursing from there.
                    foreach (ILayoutNode subContain in ((ILayoutStructure)node).Items)
                    {
                        layoutContain = (ILayoutContainer)subContain;
                        found = FindLayout(layoutContain.Layout, findQuestion);
                        if (found != null)
                        {
                            return found;
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Assigns a property store to every node in a container's layout and sets each node's
        /// LayoutParent to the container. Example: a group on the wizard store holds a repeated
        /// Section S with a column C. S gets a new RepeatingPropertyState R, registered with the
        /// wizard state unless the incoming store is itself repeating, and C and its questions then
        /// get R.
        /// </summary>
        private void SetRepeatingPropertiesContainer(ILayoutContainer contain, PropertyState propertyStateStore)
        {
            PropertyState store = null;

            foreach (ILayoutNode node in contain.Layout)
            {
                // Each node starts from the parent's store. Only a repeated Section swaps in a new
                // one for itself and its subtree.
                store = propertyStateStore;

                // Create a new repeating store if we are a repeated section
                if (node is Section && ((Section)node).IsRepeated)
                {
                    // The new store is built from the section itself. It replaces the incoming
                    // store for this node and everything under it.
                    store = new RepeatingPropertyState(node);
                    ((Section)node).PropertyStateStore = store;

                    // Nested repeats register under the enclosing repeat. Top-level ones register
                    // under the wizard state.
                    if (propertyStateStore is RepeatingPropertyState)
                    {
                        ((RepeatingPropertyState)propertyStateStore).AddChildRepeat((RepeatingPropertyState)store);
                    }
                    else
                    {
                        m_Wizard.WizardState.AddChildRepeat((RepeatingPropertyState)store);
                    }
                }
                // LayoutParent is set for every node, repeated or not.
                node.LayoutParent = contain;

                SetRepeatingPropertiesNode(node, store);
            }
        }

        /// <summary>
        /// Sets the store on a node and recurses. A node that is both container and structure gets
        /// both treatments.
        /// </summary>
        private void SetRepeatingPropertiesNode(ILayoutNode node, PropertyState propertyStateStore)
        {
            // A node can match more than one of these tests, and each matching test assigns the
            // same store.
            if (node is Question)
            {
                ((Question)node).PropertyStateStore = propertyStateStore;
            }

            if (node is ILayoutContainer)
            {
                ((ILayoutContainer)node).PropertyStateStore = propertyStateStore;
                // For a container, the recursion goes back through
                // SetRepeatingPropertiesContainer, where a nested repeated section can switch to a
                // new store.
                SetRepeatingPropertiesContainer((ILayoutContainer)node, propertyStateStore);
            }

            if (node is ILayoutStructure)
            {
                ((ILayoutStructure)node).PropertyStateStore = propertyStateStore;
                foreach (ILayoutNode item in ((ILayoutStructure)node).Items)
                {
                    // Items of a structure get the structure itself as LayoutParent, and each item
                    // gets the structure's store, so a section's columns share the section's
                    // store.
                    item.LayoutParent = node;
                    SetRepeatingPropertiesNode(item, propertyStateStore);
                }
            }
        }

        #endregion

        #region Answer Template Serialise

        /// <summary>
        /// Builds the XTF tree. Optional attributes are written only when they differ from the
        /// defaults the loader assumes, so a load and save round trip keeps the file small. Any
        /// exception is passed on to the caller.
        /// </summary>
        private XmlDocument SerializeTemplate(XmlDocument xmlDOM, Wizard source)
        {
            // The element variables are reused throughout the method, so their names do not match
            // their contents. elRules holds a Question element in WizardInfo and a TemplateBinary
            // in BinaryInfo, and elLayout holds rules, content, bookmarks, metadata and routing
            // elements in turn.
            XmlElement elXMLRoot = null;
            XmlElement elInfo = null;
            XmlElement elConds = null;
            XmlElement elRules = null;
            XmlElement elLayout = null;
            XmlElement elFilters = null;
            XmlElement elChild = null;
            XmlElement elSortField = null;

            // Reset for each group, and set when the group's layout holds anything other than a
            // question.
            bool showGroupHeaders = default(bool);

            // With more than one document, every non-external bookmark writes its DocumentGuid,
            // because the loader defaults to a document only when there is exactly one.
            bool multipleDocs = false;
            try
            {
                // Documents is read before anything else, so it must not be null.
                multipleDocs = source.Documents.Count > 1;

                //If destination XmlDocument is Nothing, create a new instance to hold the serialized object.
                if (xmlDOM == null)
                    xmlDOM = new XmlDocument();

                //Create Root Element
                elXMLRoot = xmlDOM.CreateElement("Cybevex_TemplateFile");
                // version is the only attribute on the root. Its value is the constant, not
                // anything read from the source.
                elXMLRoot.Attributes.SetNamedItem(xmlDOM.CreateAttribute("version")).Value = TEMPLATEFILE_VERSION;

                #region Template Header

                elInfo = xmlDOM.CreateElement("HeaderInfo");

                // TemplateGuid, Name and TemplateTypeId are always written. The loader reads them
                // only while it is inside HeaderInfo.
                elInfo.AppendChild(xmlDOM.CreateElement("TemplateGuid")).InnerText = source.TemplateGuid.ToString();
                elInfo.AppendChild(xmlDOM.CreateElement("Name")).InnerText = Convert.ToString(source.Name);
                // TypeId is written as its integer value, which Enum.Parse reads back.
                elInfo.AppendChild(xmlDOM.CreateElement("TemplateTypeId")).InnerText = Convert.ToString((int)source.TypeId);

                // ContentPlaceholder must be set, because its Name is read directly. The name is
                // written even when it is empty.
                elInfo.AppendChild(xmlDOM.CreateElement("ContentBookmark")).InnerText = Convert.ToString(source.ContentPlaceholder.Name);
                // A Bookmark type is the loader's default, so ContentBookmarkType is left out for
                // it.
                if (source.ContentPlaceholder.Type != PlaceholderType.Bookmark)
                {
                    elInfo.AppendChild(xmlDOM.CreateElement("ContentBookmarkType")).InnerText = Convert.ToInt32(source.ContentPlaceholder.Type).ToString();
                }

                // Always written, as the bool's text, and read back with ToBool.
                elInfo.AppendChild(xmlDOM.CreateElement("LayoutQuestionsFirst")).InnerText = Convert.ToString(source.LayoutQuestionsFirst);

                // The two default file names are written only when they are not empty.
                if (!string.IsNullOrEmpty(source.DefaultAnswerFileName))
                {
                    elInfo.AppendChild(xmlDOM.CreateElement("DefaultAnswerFileName")).InnerText = source.DefaultAnswerFileName;
                }
                if (!string.IsNullOrEmpty(source.DefaultInProgressFileName))
                {
                    elInfo.AppendChild(xmlDOM.CreateElement("DefaultInProgressFileName")).InnerText = source.DefaultInProgressFileName;
                }

                // HeaderInfo becomes the root's first child. WizardInfo, MetadataInfo,
                // CompletionInfo, RoutingInfo, the wizard actions, Workflow and BinaryInfo follow
                // in that order.
                elXMLRoot.AppendChild(elInfo);

                #endregion

                #region Bookmark Information

                elInfo = xmlDOM.CreateElement("WizardInfo");

                foreach (Group group in source.Groups)
                {
                    // ID, Guid and Name are required by the loader's BookmarkGroup and Question
                    // handling. ID and Guid must always be written.
                    elChild = xmlDOM.CreateElement("BookmarkGroup");
                    // The ID is written as decimal text and read back through Convert.ToInt64 and
                    // Math.Abs.
                    elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = Convert.ToString(group.ID);
                    elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Guid")).Value = group.Guid.ToString();
                    // Name is always written, even when it is empty.
                    elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = group.Name;

                    foreach (Question question in group.Questions)
                    {
                        elRules = xmlDOM.CreateElement("Question");
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = Convert.ToString(question.ID);
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Guid")).Value = question.QuestionGuid.ToString();
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Text")).Value = question.Text;
                        // TypeId is written as an integer. The loader's question case parses it
                        // with Enum.Parse to choose the class through QuestionFactory.
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TypeId")).Value = Convert.ToString(Convert.ToInt32(question.QuestionTypeID));
                        // ValidationType is left out for None, while DisplayType and Visibility
                        // below are always written.
                        if (question.ValidationType != Model.ValidationType.None)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ValidationType")).Value = Convert.ToString(Convert.ToInt32(question.ValidationType));
                        }
                        if (!string.IsNullOrEmpty(question.HelpText))
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HelpText")).Value = question.HelpText;
                        }
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DisplayType")).Value = Convert.ToString(Convert.ToInt32(question.DisplayType));
                        if (question.SelectionType != Model.SelectionType.NotSpecified)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SelectionType")).Value = Convert.ToString(Convert.ToInt32(question.SelectionType));
                        }
                        // Visibility is written as True or False on every question. It also
                        // decides whether several settings further down are saved.
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Visibility")).Value = Convert.ToString(question.Visibility);
                        if (question.Mandatory == true)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Mandatory")).Value = Convert.ToString(question.Mandatory);
                        }
                        // RepeatParentGuid is written only when it is set, since the loader's case
                        // for it has no empty check.
                        if (question.RepeatParent != Guid.Empty)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatParentGuid")).Value = Convert.ToString(question.RepeatParent);
                        }
                        if (question is DatasourceQuestion)
                        {
                            // DataServiceGuid is written before DataObjectGuid, which is the order
                            // LoadDatasource relies on when the file is reloaded.
                            if (((DatasourceQuestion)question).DataSourceGuid != Guid.Empty)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DataServiceGuid")).Value = Convert.ToString(((DatasourceQuestion)question).DataSourceGuid);
                            }

                            if (((DatasourceQuestion)question).DataObjectGuid != Guid.Empty)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DataObjectGuid")).Value = ((DatasourceQuestion)question).DataObjectGuid.ToString();
                            }

                            if (!string.IsNullOrEmpty(((DatasourceQuestion)question).DisplayField))
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DisplayField")).Value = ((DatasourceQuestion)question).DisplayField;
                            }
                            if (!string.IsNullOrEmpty(((DatasourceQuestion)question).ValueField))
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ValueField")).Value = ((DatasourceQuestion)question).ValueField;
                            }

                            // RepeatSource is written as 1. RepeatPlaceholders are written as
                            // child elements rather than as the legacy comma-separated attribute.
                            if (((DatasourceQuestion)question).IsDocumentRepeatSource)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatSource")).Value = "1";
                            }
                            if (((DatasourceQuestion)question).RepeatPlaceholders.Count > 0)
                            {
                                CreateRepeatPlaceholders(xmlDOM, elRules, ((DatasourceQuestion)question).RepeatPlaceholders);
                            }

                            // Datasource and user prompt questions both write their text box width
                            // under the name Width.
                            if (((DatasourceQuestion)question).TextBoxWidth > 0)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Width")).Value = ((DatasourceQuestion)question).TextBoxWidth.ToString();
                            }
                        }
                        if (question is UserPromptQuestion)
                        {
                            // MaxLength, TextRows and Width are written only when they are greater
                            // than zero.
                            if (((UserPromptQuestion)question).MaxLength > 0)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MaxLength")).Value = ((UserPromptQuestion)question).MaxLength.ToString();
                            }
                            if (((UserPromptQuestion)question).TextRows > 0)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TextRows")).Value = ((UserPromptQuestion)question).TextRows.ToString();
                            }
                            if (((UserPromptQuestion)question).TextBoxWidth > 0)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Width")).Value = ((UserPromptQuestion)question).TextBoxWidth.ToString();
                            }
                        }

                        // The default text position differs by type: Left for most questions and
                        // None for labels. The attribute is written only when the value differs
                        // from that default.
                        if ((question.QuestionTypeID != QuestionType.QuestionTypeEnum.Label && question.TextPosition != TextPosition.Left) ||
                            (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Label && question.TextPosition != TextPosition.None))
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TextPosition")).Value = Enum.GetName(typeof(TextPosition), question.TextPosition);
                        }

                        // DefaultValue is written only when it is not empty.
                        if (!string.IsNullOrEmpty(question.DefaultValue))
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DefaultValue")).Value = question.DefaultValue;
                        }

                        if (question is GroupLogicQuestion)
                        {
                            // A default reference is dropped for ComboBox display.
                            if (((GroupLogicQuestion)question).DefaultQuestionReference != Guid.Empty && question.DisplayType != QuestionDisplayType.ComboBox)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DefaultQuestionReference")).Value = ((GroupLogicQuestion)question).DefaultQuestionReference.ToString();
                            }

                            // Vertical is the default direction and is left out. Other directions
                            // are written as integers.
                            if (((GroupLogicQuestion)question).DisplayDirection != DisplayDirection.Vertical)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DisplayDirection")).Value = ((int)((GroupLogicQuestion)question).DisplayDirection).ToString();
                            }
                        }

                        if (question is ContentLibraryQuestion)
                        {
                            // Content library upload settings are kept only for visible Image or
                            // Attachment questions. Otherwise they are lost on save.
                            if (((ContentLibraryQuestion)question).AllowAddToContentLibrary && question.Visibility)
                            {
                                if (question.DisplayType == QuestionDisplayType.Image || question.DisplayType == QuestionDisplayType.Attachment)
                                {
                                    if (((ContentLibraryQuestion)question).AllowAddToContentLibrary)
                                    {
                                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AllowAddToContentLibrary")).Value = Convert.ToString(((ContentLibraryQuestion)question).AllowAddToContentLibrary);
                                    }
                                    if (((ContentLibraryQuestion)question).ContentFolder != Guid.Empty)
                                    {
                                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ContentFolder")).Value = ((ContentLibraryQuestion)question).ContentFolder.ToString();
                                    }
                                }
                            }

                            // Text is treated as the default restriction and left out. Other
                            // content types are written as integers.
                            if (((ContentLibraryQuestion)question).ContentTypeRestriction != ContentType.Text)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ContentTypeRestriction")).Value = ((int)((ContentLibraryQuestion)question).ContentTypeRestriction).ToString();
                            }

                            // From here on, library settings are written only for visible
                            // questions, as the upload settings above are.
                            if (question.Visibility)
                            {
                                // ContentItemGuid is written for visible ExistingContent questions
                                // even when it is Guid.Empty.
                                if (question.DisplayType == QuestionDisplayType.ExistingContent)
                                {
                                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ContentItemGuid")).Value = ((ContentLibraryQuestion)question).ExistingContentItemGuid.ToString();
                                }

                                if (((ContentLibraryQuestion)question).ContentFolderRestriction != Guid.Empty)
                                {
                                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RestrictionFolder")).Value = ((ContentLibraryQuestion)question).ContentFolderRestriction.ToString();
                                }

                                if (((ContentLibraryQuestion)question).AllowEdit)
                                {
                                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AllowEdit")).Value = true.ToString();
                                }

                                // Attachment file name and valid extensions are written only for
                                // Attachment restrictions.
                                if (((ContentLibraryQuestion)question).ContentTypeRestriction == ContentType.Attachment)
                                {
                                    if (!string.IsNullOrEmpty(((ContentLibraryQuestion)question).AttachmentFileName))
                                    {
                                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AttachmentFileName")).Value = ((ContentLibraryQuestion)question).AttachmentFileName;
                                    }
                                    if (!string.IsNullOrEmpty(((ContentLibraryQuestion)question).ValidExtensions))
                                    {
                                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ValidExtensions")).Value = ((ContentLibraryQuestion)question).ValidExtensions;
                                    }
                                }
                            }
                        }

                        if (question is RichTextQuestion)
                        {
                            // TextRows and each toolbar flag are written only when they are set.
                            if (((RichTextQuestion)question).TextRows > 0)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TextRows")).Value = ((RichTextQuestion)question).TextRows.ToString();
                            }
                            if (((RichTextQuestion)question).ShowBullets)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowBullets")).Value = ((RichTextQuestion)question).ShowBullets.ToString();
                            }
                            if (((RichTextQuestion)question).ShowCopyAndPaste)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowCopyAndPaste")).Value = ((RichTextQuestion)question).ShowCopyAndPaste.ToString();
                            }
                            if (((RichTextQuestion)question).ShowHyperlink)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowHyperlink")).Value = ((RichTextQuestion)question).ShowHyperlink.ToString();
                            }
                            if (((RichTextQuestion)question).ShowSpellCheck)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowSpellCheck")).Value = ((RichTextQuestion)question).ShowSpellCheck.ToString();
                            }
                            if (((RichTextQuestion)question).ShowStyles)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowStyles")).Value = ((RichTextQuestion)question).ShowStyles.ToString();
                            }
                            if (((RichTextQuestion)question).ShowTables)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ShowTables")).Value = ((RichTextQuestion)question).ShowTables.ToString();
                            }
                        }

                        // The answer file settings of hidden questions are not saved.
                        if (question.Visibility)
                        {
                            if (question.SaveToAnswerFile)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SaveToAnswerFile")).Value = Convert.ToString(question.SaveToAnswerFile);
                                // The label is written together with the flag, even when it is
                                // empty.
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AnswerFileLabel")).Value = question.SaveToAnswerFileLabel;
                            }
                        }

                        // Matches on QuestionTypeID and then casts, so a Datasource type id must
                        // always belong to a DatasourceQuestion.
                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                        {
                            if (((DatasourceQuestion)question).AllowUserUpload)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AllowUserUpload")).Value = ((DatasourceQuestion)question).AllowUserUpload.ToString();
                            }

                            // Sort fields become child elements in list order, with Direction as
                            // an integer.
                            foreach (SortField field in ((DatasourceQuestion)question).SortFields)
                            {
                                elSortField = xmlDOM.CreateElement("SortField");
                                elSortField.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = field.Name;
                                elSortField.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Direction")).Value = ((int)field.Direction).ToString();
                                elRules.AppendChild(elSortField);
                            }
                        }

                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Barcode)
                        {
                            // All four barcode attributes are always written for barcode
                            // questions. Rotation uses the invariant culture to match how it is
                            // parsed.
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BarcodeType")).Value = ((int)((BarcodeQuestion)question).BarcodeType).ToString();
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BarcodeSubType")).Value = ((BarcodeQuestion)question).BarcodeSubType.ToString();
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BarcodeCodeLocation")).Value = ((int)((BarcodeQuestion)question).BarcodeCodeLocation).ToString();
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Rotation")).Value = (((BarcodeQuestion)question).Rotation).ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                        }

                        if (question is ContentLibraryQuestion)
                        {
                            // RepeatParentAnswerGuid takes precedence. RepeatParentFieldName is
                            // written only when no answer Guid is set.
                            if (((ContentLibraryQuestion)question).RepeatParentAnswer != Guid.Empty)
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatParentAnswerGuid")).Value = ((ContentLibraryQuestion)question).RepeatParentAnswer.ToString();
                            }
                            else if (!string.IsNullOrEmpty(((ContentLibraryQuestion)question).RepeatParentField))
                            {
                                elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatParentFieldName")).Value = ((ContentLibraryQuestion)question).RepeatParentField;
                            }
                        }

                        // Question rules go in their own ValidationRules element, which the loader
                        // reads with the question as owner.
                        if (question.ValidationRules.Count > 0)
                        {
                            elConds = xmlDOM.CreateElement("ValidationRules");

                            foreach (ValidationRule rule in question.ValidationRules)
                            {
                                elLayout = xmlDOM.CreateElement("Rule");
                                // All five rule attributes are always written. ComparisonType is
                                // written as an integer, which the loader's ValidationRule branch
                                // converts with Convert.ToInt32.
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = rule.Id.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RuleType")).Value = Convert.ToInt32(rule.RuleType).ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ComparisonType")).Value = Convert.ToInt32(rule.ComparisonType).ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Expression")).Value = rule.Expression;
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Message")).Value = rule.Message;

                                elConds.AppendChild(elLayout);
                            }

                            elRules.AppendChild(elConds);
                        }

                        // Chart, its first Series, Legend, ChartArea, AxisX and AxisY are read
                        // without null checks, so a chart question must have all of them.
                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Chart)
                        {
                            XmlElement elChart = xmlDOM.CreateElement("ChartProperties");

                            ChartQuestion chartQuestion = (ChartQuestion)question;
                            // Defaults left out are colours of -1, a Solid dash style, width 1,
                            // the Default palette, an empty title and the Column chart type.
                            if (chartQuestion.Chart.BackColour != -1)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BackColour")).Value = chartQuestion.Chart.BackColour.ToString();
                            }
                            if (chartQuestion.Chart.BorderlineColour != -1)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.BorderlineColour.ToString();
                            }
                            if (chartQuestion.Chart.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.BorderlineWidth != 1)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.BorderlineWidth.ToString();
                            }
                            if (chartQuestion.Chart.ColourPalette != ChartColourPalette.Default)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ColourPalette")).Value = ((int)chartQuestion.Chart.ColourPalette).ToString();
                            }
                            if (!string.IsNullOrEmpty(chartQuestion.Chart.Title))
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Title")).Value = chartQuestion.Chart.Title;
                            }
                            if (chartQuestion.Chart.ChartType != ChartType.Column)
                            {
                                elChart.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ChartType")).Value = ((int)chartQuestion.Chart.ChartType).ToString();
                            }

                            XmlElement elSeries = xmlDOM.CreateElement("Series");
                            // Only the first series is written, and the chart must have at least
                            // one series.
                            if (!string.IsNullOrEmpty(chartQuestion.Chart.Series[0].Name))
                            {
                                elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = chartQuestion.Chart.Series[0].Name;
                            }
                            // These three Guids and both colours are always written for the
                            // series, even when they are empty or -1.
                            elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DataQuestionGuid")).Value = chartQuestion.Chart.Series[0].DataQuestionGuid.ToString();
                            elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("CategoriesAnswer")).Value = chartQuestion.Chart.Series[0].CategoriesAnswer.ToString();
                            elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ValueAnswer")).Value = chartQuestion.Chart.Series[0].ValueAnswer.ToString();
                            elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BackColour")).Value = chartQuestion.Chart.Series[0].BackColour.ToString();
                            elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.Series[0].BorderlineColour.ToString();
                            // Series ColourPalette is gated on the chart's palette, not the
                            // series' own, so a series palette on a default-palette chart is not
                            // saved.
                            if (chartQuestion.Chart.ColourPalette != ChartColourPalette.Default)
                            {
                                elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ColourPalette")).Value = ((int)chartQuestion.Chart.Series[0].ColourPalette).ToString();
                            }
                            if (chartQuestion.Chart.Series[0].BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.Series[0].BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.Series[0].BorderlineWidth != 1)
                            {
                                elSeries.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.Series[0].BorderlineWidth.ToString();
                            }
                            elChart.AppendChild(elSeries);

                            XmlElement elLegend = xmlDOM.CreateElement("Legend");
                            if (!chartQuestion.Chart.Legend.IsVisible)
                            {
                                // The attribute name is lower case, which still matches because
                                // attribute names are read case-insensitively.
                                elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("visibility")).Value = chartQuestion.Chart.Legend.IsVisible.ToString();
                            }
                            // Docking, Alignment and both colours are always written for the
                            // legend.
                            elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Docking")).Value = ((int)chartQuestion.Chart.Legend.Docking).ToString();
                            elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Alignment")).Value = ((int)chartQuestion.Chart.Legend.Alignment).ToString();
                            elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BackColour")).Value = chartQuestion.Chart.Legend.BackColour.ToString();
                            elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.Legend.BorderlineColour.ToString();
                            if (chartQuestion.Chart.Legend.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.Legend.BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.Legend.BorderlineWidth != 1)
                            {
                                elLegend.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.Legend.BorderlineWidth.ToString();
                            }
                            elChart.AppendChild(elLegend);

                            // The chart area follows the same default rules as the chart itself.
                            XmlElement elChartArea = xmlDOM.CreateElement("ChartArea");
                            if (chartQuestion.Chart.ChartArea.BackColour != -1)
                            {
                                elChartArea.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BackColour")).Value = chartQuestion.Chart.ChartArea.BackColour.ToString();
                            }
                            if (chartQuestion.Chart.ChartArea.BorderlineColour != -1)
                            {
                                elChartArea.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.ChartArea.BorderlineColour.ToString();
                            }
                            if (chartQuestion.Chart.ChartArea.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elChartArea.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.ChartArea.BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.ChartArea.BorderlineWidth != 1)
                            {
                                elChartArea.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.ChartArea.BorderlineWidth.ToString();
                            }
                            elChart.AppendChild(elChartArea);

                            // AxisX and AxisY use the same rules: Alignment is always written, and
                            // other settings only when they differ from their defaults.
                            XmlElement elAxisX = xmlDOM.CreateElement("AxisX");
                            if (chartQuestion.Chart.AxisX.HideTitle)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideTitle")).Value = chartQuestion.Chart.AxisX.HideTitle.ToString();
                            }
                            if (!string.IsNullOrEmpty(chartQuestion.Chart.AxisX.Title))
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Title")).Value = chartQuestion.Chart.AxisX.Title;
                            }
                            elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Alignment")).Value = ((int)chartQuestion.Chart.AxisX.Alignment).ToString();
                            if (chartQuestion.Chart.AxisX.HideLabels)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideLabels")).Value = chartQuestion.Chart.AxisX.HideLabels.ToString();
                            }
                            if (chartQuestion.Chart.AxisX.HideFirstAndLastLabels)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideFirstAndLastLabels")).Value = chartQuestion.Chart.AxisX.HideFirstAndLastLabels.ToString();
                            }
                            if (chartQuestion.Chart.AxisX.BorderlineColour != -1)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.AxisX.BorderlineColour.ToString();
                            }
                            if (chartQuestion.Chart.AxisX.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.AxisX.BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.AxisX.BorderlineWidth != 1)
                            {
                                elAxisX.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.AxisX.BorderlineWidth.ToString();
                            }
                            elChart.AppendChild(elAxisX);

                            XmlElement elAxisY = xmlDOM.CreateElement("AxisY");
                            if (chartQuestion.Chart.AxisY.HideTitle)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideTitle")).Value = chartQuestion.Chart.AxisY.HideTitle.ToString();
                            }
                            if (!string.IsNullOrEmpty(chartQuestion.Chart.AxisY.Title))
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Title")).Value = chartQuestion.Chart.AxisY.Title;
                            }
                            elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Alignment")).Value = ((int)chartQuestion.Chart.AxisY.Alignment).ToString();
                            if (chartQuestion.Chart.AxisY.HideLabels)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideLabels")).Value = chartQuestion.Chart.AxisY.HideLabels.ToString();
                            }
                            if (chartQuestion.Chart.AxisY.HideFirstAndLastLabels)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideFirstAndLastLabels")).Value = chartQuestion.Chart.AxisY.HideFirstAndLastLabels.ToString();
                            }
                            if (chartQuestion.Chart.AxisY.BorderlineColour != -1)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineColour")).Value = chartQuestion.Chart.AxisY.BorderlineColour.ToString();
                            }
                            if (chartQuestion.Chart.AxisY.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineDashStyle")).Value = ((int)chartQuestion.Chart.AxisY.BorderlineDashStyle).ToString();
                            }
                            if (chartQuestion.Chart.AxisY.BorderlineWidth != 1)
                            {
                                elAxisY.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BorderlineWidth")).Value = chartQuestion.Chart.AxisY.BorderlineWidth.ToString();
                            }
                            elChart.AppendChild(elAxisY);

                            elRules.AppendChild(elChart);
                        }

                        #region Possible Answers

                        // Each answer becomes an Answer element under its Question, in list order.
                        foreach (Answer answer in question.Answers)
                        {
                            elConds = xmlDOM.CreateElement("Answer");

                            // ID, Guid and Name are always written. The loader's answer case
                            // requires the ID and Guid attributes.
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = answer.ID.ToString();
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Guid")).Value = answer.AnswerGuid.ToString();
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = answer.Name;
                            if (!String.IsNullOrEmpty(answer.FormatString))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FormatString")).Value = answer.FormatString;
                            }
                            if (!String.IsNullOrEmpty(answer.ConstantValue))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DefaultValue")).Value = answer.ConstantValue;
                            }

                            // FieldName is written only for the question types the loader reads it
                            // for: AddressPrompt, Datasource and Variable.
                            switch (question.QuestionTypeID)
                            {
                                case QuestionType.QuestionTypeEnum.AddressPrompt:
                                case QuestionType.QuestionTypeEnum.Datasource:
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FieldName")).Value = answer.DataField;
                                    break;
                                case QuestionType.QuestionTypeEnum.Variable:
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FieldName")).Value = answer.DataField;
                                    break;
                            }
                            // HideValue is written as 1, which the loader's hidevalue case reads
                            // as true.
                            if (answer is LogicAnswer && ((LogicAnswer)answer).HideValue)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HideValue")).Value = "1";
                            }
                            if (!string.IsNullOrEmpty(answer.WritebackField))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("WritebackField")).Value = answer.WritebackField;
                            }

                            if (!string.IsNullOrEmpty(answer.Formula))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Formula")).Value = answer.Formula;
                            }

                            if (answer is LogicAnswer && !string.IsNullOrEmpty(((LogicAnswer)answer).TagValue))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TagValue")).Value = ((LogicAnswer)answer).TagValue;
                            }

                            // Image sizes of zero are left out, and written values use the
                            // invariant culture.
                            if (answer.ImageMaxHeight != 0)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ImageMaxHeight")).Value = answer.ImageMaxHeight.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            if (answer.ImageMaxWidth != 0)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ImageMaxWidth")).Value = answer.ImageMaxWidth.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                            }
                            if (answer.ImageStretchToFit)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ImageStretchToFit")).Value = Convert.ToString(answer.ImageStretchToFit);
                            }
                            // -1 marks an unset unit. The int cast is needed to compare the enum
                            // with it.
                            if ((int)answer.ImageUnitOfMeasure != -1)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ImageUnitOfMeasure")).Value = Convert.ToString(Convert.ToInt32(answer.ImageUnitOfMeasure));
                            }

                            if (!string.IsNullOrEmpty(answer.DisplayText))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DisplayText")).Value = answer.DisplayText;
                            }

                            // SaveToAnswerFile is always written, even when false.
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SaveToAnswerFile")).Value = Convert.ToString(answer.SaveToAnswerFile);
                            if (answer.SaveToAnswerFile)
                            {
                                // SaveByName is the default and is left out. A label is written
                                // only for SaveByLabel.
                                if (answer.SaveToAnswerFileBy != Answer.SaveAnswerByEnum.SaveByName)
                                {
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SaveToAnswerFileBy")).Value = Convert.ToString(Convert.ToInt32(answer.SaveToAnswerFileBy));
                                }
                                if (answer.SaveToAnswerFileBy == Answer.SaveAnswerByEnum.SaveByLabel)
                                {
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AnswerFileLabel")).Value = answer.SaveToAnswerFileLabel;
                                }
                            }

                            // InformationDialog is the default answer type and is left out.
                            if (answer is AutoLogicAnswer)
                            {
                                if (((AutoLogicAnswer)answer).AnswerType != AnswerType.InformationDialog)
                                {
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TypeId")).Value = ((int)((AutoLogicAnswer)answer).AnswerType).ToString();
                                }

                                if (!String.IsNullOrEmpty(((AutoLogicAnswer)answer).StyleName))
                                {
                                    elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("StyleName")).Value = ((AutoLogicAnswer)answer).StyleName;
                                }
                            }

                            // Relies on every answer of a GroupLogic question being a
                            // GroupLogicAnswer.
                            if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic && ((GroupLogicAnswer)answer).IsDefaultSelected)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DefaultSelected")).Value = "1";
                            }

                            // Answer rules use a separate element variable, so elConds, which
                            // holds the Answer element, is not overwritten.
                            if (answer.ValidationRules.Count > 0)
                            {
                                XmlElement elAnswerRules = xmlDOM.CreateElement("ValidationRules");

                                foreach (ValidationRule rule in answer.ValidationRules)
                                {
                                    elLayout = xmlDOM.CreateElement("Rule");
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = rule.Id.ToString();
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RuleType")).Value = Convert.ToInt32(rule.RuleType).ToString();
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ComparisonType")).Value = Convert.ToInt32(rule.ComparisonType).ToString();
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Expression")).Value = rule.Expression;
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Message")).Value = rule.Message;

                                    elAnswerRules.AppendChild(elLayout);
                                }

                                elConds.AppendChild(elAnswerRules);
                            }

                            // Conversion settings are written only for a DatasourceAnswer whose
                            // type is not None. The pattern is written with them even when it is
                            // empty.
                            if (answer is DatasourceAnswer && ((DatasourceAnswer)answer).DataConvertType != DataConvertType.None)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DataConvertType")).Value = Convert.ToString(Convert.ToInt32(((DatasourceAnswer)answer).DataConvertType));
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DataConvertPattern")).Value = ((DatasourceAnswer)answer).DataConvertPattern;
                            }

                            // Every content definition attribute is written, with sizes in the
                            // invariant culture.
                            foreach (ContentDefinition definition in answer.ContentDefinitions)
                            {
                                elLayout = xmlDOM.CreateElement("ContentDefinition");

                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Id")).Value = definition.ContentDefinitionGuid.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("InstanceId")).Value = definition.ContentInstanceId.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AnswerGuid")).Value = answer.AnswerGuid.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MaxHeight")).Value = definition.MaxHeight.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MaxWidth")).Value = definition.MaxWidth.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("UnitOfMeasure")).Value = Convert.ToInt32(definition.UnitOfMeasure).ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("StretchToFit")).Value = definition.StretchToFit.ToString();

                                elConds.AppendChild(elLayout);
                            }

                            foreach (ContentItem item in answer.ContentItems)
                            {
                                elLayout = xmlDOM.CreateElement("ContentItem");

                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Id")).Value = item.ContentItemGuid.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("InstanceId")).Value = item.ContentInstanceId.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AnswerGuid")).Value = item.AnswerGuid.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("BusinessUnitGuid")).Value = item.BusinessUnitGuid.ToString();
                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ContentTypeId")).Value = Convert.ToInt32(item.ContentTypeId).ToString();

                                // Size settings are written only for Image items and the name only
                                // for Attachment items. Other types get just the common
                                // attributes.
                                switch (item.ContentTypeId)
                                {
                                    case ContentType.Image:
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MaxHeight")).Value = item.MaxHeight.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MaxWidth")).Value = item.MaxWidth.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("UnitOfMeasure")).Value = Convert.ToInt32(item.UnitOfMeasure).ToString();
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("StretchToFit")).Value = item.StretchToFit.ToString();
                                        break;
                                    case ContentType.Attachment:
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AttachmentName")).Value = item.AttachmentName;
                                        break;
                                }

                                elConds.AppendChild(elLayout);
                            }

                            foreach (Placeholder bkmark in answer.Placeholders)
                            {
                                elLayout = xmlDOM.CreateElement("Bookmark");

                                elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = bkmark.Name;
                                // CloseGapPlaceholder must be set, because its Name is read
                                // directly. Its type is written only when it is not Bookmark.
                                if (!string.IsNullOrEmpty(bkmark.CloseGapPlaceholder.Name))
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("CloseGapBookmark")).Value = bkmark.CloseGapPlaceholder.Name;

                                    if (bkmark.CloseGapPlaceholder.Type != PlaceholderType.Bookmark)
                                    {
                                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("CloseGapType")).Value = Convert.ToInt32(bkmark.CloseGapPlaceholder.Type).ToString();
                                    }
                                }
                                // Example: with one document D, a bookmark on D writes no
                                // DocumentGuid and a bookmark on another Guid writes it. With two
                                // or more documents, every non-external bookmark writes it.
                                // Reading Documents[0] needs at least one document.
                                if (bkmark.External)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("External")).Value = Convert.ToString(bkmark.External);
                                }
                                else if (multipleDocs || bkmark.DocumentGuid != source.Documents[0].DocumentGuid)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DocumentGuid")).Value = bkmark.DocumentGuid.ToString();
                                }
                                if (bkmark.ReverseHideValue)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ReverseHideValue")).Value = Convert.ToString(bkmark.ReverseHideValue);
                                }
                                // InstanceId carries ContentId and is written only when it is set.
                                if (bkmark.ContentId != Guid.Empty)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("InstanceId")).Value = bkmark.ContentId.ToString();
                                }

                                if (bkmark.ContentImageScale != 0)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ContentImageSizeScale")).Value = bkmark.ContentImageScale.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                                }

                                // Bookmark is the default placeholder type and is left out.
                                if (bkmark.PlaceholderType != PlaceholderType.Bookmark)
                                {
                                    elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TypeId")).Value = Convert.ToInt32(bkmark.PlaceholderType).ToString();
                                }

                                elConds.AppendChild(elLayout);
                            }

                            // Answer conditions follow the bookmarks. For answers whose question
                            // is not AutoLogic, the loader's clause case puts them in
                            // ActiveConditions.
                            AddConditionsNode(xmlDOM, elConds, answer.ActiveConditions);

                            if (answer is AutoLogicAnswer)
                            {
                                // A root of NotSpecified is skipped. Otherwise pruning can still
                                // leave nothing, and then no Rules element is written.
                                if (((AutoLogicAnswer)answer).Rules.Type != ClauseType.NotSpecified)
                                {
                                    //Recursive serialise
                                    List<Clause> links = new List<Clause>();
                                    links.Add(((AutoLogicAnswer)answer).Rules);
                                    links = PurgeClauses(links);
                                    if (links.Count > 0)
                                    {
                                        elFilters = xmlDOM.CreateElement("Rules");
                                        CreateRules(xmlDOM, elFilters, links);
                                        elConds.AppendChild(elFilters);
                                    }
                                }
                            }

                            elRules.AppendChild(elConds);
                        }

                        // Question conditions come after all the answers, plain ones under
                        // Conditions and visibility ones under VisibleConditions.
                        AddConditionsNode(xmlDOM, elRules, question.ActiveConditions);
                        AddConditionsNode(xmlDOM, elRules, question.VisibleConditions, "VisibleConditions");

                        #endregion

                        // Filters are written only for Datasource questions that have a filter
                        // tree with at least one leaf left after pruning.
                        if (question.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)question).Filters != null)
                        {
                            //Recursive serialise
                            List<Clause> links = new List<Clause>();
                            links.Add(((DatasourceQuestion)question).Filters);
                            links = PurgeClauses(links);
                            if (links.Count > 0)
                            {
                                elLayout = xmlDOM.CreateElement("Filters");
                                CreateFilters(xmlDOM, elLayout, links);
                                elRules.AppendChild(elLayout);
                            }
                        }

                        // The finished Question element is appended to its BookmarkGroup.
                        elChild.AppendChild(elRules);
                    }

                    // A Layout element is needed only if the group holds something other than
                    // plain questions. A flat question list is rebuilt by SetLayout on load.
                    showGroupHeaders = false;
                    foreach (ILayoutNode node in group.Layout)
                    {
                        if (!(node is Question))
                        {
                            showGroupHeaders = true;
                            break;
                        }
                    }

                    if (showGroupHeaders)
                    {
                        // The Layout element follows the group's Question elements and comes
                        // before its conditions.
                        elChild.AppendChild(CreateXtfLayoutContainer(group, xmlDOM, multipleDocs));
                    }

                    // Group conditions follow the layout.
                    AddConditionsNode(xmlDOM, elChild, group.ActiveConditions);
                    AddConditionsNode(xmlDOM, elChild, group.VisibleConditions, "VisibleConditions");

                    if (group.IsRepeated)
                    {
                        // Repeated is written as True through bool.ToString, a value Boolean.Parse
                        // accepts on load. RepeatTitle is always written with it.
                        elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Repeated")).Value = group.IsRepeated.ToString();
                        elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatTitle")).Value = group.RepeatTitle;

                        if (group.MaximumRepeats > 0)
                        {
                            // Maximum is written only when it is above zero.
                            elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Maximum")).Value = group.MaximumRepeats.ToString();
                        }

                        // RepeatSource and RepeatPlaceholders are exclusive on output.
                        // Placeholders are written only when the group is not the document repeat
                        // source.
                        if (group.IsDocumentRepeatSource)
                            elChild.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatSource")).Value = "1";
                        else if (group.RepeatPlaceholders.Count > 0)
                        {
                            CreateRepeatPlaceholders(xmlDOM, elChild, group.RepeatPlaceholders);
                        }
                    }

                    elInfo.AppendChild(elChild);
                }
                elXMLRoot.AppendChild(elInfo);

                #endregion

                #region Metadatea Information
                //Metadata elements
                if (source.MetadataElements != null && source.MetadataElements.Count > 0)
                {
                    // MetadataInfo is written only when there are elements, and every attribute of
                    // each element is always written.
                    elInfo = xmlDOM.CreateElement("MetadataInfo");

                    foreach (MetadataElement element in source.MetadataElements)
                    {
                        elLayout = xmlDOM.CreateElement("MetadataElement");

                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MetadataGuid")).Value = element.MetadataGuid.ToString();
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MetadataName")).Value = element.Name;
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MetadataTypeId")).Value = element.ElementTypeId.ToString();
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MetadataText")).Value = element.FixedValue;
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("MetadataAnswerGuid")).Value = element.AnswerGuid.ToString();

                        elInfo.AppendChild(elLayout);
                    }

                    elXMLRoot.AppendChild(elInfo);
                }
                #endregion

                #region Completion Information

                // CompletionInfo is always written, even when every child is left out.
                elInfo = xmlDOM.CreateElement("CompletionInfo");

                // Finish Title
                if (source.FinishTitle != My.Resources.Strings.DefaultFinishTitle)
                {
                    // Each completion text is written only when it differs from its default
                    // string.
                    elInfo.AppendChild(xmlDOM.CreateElement("FinishTitle")).InnerText = source.FinishTitle;
                }

                if (source.FinishPageVisible == false)
                {
                    // 0 is written for false. The default of true is left out.
                    elInfo.AppendChild(xmlDOM.CreateElement("FinishPageVisible")).InnerText = "0";
                }

                // Generate Button Text
                if (source.TypeId == Model.ProjectType.Forms)
                {
                    // Forms templates compare against their own default strings and never write
                    // AllowDocumentDownload.
                    if (source.GenerateButtonText != My.Resources.Strings.FormDefaultGenerateButtonText)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("GenerateButtonText")).InnerText = source.GenerateButtonText;
                    }
                    if (source.GeneratingText != My.Resources.Strings.FormDefaultGeneratingText)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("GeneratingText")).InnerText = source.GeneratingText;
                    }
                    if (source.DownloadPageTitle != My.Resources.Strings.FormDefaultDownloadPageTitle)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("DownloadPageTitle")).InnerText = source.DownloadPageTitle;
                    }
                }
                else
                {
                    if (source.GenerateButtonText != My.Resources.Strings.DefaultGenerateButtonText)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("GenerateButtonText")).InnerText = source.GenerateButtonText;
                    }
                    if (source.GeneratingText != My.Resources.Strings.DefaultGeneratingText)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("GeneratingText")).InnerText = source.GeneratingText;
                    }
                    if (source.AllowDocumentDownload == false)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("AllowDocumentDownload")).InnerText = "0";
                    }
                    if (source.DownloadPageTitle != My.Resources.Strings.DefaultDownloadPageTitle)
                    {
                        elInfo.AppendChild(xmlDOM.CreateElement("DownloadPageTitle")).InnerText = source.DownloadPageTitle;
                    }
                }


                // InvalidProjectText is checked for both template types.
                if (source.InvalidProjectText != My.Resources.Strings.DefaultInvalidProjectText)
                {
                    elInfo.AppendChild(xmlDOM.CreateElement("InvalidProjectText")).InnerText = source.InvalidProjectText;
                }

                // Enum value 0 is treated as the default location. It is written by name, and
                // Enum.TryParse accepts it on load.
                if ((int)source.GenerateButtonLocation != 0)
                    elInfo.AppendChild(xmlDOM.CreateElement("GenerateButtonLocation")).InnerText = source.GenerateButtonLocation.ToString();


                // Finish page conditions inside CompletionInfo are read back through the Wizard
                // branch of the loader's clause case.
                AddConditionsNode(xmlDOM, elInfo, source.FinishPageConditions);

                elXMLRoot.AppendChild(elInfo);

                #endregion

                #region Routing Information
                //Routing options
                if (source.RoutingOptions != null && source.RoutingOptions.Count > 0)
                {
                    // RoutingInfo is written only when there are options. The four ids are always
                    // written, and the rest only when they are set.
                    elInfo = xmlDOM.CreateElement("RoutingInfo");

                    foreach (RoutingOption option in source.RoutingOptions)
                    {
                        elLayout = xmlDOM.CreateElement("RoutingOption");

                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingOptionGuid")).Value = option.RoutingOptionGuid.ToString();
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingTypeId")).Value = option.RoutingTypeId.ToString();
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingElementTypeId")).Value = option.ElementTypeId.ToString();
                        elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingSourceTypeId")).Value = Convert.ToInt32(option.SourceType).ToString();

                        if (option.QuestionGuid != Guid.Empty)
                        {
                            elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingQuestionGuid")).Value = option.QuestionGuid.ToString();
                        }
                        if (option.AnswerGuid != Guid.Empty)
                        {
                            elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingAnswerGuid")).Value = option.AnswerGuid.ToString();
                        }
                        if (!string.IsNullOrEmpty(option.FieldName))
                        {
                            elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingFieldName")).Value = option.FieldName;
                        }
                        if (!string.IsNullOrEmpty(option.FixedValue))
                        {
                            elLayout.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RoutingFixedValue")).Value = option.FixedValue;
                        }

                        elInfo.AppendChild(elLayout);
                    }

                    elXMLRoot.AppendChild(elInfo);
                }

                // Wizard-level actions are written straight under the root. The loader's "action"
                // case adds them to m_Wizard.Actions.
                CreateActions(xmlDOM, elXMLRoot, source.Actions);
                #endregion

                #region Workflow Information

                // Workflow is written only when it has a States list, which may be empty.
                if (source.Workflow != null && source.Workflow.States != null)
                {
                    elInfo = xmlDOM.CreateElement("Workflow");

                    foreach (WorkflowState state in source.Workflow.States)
                    {
                        XmlElement elState = xmlDOM.CreateElement("State");
                        // ID is always written. The loader uses it to choose the start, finish or
                        // plain state class.
                        elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = state.Id.ToString();
                        // Fixed states (start and finish) take their identity from the ID alone,
                        // so no Name is written.
                        if (!state.IsFixedState)
                        {
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = (state.Name);
                        }
                        // OnSpecifiedConditions is the default and is left out.
                        if (state.TransitionType != StateTransitionType.OnSpecifiedConditions)
                        {
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TransitionType")).Value = Convert.ToInt32(state.TransitionType).ToString();
                        }
                        if (state.Expires)
                        {
                            // Expiry settings are written only when Expires is set.
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Expires")).Value = "1";
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ExpireAfter")).Value = state.ExpireAfter.ToString();
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ExpiryEmailSubject")).Value = state.ExpiryEmailSubject;
                            elState.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ExpiryEmailBody")).Value = state.ExpiryEmailBody;
                        }

                        if (state.Transitions != null)
                        {
                            foreach (StateTransition transition in state.Transitions)
                            {
                                XmlElement elTrans = xmlDOM.CreateElement("Transition");
                                // StateId and SendTo are always written, SendTo as an integer.
                                elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("StateId")).Value = Convert.ToString(transition.StateId);
                                elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendTo")).Value = Convert.ToInt32(transition.SendTo).ToString();
                                if (transition.SendToUser != Guid.Empty)
                                {
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendToUser")).Value = Convert.ToString(transition.SendToUser);
                                }

                                if (transition.SendToGroup != Guid.Empty)
                                {
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendToGroup")).Value = Convert.ToString(transition.SendToGroup);
                                }

                                if (!string.IsNullOrEmpty(transition.SendToName))
                                {
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendToName")).Value = transition.SendToName.ToString();
                                }

                                if (transition.SendToRestrictSearch)
                                {
                                    // "SentTo…" is spelled this way on both write and read, so it
                                    // must stay unchanged.
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SentToRestrictSearch")).Value = "1";
                                    // The restrict group is written with the search flag even when
                                    // it is Guid.Empty.
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendToRestrictGroup")).Value = transition.SendToRestrictGroup.ToString();
                                    if (!string.IsNullOrEmpty(transition.SendToRestrictName))
                                    {
                                        elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("SendToRestrictName")).Value = transition.SendToRestrictName;
                                    }
                                }

                                if (transition.AllowReassign)
                                {
                                    elTrans.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AllowReassign")).Value = "1";
                                }

                                // Each transition carries its conditions and then its own Action
                                // elements, which the loader adds to the transition rather than to
                                // the wizard.
                                AddConditionsNode(xmlDOM, elTrans, transition.Conditions);

                                CreateActions(xmlDOM, elTrans, transition.Actions);

                                elState.AppendChild(elTrans);
                            }
                        }

                        elInfo.AppendChild(elState);
                    }

                    elXMLRoot.AppendChild(elInfo);
                }

                #endregion

                #region Document Information

                // BinaryInfo is written last, but the loader reads it first through its own pass.
                elInfo = xmlDOM.CreateElement("BinaryInfo");
                //Loop through each template binary
                //Add to BinaryInfo Tag with XML tags as attributes

                foreach (DocumentBinary document in source.Documents)
                {
                    elRules = xmlDOM.CreateElement("TemplateBinary");

                    // Setting InnerText on an attribute sets its value, just as Value does
                    // elsewhere.
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DocumentGuid")).InnerText = document.DocumentGuid.ToString();
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DocumentName")).InnerText = document.Name;
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FormatType")).InnerText = Convert.ToInt32(document.FormatType).ToString();
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("FileName")).InnerText = document.FileName;
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AllowNameChange")).InnerText = document.AllowNameChange.ToString();
                    elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Colour")).InnerText = Convert.ToInt32(document.Colour).ToString();
                    // AddConditionsNode writes nothing when the cast value is null or unset.
                    AddConditionsNode(xmlDOM, elRules, (Condition)document.Conditions);
                    elInfo.AppendChild(elRules);
                }

                elXMLRoot.AppendChild(elInfo);

                #endregion

                //Add the root element to the Dom and return it.
                xmlDOM.AppendChild(elXMLRoot);
                // The same instance is returned, so a caller that passed a document can ignore the
                // return value.
                return xmlDOM;
            }
            catch (Exception exc)
            {
                // throw; rethrows the original exception with its stack trace.
                throw;
            }
        }


        /// <summary>
        /// Short form that writes under the element name Conditions. It is used for active
        /// conditions and every other plain condition tree.
        /// </summary>
        private void AddConditionsNode(XmlDocument xmlDOM, XmlElement xmlParent, Condition conds)
        {
            AddConditionsNode(xmlDOM, xmlParent, conds, "Conditions");
        }

        /// <summary>
        /// Writes a condition tree under nodeName only if something is left after pruning. An unset
        /// root (NotSpecified) or an And/Or with no leaves writes nothing.
        /// </summary>
        private void AddConditionsNode(XmlDocument xmlDOM, XmlElement xmlParent, Condition conds, string nodeName)
        {
            if (conds != null && conds.Type != ClauseType.NotSpecified)
            {
                //Recursive serialise
                List<Clause> links = new List<Clause>();
                // Example: an And whose only sub-clause is an empty Or is pruned to nothing, and
                // no element is written. An And with one leaf writes a Conditions element holding
                // an And with one Cond.
                links.Add(conds);
                links = PurgeClauses(links);
                if (links.Count > 0)
                {
                    XmlElement elConds = xmlDOM.CreateElement(nodeName);
                    // CreateConditions gets the pruned list, so every And or Or it meets has at
                    // least one leaf below it.
                    CreateConditions(xmlDOM, elConds, links);
                    xmlParent.AppendChild(elConds);
                }
            }
        }

        /// <summary>
        /// Drops And/Or clauses that end up with no condition leaves, working from the bottom up.
        /// Clauses of any other type, NotSpecified included, are dropped. It also replaces
        /// SubClauses on the model objects it keeps.
        /// </summary>
        private List<Clause> PurgeClauses(List<Clause> clauses)
        {
            List<Clause> usedClauses = new List<Clause>();

            foreach (Clause linkCond in clauses)
            {
                // Example: an Or with sub-clauses [Cond a, empty And, NotSpecified x] comes back
                // as Or [Cond a], and the Or's SubClauses on the model then hold only a.
                switch (linkCond.Type)
                {
                    case ClauseType.And:
                    case ClauseType.Or:
                        List<Clause> subCond = null;
                        subCond = PurgeClauses(linkCond.SubClauses);
                        if (subCond.Count > 0)
                        {
                            // Assigning the pruned list changes the model object itself, so after
                            // saving the pruning shows in the caller's Wizard.
                            linkCond.SubClauses = subCond;
                            usedClauses.Add(linkCond);
                        }
                        break;
                    case ClauseType.Condition:
                        usedClauses.Add(linkCond);
                        break;
                }
            }

            return usedClauses;
        }

        /// <summary>
        /// Writes And, Or and Cond elements matching the loader's clause names. Compare and
        /// ParentType are written as enum names, which Enum.Parse accepts.
        /// </summary>
        private void CreateConditions(XmlDocument xmlDOM, XmlElement xmlParent, List<Clause> conditions)
        {
            XmlElement elConds;
            // The foreach casts each Clause to Condition, so every node in the tree must be a
            // Condition.
            foreach (Condition cond in conditions)
            {
                elConds = null;
                switch (cond.Type)
                {
                    case ClauseType.And:
                        // An And or Or with no sub-clauses writes nothing, the same rule
                        // PurgeClauses applies.
                        if (cond.SubClauses.Count > 0)
                        {
                            elConds = xmlDOM.CreateElement("And");

                            CreateConditions(xmlDOM, elConds, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Or:
                        if (cond.SubClauses.Count > 0)
                        {
                            elConds = xmlDOM.CreateElement("Or");

                            CreateConditions(xmlDOM, elConds, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Condition:
                        elConds = xmlDOM.CreateElement("Cond");

                        // The Guids are written only when set, while Compare and Value always are.
                        if (cond.QuestionGuid != Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("QID")).Value = cond.QuestionGuid.ToString();
                        }
                        if (cond.AnswerGuid != Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AID")).Value = cond.AnswerGuid.ToString();
                        }
                        if (cond.ActionGuid != Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionID")).Value = cond.ActionGuid.ToString();
                        }
                        if (cond.ActionOutputGuid != Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionOutput")).Value = cond.ActionOutputGuid.ToString();
                        }
                        elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Compare")).Value = cond.ComparisonType.ToString();
                        // CompareTo must be non-null, because ToString is called on it.
                        elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Value")).Value = cond.CompareTo.ToString();
                        // ParentType is left out for NotSpecified.
                        if (cond.ParentType != ConditionParentType.NotSpecified)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ParentType")).Value = cond.ParentType.ToString();
                        }

                        break;
                }

                if (elConds != null)
                    xmlParent.AppendChild(elConds);
            }
        }

        /// <summary>
        /// Like CreateConditions, but leaves are alRule elements and ParentType is always written.
        /// </summary>
        private void CreateRules(XmlDocument xmlDOM, XmlElement xmlParent, List<Clause> rules)
        {
            XmlElement elRules;
            // Each Clause is cast to Rule, so the tree must hold only rules.
            foreach (Rule rule in rules)
            {
                elRules = null;
                switch (rule.Type)
                {
                    case ClauseType.And:
                        if (rule.SubClauses.Count > 0)
                        {
                            elRules = xmlDOM.CreateElement("And");

                            CreateRules(xmlDOM, elRules, rule.SubClauses);
                        }
                        break;
                    case ClauseType.Or:
                        if (rule.SubClauses.Count > 0)
                        {
                            elRules = xmlDOM.CreateElement("Or");

                            CreateRules(xmlDOM, elRules, rule.SubClauses);
                        }
                        break;
                    case ClauseType.Condition:
                        //<alRule QID="{guid}" AID="{guid}" Compare="int" Value="string"/>
                        elRules = xmlDOM.CreateElement("alRule");

                        if (rule.QuestionGuid != Guid.Empty)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("QID")).Value = rule.QuestionGuid.ToString();
                        }
                        if (rule.AnswerGuid != Guid.Empty)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("AID")).Value = rule.AnswerGuid.ToString();
                        }
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Compare")).Value = rule.ComparisonType.ToString();
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Value")).Value = rule.CompareTo.ToString();
                        // ParentType is always written for rules, unlike for conditions.
                        elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ParentType")).Value = rule.ParentType.ToString();
                        if (!String.IsNullOrEmpty(rule.Formula))
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Formula")).Value = rule.Formula;
                        }
                        // Every is the default and is left out. Other choices are written as
                        // integers.
                        if (rule.EveryOrOneOf != RepeaterChoice.Every)
                        {
                            elRules.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepChoice")).Value = ((int)rule.EveryOrOneOf).ToString();
                        }
                        break;
                }

                if (elRules != null)
                    xmlParent.AppendChild(elRules);
            }
        }

        /// <summary>
        /// A filter leaf writes ConstantValue when there is no parent question. Otherwise it writes
        /// the parent question with an answer or field name, the answer taking precedence.
        /// </summary>
        private void CreateFilters(XmlDocument xmlDOM, XmlElement xmlParent, List<Clause> filters)
        {
            XmlElement elConds;
            // Each Clause is cast to Filter, so the tree must hold only filters.
            foreach (Filter cond in filters)
            {
                elConds = null;
                switch (cond.Type)
                {
                    case ClauseType.And:
                        if (cond.SubClauses.Count > 0)
                        {
                            elConds = xmlDOM.CreateElement("And");
                            CreateFilters(xmlDOM, elConds, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Or:
                        if (cond.SubClauses.Count > 0)
                        {
                            elConds = xmlDOM.CreateElement("Or");
                            CreateFilters(xmlDOM, elConds, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Condition:
                        //<Filter ChildField="Value" ComparisonType="6" ConstantValue="10"/>
                        elConds = xmlDOM.CreateElement("Filter");

                        // FieldName is written only when set, and ComparisonType always as an
                        // integer, which the loader accepts because it is numeric.
                        if (!string.IsNullOrEmpty(cond.FieldName))
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ChildField")).Value = cond.FieldName;
                        }
                        elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ComparisonType")).Value = ((int)cond.ComparisonType).ToString();

                        // Example: no parent and ConstantValue 10 writes ConstantValue=10. A
                        // parent question with both an answer Guid and a field name writes
                        // ParentQuestionGuid and ParentAnswerGuid, but not ParentFieldName.
                        if (cond.ParentQuestionGuid == Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ConstantValue")).Value = cond.ConstantValue;
                        }
                        else if (cond.ParentQuestionGuid != Guid.Empty)
                        {
                            elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ParentQuestionGuid")).Value = cond.ParentQuestionGuid.ToString();
                            if (cond.ParentAnswerGuid != Guid.Empty)
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ParentAnswerGuid")).Value = cond.ParentAnswerGuid.ToString();
                            }
                            else if (!string.IsNullOrEmpty(cond.ParentFieldName))
                            {
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ParentFieldName")).Value = cond.ParentFieldName;
                            }

                            // IsAggregate is written only for filters that have a parent question.
                            if (cond.IsAggregate)
                                elConds.Attributes.SetNamedItem(xmlDOM.CreateAttribute("IsAggregate")).Value = "1";
                        }
                        break;
                }
                if (elConds != null)
                    xmlParent.AppendChild(elConds);
            }
        }

        /// <summary>
        /// Also used for a transition's actions. Inputs use the ActionAttribute… names, which the
        /// loader maps onto RoutingOption.
        /// </summary>
        private void CreateActions(XmlDocument xmlDOM, XmlElement xmlParent, List<Action> actions)
        {
            XmlElement elAction, elInput, elActionInput;

            // Used for wizard-level actions under the root and for each transition's actions.
            foreach (Action action in actions)
            {
                elAction = xmlDOM.CreateElement("Action");

                // ID, Name and TypeId are always written. The loader reads TypeId into
                // Type.RoutingTypeId.
                elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ID")).Value = action.ID.ToString();
                elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Name")).Value = action.Name;
                elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("TypeId")).Value = action.Type.RoutingTypeId.ToString();
                // IsRepeated is written as 1. RepeatSource is written only with it, and only when
                // it is set.
                if (action.IsRepeated)
                {
                    elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("IsRepeated")).Value = "1";
                    if (action.RepeaterGuid != Guid.Empty)
                    {
                        elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("RepeatSource")).Value = action.RepeaterGuid.ToString();
                    }
                }

                // Inputs are written without a routing type, using the ActionAttribute names.
                foreach (RoutingOption option in action.ActionInputs)
                {
                    elInput = xmlDOM.CreateElement("ActionInput");

                    elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionInputGuid")).Value = option.RoutingOptionGuid.ToString();
                    elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeId")).Value = option.ElementTypeId.ToString();
                    elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeSourceTypeId")).Value = Convert.ToInt32(option.SourceType).ToString();

                    if (option.QuestionGuid != Guid.Empty)
                    {
                        elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeQuestionGuid")).Value = option.QuestionGuid.ToString();
                    }
                    if (option.AnswerGuid != Guid.Empty)
                    {
                        elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeAnswerGuid")).Value = option.AnswerGuid.ToString();
                    }
                    if (!string.IsNullOrEmpty(option.FieldName))
                    {
                        elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeFieldName")).Value = option.FieldName;
                    }
                    if (!string.IsNullOrEmpty(option.FixedValue))
                    {
                        elInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("ActionAttributeFixedValue")).Value = option.FixedValue;
                    }

                    elAction.AppendChild(elInput);
                }

                // Custom documents are written only when the flag is set. Documents held without
                // the flag are dropped.
                if (action.HasCustomDocuments)
                {
                    elAction.Attributes.SetNamedItem(xmlDOM.CreateAttribute("HasCustomDocuments")).Value = "1";

                    foreach (Cybevex.Model.ActionDocument document in action.CustomDocuments)
                    {
                        elActionInput = xmlDOM.CreateElement("Document");
                        elActionInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("DocumentGuid")).Value = document.DocumentGuid.ToString();
                        elActionInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Type")).Value = document.Type.ToString();
                        // Document Type is written by name. Format is written as an integer, and
                        // only when it is not NotSet.
                        if (document.Format != OutputType.NotSet)
                        {
                            elActionInput.Attributes.SetNamedItem(xmlDOM.CreateAttribute("Format")).Value = ((int)document.Format).ToString();
                        }
                        elAction.AppendChild(elActionInput);
                    }
                }

                // Action conditions come last. The loader's Action branch puts them on the action
                // with the wizard state as store.
                AddConditionsNode(xmlDOM, elAction, action.Conditions);

                xmlParent.AppendChild(elAction);
            }
        }

        /// <summary>
        /// Copies display settings from the data service and object. The object's settings are
        /// copied only when the data object is found.
        /// </summary>
        private void LoadDatasource(DatasourceQuestion source)
        {
            if (!m_EditMode)
            {
                DataService service = null;
                DataObject objDataObject = null;

                // Both lookups run with whatever Guids are set at this point, even if one is still
                // Guid.Empty. What the controllers return in that case is up to them.
                service = DataServiceController.GetDataService(source.DataSourceGuid);
                objDataObject = DataObjectController.GetDataObject(source.DataObjectGuid);

                // With no service, nothing is copied, not even the data object's values.
                if (service != null)
                {
                    if (objDataObject != null)
                    {
                        source.DataSource.DatabaseObject = objDataObject.Name;
                        source.DataSource.MergeSource = objDataObject.MergeSource;
                    }
                    source.DataSource.AllowWriteback = service.AllowUpdate;
                    // RequiresCredentials is true only for the StaticInput credential method.
                    source.DataSource.RequiresCredentials = service.CredentialMethod == CredentialMethodType.StaticInput;
                    source.DataSource.Name = service.Name;
                }
            }
        }

        /// <summary>
        /// Fills a content item from the library outside edit mode. When the item is missing, the
        /// template's own values remain.
        /// </summary>
        private void LoadContentItem(ContentItem source)
        {
            if (!m_EditMode)
            {
                Model.ContentItem item = null;

                // Looked up by the Guid just read from the Id attribute.
                item = ContentItemController.GetContentItem(source.ContentItemGuid, true);
                
                if (item != null)
                {
                    // These values come from the library and overwrite whatever the template's
                    // attributes set before the Id attribute.
                    source.CategoryId = item.CategoryId;
                    source.ContentDataGuid = item.ContentDataGuid;
                    // The library's ContentTypeId replaces the template's. A later ContentTypeId
                    // attribute then replaces it again.
                    source.ContentTypeId = item.ContentTypeId;
                    source.Description = item.Description;
                    source.ProviderName = item.ProviderName;
                    source.ReferenceId = item.ReferenceId;
                    source.SizeScale = item.SizeScale;
                    source.Name = item.Name;
                    source.Approved = item.Approved;
                    source.ExpiryDate = item.ExpiryDate;
                }
            }
        }

        #endregion

        #region Deserialize

        /// <summary>
        /// Wraps a container's layout nodes in a Layout element, in list order, which the loader's
        /// layout case reads back in the same order.
        /// </summary>
        private XmlElement CreateXtfLayoutContainer(ILayoutContainer node, XmlDocument xmlDom, bool multiDoc)
        {
            XmlElement item = null;

            item = xmlDom.CreateElement("Layout");

            foreach (ILayoutNode childNode in node.Layout)
            {
                // Each child is written by CreateXtfLayoutNode, which comes back here for nested
                // containers.
                item.AppendChild(CreateXtfLayoutNode(childNode, xmlDom, multiDoc));
            }

            return item;
        }

        /// <summary>
        /// Writes one layout node. Questions become Control elements that point back to their
        /// Question element by Guid.
        /// </summary>
        private XmlElement CreateXtfLayoutNode(ILayoutNode node, XmlDocument xmlDom, bool multiDoc)
        {
            XmlElement item = null;

            // Questions are referenced by Guid only. Their settings are written once, in the
            // Question element.
            if (node is Question)
            {
                item = xmlDom.CreateElement("Control");
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Guid")).Value = ((Question)node).QuestionGuid.ToString();
            }
            else if (node is Section)
            {
                item = xmlDom.CreateElement("Section");
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Guid")).Value = ((Section)node).SectionGuid.ToString();
                if (!string.IsNullOrEmpty(((Section)node).Title))
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Title")).Value = ((Section)node).Title;
                }
                if (!string.IsNullOrEmpty(((Section)node).Description))
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Description")).Value = ((Section)node).Description;
                }
                // DisplayImportOptions is always written for sections.
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("DisplayImportOptions")).Value = ((Section)node).DisplayImportOptions.ToString();
                if (((Section)node).IsRepeated)
                {
                    // Repeated is written only when true. Maximum and the repeat source or
                    // placeholders follow the same rules as for groups.
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Repeated")).Value = ((Section)node).IsRepeated.ToString();

                    if (((Section)node).MaximumRepeats > 0)
                    {
                        item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Maximum")).Value = ((Section)node).MaximumRepeats.ToString();
                    }

                    if (((Section)node).IsDocumentRepeatSource)
                        item.Attributes.SetNamedItem(xmlDom.CreateAttribute("RepeatSource")).Value = "1";
                    else if (((Section)node).RepeatPlaceholders.Count > 0)
                    {
                        CreateRepeatPlaceholders(xmlDom, item, ((Section)node).RepeatPlaceholders);
                    }
                }

                AddConditionsNode(xmlDom, item, ((Section)node).ActiveConditions);
                AddConditionsNode(xmlDom, item, ((Section)node).VisibleConditions, "VisibleConditions");
            }
            else if (node is Column)
            {
                item = xmlDom.CreateElement("Column");
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Guid")).Value = ((Column)node).ColumnGuid.ToString();
                if (!string.IsNullOrEmpty(((Column)node).Title))
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Title")).Value = ((Column)node).Title;
                }
                if (!string.IsNullOrEmpty(((Column)node).HelpText))
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("HelpText")).Value = ((Column)node).HelpText;
                }
                // WidthType is written only together with a positive Width.
                if (((Column)node).Width > 0)
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("WidthType")).Value = Enum.GetName(typeof(WidthType), ((Column)node).WidthType);
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Width")).Value = ((Column)node).Width.ToString();
                }
                if (((Column)node).GroupBy)
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("GroupBy")).Value = ((Column)node).GroupBy.ToString();
                }

                AddConditionsNode(xmlDom, item, ((Column)node).ActiveConditions);
                AddConditionsNode(xmlDom, item, ((Column)node).VisibleConditions, "VisibleConditions");
            }
            else if (node is TabGroup)
            {
                // Tab groups write only their Guid and conditions, and their pages follow as
                // items.
                item = xmlDom.CreateElement("TabGroup");
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Guid")).Value = ((TabGroup)node).TabGroupGuid.ToString();

                AddConditionsNode(xmlDom, item, ((TabGroup)node).ActiveConditions);
                AddConditionsNode(xmlDom, item, ((TabGroup)node).VisibleConditions, "VisibleConditions");
            }
            else if (node is TabPage)
            {
                item = xmlDom.CreateElement("TabPage");
                // Tab pages write their Guid, an optional Title and their conditions, and their
                // content follows in a Layout element.
                item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Guid")).Value = ((TabPage)node).TabPageGuid.ToString();
                if (!string.IsNullOrEmpty(((TabPage)node).Title))
                {
                    item.Attributes.SetNamedItem(xmlDom.CreateAttribute("Title")).Value = ((TabPage)node).Title;
                }

                AddConditionsNode(xmlDom, item, ((TabPage)node).ActiveConditions);
                AddConditionsNode(xmlDom, item, ((TabPage)node).VisibleConditions, "VisibleConditions");
            }

            // Containers such as Column and TabPage nest their children in a Layout element.
            // Structures such as Section and TabGroup write their items directly.
            if (node is ILayoutContainer)
            {
                item.AppendChild(CreateXtfLayoutContainer((ILayoutContainer)node, xmlDom, multiDoc));
            }

            if (node is ILayoutStructure)
            {
                foreach (ILayoutNode childNode in ((ILayoutStructure)node).Items)
                {
                    item.AppendChild(CreateXtfLayoutNode(childNode, xmlDom, multiDoc));
                }
            }

            return item;
        }

        /// <summary>
        /// The project group must exist, because group is dereferenced without a check.
        /// </summary>
        private void SetOptions(Wizard primaryWizard, Guid templateGroupGuid)
        {
            Model.ProjectGroup group = null;

            group = ProjectGroupController.GetProjectGroup(templateGroupGuid, false);

            // The group's id and three flags from the project group override anything the
            // templates set on the merged Wizard.
            primaryWizard.SetTemplateGroupID(group.ProjectGroupId);
            primaryWizard.AllowPreview = group.AllowPreview;
            primaryWizard.EnforceValidation = group.EnforceValidation;
            primaryWizard.HideNavigationPane = group.HideNavigationPane;
        }

        /// <summary>
        /// Works on m_Wizard rather than on a parameter, so it must follow a load that left the
        /// intended Wizard there.
        /// </summary>
        private void SetWorkflow()
        {
            // Update the workflow.
            if (m_Wizard.Workflow.HasWorkflow)
            {
                  // Called without a state. The public overload then overrides the state when a
                  // task list state was given.
                  m_Wizard.Workflow.SetCurrentState();            
            }
        }

        /// <summary>
        /// Writes each repeat placeholder as a child element. TypeId is left out for bookmarks,
        /// matching the loader's default.
        /// </summary>
        private void CreateRepeatPlaceholders(XmlDocument xmlDom, XmlElement xmlParent, List<PlaceholderReference> placeholders)
        {
            XmlElement elRepeatPlaceholder = null;
            // Writes one RepeatPlaceholder element for each reference, in list order. The loader's
            // Name case appends them back in the same order.
            foreach (PlaceholderReference placeholder in placeholders)
            {
                elRepeatPlaceholder = null;

                elRepeatPlaceholder = xmlDom.CreateElement("RepeatPlaceholder");

                elRepeatPlaceholder.Attributes.SetNamedItem(xmlDom.CreateAttribute("Name")).Value = placeholder.Name;
                if (placeholder.Type != PlaceholderType.Bookmark)
                {
                    elRepeatPlaceholder.Attributes.SetNamedItem(xmlDom.CreateAttribute("TypeId")).Value = Convert.ToInt32(placeholder.Type).ToString();
                }

                xmlParent.AppendChild(elRepeatPlaceholder);
            }
        }

        #endregion
    }
}
