/*
 * Collects Aspose.Words Run nodes whose whole text equals a start or end tag name, ignoring case,
 * by walking the document depth-first in document order. GetTags stores both names and starts the
 * walk from SearchDocument. Matches accumulate in FoundStartItems and FoundEndItems, which only
 * the constructor creates, so repeated calls append to earlier results.
 */
using Aspose.Words;

namespace Cybevex.Generation
{
    class RangeTagFinder
    {
        private string m_StartTagName;
        private string m_EndTagName;

        public Document SearchDocument { get; set; }
        public System.Collections.Generic.List<Node> FoundStartItems { get; set; }
        public System.Collections.Generic.List<Node> FoundEndItems { get; set; }

        public RangeTagFinder(Document range)
        {
            SearchDocument = range;
            FoundStartItems = new System.Collections.Generic.List<Node>();
            FoundEndItems = new System.Collections.Generic.List<Node>();
        }

        public void GetTags(string startName, string endName)
        {
            m_StartTagName = startName;
            m_EndTagName = endName;
            TraverseAllNodes(SearchDocument);
        }

        private void TraverseAllNodes(CompositeNode parentNode)
        {
            Node curNode = parentNode.FirstChild;

            while (curNode != null)
            {
                // Runs are tested as leaves, while any other composite node is searched
                // recursively, so runs nested in tables or paragraphs are found too.
                if (curNode is Run)
                {
                    Run runNode = (Run)curNode;
                    string nodeText = runNode.Text;

                    // The start name is checked first, so when both names are equal a matching run
                    // goes only into FoundStartItems.
                    if (m_StartTagName.Equals(nodeText, System.StringComparison.OrdinalIgnoreCase))
                    {
                        FoundStartItems.Add(runNode);
                    }
                    else if (m_EndTagName.Equals(nodeText, System.StringComparison.OrdinalIgnoreCase))
                    {
                        FoundEndItems.Add(runNode);
                    }
                }
                else if (curNode.IsComposite)
                {
                    TraverseAllNodes((CompositeNode)curNode);
                }

                curNode = curNode.NextSibling;
            }
        }
    }
}
