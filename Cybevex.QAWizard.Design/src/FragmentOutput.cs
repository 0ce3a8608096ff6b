/*
 * One output of a fragment, tied at construction to its parent fragment, with an output Guid and
 * two lazily created lists for placeholders and response metadata fields. There is no
 * parameterless constructor, so every instance starts with the parent that was passed in. Both
 * lists appear empty on first read and are reused after that.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class FragmentOutput
    {
        private List<Placeholder> m_Placeholders = null;
        private List<ResponseMetadataField> m_ResponseMetadataFields = null;

        public FragmentOutput(IFragment parentFragment)
        {
            Parent = parentFragment;
        }

        public Guid OutputGuid { get; set; }

        public IFragment Parent { get; set; }

        public List<Placeholder> Placeholders
        {
            get
            {
                if (m_Placeholders == null)
                {
                    m_Placeholders = new List<Placeholder>(1);
                }
                return m_Placeholders;
            }
        }

        public List<ResponseMetadataField> ResponseMetadataFields
        {
            get
            {
                if (m_ResponseMetadataFields == null)
                {
                    m_ResponseMetadataFields = new List<ResponseMetadataField>();
                }
                return m_ResponseMetadataFields;
            }
        }
    }
}
