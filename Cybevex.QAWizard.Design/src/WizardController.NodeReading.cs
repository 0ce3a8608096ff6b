/*
 * Builds the in-memory wizard model held in m_Wizard from an XML project definition in one
 * recursive walk. ExtractNode first passes a node's attributes to ExtractAttributes. It then
 * dispatches each child element by its local name: some cases write a wizard setting directly,
 * while others create a model object, attach it to the current owner and recurse with that object
 * as the new owner. The owner, its parent, the current layout page and the m_NodeGroup field
 * together decide where each value lands, so the order of elements in the document matters. Trans
 * elements are either kept as translation records in edit mode or applied for m_Culture at run
 * time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Wizard Project
    /// </summary>
    public partial class WizardController
    {
        #region Project Extraction
        /// <summary>
        ///  Build project objects from an XML definition node.
        /// </summary>
        /// <param name="xmlNode">XML node</param>
        /// <exception cref="Cybevex.Model.FragmentMissingException"></exception>
        private void ExtractNode(XElement xmlNode, object projectObject, object parent, Page currentPage = null)
        {
            // Declared once, outside the child loop, so it holds the object created for the most
            // recent child. Each case that builds an object overwrites it before passing it down
            // to the recursive call.
            object newObject = null;
            // Neither catch block recovers. Any exception raised while reading this node or any of
            // its descendants leaves ExtractNode, so one malformed element stops this extraction
            // at whatever point it was reached.
            try
            {
                // Attributes are applied before the children are walked, so child handling can
                // rely on properties such as ids and types that the attributes set.
                ExtractAttributes(xmlNode, projectObject, parent);

                // Children are processed in document order. Collections therefore keep the order
                // of the XML, and later siblings can depend on earlier ones.
                for (XNode node = xmlNode.FirstNode; node != null; node = node.NextNode)
                {
                    XElement element = node as XElement;
                    // Text, comment and other non-element nodes carry nothing to read.
                    if (element == null)
                    {
                        continue;
                    }

                    // Dispatch uses only the local name, so an element's namespace has no effect
                    // on which case handles it. A name that matches no case is ignored together
                    // with its whole subtree, because nothing recurses into it. The same switch
                    // runs at every depth of the recursion, so a case such as Name or Action can
                    // be reached from any level.
                    switch (element.Name.LocalName)
                    {
                        // These elements are skipped on purpose.
                        case "XmlInfo":
                        case "LayoutId":
                        case "TemplateVersion":
                        case "DynamicParent":
                        case "ContentDefinition":
                            // Breaking without recursion means nothing inside these elements is
                            // read, not even children whose names would be handled elsewhere in
                            // this switch.
                            break;

                        // m_NodeGroup is a field, not a parameter. It stays set after the
                        // recursive call returns, until the next group element replaces it.
                        // Header-only fields such as TemplateGuid and Name are applied only while
                        // it reads HeaderInfo. These groups are read with no owning object.
                        case "HeaderInfo":
                        case "WizardInfo":
                        case "BinaryInfo":
                        case "MetadataInfo":
                        case "RoutingInfo":
                        case "ProtectedFields":
                            // The group name is stored before recursing so that the header-only
                            // cases inside can test it. For example, if a Name element appears at
                            // the top level after HeaderInfo has been read, it still sees
                            // HeaderInfo in m_NodeGroup and renames the wizard, until another
                            // group element resets the field.
                            m_NodeGroup = element.Name.LocalName;
                            // With a null owner, the type-tested branches inside these groups,
                            // such as Input or Output, match no type and attach nothing. Cases
                            // that write to m_Wizard directly still take effect.
                            ExtractNode(element, null, null);
                            break;

                        // CompletionInfo is read with the Wizard as owner, so its clause elements
                        // become FinishPageConditions.
                        case "CompletionInfo":
                            // Setting m_NodeGroup here also ends the HeaderInfo window, so
                            // header-only elements met after this point are ignored.
                            m_NodeGroup = element.Name.LocalName;
                            ExtractNode(element, m_Wizard, null);
                            break;

                        // An empty TemplateGuid leaves ProjectGuid as it was. ActionInput, Input
                        // and EscalationInput copy ProjectGuid when they are created, so
                        // HeaderInfo has to be read before them.
                        case "TemplateGuid":
                            // Both tests must pass, so a TemplateGuid outside HeaderInfo is
                            // ignored. A non-empty value that is not a valid Guid string makes the
                            // Guid constructor throw a FormatException, and the catch blocks below
                            // pass it on to the caller.
                            if (m_NodeGroup == "HeaderInfo" && !string.IsNullOrEmpty(element.Value))
                            {
                                m_Wizard.ProjectGuid = new Guid(element.Value);
                            }

                            break;
                        case "Name":
                            // The switch is shared by every level of the recursion. This group
                            // test is what stops a Name element read under another group from
                            // renaming the wizard.
                            if (m_NodeGroup == "HeaderInfo")
                            {
                                // The header name is used for both the wizard name and its project
                                // group name, so the two always start out equal after a load.
                                m_Wizard.Name = element.Value;
                                m_Wizard.ProjectGroupName = element.Value;
                            }

                            break;
                        case "TemplateTypeId":
                            if (m_NodeGroup == "HeaderInfo")
                            {
                                // FastStringToInt turns the stored number into the enum. A value
                                // with no named member is still stored as is.
                                m_Wizard.TypeId = (Cybevex.Model.ProjectType)Functions.FastStringToInt(element.Value);
                            }

                            break;
                        case "Compatibility":
                            if (m_NodeGroup == "HeaderInfo")
                            {
                                // Compatibility is stored the same way as TemplateTypeId: the
                                // integer text is cast straight to CompatibilityLevel, with no
                                // check that the number names a member.
                                m_Wizard.Compatibility = (CompatibilityLevel)Functions.FastStringToInt(element.Value);
                            }

                            break;
                        case "ContentBookmark":
                            {
                                // ContentBookmarkType is read from the parent node, as a sibling
                                // of ContentBookmark, not from the bookmark element itself. When
                                // it is absent the type stays StyleBookmark.
                                PlaceholderType placeholderType = PlaceholderType.Bookmark;
                                // xmlNode is the element whose children are being walked, normally
                                // HeaderInfo. Element returns the first ContentBookmarkType child
                                // of that group, whether it comes before or after ContentBookmark
                                // in the document.
                                if (xmlNode.Element("ContentBookmarkType") != null)
                                {
                                    placeholderType = (PlaceholderType)Functions.FastStringToInt(xmlNode.Element("ContentBookmarkType").Value);
                                }

                                // The placeholder type is worked out for every ContentBookmark but
                                // is stored only inside HeaderInfo.
                                if (m_NodeGroup == "HeaderInfo")
                                {
                                    // Each ContentBookmark in the header builds a new
                                    // PlaceholderReference that replaces any earlier one. The
                                    // wizard holds a single content placeholder, not a list.
                                    m_Wizard.ContentPlaceholder = new Cybevex.Model.PlaceholderReference() { Name = element.Value, Type = placeholderType };
                                }
                            }

                            break;
                        case "LayoutQuestionsFirst":
                            if (m_NodeGroup == "HeaderInfo")
                            {
                                // LayoutQuestionsFirst is header-only, like the fields above. Its
                                // text is turned into a bool by GeneralFunctions.ToBool.
                                m_Wizard.LayoutQuestionsFirst = GeneralFunctions.ToBool(element.Value);
                            }

                            break;
                        // Unlike the header fields, the default file names are applied at any
                        // depth and under any group. When the element appears more than once, the
                        // last one read wins.
                        case "DefaultAnswerFileName":
                            m_Wizard.DefaultAnswerFileName = element.Value;
                            break;
                        case "DefaultInProgressFileName":
                            m_Wizard.DefaultInProgressFileName = element.Value;
                            break;
                        case "AnonSaveAccessGen":
                            // The Anon elements fill the wizard's TemporaryUserSaveSettings object
                            // in place. Nothing here creates that object, so it must already exist
                            // on the wizard. The generation mode is an integer cast to
                            // AccessCodeGeneration.
                            m_Wizard.TemporaryUserSaveSettings.AccessCodeGeneration = (AccessCodeGeneration)Functions.FastStringToInt(element.Value);
                            break;
                        case "AnonSaveAccessGenQ":
                            // The question and answer ids must parse as Guids. An empty element
                            // makes the Guid constructor throw, unlike TemplateGuid, which checks
                            // for an empty value first.
                            m_Wizard.TemporaryUserSaveSettings.AccessCodeGenerationQuestion = new Guid(element.Value);
                            break;
                        case "AnonSaveAccessGenA":
                            m_Wizard.TemporaryUserSaveSettings.AccessCodeGenerationAnswer = new Guid(element.Value);
                            break;
                        case "AnonSaveHelpText":
                            // The text settings are copied as they are. An empty element sets an
                            // empty string rather than leaving the earlier value in place.
                            m_Wizard.TemporaryUserSaveSettings.HelpText = element.Value;
                            break;
                        case "AnonSaveEmailTo":
                            m_Wizard.TemporaryUserSaveSettings.EmailTo = element.Value;
                            break;
                        case "AnonSaveEmailSubject":
                            m_Wizard.TemporaryUserSaveSettings.EmailSubject = element.Value;
                            break;
                        case "AnonSaveEmailBody":
                            m_Wizard.TemporaryUserSaveSettings.EmailBody = element.Value;
                            break;
                        case "AnonSaveResumeText":
                            m_Wizard.TemporaryUserSaveSettings.ResumeText = element.Value;
                            break;

                        case "AnonReassignText":
                            m_Wizard.TemporaryUserSaveSettings.ReassignText = element.Value;
                            break;

                        case "AnonRecipientNameText":
                            m_Wizard.TemporaryUserSaveSettings.RecipientName = element.Value;
                            break;

                        // A ProjectGuid attribute marks the page as a fragment page. An empty Guid
                        // attribute gets a freshly generated id, so that page's identity is not
                        // stable between loads. The page is added to the wizard before its
                        // children are read.
                        case "BookmarkGroup":
                            // Only the presence of the ProjectGuid attribute is tested here, not
                            // its value. A FragmentPage still takes its id from the Guid
                            // attribute, which on this branch must be present and must parse, or
                            // the constructor throws.
                            if (element.Attribute("ProjectGuid") != null)
                            {
                                newObject = new FragmentPage(new Guid(element.Attribute("Guid").Value));
                            }
                            else if (string.IsNullOrEmpty(element.Attribute("Guid").Value))
                            {
                                newObject = new Page(Guid.NewGuid());
                            }
                            else
                            {
                                newObject = new Page(new Guid(element.Attribute("Guid").Value));
                            }
                            ((Page)newObject).ID = Functions.FastStringToInt(element.Attribute("ID").Value);
                            // Pages are indexed in the order they appear, and the numeric ID comes
                            // from the attribute rather than the position.
                            m_Wizard.Pages.Add((Page)newObject);
                            // The page becomes the owner of its children, and the current owner is
                            // passed as parent. No currentPage is passed, so the page's Layout
                            // child starts from this page through the null check in the Layout
                            // case.
                            ExtractNode(element, newObject, projectObject);
                            break;
                        // The question joins its page before its children are read. Datasource
                        // loading waits until after recursion, so filters, display and sort fields
                        // are already in place.
                        case "Question":
                            // QuestionFactory.Create receives the Guid and the TypeId cast to
                            // QuestionTypeEnum. The object it returns is what later type tests
                            // such as DatasourceQuestion, ChartQuestion and ValidationQuestion
                            // inspect. Guid, TypeId and ID must all be present, since a missing
                            // attribute gives null and reading its Value throws.
                            newObject = QuestionFactory.Create(new Guid(element.Attribute("Guid").Value), (QuestionType.QuestionTypeEnum)Functions.FastStringToInt(element.Attribute("TypeId").Value));
                            ((Question)newObject).ID = Functions.FastStringToInt(element.Attribute("ID").Value);
                            // A Question whose owner is not a Page is still created and read, but
                            // is attached to nothing here.
                            if (projectObject is Page)
                            {
                                ((Page)projectObject).Questions.Add((Question)newObject);
                            }
                            ExtractNode(element, newObject, projectObject);
                            if (newObject is DatasourceQuestion)
                            {
                                LoadDatasource((DatasourceQuestion)newObject);
                            }

                            break;
                        case "Answer":
                            // An Answer is only expected under a Question. The answer type comes
                            // from that question's type.
                            newObject = AnswerFactory.Create(((Question)projectObject).QuestionTypeID);
                            ((Answer)newObject).ID = Functions.FastStringToInt(element.Attribute("ID").Value);
                            ((Answer)newObject).AnswerGuid = new Guid(element.Attribute("Guid").Value);
                            // The answer gets its ID and Guid from the attributes and joins its
                            // question before its own children are read, as in the Question case.
                            if (projectObject is Question)
                            {
                                ((Question)projectObject).Answers.Add((Answer)newObject);
                            }
                            // With the answer as owner, a clause element directly under an
                            // AutoLogic answer becomes that answer's Rules tree, and ContentItem
                            // and Bookmark children attach to it.
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "ContentItem":
                            // A new Guid is assigned before the element's own attributes are read
                            // by the recursive call.
                            newObject = new ContentItem();
                            ((ContentItem)newObject).ContentItemGuid = Guid.NewGuid();
                            // Content items are attached only to Answer owners. Under any other
                            // owner the item is read but kept nowhere.
                            if (projectObject is Answer)
                            {
                                ((Answer)projectObject).ContentItems.Add((ContentItem)newObject);
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "Bookmark":
                            // The placeholder is created and given its DocumentGuid before the
                            // recursive call reads its attributes.
                            newObject = new Placeholder();
                            // A placeholder is bound to a document only when the wizard has
                            // exactly one document. Otherwise DocumentGuid keeps its default.
                            if (m_Wizard.Documents.Count == 1)
                            {
                                ((Placeholder)newObject).DocumentGuid = m_Wizard.Documents[0].DocumentGuid;
                            }
                            // Owners are tested in this order. An owner that is none of the four
                            // types still has the placeholder read, but keeps no reference to it.
                            if (projectObject is Answer)
                            {
                                ((Answer)projectObject).Placeholders.Add((Placeholder)newObject);
                            }
                            else if (projectObject is FragmentDocument)
                            {
                                ((FragmentDocument)projectObject).Placeholders.Add((Placeholder)newObject);
                            }
                            else if (projectObject is FragmentOutput)
                            {
                                ((FragmentOutput)projectObject).Placeholders.Add((Placeholder)newObject);
                            }
                            else if (projectObject is DocumentTemplate)
                            {
                                ((DocumentTemplate)projectObject).Placeholders.Add((Placeholder)newObject);
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "ResponseMetadataField":
                            // Response metadata fields attach only to Answer or FragmentOutput
                            // owners, and they join the owner's list before their content is read.
                            newObject = new ResponseMetadataField();
                            if (projectObject is Answer)
                            {
                                ((Answer)projectObject).ResponseMetadataFields.Add((ResponseMetadataField)newObject);
                            }
                            else if (projectObject is FragmentOutput)
                            {
                                ((FragmentOutput)projectObject).ResponseMetadataFields.Add((ResponseMetadataField)newObject);
                            }

                            ExtractNode(element, newObject, projectObject);
                            break;

                        case "MetadataElement":
                            newObject = new Cybevex.Model.MetadataElement();
                            // The metadata element is the owner of its own content. The current
                            // owner, not the wizard, is passed on as its parent.
                            ExtractNode(element, newObject, projectObject);
                            // Metadata elements are added to the wizard only after their content
                            // is read.
                            m_Wizard.MetadataElements.Add((Cybevex.Model.MetadataElement)newObject);
                            break;
                        case "ActionInput":
                            // Outside an Action owner, the element and its whole subtree are
                            // skipped, since nothing recurses into it.
                            if (projectObject is Action)
                            {
                                // ProjectGuid is a Guid value copied at this moment, so the input
                                // keeps whatever ProjectGuid held when it was created. A
                                // TemplateGuid read later does not reach it.
                                newObject = new ActionInput();
                                ((ActionInput)newObject).TemplateGuid = m_Wizard.ProjectGuid;
                                ExtractNode(element, newObject, projectObject);
                                ((Action)projectObject).ActionInputs.Add((ActionInput)newObject);
                            }

                            break;
                        case "Input":
                            // The same element name means three things, depending on the owner: a
                            // routing option on a CustomQuestion, an available input on the Wizard
                            // (reached through AvailableInputs), or a routing option on an
                            // IFragment. Each is added only after its content has been read.
                            if (projectObject is CustomQuestion)
                            {
                                newObject = new Cybevex.Model.RoutingOption();
                                ((Cybevex.Model.RoutingOption)newObject).TemplateGuid = m_Wizard.ProjectGuid;
                                ExtractNode(element, newObject, projectObject);
                                ((CustomQuestion)projectObject).Inputs.Add((Cybevex.Model.RoutingOption)newObject);
                            }
                            else if (projectObject is Wizard)
                            {
                                newObject = new AvailableInput();
                                ExtractNode(element, newObject, projectObject);
                                ((Wizard)projectObject).AvailableInputs.Add((AvailableInput)newObject);
                            }
                            else if (projectObject is IFragment)
                            {
                                // Unlike the CustomQuestion branch, fragment routing options are
                                // not given the wizard's ProjectGuid.
                                newObject = new Cybevex.Model.RoutingOption();
                                ExtractNode(element, newObject, projectObject);
                                ((IFragment)projectObject).Inputs.Add((Cybevex.Model.RoutingOption)newObject);
                            }

                            break;

                        case "Output":
                            // An Output under the Wizard becomes an AvailableOutput. Under an
                            // IFragment it becomes a FragmentOutput built with that fragment, and
                            // that output is then the owner for its Bookmark and
                            // ResponseMetadataField children.
                            if (projectObject is Wizard)
                            {
                                newObject = new AvailableOutput();
                                ExtractNode(element, newObject, projectObject);
                                ((Wizard)projectObject).AvailableOutputs.Add((AvailableOutput)newObject);
                            }
                            else if (projectObject is IFragment)
                            {
                                newObject = new FragmentOutput((IFragment)projectObject);
                                ExtractNode(element, newObject, projectObject);
                                ((IFragment)projectObject).Outputs.Add((FragmentOutput)newObject);
                            }

                            break;
                        // From here on, the layout cases treat projectObject as the container's
                        // Children list. That is why Control, Section, TabGroup and Fragment cast
                        // projectObject to List<ILayoutNode>. currentPage is fixed at the
                        // outermost Layout, where projectObject is the Page itself, and is handed
                        // down so nested Control lookups still find the page's questions.
                        case "Layout":
                            // Layout reuses the owner's existing Children list, so it works only
                            // for IContainer owners.
                            newObject = ((IContainer)projectObject).Children;
                            // For the outermost Layout, currentPage is null and projectObject is
                            // the Page, so the cast supplies it. For a nested Layout under an
                            // owner that is not a Page, currentPage is already set, so the right
                            // side of the null check, and its cast, is never evaluated.
                            ExtractNode(element, newObject, projectObject, currentPage ?? (Page)projectObject);
                            break;
                        // Control elements only carry a question Guid. The question is looked up
                        // in the Questions of the page being laid out, so a page's Question
                        // elements must come before its Layout element in the document.
                        case "Control":
                            ((List<ILayoutNode>)projectObject).Add(currentPage.Questions.ItemById(new Guid(element.Attribute("Guid").Value)));
                            break;
                        case "Section":
                            // The new Section is the owner of its children, so Column children can
                            // cast projectObject to Section. The section is added to the enclosing
                            // Children list only after it has been fully built.
                            newObject = new Section();
                            ExtractNode(element, newObject, projectObject, currentPage);
                            ((List<ILayoutNode>)projectObject).Add((Section)newObject);
                            break;
                        // A Column must sit under a Section owner. After the recursion, the column
                        // is appended to that section's Children, and under any other owner the
                        // cast throws InvalidCastException.
                        case "Column":
                            newObject = new Column();
                            ExtractNode(element, newObject, projectObject, currentPage);
                            ((Section)projectObject).Children.Add((Column)newObject);
                            break;
                        // A TabGroup is a layout node like Section. It owns its TabPage children
                        // and is added to the enclosing list after its content has been read.
                        case "TabGroup":
                            newObject = new TabGroup();
                            ExtractNode(element, newObject, projectObject, currentPage);
                            ((List<ILayoutNode>)projectObject).Add((TabGroup)newObject);
                            break;
                        // TabPage mirrors Column: it must sit under a TabGroup and is appended to
                        // that group's Children after its own content is read.
                        case "TabPage":
                            newObject = new TabPage();
                            ExtractNode(element, newObject, projectObject, currentPage);
                            ((TabGroup)projectObject).Children.Add((TabPage)newObject);
                            break;

                        // A layout Fragment becomes a FragmentReference. That reference owns its
                        // FragmentDocument children and its visible, editable and active
                        // conditions, and it joins the enclosing list after they are read.
                        case "Fragment":
                            newObject = new FragmentReference();
                            ExtractNode(element, newObject, projectObject, currentPage);
                            ((List<ILayoutNode>)projectObject).Add((FragmentReference)newObject);
                            break;
                        // Wrapper elements keep the same owner. Their clause children then read
                        // the wrapper name from element.Parent to decide which condition slot they
                        // fill.
                        case "Conditions":
                        case "VisibleConditions":
                        case "EditableConditions":
                        case "RepeatConditions":
                        case "MandatoryConditions":
                            // The parent argument passes through unchanged, so it stays the
                            // owner's own parent rather than the wrapper.
                            ExtractNode(element, projectObject, parent);
                            break;
                        case "ValidationRules":
                            // A null owner skips the wrapper and everything inside it.
                            if (projectObject != null)
                            {
                                if (projectObject is ValidationQuestion)
                                {
                                    // A ValidationQuestion keeps its rule tree on itself, so its
                                    // ValidationRules wrapper is read with the question as owner.
                                    ExtractNode(element, projectObject, parent);
                                }
                                else
                                {
                                    if (projectObject is Question)
                                    {
                                        // Other questions and answers fill their existing
                                        // Validations collection.
                                        newObject = ((Question)projectObject).Validations;
                                    }
                                    else if (projectObject is Answer)
                                    {
                                        newObject = ((Answer)projectObject).Validations;
                                    }

                                    // The collection becomes the owner, so each Rule child sees a
                                    // Validations instance and creates a top-level ValidationRule
                                    // in it.
                                    ExtractNode(element, newObject, projectObject);
                                }
                            }

                            break;
                        case "Rule":
                            // Rule elements under a Validations collection each become a top-level
                            // validation rule, keyed by the Guid in their ID attribute.
                            if (projectObject is Validations)
                            {
                                // Each top-level rule starts as a Comparison. The recursion then
                                // reads its attributes and any nested clause elements. Those see a
                                // ValidationRule owner and are added under it by the validation
                                // branch below.
                                newObject = new ValidationRule(ClauseType.Comparison);
                                ((ValidationRule)newObject).Id = new Guid(element.Attribute("ID").Value);
                                ((Validations)projectObject).Add((ValidationRule)newObject);
                            }

                            ExtractNode(element, newObject, projectObject);
                            break;
                        // Rules is a pass-through wrapper: its children are read with the same
                        // owner and parent, so clauses inside it attach as if they were direct
                        // children of the owner.
                        case "Rules":
                            ExtractNode(element, projectObject, parent);
                            break;
                        // Filters also passes the owner through. The datasource test below checks
                        // element.Parent for the Filters name, so this wrapper is what makes a
                        // clause directly under a Datasource question a filter rather than a
                        // condition.
                        case "Filters":
                            ExtractNode(element, projectObject, parent);
                            break;
                        // Clause elements are routed by what they sit under, in this order:
                        // AutoLogic rule, datasource filter, validation rule, and otherwise a
                        // condition. The order matters because a Question can match more than one
                        // branch. And and Or become group clauses and every other name becomes a
                        // leaf. For example,
                        // <VisibleConditions><And><Cond/><Cond/></And></VisibleConditions> under a
                        // Question gives an And Condition as VisibleConditions, holding two
                        // Rule-type children.
                        case "Cond":
                        case "Or":
                        case "And":
                        case "alRule":
                        case "vqRule":
                        case "Filter":
                            // Only the top clause of an AutoLogic answer reaches this branch
                            // through the Answer test. Deeper clauses arrive with the parent Rule
                            // as projectObject and are added to it.
                            if (projectObject is Rule || (projectObject is Answer && ((Answer)projectObject).Question.QuestionTypeID == QuestionType.QuestionTypeEnum.AutoLogic))
                            {
                                // AutoLogic clauses map And to AllOf, Or to AnyOf and every other
                                // clause name to Comparison. The filter, validation and condition
                                // branches below use the same mapping.
                                newObject = new Rule();
                                switch (element.Name.LocalName)
                                {
                                    case "And":
                                        ((Rule)newObject).Type = ClauseType.AllOf;
                                        break;
                                    case "Or":
                                        ((Rule)newObject).Type = ClauseType.AnyOf;
                                        break;
                                    default:
                                        ((Rule)newObject).Type = ClauseType.Comparison;
                                        break;
                                }

                                // A top clause is assigned to the answer's Rules rather than
                                // merged with it, so a second top-level clause under the same
                                // answer replaces the first.
                                if (projectObject is Rule)
                                {
                                    ((Rule)projectObject).Add((Rule)newObject);
                                }
                                else if (projectObject is AutoLogicAnswer)
                                {
                                    ((AutoLogicAnswer)projectObject).Rules = (Rule)newObject;
                                }
                            }
                            else if (projectObject is Filter || (projectObject is Question && ((Question)projectObject).QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && element.Parent.Name.LocalName == "Filters"))
                            {
                                // The root filter is created only when the owner is a Datasource
                                // question and the clause sits directly inside Filters. Deeper
                                // clauses see a Filter owner and take this branch through the
                                // first test.
                                newObject = new Filter();
                                switch (element.Name.LocalName)
                                {
                                    case "And":
                                        ((Filter)newObject).Type = ClauseType.AllOf;
                                        break;
                                    case "Or":
                                        ((Filter)newObject).Type = ClauseType.AnyOf;
                                        break;
                                    default:
                                        ((Filter)newObject).Type = ClauseType.Comparison;
                                        break;
                                }

                                // Every filter node carries the DatasourceQuestion. The root gets
                                // it from its owner, and each nested node copies it from its
                                // parent filter, so the reference reaches the whole tree.
                                if (projectObject is Filter)
                                {
                                    ((Filter)newObject).Question = ((Filter)projectObject).Question;
                                    ((Filter)projectObject).Add((Filter)newObject);
                                }
                                else if (projectObject is DatasourceQuestion)
                                {
                                    ((Filter)newObject).Question = (DatasourceQuestion)projectObject;
                                    ((DatasourceQuestion)projectObject).Filters = (Filter)newObject;
                                }
                            }
                            else if (projectObject is ValidationRule || (projectObject is ValidationQuestion && element.Parent.Name.LocalName == "ValidationRules"))
                            {
                                // The validation clause gets its type from the element name, with
                                // the same And, Or and Comparison mapping as the other branches.
                                newObject = new ValidationRule();
                                switch (element.Name.LocalName)
                                {
                                    case "And":
                                        ((ValidationRule)newObject).Type = ClauseType.AllOf;
                                        break;
                                    case "Or":
                                        ((ValidationRule)newObject).Type = ClauseType.AnyOf;
                                        break;
                                    default:
                                        ((ValidationRule)newObject).Type = ClauseType.Comparison;
                                        break;
                                }

                                // Under a ValidationQuestion, the clause becomes the question's
                                // single root rule and replaces any earlier one. Otherwise it is
                                // nested under the current ValidationRule, which covers both
                                // top-level rules made by the Rule case and deeper clauses.
                                if (projectObject is ValidationQuestion)
                                {
                                    ((ValidationQuestion)projectObject).ValidationRule = (ValidationRule)newObject;
                                }
                                else
                                {
                                    ((ValidationRule)projectObject).Add((ValidationRule)newObject);
                                }
                            }
                            else
                            {
                                // A clause claimed by none of the three branches above becomes a
                                // Condition. For a Page owner, for example, a clause inside
                                // RepeatConditions becomes the page's RepeatConditions, while one
                                // inside Conditions reaches the final Page test and becomes its
                                // ActiveConditions.
                                newObject = new Condition();
                                switch (element.Name.LocalName)
                                {
                                    case "And":
                                        ((Condition)newObject).Type = ClauseType.AllOf;
                                        break;
                                    case "Or":
                                        ((Condition)newObject).Type = ClauseType.AnyOf;
                                        break;
                                    default:
                                        ((Condition)newObject).Type = ClauseType.Comparison;
                                        break;
                                }

                                // The tests that check a specific wrapper (Visible, Editable,
                                // Mandatory, Repeat) must stay ahead of the plain type tests
                                // further down. A clause with any other parent, such as
                                // Conditions, falls through to ActiveConditions.
                                if (projectObject is Condition)
                                {
                                    ((Condition)projectObject).Add((Condition)newObject);
                                }
                                else if (projectObject is Question && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((Question)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is Question && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((Question)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is Question && element.Parent.Name.LocalName == "MandatoryConditions")
                                {
                                    ((Question)projectObject).MandatoryConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabGroup && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((TabGroup)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabGroup && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((TabGroup)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabPage && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((TabPage)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabPage && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((TabPage)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is Section && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((Section)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is Section && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((Section)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is Section && element.Parent.Name.LocalName == "RepeatConditions")
                                {
                                    ((Section)projectObject).RepeatConditions = (Condition)newObject;
                                }
                                else if (projectObject is Column && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((Column)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is Column && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((Column)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is FragmentReference && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((FragmentReference)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is FragmentReference && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((FragmentReference)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is Question)
                                {
                                    ((Question)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabGroup)
                                {
                                    ((TabGroup)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is TabPage)
                                {
                                    ((TabPage)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is Section)
                                {
                                    ((Section)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is Column)
                                {
                                    ((Column)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is FragmentReference)
                                {
                                    ((FragmentReference)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is Page && element.Parent.Name.LocalName == "VisibleConditions")
                                {
                                    ((Page)projectObject).VisibleConditions = (Condition)newObject;
                                }
                                else if (projectObject is Page && element.Parent.Name.LocalName == "EditableConditions")
                                {
                                    ((Page)projectObject).EditableConditions = (Condition)newObject;
                                }
                                else if (projectObject is Page && element.Parent.Name.LocalName == "RepeatConditions")
                                {
                                    ((Page)projectObject).RepeatConditions = (Condition)newObject;
                                }
                                else if (projectObject is Page)
                                {
                                    ((Page)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is Answer)
                                {
                                    ((Answer)projectObject).ActiveConditions = (Condition)newObject;
                                }
                                else if (projectObject is DocumentTemplate)
                                {
                                    ((DocumentTemplate)projectObject).Conditions = (Condition)newObject;
                                }
                                else if (projectObject is StateTransition)
                                {
                                    ((StateTransition)projectObject).Conditions = (Condition)newObject;
                                }
                                else if (projectObject is Escalation)
                                {
                                    ((Escalation)projectObject).Conditions = (Condition)newObject;
                                }
                                else if (projectObject is Action)
                                {
                                    ((Action)projectObject).Conditions = (Condition)newObject;
                                }
                                else if (projectObject is Wizard)
                                {
                                    // A clause read with the Wizard as owner, as under
                                    // CompletionInfo, sets the finish page conditions.
                                    m_Wizard.FinishPageConditions = (Condition)newObject;
                                }
                            }

                            // Recursion lets nested And, Or and leaf clauses attach themselves to
                            // the clause just created.
                            ExtractNode(element, newObject, projectObject);
                            break;

                        case "DisplayField":
                            newObject = new Cybevex.Model.DisplayField();
                            // Any DisplayField element marks the question as using custom display
                            // fields.
                            if (projectObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)projectObject).HasCustomDisplayFields = true;
                                ((DatasourceQuestion)projectObject).DisplayFields.Add((Cybevex.Model.DisplayField)newObject);
                            }

                            // The field is already in DisplayFields when the recursion reads its
                            // attributes, so the values fill the same instance that the question
                            // holds.
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "SortField":
                            // Sort fields join SortFields in document order, which keeps their
                            // sort precedence as written. Outside a DatasourceQuestion they are
                            // read and then dropped.
                            newObject = new Cybevex.Model.SortField();
                            if (projectObject is DatasourceQuestion)
                            {
                                ((DatasourceQuestion)projectObject).SortFields.Add((Cybevex.Model.SortField)newObject);
                            }

                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "ChartProperties":
                            newObject = new ChartProperties();
                            if (projectObject is ChartQuestion)
                            {
                                ((ChartQuestion)projectObject).Chart = (ChartProperties)newObject;
                            }
                            // ChartProperties is read into the chart now held by the
                            // ChartQuestion. The owner must be a ChartQuestion for this call.
                            ExtractNode(element, ((ChartQuestion)projectObject).Chart, projectObject);
                            break;
                        case "Series":
                            newObject = new Series();
                            if (projectObject is ChartProperties)
                            {
                                ((ChartProperties)projectObject).Series.Add((Series)newObject);
                                if (element.Parent.Attribute("ChartType") != null)
                                {
                                    ((ChartProperties)projectObject).Series[0].ChartType = (ChartType)Functions.FastStringToInt(element.Parent.Attribute("ChartType").Value);
                                }
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "Legend":
                            // Legend, ChartArea and the two axes are single slots on the chart. A
                            // repeated element replaces the earlier object, and outside a
                            // ChartProperties owner the object is read but not kept.
                            newObject = new Legend();
                            if (projectObject is ChartProperties)
                            {
                                ((ChartProperties)projectObject).Legend = (Legend)newObject;
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "ChartArea":
                            newObject = new ChartArea();
                            if (projectObject is ChartProperties)
                            {
                                ((ChartProperties)projectObject).ChartArea = (ChartArea)newObject;
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "AxisX":
                            newObject = new Axis();
                            if (projectObject is ChartProperties)
                            {
                                ((ChartProperties)projectObject).AxisX = (Axis)newObject;
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        case "AxisY":
                            // AxisY uses the same Axis type as AxisX. Only the slot on
                            // ChartProperties differs.
                            newObject = new Axis();
                            if (projectObject is ChartProperties)
                            {
                                ((ChartProperties)projectObject).AxisY = (Axis)newObject;
                            }
                            ExtractNode(element, newObject, projectObject);
                            break;
                        // The completion settings are written to the wizard wherever the element
                        // appears, with no m_NodeGroup test. They are normally reached through
                        // CompletionInfo.
                        case "FinishTitle":
                            m_Wizard.FinishTitle = element.Value;
                            break;
                        case "FinishPageVisible":
                            m_Wizard.FinishPageVisible = GeneralFunctions.ToBool(element.Value);
                            break;
                        case "GenerateButtonText":
                            m_Wizard.GenerateButtonText = element.Value;
                            break;
                        case "GeneratingText":
                            m_Wizard.GeneratingText = element.Value;
                            break;
                        case "AllowDocumentDownload":
                            // AllowDocumentDownload, like the other flags here, goes through
                            // GeneralFunctions.ToBool. DownloadableDocuments is kept as raw text.
                            m_Wizard.AllowDocumentDownload = GeneralFunctions.ToBool(element.Value);
                            break;
                        case "DownloadableDocuments":
                            m_Wizard.DownloadableDocuments = element.Value;
                            break;
                        case "RedirectToHome":
                            m_Wizard.RedirectToHome = GeneralFunctions.ToBool(element.Value);
                            break;
                        case "DownloadPageTitle":
                            m_Wizard.DownloadPageTitle = element.Value;
                            break;
                        case "OfflineRedirectMessage":
                            m_Wizard.OfflineRedirectMessage = element.Value;
                            break;
                        case "OnlineRedirectMessage":
                            m_Wizard.OnlineRedirectMessage = element.Value;
                            break;
                        case "InvalidProjectText":
                            m_Wizard.InvalidProjectText = element.Value;
                            break;
                        case "GenerateButtonLocation":
                            GenerateButtonLocation buttonLocation;
                            // Enum.TryParse accepts a member name or a number. A value that does
                            // not parse leaves the current location unchanged.
                            if (Enum.TryParse(element.Value, out buttonLocation))
                            {
                                m_Wizard.GenerateButtonLocation = buttonLocation;
                            }

                            break;
                        case "LiveRefresh":
                            m_Wizard.LiveRefresh = GeneralFunctions.ToBool(element.Value);
                            break;
                        case "RefreshPeriod":
                            // RefreshPeriod must be a whole number in Int32 range, otherwise
                            // Convert.ToInt32 throws.
                            m_Wizard.RefreshPeriod = Convert.ToInt32(element.Value);
                            break;
                        case "Action":
                            // Actions are read with no owner first and attached afterwards. Nested
                            // Action elements become Children of the enclosing action. Top-level
                            // ones go to the wizard.
                            newObject = new Action();
                            // The new action is the owner for its children, and the parent
                            // argument is null. Nested Action, ActionInput, Document and clause
                            // elements therefore attach to this action.
                            ExtractNode(element, newObject, null);
                            // Whether the action goes to a transition, to a parent action or to
                            // the wizard is decided only after its whole subtree has been read.
                            if (projectObject is StateTransition)
                            {
                                ((StateTransition)projectObject).Actions.Add((Action)newObject);
                            }
                            else if (projectObject is Action)
                            {
                                ((Action)projectObject).Children.Add((Action)newObject);
                            }
                            else
                            {
                                m_Wizard.Actions.Add((Action)newObject);
                            }

                            break;
                        // The main workflow keeps an empty ParallelSectionGuid. States copy the
                        // guid only when it is non-empty, so only states inside Parallel sections
                        // are tagged.
                        case "Workflow":
                            m_Wizard.Workflow = new Workflow();
                            m_Wizard.Workflow.ParallelSectionGuid = Guid.Empty;
                            // A Workflow element replaces any workflow already on the wizard.
                            ExtractNode(element, m_Wizard.Workflow, parent);
                            break;
                        case "State":
                            // States are accepted only under a Workflow owner, which covers both
                            // the main workflow and Parallel sections. Anywhere else the element
                            // and its subtree are ignored.
                            if (projectObject is Workflow)
                            {
                                // Start and finish states are recognised by their fixed ids, not
                                // by element name.
                                if (new Guid(element.Attribute("ID").Value) == StartWorkflowState.FixedId)
                                {
                                    newObject = new StartWorkflowState();
                                }
                                else if (new Guid(element.Attribute("ID").Value) == FinishWorkflowState.FixedId)
                                {
                                    newObject = new FinishWorkflowState();
                                }
                                else
                                {
                                    newObject = new WorkflowState();
                                }

                                // The state is the owner for its Transition and Escalation
                                // children, which both cast the owner to WorkflowState. Its parent
                                // argument is null.
                                ExtractNode(element, newObject, null);
                                Workflow parentWorkflow = (Workflow)projectObject;
                                if (parentWorkflow.States == null)
                                {
                                    // States are appended to their workflow only after their own
                                    // content, including transitions, has been read.
                                    parentWorkflow.States = new List<WorkflowState>();
                                }
                                if (parentWorkflow.ParallelSectionGuid != Guid.Empty)
                                {
                                    ((WorkflowState)newObject).ParallelSectionGuid = parentWorkflow.ParallelSectionGuid;
                                }
                                // Within each workflow, States keeps document order.
                                parentWorkflow.States.Add((WorkflowState)newObject);
                            }

                            break;
                        case "Transition":
                            // Conditions is created up front, so a transition with no clause
                            // elements still has a non-null, empty condition.
                            newObject = new StateTransition();
                            ((StateTransition)newObject).Conditions = new Condition();
                            // The transition is the owner for its Action children, which join its
                            // Actions list. It is also the owner for its clauses, and a clause
                            // assigns a new Condition that replaces the empty one created above.
                            ExtractNode(element, newObject, projectObject);
                            // A transition list is created on first use, so states without
                            // transitions keep a null list.
                            if (((WorkflowState)projectObject).Transitions == null)
                            {
                                ((WorkflowState)projectObject).Transitions = new List<StateTransition>();
                            }
                            ((WorkflowState)projectObject).Transitions.Add((StateTransition)newObject);
                            break;
                        // An Escalation must sit inside a State. EscalationList is appended to
                        // directly, with no null check, so unlike Transitions the list must
                        // already exist on the state.
                        case "Escalation":
                            newObject = new Escalation();
                            ExtractNode(element, newObject, projectObject);
                            ((WorkflowState)projectObject).EscalationList.Add((Escalation)newObject);

                            break;
                        case "EscalationInput":
                            // Outside an Escalation owner, the element is skipped together with
                            // its subtree. Inside one, it copies ProjectGuid just as ActionInput
                            // does.
                            if (projectObject is Escalation)
                            {
                                newObject = new EscalationInput();
                                ((EscalationInput)newObject).TemplateGuid = m_Wizard.ProjectGuid;
                                ExtractNode(element, newObject, projectObject);
                                ((Escalation)projectObject).EscalationInputs.Add((EscalationInput)newObject);
                            }

                            break;

                        case "Recurrence":
                            newObject = new Cybevex.Model.RecurrencePattern();
                            // The presence of Recurrence alone sets Recurs. The pattern is read
                            // into the escalation's existing Recurrence object.
                            if (projectObject is Escalation)
                            {
                                ((Escalation)projectObject).Recurs = true;
                                ExtractNode(element, ((Escalation)projectObject).Recurrence, projectObject);
                            }

                            break;

                        // Repeat placeholders are read into the owner's existing collection rather
                        // than into a new object.
                        case "RepeatPlaceholder":
                            // The owner's collection itself is passed as projectObject, and the
                            // owner's own parent is passed through as parent. Owners other than
                            // these three types skip the element.
                            if (projectObject is Page)
                            {
                                ExtractNode(element, ((Page)projectObject).RepeatPlaceholders, parent);
                            }
                            else if (projectObject is Section)
                            {
                                ExtractNode(element, ((Section)projectObject).RepeatPlaceholders, parent);
                            }
                            else if (projectObject is DatasourceQuestion)
                            {
                                ExtractNode(element, ((DatasourceQuestion)projectObject).RepeatPlaceholders, parent);
                            }

                            break;

                        case "Document":
                            // Only an Action owner turns a Document element into an ActionDocument
                            // in its CustomDocuments. Anywhere else the element is ignored.
                            if (projectObject is Action)
                            {
                                newObject = new Cybevex.Model.ActionDocument();
                                ExtractNode(element, newObject, projectObject);
                                ((Action)projectObject).CustomDocuments.Add((Cybevex.Model.ActionDocument)newObject);
                            }

                            break;
                        case "FragmentDocument":
                            // Both tests are separate ifs. Only one can match a given owner, since
                            // the element is added to whichever of the two types it belongs to.
                            if (projectObject is FragmentPage)
                            {
                                newObject = new FragmentDocument();
                                ExtractNode(element, newObject, projectObject);
                                ((FragmentPage)projectObject).Documents.Add((FragmentDocument)newObject);
                            }

                            if (projectObject is FragmentReference)
                            {
                                newObject = new FragmentDocument();
                                ExtractNode(element, newObject, projectObject);
                                ((FragmentReference)projectObject).Documents.Add((FragmentDocument)newObject);
                            }

                            break;
                        // Reading these lists with the Wizard as owner sends Input and Output to
                        // the AvailableInput and AvailableOutput branches.
                        case "AvailableInputs":
                            ExtractNode(element, m_Wizard, null);
                            break;
                        case "AvailableOutputs":
                            ExtractNode(element, m_Wizard, null);
                            break;
                        case "ProtectedField":
                            // Each protected field is the owner of its own content, has no parent,
                            // and is added to the wizard list whatever group it sits in.
                            newObject = new ProtectedField();
                            ExtractNode(element, newObject, null);
                            m_Wizard.ProtectedFields.Add((ProtectedField)newObject);
                            break;
                        // A parallel section is a nested Workflow with its own state list. It is
                        // added to the outer workflow's ParallelSections after being filled.
                        case "Parallel":
                            // The nested workflow is the owner of its State children, and the
                            // outer workflow is passed as parent. Its states are tagged only if
                            // its ParallelSectionGuid is non-empty once its attributes have been
                            // read.
                            if (projectObject is Workflow)
                            {
                                // States is initialised here so State children can be added
                                // without the null check in the main workflow path.
                                newObject = new Workflow();
                                ((Workflow)newObject).States = new List<WorkflowState>();
                                // After it is filled, the section is appended to ParallelSections,
                                // which must already exist on the outer workflow because nothing
                                // here creates it.
                                ExtractNode(element, newObject, projectObject);
                                ((Workflow)projectObject).ParallelSections.Add((Workflow)newObject);
                            }

                            break;
                        case "Trans":
                            // In edit mode every translation is kept as a record so the designer
                            // can edit it. Nothing is applied to the objects.
                            if (m_EditMode)
                            {
                                // The Trans element is handed to ApplyTranslationProperties before
                                // the record is read with the current owner as parent.
                                newObject = new LanguageTranslation();
                                ApplyTranslationProperties(element);
                                ExtractNode(element, newObject, projectObject);
                                m_Wizard.LanguageTranslations.Add((LanguageTranslation)newObject);
                            }
                            else
                            {
                                // At run time, the Trans siblings of the parent are searched for
                                // one matching the current culture, and its attributes are applied
                                // over the parent's values. The search runs once for each Trans
                                // element, applying the same match each time.
                                if (element.Parent.Name != "EscalationInput"
                                    && element.Parent.Name != "ActionInput")
                                {
                                    // apply the two-letter language translation first
                                    var nodes = element.Parent.Elements();
                                    // FirstOrDefault scans every child of the parent and takes the
                                    // first whose Lang attribute equals the two-letter language
                                    // name, ignoring case. A child with no Lang attribute casts to
                                    // null and never matches. With culture en-GB, for example, the
                                    // name is en, so a child with Lang EN matches.
                                    var res =
                                        nodes.FirstOrDefault(
                                            candidate =>
                                                string.Equals((string)candidate.Attribute("Lang"),
                                                    m_Culture.TwoLetterISOLanguageName,
                                                    StringComparison.OrdinalIgnoreCase));
                                    // When no child matches, the values already read from the
                                    // parent stay as they were.
                                    if (res != null)
                                    {
                                        // Header and completion translations set project-level
                                        // values instead of the attributes of a model object.
                                        if (element.Parent.Name == "HeaderInfo" || element.Parent.Name == "CompletionInfo")
                                        {
                                            ApplyProjectLevelTranslations(res);
                                        }
                                        else
                                        {
                                            // The matched element's attributes are applied to the
                                            // current owner through the same ExtractAttributes
                                            // path used for ordinary nodes, so a translation
                                            // overwrites the original values.
                                            ExtractAttributes(res, projectObject, parent);
                                        }
                                    }

                                    // Extending to narrow culture, if it not exist we will will fall back to the
                                    // bilingual version.
                                    if (m_Culture.IsNeutralCulture == false)
                                    {
                                        // For a specific culture such as en-GB, a second search on
                                        // the full name runs after the language pass. An en-GB
                                        // match therefore overrides the values the en match set,
                                        // and when there is no en-GB match the en values remain. A
                                        // neutral culture such as en stops after the first pass.
                                        nodes = element.Parent.Elements();
                                        res =
                                            nodes.FirstOrDefault(
                                                candidate =>
                                                    string.Equals((string)candidate.Attribute("Lang"), m_Culture.Name,
                                                        StringComparison.OrdinalIgnoreCase));
                                        if (res != null)
                                        {
                                            if (element.Parent.Name == "HeaderInfo" || element.Parent.Name == "CompletionInfo")
                                            {
                                                ApplyProjectLevelTranslations(res);
                                            }
                                            else
                                            {
                                                ExtractAttributes(res, projectObject, parent);
                                            }
                                        }
                                    }
                                }

                                // Translations for these parents are also kept as records at run
                                // time, in addition to any values applied above.
                                if (element.Parent.Name == "State" || element.Parent.Name == "Transition" ||
                                    element.Parent.Name == "EscalationInput" || element.Parent.Name == "ActionInput"
                                    || element.Parent.Name == "HeaderInfo")
                                {
                                    // These records are built from the Trans element itself, not
                                    // from the culture match found above.
                                    newObject = new LanguageTranslation();
                                    ApplyTranslationProperties(element);
                                    ExtractAttributes(element, newObject, parent);

                                    m_Wizard.LanguageTranslations.Add((LanguageTranslation)newObject);

                                    //Add a default record if we don't have one
                                    LanguageTranslation currentTranslation = (LanguageTranslation)newObject;
                                    // One default record with a null Lang is added per ControlGuid
                                    // and ParentGuid pair. It holds the untranslated attributes of
                                    // the parent element, so a later Trans for the same control
                                    // does not add a second one.
                                    if (m_Wizard.LanguageTranslations.FirstOrDefault(t => t.ControlGuid == currentTranslation.ControlGuid
                                                                                    && t.ParentGuid == currentTranslation.ParentGuid
                                                                                    && t.Lang == null) == null)
                                    {
                                        // The one-argument ExtractAttributes call reads the parent
                                        // element's own attributes. Its result becomes the default
                                        // record's Translations, with the control, parent and
                                        // description copied from the record just added.
                                        LanguageTranslation defaultTranslation = new LanguageTranslation()
                                                                                    {
                                                                                        ControlGuid = currentTranslation.ControlGuid,
                                                                                        ParentGuid = currentTranslation.ParentGuid,
                                                                                        Description = currentTranslation.Description,
                                                                                        Lang = null,
                                                                                        Translations = ExtractAttributes(element.Parent)
                                                                                    };
                                        m_Wizard.LanguageTranslations.Add(defaultTranslation);
                                    }
                                }
                            }

                            break;
                    }
                }
            }
            catch (FragmentMissingException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                // A bare throw rethrows the same exception with its original stack trace, so the
                // caller sees where inside the recursion the failure began.
                throw;
            }
        }
        #endregion
    }
}
