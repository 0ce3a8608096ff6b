using System;
using System.Collections.Generic;
using System.Linq;

using System.Xml.Linq;

using Cybevex.Common;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
	/// <summary>
	/// A wizard page
	/// </summary>
	[Serializable()]
	public class FragmentPage : Page
	{
		/// <summary>
		/// The child fragment object.
		/// </summary>
		public WizardFragment ProjectFragment { get; private set; }

		/// <summary>
		/// Default constructor
		/// </summary>
		public FragmentPage() : base() {}

        /// <summary>
        /// Initialise a page using the supplied model
        /// </summary>
        /// <param name="pageModel">The model to create the page from.</param>
        /// <param name="wizardFragment">The parent top level fragment.</param>
        /// <param name="layoutRepeatParent">The fragment repeat this page is for.</param>
        public FragmentPage(Design.FragmentPage pageModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent)
            : base(pageModel, wizardFragment, layoutRepeatParent)
        {
			// Order matters: init the fragment, share the parent's session, load the inputs, then
			// build the layout. Children is only populated after SetLayout.
			ProjectFragment = new WizardFragment();
			ProjectFragment.InitFragment(pageModel.WizardFragment, wizardFragment, null);
			ProjectFragment.WizardSession = wizardFragment.WizardSession;
            ProjectFragment.LoadSessionFromWizard(pageModel.WizardFragment, pageModel.Inputs);
			ProjectFragment.SetLayout();

			// Sub pages are re-parented to this page and added to the first row, which the base
			// constructor must already have created.
			foreach (Page subPage in ProjectFragment.Children)
			{
                subPage.LayoutParent = this;
                Rows[0].Children.Add(subPage);
			}
		}

        /// <summary>
        /// Set the default/answered values for the page.
        /// </summary>
        /// <param name="currentPage">Currently displayed page to set up questions for.</param>
        /// <param name="defaultInfo">Default information to apply.</param>
        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
			XElement subProjectDefault = null;
			XElement o = defaultInfo.XmlNode;
			if (o != null)
			{
				// Match on this page's fid first. Only then fall back to an entry keyed by the
				// project guid that has no fid.
				subProjectDefault = o.Descendants("fragment").FirstOrDefault(r => (string)r.Attribute("fid") == PageGuid.ToString());
				if (subProjectDefault == null)
				{
					subProjectDefault = o.Descendants("fragment").FirstOrDefault(r => (string)r.Attribute("guid") == ProjectFragment.ProjectGuid.ToString() && r.Attribute("fid") == null);
				}

				// XmlNode is narrowed to this fragment's entry while the page and fragment
				// defaults run, and restored below. A null entry means no saved answers apply.
				defaultInfo.XmlNode = subProjectDefault;

				if (subProjectDefault != null && subProjectDefault.Attribute("iid") != null)
				{
					// A saved iid restores the fragment's instance id, so it matches what was
					// serialised.
					ProjectFragment.InstanceId = new Guid(subProjectDefault.Attribute("iid").Value);
				}
			}

			SetDefaults(currentPage, defaultInfo, false);
            ProjectFragment.SetDefaults(defaultInfo);

			defaultInfo.XmlNode = o;
			if (subProjectDefault != null)
			{
				// The consumed entry is removed, so another fragment page with the same project
				// guid cannot pick it up again.
				subProjectDefault.Remove();
			}
		}

        /// <summary>
        /// Serialise answers on this page.
        /// </summary>
        /// <param name="format">The format to serialize to.</param>
        /// <param name="inProgress">Flag to indicate if the document is being saved in progress, or if the questions have
        /// been completed by the user.  When inProgress equals true, logic will not be evaluated and any escalation rules
        /// will not be applied.</param>
        /// <param name="includeDefaults">Flag to indicate if the default values should be included in the serialisation.</param>
        /// <param name="xmlDom">The parent answer XML document.</param>
        /// <param name="labelsNode">The parent labels node to store labels in.</param>
        /// <param name="providedData">Provided data values.</param>
        /// <returns>The XML node that the data has been placed in</returns>
        public override XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData)
        {
            XElement pageNode = new XElement("fragment");
            pageNode.Add(new XAttribute("guid", ((Design.FragmentPage)PageModel).ProjectGuid.ToString()));
            pageNode.Add(new XAttribute("fid", PageModel.PageGuid.ToString()));
            pageNode.Add(new XAttribute("iid", ProjectFragment.InstanceId.ToString()));

            var pageSessionNode = new XElement("ps");
            foreach (var subPage in ProjectFragment.Children)
            {
                // Sub pages are always serialised with inProgress false, whatever the caller
                // passed. Only the first node of each result is used.
                var pageSerialized = subPage.SerializeData(format, false, includeDefaults, xmlDom, labelsNode, providedData);
                var subPageNode = pageSerialized[0];
                if (subPageNode != null)
                {
                    pageSessionNode.Add(subPageNode);
                }
            }

            // Labels are written for Full format, for VisibleOnly when editable, and for other
            // formats when active.
            if ((format & AnswerFileFormat.Full) == AnswerFileFormat.Full
                || ((format & AnswerFileFormat.VisibleOnly) == AnswerFileFormat.VisibleOnly && IsEditable)
                || ((format & AnswerFileFormat.VisibleOnly) != AnswerFileFormat.VisibleOnly && IsActive))
            {
                ProjectFragment.SerializeData(labelsNode);
            }

            // LabelsOnly drops the answers, and an empty ps node is never added.
            if ((format & AnswerFileFormat.LabelsOnly) != AnswerFileFormat.LabelsOnly && pageSessionNode.HasElements)
            {
                pageNode.Add(pageSessionNode);
            }

            // The fragment node with guid, fid and iid is always returned, even when it holds no
            // answers.
            return new[] { pageNode };
        }
    }
}
