/*
 * Builds an XML document from an XSD schema and fills it with wizard answers.
 * GenerateFilesInternalAsync loads and compiles the schema. ProcessSchemaSet walks the schema from
 * a chosen root into a tree of XmlInstanceElement and XmlInstanceGroup objects.
 * ProcessInstanceTree turns that tree into an XDocument skeleton in which each element's text and
 * each attribute's value is its own path, and that path serves as its placeholder. The overrides
 * below find their targets by matching that placeholder text through ExtractName and
 * GetFirstElement or GetLastElement, then replace, copy, mark or remove them.
 * RemoveMarkedCloseGaps runs last, deleting marked nodes and blanking leftover placeholders,
 * before the document is saved to a temporary file.
 */
using Talrarix.XmlHandling;
using Cybevex.Common.Extensions;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using Answer = Cybevex.QAWizard.Answer;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;
using Design = Cybevex.QAWizard.Design;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    /// <summary>
    /// Generation strategy for XML output; XmlContentNode is the unit of content that
    /// ExtractContent returns and InsertFragment consumes.
    /// </summary>
    internal class XmlGeneration
        : GenerationBase<XmlContentNode>
    {
        /// <summary>
        /// Marked text values (placeholder path plus REMOVE) of elements that RemoveParagraph
        /// scheduled for deletion; RemoveMarkedCloseGaps looks each one up and removes the whole
        /// element.
        /// </summary>
        private List<string> ClosegapRemovalNames_Elements = new List<string>();
        /// <summary>
        /// Marked attribute values, filled by RemoveParagraph; for these RemoveMarkedCloseGaps
        /// removes only the attribute, not its element.
        /// </summary>
        private List<string> ClosegapRemovalNames_Attributes = new List<string>();
        /// <summary>
        /// Root of the instance tree. ProcessSchemaSet replaces it on each run, and
        /// ProcessInstanceTree reads it.
        /// </summary>
        private XmlInstanceElement m_Root;
        /// <summary>
        /// Compiled schema set. ProcessSchemaSet, GenerateElement and GetDerivedType read its
        /// GlobalElements and GlobalTypes, which are only filled after Compile.
        /// </summary>
        private XmlSchemaSet m_SchemaSet;
        private XmlQualifiedName m_RootElement;
        /// <summary>
        /// The document being generated. Every lookup and edit method below works on it, and for a
        /// trial licence it is swapped for a wrapping document just before saving.
        /// </summary>
        private XDocument m_XDocument;
        private string m_RootTargetNamespace;
        /// <summary>
        /// One entry per written element occurrence and per attribute, with Id set to its path and
        /// a link to its schema object. OutputValue and SetPlaceholderText take the first entry
        /// whose Id matches, so for a repeated path the first occurrence supplies the schema type.
        /// </summary>
        public List<XmlContentNode> ContentNodes;
        /// <summary>
        /// Suffix added to a placeholder's text or attribute value to mark it for deletion; for
        /// example "Order\Name" becomes "Order\Name_CLOSEGAPREMOVE".
        /// </summary>
        internal const String REMOVE = "_CLOSEGAPREMOVE";
        /// <summary>
        /// Every path written into the skeleton as element text or attribute value.
        /// RemoveMarkedCloseGaps blanks any node still holding one, so unanswered placeholders
        /// don't reach the saved file as path text.
        /// </summary>
        private List<string> UnusedBookmarks = new List<string>();

        /// <summary>
        /// Create the Xml document
        /// </summary>
        /// <param name="doc">Document model to use</param>
        /// <param name="jobGuid">Job guid</param>
        /// <param name="mergeDocuments">If true, all files will be collected into a single file</param>
        /// <param name="downloadable">If true, the file will be available for download</param>
        /// <returns>A list containing a single merged file or a file for each fragment</returns>
        protected override async Task<List<GeneratedFile>> GenerateFilesInternalAsync(DocumentTemplate doc, Guid jobGuid, bool mergeDocuments, bool downloadable)
        {
            string fileNamePath = string.Empty;
            List<GeneratedFile> files = new List<GeneratedFile>();
            // Starts as the raw display name and keeps that value if the expression evaluation
            // below throws. The error is only reported as a session message, and generation goes
            // on.
            string fileName = m_DisplayName;
            try
            {
                fileName = AnswerExpressionBuilder.EvaluateValidReferences(m_DisplayName, m_Wizard, null, null, false);
            }
            catch (Exception fileNameEx)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred while generating xml: " + fileNameEx.Message + fileNameEx.StackTrace, MessageLevel.Error));
            }
            try
            {
                // Both collections are reset for each run before any placeholder is processed.
                this.m_ParsedPlaceholders = new HashSet<string>();
                this.m_DataTableRepeaterQuestions = new List<Guid>();

                // The schema comes from the project binary store through the service locator. The
                // cast to XmlSchema throws if the stored object is of another type, and that
                // failure, like any other in this block, ends in the outer catch with an empty
                // file list.
                IProjectBinaryStore db = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<IProjectBinaryStore>();
                var schema = (XmlSchema)await db.GetDocumentObjectAsync(m_Wizard.ProjectGuid, doc.DocumentTemplateModel.DocumentGuid, m_Wizard.WizardModel.Version);

                // Compile must happen before ProcessSchemaSet, because GlobalElements,
                // GlobalTypes, ElementSchemaType and AttributeUses are only populated by
                // compilation.
                m_SchemaSet = new XmlSchemaSet();
                m_SchemaSet.Add(schema);
                m_SchemaSet.Compile();

                ContentNodes = new List<XmlContentNode>();
                m_XDocument = new XDocument();

                //Get the target namespace for the first XmlQualifiedName that has an empty prefix.
                XNamespace defaultNamespace = null;
                // Namespaces holds prefix and URI pairs, and an entry with an empty Name is the
                // unprefixed default namespace. If there is none, defaultNamespace stays null and
                // each element keeps its own namespace in ProcessElement.
                XmlQualifiedName defaultNamespaceAttribute = schema.Namespaces.ToArray().FirstOrDefault(ns => ns.Name == "");
                if (defaultNamespaceAttribute != null)
                {
                    defaultNamespace = defaultNamespaceAttribute.Namespace;
                }

                // Order matters: ProcessSchemaSet sets m_Root, ProcessInstanceTree builds
                // m_XDocument and ContentNodes from it, and ParseRootAsync runs only once that
                // skeleton exists.
                ProcessSchemaSet(defaultNamespace);
                ProcessInstanceTree(m_Root, defaultNamespace);

                await ParseRootAsync();
                // Runs after ParseRootAsync, so every mark and every leftover placeholder made up
                // to this point is handled in one pass.
                RemoveMarkedCloseGaps();

                var license = LicenseController.GetLicense(m_Wizard.WizardSession.BusinessUnitGuid);
                // For this licence type the existing root is moved under a new "content" element
                // whose message attribute carries the stamp text. The saved document therefore
                // gains one extra outer element.
                if (license.Type == LicenseType.AdvTrial15Day)
                {
                    var root = new XDocument();
                    var message = new XElement("content");
                    message.Add(new XAttribute("message", GeneratedDocumentStamp(license.Type, " ")));
                    message.Add(m_XDocument.Root);

                    root.Add(message);
                    m_XDocument = root;
                }

                // The file on disk gets a new Guid as its name, so each call writes a distinct
                // file; the user-facing name travels separately in GeneratedFile.
                fileNamePath = GeneralFunctions.GetTempFolder() + Guid.NewGuid() + ".xml";
                m_XDocument.Save(fileNamePath);

                var file = new GeneratedFile(
                    fileName,
                    fileNamePath,
                    doc.DocumentTemplateModel.DocumentGuid,
                    doc.DocumentTemplateModel.HasPlaceholders,
                    null,
                    false,
                    downloadable);

                // On success the list holds exactly one file. On any error it is returned empty,
                // and an error message is added to the session.
                files.Add(file);
            }
            catch (Exception ex)
            {
                m_Wizard.WizardSession.AddMessage(new Message("An error occurred while generating " + fileName + ": " + ex.Message + ex.StackTrace, MessageLevel.Error));
            }

            return files;
        }

        /// <summary>
        /// Parses the schema set and creates the instance tree
        /// </summary>
        private void ProcessSchemaSet(XNamespace defaultNamespace)
        {
            // Placeholder root. GenerateElement, called with root set to true, replaces it with
            // the element built for the chosen schema root.
            m_Root = new XmlInstanceElement();

            //get best element.
            XmlSchemaElement rootElement = new XmlSchemaElement();
            // An unset root name becomes Empty; either way it is overwritten below with the chosen
            // element's name.
            if (m_RootElement == null)
            {
                m_RootElement = XmlQualifiedName.Empty;
            }
            Dictionary<string, string> rootPath = new Dictionary<string, string>();

            Stack<XmlSchemaObject> callStack = new Stack<XmlSchemaObject>();
            // FindBestRootIndex returns an index into the set's global elements. ElementAt picks
            // from the same enumeration and throws if the index is out of range.
            int bestElIndexByName = XsdParsing.FindBestRootIndex(m_SchemaSet, string.Empty, rootPath);
            rootElement = m_SchemaSet.GlobalElements.Values.OfType<XmlSchemaElement>().ElementAt(bestElIndexByName);
            m_RootElement = rootElement.QualifiedName;
            if (rootElement != null)
            {
                m_RootTargetNamespace = rootElement.QualifiedName.Namespace;

                // Recursion starts with an empty call stack and no parent group; each push inside
                // GenerateElement is paired with a pop, so the stack is empty again afterwards.
                GenerateElement(rootElement, true, null, null, callStack, defaultNamespace);
            }
        }

        /// <summary>
        /// Creates the XML document and content nodes from the instance tree
        /// </summary>
        private void ProcessInstanceTree(XmlInstanceElement rootElement, XNamespace defaultNamespace)
        {
            // Reached only if ProcessSchemaSet left no root. The exception ends generation through
            // the catch in GenerateFilesInternalAsync.
            if (rootElement == null)
            {
                throw new Exception("No root node in xml");
            }

            // Add the root element
            XNamespace ns = rootElement.QualifiedName.Namespace;
            // The root uses only its own namespace. Unlike ProcessElement, there is no switch to
            // defaultNamespace when that namespace is empty.
            XElement element = new XElement(ns + rootElement.QualifiedName.Name);
            m_XDocument.Add(element);
            // The stored node is a copy taken before attributes and children are added, so it
            // holds only the bare root. Unlike other elements, the root gets no path text.
            var nodeContent = new XmlContentNode(rootElement.Path, new XElement(element), rootElement.Element);
            ContentNodes.Add(nodeContent);

            ProcessElementAttrs(rootElement, element);

            // Child groups form a singly linked list: Child gives the first group, Sibling the
            // next, and null ends it.
            for (XmlInstanceGroup childGrp = rootElement.Child; childGrp != null; childGrp = childGrp.Sibling)
            {
                ProcessGroup(childGrp, element, defaultNamespace);
            }
        }

        /// <summary>
        /// Recurse the schema set and create an instance element for each element required
        /// </summary>
        /// <param name="e">The element to parse</param>
        /// <param name="root">True if this is the root element</param>
        private void GenerateElement(XmlSchemaElement e, bool root, XmlInstanceGroup parentElement, XmlSchemaAny any, Stack<XmlSchemaObject> callStack, XNamespace defaultNamespace)
        {
            XmlSchemaElement globalElement = e;
            // A reference is resolved to its global declaration, so the recursion check and the
            // type lookup use the shared declaration, while the instance element below is still
            // built from e.
            if (!e.RefName.IsEmpty)
            {
                globalElement = (XmlSchemaElement)m_SchemaSet.GlobalElements[e.QualifiedName];
            }

            // An element already on the stack is its own ancestor. Stopping here keeps a recursive
            // schema finite, for example a node type that contains nodes. The method returns
            // before pushing, so the stack stays balanced.
            if (callStack.Contains(globalElement))
            {
                //Element is a recursive call.
                return;
            }
            else
            {
                callStack.Push(globalElement);
            }

            // Abstract elements produce no instance, but the pop at the end still runs.
            if (globalElement.IsAbstract == false)
            {
                XmlInstanceElement thisInstanceElement = new XmlInstanceElement(e.QualifiedName, e, parentElement, defaultNamespace);

                if (root)
                {
                    m_Root = thisInstanceElement;
                }
                else
                {
                    parentElement.AddChild(thisInstanceElement);
                }

                // An Occurs of zero or less becomes 1, so every non-abstract element is written at
                // least once by ProcessElement, even when the schema makes it optional.
                if (thisInstanceElement.Occurs <= 0)
                {
                    thisInstanceElement.Occurs = 1;
                }

                //Grab the complex type on the element.
                XmlSchemaComplexType ct = globalElement.ElementSchemaType as XmlSchemaComplexType;
                if (ct != null)
                {
                    XmlSchemaComplexType thisCt = ct;
                    if (thisCt.IsAbstract == false)
                    {
                        thisInstanceElement.IsMixed = thisCt.IsMixed;
                        ProcessComplexType(thisCt, thisInstanceElement, callStack, defaultNamespace);
                    }
                    else
                    {
                        // For an abstract type, the first non-abstract global type derived from it
                        // is used instead, and its name is recorded as XsiType. If none exists,
                        // the element gets no content.
                        XmlSchemaComplexType derivedType = GetDerivedType(thisCt);
                        if (derivedType != null)
                        {
                            thisInstanceElement.XsiType = derivedType.QualifiedName;
                            ProcessComplexType(derivedType, thisInstanceElement, callStack, defaultNamespace);
                        }
                    }
                }
            }

            // Matches the push above, so sibling elements of the same declaration are not treated
            // as recursion.
            callStack.Pop();
        }

        /// <summary>
        /// Processes a group. Calls ProcessElement if group is an element
        /// </summary>
        private void ProcessGroup(XmlInstanceGroup group, XElement xElement, XNamespace defaultNamespace)
        {
            // Only element groups write XML. Other groups are containers whose children are
            // written into the same xElement, so a sequence adds no XML level.
            if (group is XmlInstanceElement)
            {
                ProcessElement((XmlInstanceElement)group, xElement, defaultNamespace);
            }
            else
            {
                // A non-choice group is repeated Occurs times; with Occurs 2, for example, all its
                // children are written twice, in order.
                if (group.IsChoice == false)
                {
                    for (int i = 0; i < group.Occurs; i++)
                    {
                        for (XmlInstanceGroup child = group.Child; child != null; child = child.Sibling)
                        {
                            ProcessGroup(child, xElement, defaultNamespace);
                        }
                    }
                }
                else
                {
                    ProcessChoiceGroup(group);
                }
            }
        }

        /// <summary>
        /// Any element (ie, element where Child == null)
        /// needs to have associated content placeholder/copy content control
        /// Also, goes through and processes any attributes
        /// </summary>
        private void ProcessElement(XmlInstanceElement element, XElement xElement, XNamespace defaultNamespace)
        {
            // Each iteration writes a separate copy of the element, its attributes and its
            // subtree.
            int occurs = (int)element.Occurs;

            for (int i = 0; i < occurs; i++)
            {
                XNamespace ns = element.QualifiedName.Namespace;

                XElement childElement;
                // An unqualified element name takes the schema's default namespace when one
                // exists; otherwise the element keeps its own namespace, which may be empty.
                if (defaultNamespace != null && String.IsNullOrEmpty(ns.NamespaceName))
                {
                    childElement = new XElement(defaultNamespace + element.QualifiedName.Name);
                }
                else
                {
                    childElement = new XElement(ns + element.QualifiedName.Name);
                }

                ProcessElementAttrs(element, childElement);

                // Nillable elements alternate through GenNil, which stays on the instance element
                // between calls. When the flag is false, this occurrence is written and the flag
                // is set; when it is true, the flag is cleared and the occurrence is skipped. With
                // GenNil false on entry and Occurs 2, only the first copy is written. Attributes
                // handled above stay in ContentNodes and UnusedBookmarks even for a skipped copy.
                if (element.IsNillable)
                {
                    if (element.GenNil)
                    {
                        element.GenNil = false;
                        continue;
                    }
                    else
                    {
                        element.GenNil = true;
                    }
                }

                // The path becomes the element's text, which is the placeholder that
                // GetFirstElement and GetLastElement match. Children are added after it, so for a
                // parent element this text is its FirstNode, which InsertFragment compares.
                childElement.Value = element.Path;
                // Recorded so that RemoveMarkedCloseGaps can blank the text if no answer replaces
                // it.
                UnusedBookmarks.Add(element.Path);

                // Nested groups are written into childElement before childElement is attached to
                // its parent.
                XmlInstanceGroup child;
                for (child = element.Child; child != null; child = child.Sibling)
                {
                    // Add element to XDocument
                    ProcessGroup(child, childElement, defaultNamespace);
                }
                // Created after the children, so the copy includes the whole subtree. Because it
                // is a copy, later edits to the document don't change it.
                var nodeContent = new XmlContentNode(element.Path, new XElement(childElement), element.Element);
                ContentNodes.Add(nodeContent);

                xElement.Add(childElement);
            }
        }

        /// <summary>
        /// Internal group of choices has been defined.
        /// </summary>
        private void ProcessChoiceGroup(XmlInstanceGroup group)
        {
        }

        /// <summary>
        /// Add xml attributes to document node
        /// </summary>
        private void ProcessElementAttrs(XmlInstanceElement element, XElement xElement)
        {
            for (XmlInstanceAttribute attr = element.FirstAttribute; attr != null; attr = attr.NextAttribute)
            {
                // Add the attribute to the xElement
                var el = new XAttribute(XName.Get(attr.QualifiedName.Name, attr.QualifiedName.Namespace), attr.Path);
                // The attribute value is its path, which is the placeholder that GetFirstElement's
                // attribute branch matches. XName.Get with the namespace keeps qualified
                // attributes qualified.
                xElement.Add(el);
                // Unlike elements, the content node holds the live attribute object rather than a
                // copy.
                var nodeContent = new XmlContentNode(attr.Path, el, attr.Attribute);
                ContentNodes.Add(nodeContent);
                UnusedBookmarks.Add(attr.Path);
            }
        }

        /// <summary>
        /// Generate the xml element from the complex type's content
        /// </summary>
        /// <param name="ct">The element's complex type</param>
        /// <param name="elem">The xml element to populate</param>
        private void ProcessComplexType(XmlSchemaComplexType ct, XmlInstanceElement elem, Stack<XmlSchemaObject> callStack, XNamespace defaultNamespace)
        {
            // Simple content (text plus attributes) has no particle to expand, so for it only the
            // attributes are processed.
            if (ct.ContentModel == null || !(ct.ContentModel is XmlSchemaSimpleContent))
            {
                this.GenerateParticle(ct.ContentTypeParticle, false, elem, callStack, defaultNamespace);
            }

            if (ct.AttributeUses.Count > 0)
            {
                // AttributeUses is the compiled attribute table of the type.
                this.GenerateAttribute(ct.AttributeUses, elem);
            }
        }

        /// <summary>
        /// Processes a XmlSchemaParticle and generates a XmlInstance object
        /// Classes that implement XmlSchemaParticle: XmlSchemaAll, XmlSchemaAny, 
        /// XmlSchemaChoice, XmlSchemaElement, XmlSchemaGroupBase, XmlSchemaGroupRef,
        /// </summary>
        private void GenerateParticle(XmlSchemaParticle particle, bool root, XmlInstanceGroup iGrp, Stack<XmlSchemaObject> callStack, XNamespace defaultNamespace)
        {
            // Each sequence gets its own group with Occurs 1 under iGrp, and ProcessGroup writes
            // its items in schema order.
            if (particle is XmlSchemaSequence)
            {
                // GetSequenceData
                XmlSchemaSequence seq = (XmlSchemaSequence)particle;

                XmlInstanceGroup thisSeqData = new XmlInstanceGroup();
                thisSeqData.Occurs = 1;

                iGrp.AddChild(thisSeqData);

                this.GenerateGroupBase(seq, thisSeqData, callStack, defaultNamespace);
            }
            else if (particle is XmlSchemaChoice)
            {
                // GetChoiceData
                XmlSchemaChoice choice = (XmlSchemaChoice)particle;

                // A choice allowing a single selection expands only its first item, directly into
                // iGrp with no wrapper group; a choice of A or B produces only A.
                if (choice.MaxOccurs == 1)
                {
                    var p = (XmlSchemaParticle)choice.Items[0];
                    this.GenerateParticle(p, false, iGrp, callStack, defaultNamespace);
                }
                else
                {
                    // A repeatable choice becomes a group flagged IsChoice, which ProcessGroup
                    // hands to ProcessChoiceGroup instead of expanding its children.
                    XmlInstanceGroup thisChoice = new XmlInstanceGroup();
                    thisChoice.Occurs = 1;
                    thisChoice.IsChoice = true;
                    iGrp.AddChild(thisChoice);

                    this.GenerateGroupBase(choice, thisChoice, callStack, defaultNamespace);
                }
            }
            else if (particle is XmlSchemaAll)
            {
                // GetAllData
                this.GenerateAll((XmlSchemaAll)particle, iGrp, callStack, defaultNamespace);
            }
            else if (particle is XmlSchemaElement)
            {
                XmlSchemaElement el = particle as XmlSchemaElement;
                this.GenerateElement(el, false, iGrp, null, callStack, defaultNamespace);
            }
            else if (particle is XmlSchemaAny && particle.MinOccurs > 0) // any maybe
            {
                // Wildcards are passed on only when at least one is required; an optional xs:any
                // produces nothing.
                this.GenerateAny((XmlSchemaAny)particle, iGrp);
            }
        }

        /// <summary>
        /// Parses a XmlSchemaGroupBase object and continues to decipher content
        /// </summary>
        private void GenerateGroupBase(XmlSchemaGroupBase gBase, XmlInstanceGroup grp, Stack<XmlSchemaObject> callStack, XNamespace defaultNamespace)
        {
            // Each item is cast to XmlSchemaParticle and expanded into grp in schema order. A
            // non-particle item would make the cast throw.
            foreach (XmlSchemaObject o in gBase.Items)
            {
                XmlSchemaParticle p = (XmlSchemaParticle)o;
                this.GenerateParticle(p, false, grp, callStack, defaultNamespace);
            }
        }

        /// <summary>
        /// Generate all element
        /// </summary>
        private void GenerateAll(XmlSchemaAll all, XmlInstanceGroup grp, Stack<XmlSchemaObject> callStack, XNamespace defaultNamespace)
        {
            // Same expansion as GenerateGroupBase, but applied to the items of an all group.
            foreach (XmlSchemaObject o in all.Items)
            {
                XmlSchemaParticle p = (XmlSchemaParticle)o;
                this.GenerateParticle(p, false, grp, callStack, defaultNamespace);
            }
        }

        /// <summary>
        /// Generates data on an any element
        /// </summary>
        private void GenerateAny(XmlSchemaAny any, XmlInstanceGroup grp)
        { }

        /// <summary>
        /// Generates data on a series of attributes
        /// </summary>
        private void GenerateAttribute(XmlSchemaObjectTable attributes, XmlInstanceElement elem)
        {
            // XmlSchemaObjectTable is read through its dictionary enumerator, and only
            // XmlSchemaAttribute values are used.
            System.Collections.IDictionaryEnumerator attributesMember = attributes.GetEnumerator();

            // Generate the attribute instances.
            while (attributesMember.MoveNext())
            {
                if (attributesMember.Value is XmlSchemaAttribute)
                {
                    this.GenerateInstanceAttribute((XmlSchemaAttribute)attributesMember.Value, elem);
                }
            }
        }

        /// <summary>
        /// Generates information on the attribute to be displayed in the tree
        /// </summary>
        private void GenerateInstanceAttribute(XmlSchemaAttribute attr, XmlInstanceElement elem)
        {
            // Prohibited attributes and attributes without a resolved type never get a
            // placeholder.
            if (attr.Use == XmlSchemaUse.Prohibited || attr.AttributeSchemaType == null)
            {
                return;
            }

            // The default value, fixed value and use are copied from the schema declaration onto
            // the instance attribute.
            XmlInstanceAttribute thisAttr = new XmlInstanceAttribute(attr.QualifiedName, elem, attr);
            thisAttr.DefaultValue = attr.DefaultValue;
            thisAttr.FixedValue = attr.FixedValue;
            thisAttr.AttrUse = attr.Use;

            elem.AddAttribute(thisAttr);
        }

        /// <summary>
        /// Get the parent xml schema of an xml schema
        /// </summary>
        /// <param name="currentSchemaObject">The target xml schema</param>
        /// <returns></returns>
        private XmlSchema GetParentSchema(XmlSchemaObject currentSchemaObject)
        {
            XmlSchema parentSchema = null;

            // The loop moves to Parent before testing, so the starting object itself is never
            // returned. It walks up until it finds an XmlSchema, or returns null when none is
            // found.
            for (; parentSchema == null && currentSchemaObject != null;
                    currentSchemaObject = currentSchemaObject.Parent,
                        parentSchema = currentSchemaObject as XmlSchema)
            { }

            return parentSchema;
        }

        /// <summary>
        /// Gets the parent instance element of the XmlInstanceGroup
        /// </summary>
        /// <param name="grp">XmlInstanceGroup to get the parent element from</param>
        /// <returns>Parent element</returns>
        private XmlInstanceElement GetParentInstanceElement(XmlInstanceGroup grp)
        {
            XmlInstanceElement thisElement = grp as XmlInstanceElement;

            // Unlike GetParentSchema, grp itself is tested first; the loop then walks Parent until
            // it finds an element, or returns null.
            for (; thisElement == null && grp != null;
                    grp = grp.Parent, thisElement = grp as XmlInstanceElement)
            { }

            return thisElement;
        }

        /// <summary>
        /// Gets a base type's derived type
        /// </summary>
        /// <param name="baseType">The base type to get the derived type of</param>
        /// <returns>The base type's derived type</returns>
        private XmlSchemaComplexType GetDerivedType(XmlSchemaType baseType)
        {
            XmlSchemaComplexType currentElement = null;

            // Scans global types in the set's enumeration order and returns the first non-abstract
            // complex type derived from baseType. XmlSchemaDerivationMethod.None excludes no
            // derivation method, so both extension and restriction count. Returns null if none
            // matches.
            foreach (XmlSchemaType type in m_SchemaSet.GlobalTypes.Values)
            {
                currentElement = type as XmlSchemaComplexType;
                if (currentElement != null && !currentElement.IsAbstract)
                {
                    if (XmlSchemaType.IsDerivedFrom(currentElement, baseType, XmlSchemaDerivationMethod.None))
                    {
                        return currentElement;
                    }
                }
            }

            return null;
        }
		
        /// <summary>
        /// Merge XML documents into one document
        /// </summary>
        /// <param name="fragment">Fragment being merged</param>
        /// <param name="saveFileNames">List of documents to merge</param>
        /// <param name="fileGuid">Guid for new file</param>
        /// <param name="downloadable">Set to true for downloadable documents</param>
        /// <returns>List of documents to merge containing outputted file</returns>
        protected override List<GeneratedFile> MergeFilesInternal(WizardFragment fragment, List<GeneratedFile> saveFileNames, Guid fileGuid, bool downloadable)
        {
            // The list passes through unchanged; XML outputs are not combined.
            return saveFileNames;
        }

        /// <summary>
        /// Add an image to the Xml
        /// </summary>
        /// <param name="targetPlaceholder">Placeholder</param>
        /// <param name="imgBytes">Binary data of the image</param>
        /// <param name="width">Width of image to insert</param>
        /// <param name="height">Height of image to insert</param>
        /// <param name="breakBefore">Page break the image setting</param>
        protected override void AddImage(Design.Placeholder targetPlaceholder, byte[] imgBytes, double width, double height, bool breakBefore, bool clearTargetPlaceholder, string altText, bool removePlaceholder = false)
        {
            // External placeholders are not in this document, so they are left alone.
            if (targetPlaceholder.External)
                return;

            string elementName = string.Empty;
            string attributeName = string.Empty;
            // Splits the placeholder path into element and attribute names for the lookup below.
            ExtractName(targetPlaceholder.Name, ref elementName, ref attributeName);

            // The base64 text is broken every 76 characters with CRLF, the MIME line length. For
            // example, 200 characters become lines of 76, 76 and 48, and 152 characters end with a
            // trailing CRLF.
            string imagedata = System.Text.RegularExpressions.Regex.Replace(Convert.ToBase64String(imgBytes), "(.{76})", "$1\r\n");

            // Finds the first element whose placeholder text, or attribute value, equals the name.
            // If none exists, First throws out of this method, since nothing here catches it.
            var el = GetFirstElement(targetPlaceholder.Name, elementName, attributeName);
            // Setting Value replaces the placeholder text and any child nodes with the base64
            // text.
            el.Value = imagedata;
        }

        protected override void ApplyStyle(PlaceholderReference placeholderName, string styleName)
        {
            throw new NotSupportedException();
        }

        protected override void ClearDocumentPlaceholders(PlaceholderReference repeatPlaceholder)
        {
            //Not required for this generation type
        }

        // pass in the root element + attributes
        protected override List<List<XmlContentNode>> ExtractContent(PlaceholderReference placeholder)
        {
            // Returns a list of lists; on every path shown it holds at most one list with one
            // node.
            List<List<XmlContentNode>> source = new List<List<XmlContentNode>>();

            try
            {
                string element = string.Empty;
                string attribute = string.Empty;
                string placeholderName = placeholder.Name;

                // Sequence element name<Repeat> has been desciding (and slightly nasty) to handle locating
                // the target element from the template to be extracted from the document.
                if (placeholder.Type == PlaceholderType.XmlRepeat && placeholderName.EndsWith("_Repeat"))
                {
                    // Only repeat placeholders named with "_Repeat" are extracted. The suffix is
                    // stripped to get the element's own path, so "Order\Line_Repeat" becomes
                    // "Order\Line". Any other placeholder returns an empty list.
                    placeholderName = placeholderName.Remove(placeholderName.Length - "_Repeat".Length);
                }
                else
                {
                    return source;
                }

                ExtractName(placeholderName, ref element, ref attribute);

                // The last matching element in document order is used as the source.
                var lastNode = GetLastElement(placeholderName, element, attribute);

                // first copy needed for when copying the element: preserves the original
                // since the original may have been added to the document
                XElement copy1 = new XElement(lastNode);
                // A second copy is stored, so the node is detached from both the document and
                // copy1.
                XmlContentNode xCN = new XmlContentNode(string.Empty, new XElement(copy1), null);
                // The parent is copied too, because InsertFragment uses its name and first node to
                // find where copies go. For the root element, Parent stays unset.
                if (lastNode.Parent != null)
                {
                    xCN.Parent = new XElement(lastNode.Parent);
                }

                List<XmlContentNode> srcParentXn = new List<XmlContentNode>();
                srcParentXn.Add(xCN);

                source.Add(srcParentXn);
            }
            catch { }

            // Any failure, such as no matching element, returns what was built so far, normally an
            // empty list.
            return source;
        }

        /// <summary>
        /// Not applicable for xml
        /// </summary>
        protected override void FillDataTable(Design.Placeholder thisPlaceholder, Answer thisAnswer, IDataResult dbSet)
        {
            throw new NotSupportedException();
        }

        protected override List<PlaceholderReference> GetPlaceholdersFromContent(List<List<XmlContentNode>> content, string excludeName)
        {
            // Copied XML content is reported as holding no placeholders.
            return new List<PlaceholderReference>();
        }

        /// <summary>
        /// Inserts an image or file into the Xml. File name must be appended with extension
        /// and extension must match the start of the file as defined here:
        /// en.wikipedia.org/wiki/Magic_number_%28programming%29
        /// </summary>
        /// <param name="targetPlaceholder">Target placeholder</param>
        /// <param name="fragmentData">File data</param>
        /// <param name="extension">File type (ie, gif/jpg/tif)</param>
        /// <param name="lastItem">Last item in list</param>
        protected override void InsertDocumentFragmentBinary(Design.Placeholder targetPlaceholder, System.IO.Stream fragmentData, string extension, bool lastItem, bool clearTargetPlaceholder, bool keepSourceFormatting)
        {
            // External placeholders are skipped, as in AddImage.
            if (targetPlaceholder.External)
                return;

            string elementName = string.Empty;
            string attributeName = string.Empty;
            ExtractName(targetPlaceholder.Name, ref elementName, ref attributeName);

            // Same wrapping as AddImage. The stream is read from its current position by
            // StreamToBase64String.
            string imagedata = System.Text.RegularExpressions.Regex.Replace(StreamToBase64String(fragmentData), "(.{76})", "$1\r\n");

            var el = GetFirstElement(targetPlaceholder.Name, elementName, attributeName);
            el.Value = imagedata; // add image link
        }

        protected override HintLocation InsertFragment(HintLocation hintLocations, List<List<XmlContentNode>> sourceContentList, PlaceholderReference targetPlaceholder, bool lastItem)
        {
            try
            {
                // For each copied node, the method finds the matching parent in the document and
                // places a fresh copy after the last same-named child there.
                foreach (List<XmlContentNode> sourceContent in sourceContentList)
                {
                    foreach (XmlContentNode node in sourceContent)
                    {
                        // Name.ToString gives "{namespace}local", which XName.Get parses back.
                        // Candidate parents are compared by their FirstNode text, which is the
                        // path ProcessElement wrote first, against the source parent's first node,
                        // and the last match is chosen.
                        XElement targetRow = m_XDocument.Descendants(XName.Get(node.Parent.Name.ToString()))
                                             .LastOrDefault(n => n.FirstNode.ToString() == node.Parent.FirstNode.ToString());

                        // If there is no parent in target document yet, it will not be found by 'targetRow'.
                        // In that case, use last parent node as the new parent node.
                        if (targetRow == null)
                        {
                            // Last throws if no element of that name exists at all. The catch
                            // below then skips this node and all remaining nodes.
                            targetRow = m_XDocument.Descendants(XName.Get(node.Parent.Name.ToString())).Last();
                        }

                        // Copies are kept together after the last same-named child. A parent
                        // holding Line, Line, Note, for example, gets the new Line after the
                        // second Line.
                        XElement thisGroup = targetRow.Elements(node.Element.Name).LastOrDefault();

                        // check group exists in target document
                        if (thisGroup == null)
                        {
                            // With no same-named child, the copy is appended at the end of the
                            // parent.
                            targetRow.Add(new XElement(node.Element));
                        }
                        else
                        {
                            thisGroup.AddAfterSelf(new XElement(node.Element));
                        }
                    }
                }
            }
            catch { }
            // Any exception silently abandons the remaining nodes. No hint location is ever passed
            // back.
            return null;
        }

        protected override void RemoveParagraph(PlaceholderReference placeholderName)
        {
            string elementName = string.Empty;
            string attributeName = string.Empty;
            // Splits the placeholder path into element and attribute names.
            ExtractName(placeholderName.Name, ref elementName, ref attributeName);

            try
            {
                // Element placeholders are only marked here; the element is removed later by
                // RemoveMarkedCloseGaps.
                if (attributeName == string.Empty) // remove element
                {
                    XElement el = GetFirstElement(placeholderName.Name, elementName, attributeName);
                    // The text must equal the placeholder name, ignoring case. If the placeholder
                    // was already filled, First throws and the catch leaves the document
                    // unchanged.
                    XText markerText = el.Nodes().OfType<XText>().First(x => x.Value.Equals(placeholderName.Name, StringComparison.OrdinalIgnoreCase));
                    // Text "Order\Name" becomes "Order\Name_CLOSEGAPREMOVE", and that exact marked
                    // value is what RemoveMarkedCloseGaps later searches for.
                    markerText.Value = markerText.Value + REMOVE;
                    ClosegapRemovalNames_Elements.Add(markerText.Value);
                }
                else
                {
                    XElement el = GetFirstElement(placeholderName.Name, elementName, attributeName);
                    // The attribute value gets the same suffix. If the element has no such
                    // attribute, reading Value throws and the catch swallows it.
                    string value = el.Attribute(XName.Get(attributeName)).Value + REMOVE;
                    el.SetAttributeValue(XName.Get(attributeName), value);
                    ClosegapRemovalNames_Attributes.Add(value);
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Unlike RemoveParagraph, this removes the element or attribute immediately rather than
        /// marking it.
        /// </summary>
        private void RemoveGeneratedContent(PlaceholderReference placeholder)
        {
            string elementName = string.Empty;
            string attributeName = string.Empty;
            string placeholderName = placeholder.Name;

            // Sequence element name<Repeat> has been desciding (and slightly nasty) to handle locating
            // the target element from the template to be extracted from the document.
            if (placeholder.Type == PlaceholderType.XmlRepeat && placeholderName.EndsWith("_Repeat"))
            {
                // The suffix is stripped only for repeat placeholders; other names are used
                // unchanged.
                placeholderName = placeholderName.Remove(placeholderName.Length - "_Repeat".Length);
            }

            ExtractName(placeholderName, ref elementName, ref attributeName);

            XElement elementToRemove = null;
            XAttribute attributeToRemove = null;

            // search in document, if not found default to a relaxed search.
            try
            {
                // Three lookups are tried in turn, each only if the previous one throws: an exact
                // placeholder match, then the last element of that name whose text starts with the
                // placeholder name, then the last element of that name whatever it holds. If all
                // three fail, nothing is removed.
                elementToRemove = GetLastElement(placeholderName, elementName, attributeName);
            }
            catch
            {
                try
                {
                    // This also matches marked text, because "Order\Name_CLOSEGAPREMOVE" still
                    // starts with "Order\Name".
                    elementToRemove = m_XDocument.Descendants(XName.Get(elementName)).Last(x => x.Value.StartsWith(placeholderName, StringComparison.OrdinalIgnoreCase));
                }
                catch
                {
                    try
                    {
                        elementToRemove = GetLastElementWithoutValue(elementName);
                    }
                    catch { }
                }
            }

            // if element was found remove it
            if (elementToRemove != null)
            {
                if (!string.IsNullOrEmpty(attributeName))
                {
                    // For an attribute placeholder, the method takes the last attribute of that
                    // name across all elements of that name. This call is outside any try, so it
                    // throws when no such attribute exists.
                    attributeToRemove = GetLastAttributeWithoutValue(elementName, attributeName);
                }

                // The element itself is removed only when no attribute was picked, which is the
                // element-placeholder case.
                if (attributeToRemove == null)
                {
                    elementToRemove.Remove();
                }
                else
                {
                    attributeToRemove.Remove();
                }
            }
        }

        protected override void RemovePlaceholder(PlaceholderReference placeholderName)
        {
            // Repeat placeholders are left in place here. Other placeholders are marked through
            // RemoveParagraph and deleted at the end of generation.
            if (placeholderName.Type != PlaceholderType.XmlRepeat)
            {
                RemoveParagraph(placeholderName);
            }
        }

        protected override void RemovePlaceholderContents(Design.Placeholder placeholder)
        {
            // External placeholders are skipped, as in the other placeholder methods.
            if (placeholder.External)
                return;

            RemoveGeneratedContent(placeholder.Reference);
        }

        protected override void RemovePlaceholderContents(PlaceholderReference placeholderName, bool removeContainingParagraph)
        {
            RemoveGeneratedContent(placeholderName);
        }

        protected override void SetHTML(Design.Placeholder targetPlaceholder, string html, bool removePlaceholder = false)
        {
            // External placeholders are skipped.
            if (targetPlaceholder.External)
                return;

            string elementName = string.Empty;
            string attributeName = string.Empty;
            ExtractName(targetPlaceholder.Name, ref elementName, ref attributeName);

            var el = GetFirstElement(targetPlaceholder.Name, elementName, attributeName);
            // SetValue stores the HTML as a single text node, replacing the placeholder and any
            // children, so its markup is saved escaped rather than parsed into elements.
            el.SetValue(html);
        }

        private string OutputValue(object setText, string placeholderName)
        {
            try
            {
                // First throws if no content node has this Id; the outer catch then logs an error
                // and returns the text unconverted.
                XmlContentNode placeholder = ContentNodes.First(x => x.Id == placeholderName);
                Type placeholderType = typeof(string);
                string placeholderTypeName = string.Empty;

                try
                {
                    // An attribute's schema type takes priority over an element's. The XmlTypeCode
                    // name, such as "DateTime" or "Decimal", is mapped to a .NET type by
                    // XmlField.GetFieldType.
                    if (placeholder.SchemaAttribute != null)
                    {
                        placeholderTypeName = placeholder.SchemaAttribute.AttributeSchemaType.Datatype.TypeCode.ToString();
                        placeholderType = XmlField.GetFieldType(placeholderTypeName);
                    }
                    else if (placeholder.SchemaElement != null)
                    {
                        placeholderTypeName = placeholder.SchemaElement.ElementSchemaType.Datatype.TypeCode.ToString();
                        placeholderType = XmlField.GetFieldType(placeholderTypeName);
                    }
                }
                catch
                {
                    // If the type can't be read, the text is returned as is. A null setText throws
                    // at this point, so the outer catch logs an error and the method returns an
                    // empty string.
                    return setText.ToString();
                }

                // Null or empty input skips conversion entirely.
                if (setText != null && setText.ToString() != string.Empty)
                {
                    // The converter of the mapped type picks the branch, and a type named time
                    // always takes the date branch whatever its converter is. Types matching no
                    // branch pass through unchanged.
                    TypeConverter tc = TypeDescriptor.GetConverter(placeholderType);
                    if (tc is DateTimeConverter || string.Compare(placeholderTypeName, "time", true) == 0)
                    {
                        // Date and time input is parsed in the current culture, then written in
                        // fixed formats: "yyyy-MM-ddTHH:mm:ss" for datetime, "HH:mm:ss" for time,
                        // and "yyyy-MM-dd" for other date types.
                        DateTime dt = DateTime.Parse(setText.ToString(), CultureInfo.CurrentCulture);

                        // Names are compared ignoring case, so the type code "DateTime" matches
                        // "datetime".
                        if (string.Compare(placeholderTypeName, "datetime", true) == 0)
                        {
                            setText = dt.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture);
                        }
                        else if (string.Compare(placeholderTypeName, "time", true) == 0)
                        {
                            // For example, input "2:05 PM" under an en-US culture with type Time
                            // becomes "14:05:00".
                            setText = dt.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            // Other date-like types keep only the date part, and the time of day
                            // is dropped.
                            setText = dt.ToString("yyyy-MM-dd");
                        }
                    }
                    else if (tc is Int32Converter)
                    {
                        //handle potential number issue from a repeat data table field
                        int intInput;
                        // Parsed in the current culture; a clean integer such as "42" is kept as a
                        // number.
                        if (int.TryParse(setText.ToString(), out intInput))
                        {
                            setText = intInput;
                        }
                        else
                        {
                            double doubleInput;
                            // A non-integer number is rounded and an error message is logged.
                            // Math.Round rounds halves to even, so "3.6" gives "4" and "2.5" gives
                            // "2".
                            if (double.TryParse(setText.ToString(), out doubleInput))
                            {
                                m_Wizard.WizardSession.AddMessage(new Message($@"Expected integer is not an integer. Placeholder: {placeholderName}. Value: {setText.ToString()}", MessageLevel.Error));
                                setText = Convert.ToInt32(Math.Round(doubleInput)).ToString();
                            }
                            else
                            {
                                m_Wizard.WizardSession.AddMessage(new Message($@"Expected integer is not an integer. Placeholder: {placeholderName}. Value: {setText.ToString()}", MessageLevel.Error));
                                // Text that isn't a number becomes 0, for example "abc" becomes
                                // "0".
                                setText = 0;
                            }
                        }
                    }
                    else if (tc is DecimalConverter)
                    {
                        //handle potential number issue from a repeat data table field
                        decimal decimalInput;
                        // Parsed in the current culture and written with the invariant culture, so
                        // "12,5" entered under a comma-decimal culture is written as "12.5".
                        if (decimal.TryParse(setText.ToString(), out decimalInput))
                        {
                            setText = decimalInput.ToString(CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            m_Wizard.WizardSession.AddMessage(new Message($@"Expected number is not an number. Placeholder: {placeholderName}. Value: {setText.ToString()}", MessageLevel.Error));
                            // Unparseable text becomes 0, and an error message is logged.
                            setText = 0;
                        }
                    }
                }

            }
            catch
            {
                // Catches failures such as a missing content node or a date that DateTime.Parse
                // rejects. Because setText is reassigned only after a successful parse, such input
                // is returned as entered.
                m_Wizard.WizardSession.AddMessage(new Message($@"An error occurred with the xml type. Placeholder: {placeholderName}", MessageLevel.Error));
            }

            // A null value becomes an empty string.
            return setText?.ToString() ?? string.Empty;
        }

        /// <summary>
        /// Searches for placeholder by name and inserts the data
        /// </summary>
        /// <param name="placeholder">Placeholder</param>
        /// <param name="setText">Text to insert</param>
        protected override void SetPlaceholderText(Design.Placeholder placeholder, object setText, bool convertBreaks = false, bool breakBefore = false, bool removePlaceholder = false, HintLocation hintLocations = null) 
        {
            // External placeholders are skipped.
            if (placeholder.External)
                return;

            // Formats the answer for the placeholder's schema type before it is written.
            string value = OutputValue(setText, placeholder.Name);

            // placeholder is empty and the placeholder has a close gap => this should never happen as ProcessWizardFragment should set
            // the source reference to the close gap reference in this case
            if (string.IsNullOrWhiteSpace(value) && placeholder.HasCloseGap && placeholder.Reference.Equals(placeholder.CloseGapPlaceholder))
            {
                // Marks the close-gap placeholder; the actual removal happens in
                // RemoveMarkedCloseGaps.
                RemoveParagraph(placeholder.CloseGapPlaceholder);
                return;
            }

            string elementName = string.Empty;
            string attributeName = string.Empty;
            ExtractName(placeholder.Name, ref elementName, ref attributeName);

            try
            {
                // An empty attribute name means the placeholder is an element's text node.
                if (attributeName == string.Empty) // input is text node
                {
                    try
                    {
                        // Replaces the first text node of the element whose text equals the
                        // placeholder name with the formatted value.
                        var node = GetFirstElement(placeholder.Name, elementName, attributeName).Nodes().OfType<XText>().First();
                        node.Value = value;
                    }
                    catch
                    {
                        // Fallback for text that no longer equals the name exactly, such as marked
                        // text: the first element of that name whose text starts with the
                        // placeholder name has the name replaced inside its first text node.
                        // "Order\Amount_CLOSEGAPREMOVE" with value 42 becomes "42_CLOSEGAPREMOVE".
                        var element = m_XDocument.Descendants(XName.Get(elementName)).First(x => x.Value.StartsWith(placeholder.Name, StringComparison.OrdinalIgnoreCase));
                        string stuff = element.Nodes().OfType<XText>().First().Value;
                        stuff = stuff.Replace(placeholder.Name, value);

                        element.Nodes().OfType<XText>().First().Value = stuff;
                    }
                }
                else // input is attribute
                {
                    // The raw answer, not the formatted value, decides this case. An empty answer
                    // empties a required attribute and removes an optional one.
                    if (setText.ToString() == string.Empty)
                    {
                        // If the attribute is not mandatory, remove the attribute.
                        // XmlContentNode stores the attribute as the node id.
                        var attributeNode = ContentNodes.First(x => x.Id == placeholder.Name);
                        // Use is read from the schema attribute stored in the content node for
                        // this path.
                        if (attributeNode.SchemaAttribute.Use == XmlSchemaUse.Required)
                        {
                            // set as empty
                            GetFirstElement(placeholder.Name, elementName, attributeName).SetAttributeValue(XName.Get(attributeName), value);
                        }
                        else
                        {
                            GetFirstElement(placeholder.Name, elementName, attributeName).Attributes(XName.Get(attributeName)).Remove();
                        }
                    }

                    // Trace: after an optional attribute is removed, or a required one is set to
                    // empty, no attribute still equals the placeholder name. This lookup then
                    // throws and the catch ends the method, so this line only takes effect for
                    // non-empty answers.
                    GetFirstElement(placeholder.Name, elementName, attributeName).SetAttributeValue(XName.Get(attributeName), value);
                }
            }
            catch
            {
                // error, not found
            }
        }

        /// <summary>
        /// Placeholders are found by their content, not their position. elementName may be in
        /// "{namespace}local" form from ExtractName.
        /// </summary>
        private XElement GetFirstElement(string placeholderName, string elementName, string attributeName)
        {
            if (attributeName == string.Empty)
            {
                // Element branch: looks at text nodes directly under elements of that name, takes
                // the first whose text equals the placeholder name ignoring case, and returns its
                // parent. It throws InvalidOperationException if none matches.
                return m_XDocument.Descendants(XName.Get(elementName)).Nodes().Where(xml => xml.NodeType == XmlNodeType.Text)
                                                .First(x => ((XText)x).Value.Equals(placeholderName, StringComparison.OrdinalIgnoreCase)).Parent;
            }

            // Attribute branch: returns the first element of that name whose attribute value
            // equals the placeholder name. It throws if none matches.
            return m_XDocument.Descendants(XName.Get(elementName))
                              .First(x => x.Attribute(attributeName) != null
                                  && x.Attribute(attributeName).Value != null
                                  && string.Equals(x.Attribute(attributeName).Value, placeholderName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Same matching as GetFirstElement, but it returns the last match in document order, which
        /// for repeated copies is the one furthest down.
        /// </summary>
        private XElement GetLastElement(string placeholderName, string elementName, string attributeName)
        {
            if (attributeName == string.Empty)
            {
                return m_XDocument.Descendants(XName.Get(elementName)).Nodes().Where(xml => xml.NodeType == XmlNodeType.Text)
                                .Last(x => ((XText)x).Value.Equals(placeholderName, StringComparison.OrdinalIgnoreCase)).Parent;
            }

            return m_XDocument.Descendants(XName.Get(elementName))
                .Last(x => x.Attribute(attributeName) != null
                    && x.Attribute(attributeName).Value != null
                    && string.Equals(x.Attribute(attributeName).Value, placeholderName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Returns the last element of that name whatever its content; it throws if there is none.
        /// </summary>
        private XElement GetLastElementWithoutValue(string elementName)
        {
            return m_XDocument.Descendants(XName.Get(elementName)).Last();
        }

        /// <summary>
        /// Returns the last attribute of that name across all elements of that name; it throws if
        /// there is none.
        /// </summary>
        private XAttribute GetLastAttributeWithoutValue(string elementName, string attributeName)
        {
            return m_XDocument.Descendants(XName.Get(elementName)).Attributes(XName.Get(attributeName)).Last();
        }

        private string ExtractName(string name, ref string node, ref string attribute)
        {
            // Get last item in path select by '\'
            string thisName = name.Split('\\').Last();

            // remove the XmlPath syntax
            if (thisName.Contains(':'))
            {
                int lastIndex = thisName.IndexOf('.', thisName.LastIndexOf(':'));
                if (lastIndex > -1)
                {
                    node = thisName.Substring(0, lastIndex);
                    attribute = thisName.Substring(lastIndex + 1);
                }
                else
                {
                    node = thisName;
                    attribute = string.Empty;
                }
                int lastInd = node.LastIndexOf(':');
                // Turns the node into Clark notation for XName.Get. Splitting at the last colon
                // keeps colons inside the namespace, so "urn:ns:Item" becomes "{urn:ns}Item".
                node = "{" + node.Substring(0, lastInd) + "}" + node.Substring(lastInd + 1);
            }
            else if (thisName.Contains('.'))
            {
                // An unqualified "Line.qty" gives node "Line" and attribute "qty". Only the first
                // two parts are used, so "a.b.c" gives attribute "b".
                var parts = thisName.Split('.');
                node = parts[0];
                attribute = parts[1];
            }
            else
            {
                // With no dot the name is an element placeholder, and the attribute is empty.
                node = thisName;
                attribute = string.Empty;
            }

            // Returns the last path segment, before any splitting.
            return thisName;
        }

        /// <summary>
        /// Runs three passes in order: it removes marked elements, removes marked attributes, then
        /// blanks every placeholder still left.
        /// </summary>
        private void RemoveMarkedCloseGaps()
        {
            foreach (var elementName in ClosegapRemovalNames_Elements)
            {
                try
                {
                    string element = string.Empty;
                    string attribute = string.Empty;

                    // "Order\Name_CLOSEGAPREMOVE" gives node "Name_CLOSEGAPREMOVE", which is
                    // stripped back to "Name". The lookup uses the full marked text and removes
                    // that element together with all its children.
                    ExtractName(elementName, ref element, ref attribute);
                    if (!string.IsNullOrEmpty(element) && element.EndsWith(REMOVE))
                    {
                        element = element.Replace(REMOVE, "");
                    }

                    var xmlNode = GetFirstElement(elementName, element, "");
                    xmlNode.Remove();
                }
                catch
                {
                    //element not found, keep going
                }
            }

            foreach (var attributeName in ClosegapRemovalNames_Attributes)
            {
                try
                {
                    string element = string.Empty;
                    string attribute = string.Empty;

                    // "Order\Line.qty_CLOSEGAPREMOVE" gives node "Line" and attribute
                    // "qty_CLOSEGAPREMOVE", which is stripped to "qty".
                    ExtractName(attributeName, ref element, ref attribute);
                    if (!string.IsNullOrEmpty(element) && element.EndsWith(REMOVE))
                    {
                        element = element.Replace(REMOVE, "");
                    }

                    if (!string.IsNullOrEmpty(element) && attribute.EndsWith(REMOVE))
                    {
                        attribute = attribute.Replace(REMOVE, "");
                    }

                    // Finds the element carrying the marked value, then removes every attribute on
                    // it whose value ends with the marker.
                    var xmlNode = GetFirstElement(attributeName, element, attribute);
                    foreach (var currentAttribute in xmlNode.Attributes())
                    {
                        if (currentAttribute.Value.EndsWith(REMOVE))
                        {
                            currentAttribute.Remove();
                        }
                    }
                }
                catch
                {
                    //element not found, keep going
                }
            }

            // Checks every recorded path. A filled placeholder no longer holds its path, so only
            // leftovers match. Because Value includes the text of all descendants, ancestors of an
            // unfilled node match too.
            foreach (var text in UnusedBookmarks)
            {
                foreach (var node in m_XDocument.Descendants())
                {
                    if (node.Value.ContainsIgnoreCase(text))
                    {
                        try
                        {
                            // Only the first direct text node is emptied. An element without one
                            // makes First throw, and the throw is swallowed.
                            node.Nodes().OfType<XText>().First().Value = String.Empty;
                        }
                        catch { }
                    }

                    foreach (var attribute in node.Attributes())
                    {
                        if (attribute.Value.EqualsIgnoreCase(text))
                        {
                            // Unfilled attributes are kept with an empty value rather than
                            // removed.
                            attribute.SetValue(String.Empty);
                        }
                    }
                }
            }
        }

        private string StreamToBase64String(Stream data)
        {
            // The buffer is sized from Length, so the stream must support Length. Bytes are read
            // with a single Read call from the current position.
            byte[] bdata = new byte[data.Length];
            data.Read(bdata, 0, (int)data.Length);
            return Convert.ToBase64String(bdata);
        }
    }
}
