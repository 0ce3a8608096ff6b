/*
 * Builds Wizard objects either from XTF text or from a project group's published definitions
 * fetched through IDataService, and writes a Wizard back out as XTF text. Both build paths store
 * the wizard under construction in m_Wizard and the edit flag in m_EditMode before
 * LoadProjectFromXml, SetLayout and PruneEmpty run against them. Loading upgrades the XML, adds
 * each TemplateBinary as a DocumentTemplate, then extracts the project element itself. The group
 * path loads every published document separately and merges the non-layout wizard with the layout
 * one.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard.Design.Resources;
using Cybevex.Upgrade.Packaging;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Wizard Controller
    /// </summary>
    [Serializable]
    public partial class WizardController
    {
        /// <summary>
        /// Wizard currently being built; every create call replaces it before loading, so calls on
        /// one instance overwrite each other's result here.
        /// </summary>
        private Wizard m_Wizard;
        private string m_NodeGroup;
        /// <summary>
        /// Taken from the CreateFromXTF argument, and forced to false by the list overload; when
        /// false the loaded wizard is pruned.
        /// </summary>
        private bool m_EditMode;
        private Guid m_BusinessUnitGuid;
        /// <summary>
        /// These three values are only stored by CreateFromProjectGroup within the code here.
        /// </summary>
        private byte[] m_TenantKey;
        private DateTime m_PublishedBy;
        private Guid m_ProjectGroupGuid;
        private CultureInfo m_Culture;

        /// <summary>
        /// Initializes a new instance of the <see cref="WizardController" /> class
        /// </summary>
        /// <param name="businessUnitGuid">Business unit GUID</param>
        public WizardController(Guid businessUnitGuid)
        {
            m_BusinessUnitGuid = businessUnitGuid;
            // The UI culture is captured once at construction, not per call.
            m_Culture = CultureInfo.CurrentUICulture;
        }

        /// <summary>
        /// Creates from XTF.
        /// </summary>
        /// <param name="xtf">The XTF.</param>
        /// <param name="editMode">if set to <c>true</c> [edit mode].</param>
        /// <returns>Returns a QA Wizard object</returns>
        public Wizard CreateFromXTF(string xtf, bool editMode)
        {
            XDocument xmlDOM = XDocument.Parse(xtf);

            // Stored before loading so the prune decision below uses this call's value.
            m_EditMode = editMode;
            m_Wizard = new Wizard();
            m_Wizard.BusinessUnitGuid = m_BusinessUnitGuid;
            
            LoadProjectFromXml(xmlDOM);
            SetLayout();

            if (!m_EditMode)
            {
                // In edit mode the wizard is returned without pruning.
                PruneEmpty();
            }

            return m_Wizard;
        }

        /// <summary>
        /// Creates from project group.
        /// </summary>
        /// <param name="projectGroupGuid">The project group GUID.</param>
        /// <param name="tenantKey">The tenant key.</param>
        /// <param name="publishedBy">The published by.</param>
        /// <returns>The wizard</returns>
        public Wizard CreateFromProjectGroup(Guid projectGroupGuid, byte[] tenantKey, DateTime publishedBy)
        {
            Wizard wiz;
            IDataService db = ServiceLocator.Current.GetInstance<IDataService>();
            m_TenantKey = tenantKey;
            m_PublishedBy = publishedBy;
            m_ProjectGroupGuid = projectGroupGuid;

            // Fetches the group's definitions for this tenant key and publish date, then stamps
            // the ids and date onto the merged result.
            wiz = this.CreateFromProjectGroup(db.GetProjectDefinitionsByGroup(projectGroupGuid, tenantKey, publishedBy));
            wiz.ProjectGroupGuid = projectGroupGuid;
            wiz.BusinessUnitGuid = m_BusinessUnitGuid;
            wiz.PublishedBy = publishedBy;

            // Runs after the ids are assigned on the wizard.
            SetOptions(wiz, projectGroupGuid);

            return wiz;
        }

        /// <summary>Create the wizard from the published project.</summary>
        /// <param name="xtfList">List of published project files.</param>
        /// <returns>Wizard</returns>
        internal Wizard CreateFromProjectGroup(List<XDocumentVersion> xtfList)
        {
            Wizard wiz = null;
            Wizard layoutWiz = null;

            m_EditMode = false;
            // Each document loads into a fresh wizard; Layout projects go to layoutWiz, any other
            // type to wiz, and a later one of the same kind replaces an earlier one. For example,
            // [Layout, A, B] gives layoutWiz = Layout and wiz = B.
            for (int i = 0; i < xtfList.Count; i++)
            {
                XDocumentVersion xdoc = xtfList[i];
                m_Wizard = new Wizard();
                m_Wizard.Version = xdoc.Version;
                LoadProjectFromXml(xdoc.Document);

                SetLayout();
                PruneEmpty();

                if (m_Wizard.TypeId == ProjectType.Layout)
                {
                    layoutWiz = m_Wizard;
                }
                else
                {
                    wiz = m_Wizard;
                }
            }

            // An empty list, or one holding only layout projects, ends here with an exception.
            if (wiz == null)
            {
                throw new Exception(Strings.PublishedProjectNotFound);
            }

            m_Wizard = wiz;
            // layoutWiz stays null when the list had no Layout project.
            m_Wizard.LayoutWizard = layoutWiz;
            m_Wizard.MergeWizards();

            return m_Wizard;
        }

        /// <summary>
        /// Serializes to XTF.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <returns>A serialized stream of XTF</returns>
        public string SerializeToXTF(Wizard source)
        {
            XDocument xmlDOM = SerializeProject(source);

            using (MemoryStream ms = new MemoryStream())
            {
                // CloseOutput false keeps the memory stream open after the writer is disposed so
                // it can be read back; the returned text has no XML declaration.
                XmlWriterSettings settings =
                    new XmlWriterSettings()
                        {
                            Indent = true,
                            Encoding = Encoding.UTF8,
                            OmitXmlDeclaration = true,
                            CloseOutput = false
                        };
                using (XmlWriter writer = XmlWriter.Create(ms, settings))
                {
                    xmlDOM.WriteTo(writer);
                    writer.Flush();
                }

                // The stream is rewound after writing; without this ReadToEnd starts at the end
                // and returns an empty string.
                ms.Position = 0;
                using (StreamReader sr = new StreamReader(ms))
                {
                    return sr.ReadToEnd();
                }
            }
        }

        private void LoadProjectFromXml(XDocument xmlDOM)
        {
            try
            {
                // The document is upgraded through a ref parameter, so later steps read whatever
                // document the upgrade leaves in xmlDOM.
                UpgradePackage.UpgradeXtf(ref xmlDOM, false);

                XElement xmlProject = xmlDOM.Element("Cybevex_TemplateFile");
                // A document without this root element leaves the wizard unfilled and raises no
                // error.
                if (xmlProject == null)
                {
                    return;
                }

                XElement xmlRoot = xmlProject.Element("BinaryInfo");
                if (xmlRoot != null)
                {
                    //Load Word, PDF, Excel or image templates
                    foreach (XElement xmlNode in xmlRoot.Elements("TemplateBinary"))
                    {
                        // Each template gets a fresh Condition before ExtractNode fills it, and
                        // templates are added in document order.
                        DocumentTemplate doc = new DocumentTemplate();
                        doc.Conditions = new Condition();
                        ExtractNode(xmlNode, doc, null, null);
                        m_Wizard.Documents.Add(doc);
                    }
                }

                // The project element is extracted with no document target, after all templates
                // have been added.
                ExtractNode(xmlProject, null, null, null);

            }
            catch (Exception)
            {
                // Version and missing-fragment errors, like any other failure, reach the caller
                // rather than leaving a partially loaded wizard.
                throw;
            }
        }
    }
}
