/*
 * Page that also acts as a fragment. It holds a project Guid, the fragment wizard, and documents,
 * routing inputs and outputs, each created on first read. Clone builds a page with a new Guid,
 * copies page-level state through CloneWithoutChildren, then copies the project Guid and a clone
 * of each input.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class FragmentPage : Page, IFragment
    {
        private List<FragmentDocument> m_Documents = null;
        private RoutingOptionCollection m_Inputs = null;
        private List<FragmentOutput> m_Outputs = null;

        public FragmentPage(Guid pageGuid)
            :base(pageGuid)
        {

        }
         
        public override ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            FragmentPage page = new FragmentPage(System.Guid.NewGuid());
            CloneWithoutChildren(page);
            page.ProjectGuid = this.ProjectGuid;
            // Documents, outputs and WizardFragment are not copied, so the clone starts with empty
            // collections and no wizard.
            foreach (RoutingOption input in this.Inputs)
            {
                page.Inputs.Add(input.Clone());
            }

            return page;
        }

        public Wizard WizardFragment { get; set; }

        public Guid ProjectGuid { get; set; }

        /// <summary>
        /// Checks the field, so asking does not create the list.
        /// </summary>
        public bool HasDocuments => (m_Documents != null && m_Documents.Count > 0);

        public List<FragmentDocument> Documents
        {
            get
            {
                if (m_Documents == null)
                {
                    m_Documents = new List<FragmentDocument>(1);
                }
                return m_Documents;
            }
        }

        /// <summary>
        /// Getter only: the collection cannot be replaced, only filled.
        /// </summary>
        public RoutingOptionCollection Inputs
        {
            get
            {
                if (m_Inputs == null)
                {
                    m_Inputs = new RoutingOptionCollection();
                }
                return m_Inputs;
            }
        }

        public List<FragmentOutput> Outputs
        {
            get
            {
                if (m_Outputs == null)
                {
                    m_Outputs = new List<FragmentOutput>();
                }
                return m_Outputs;
            }
        }
    }
}
