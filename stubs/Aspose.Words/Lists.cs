// Stand-in for Aspose.Words.Lists (List, ListFormat): a paragraph's list is the numbering
// instance named in its w:numPr.
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words.Lists
{
    public class List
    {
        internal List(int id)
        {
            Id = id;
        }

        internal int Id { get; }
    }

    public class ListFormat
    {
        private readonly Paragraph m_Para;

        internal ListFormat(Paragraph para)
        {
            m_Para = para;
        }

        private W.NumberingProperties Numbering => m_Para.Props(false)?.NumberingProperties;

        /// <summary>The paragraph's list, or null; setting null takes the paragraph out of its list.</summary>
        public List List
        {
            get => Numbering?.NumberingId?.Val != null ? new List(Numbering.NumberingId.Val.Value) : null;
            set
            {
                if (value == null)
                {
                    if (m_Para.Props(false) != null) m_Para.Props(false).NumberingProperties = null;
                    return;
                }
                var props = m_Para.Props(true);
                var numbering = props.NumberingProperties ?? (props.NumberingProperties = new W.NumberingProperties());
                numbering.NumberingId = new W.NumberingId { Val = value.Id };
            }
        }

        /// <summary>The list level (0 to 8); it is only set on a paragraph that is in a list.</summary>
        public int ListLevelNumber
        {
            get => Numbering?.NumberingLevelReference?.Val?.Value ?? 0;
            set
            {
                if (Numbering != null) Numbering.NumberingLevelReference = new W.NumberingLevelReference { Val = value };
            }
        }
    }
}
