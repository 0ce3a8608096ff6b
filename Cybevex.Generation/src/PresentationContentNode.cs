/*
 * Holds one located piece of presentation content: its node type plus slide, paragraph, text
 * frame, table and row references, any of which may be unset.
 */
using Aspose.Slides;
using Aspose.Slides.Charts;
using Aspose.Slides.Export;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Generation
{
    internal class PresentationContentNode
    {
        public PresentationNodeType NodeType { get; set; }
        public ISlide Slide { get; set; }
        public IParagraph Paragraph { get; set; }
        public ITextFrame Frame { get; set; }
        public ITable Table { get; set; }
        public IRow Row { get; set; }
    }
}
