/*
 * Layout node that points to a fragment from a project. It carries a name, active, visible and
 * editable conditions, and documents, inputs and outputs created on first read. Its layout
 * ObjectId is FragmentGuid, so reading or setting one reads or sets the other. Clone gives the
 * copy a new Guid and copies the project, the name, each non-null condition set and a clone of
 * each input.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class FragmentReference : ILayoutNode, IFragment
    {
        private List<FragmentDocument> m_Documents = null;
        private RoutingOptionCollection m_Inputs = null;
        private List<FragmentOutput> m_Outputs = null;

        public Guid ProjectGuid { get; set; }

        /// <summary>
        /// Explicit interface member, so ObjectId is reachable only through an ILayoutNode
        /// reference.
        /// </summary>
        Guid ILayoutNode.ObjectId
        {
            get { return FragmentGuid; }
            set { FragmentGuid = value; }
        }

        public Condition ActiveConditions { get; set; }
        public Condition VisibleConditions { get; set; }
        public Condition EditableConditions { get; set; }

        public Wizard WizardFragment { get; set; }

        public string Name { get; set; }

        public Guid FragmentGuid { get; set; }

        public ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null)
        {
            FragmentReference result = new FragmentReference();
            // A new FragmentGuid also gives the copy a new ObjectId, which keeps the two nodes
            // distinct in the layout.
            result.FragmentGuid = System.Guid.NewGuid();
            result.ProjectGuid = ProjectGuid;
            result.Name = this.Name;
            // A null condition set stays null in the copy instead of being cloned.
            if (this.ActiveConditions != null)
            {
                result.ActiveConditions = (Condition)this.ActiveConditions.Clone();
            }
            if (this.VisibleConditions != null)
            {
                result.VisibleConditions = (Condition)this.VisibleConditions.Clone();
            }
            if (this.EditableConditions != null)
            {
                result.EditableConditions = (Condition)this.EditableConditions.Clone();
            }

            // Documents, outputs and WizardFragment are left out, so the copy starts empty there.
            foreach (RoutingOption input in this.Inputs)
            {
                result.Inputs.Add(input.Clone());
            }

            return result;
        }

        /// <summary>
        /// Returns false for every Guid.
        /// </summary>
        public bool HasChild(Guid childGuid)
        {
            return false;
        }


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
