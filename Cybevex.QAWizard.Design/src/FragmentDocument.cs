/*
 * Document attached to a fragment, with its Guid, template format, attachment flag and attachment
 * output format, plus placeholders created on first read. HasPlaceholders inspects the field
 * directly, so it reports false without allocating when none were added.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class FragmentDocument
    {
        private List<Placeholder> m_Placeholders = null;

        public FragmentDocument()
        {
        }

        public Guid DocumentGuid { get; set; }
        public TemplateFormatType FormatType { get; set; }
        public bool IsAttachment { get; set; }
        public OutputType AttachmentFormat { get; set; }

        public bool HasPlaceholders => (m_Placeholders != null && m_Placeholders.Count > 0);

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
    }
}
