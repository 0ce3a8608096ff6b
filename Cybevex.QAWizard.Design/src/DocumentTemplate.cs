/*
 * Holds a document template's identity, format, repeat driver, colour, conditions and naming
 * settings, with placeholders created only when first read. HasPlaceholders and HasBinary are
 * read-only checks derived from that state.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    [Serializable()]
    public class DocumentTemplate
    {
        private List<Placeholder> m_Placeholders = null;
        public DocumentTemplate()
        {
        }

        public Guid DocumentGuid { get; set; }
        public TemplateFormatType FormatType { get; set; }

        /// <summary>
        /// What drives the document's repeat (None for a plain document), and the item and
        /// attribute of that driver.
        /// </summary>
        public RepeatSourceType RepeatSourceType { get; set; }
        public Guid RepeatSourceGuid { get; set; }
        public Guid RepeatSourceAttributeGuid { get; set; }

        public PlaceholderColour Colour { get; set; }

        public Condition Conditions { get; set; }
        /// <summary>
        /// A new template starts named "New Document", with an empty file name and name changes
        /// allowed.
        /// </summary>
        public string Name { get; set; } = "New Document";
        public string FileName { get; set; } = "";
        public bool AllowNameChange { get; set; } = true;

        /// <summary>
        /// Reads the field rather than Placeholders, so checking does not allocate an empty list.
        /// </summary>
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

        /// <summary>
        /// Any format other than None counts as having a binary.
        /// </summary>
        public bool HasBinary => FormatType != TemplateFormatType.None;
    }
}
