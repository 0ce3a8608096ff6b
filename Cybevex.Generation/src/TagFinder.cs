using Aspose.Words;
using Aspose.Words.Replacing;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;

namespace Cybevex.Generation
{
    /// <summary>
    /// Find a tag within a range
    /// </summary>
    internal class TagFinder
    {
        /// <summary>
        /// Set by GetTag before each traversal; a null name would throw in TraverseAllNodes.
        /// </summary>
        private string m_TagName;

        /// <summary>
        /// Gets or sets searchdocument.
        /// </summary>
        public Document SearchDocument { get; set; }
        /// <summary>
        /// Gets or sets founditems.
        /// </summary>
        public List<Run> FoundItems { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TagFinder"/> class.
        /// </summary>
        /// <param name="range">The range.</param>
        public TagFinder(Document range)
        {
            SearchDocument = range;

            FoundItems = new List<Run>();
        }

        /// <summary>
        /// Gets the tag.
        /// </summary>
        /// <param name="name">The name.</param>
        public void GetTag(string name)
        {
            m_TagName = name;
            TraverseAllNodes(SearchDocument);
        }

        /// <summary>
        /// Resets this instance.
        /// </summary>
        public void Reset()
        {
            FoundItems.Clear();
        }

        /// <summary>
        /// Traverses all nodes.
        /// </summary>
        /// <param name="parentNode">The parent node.</param>
        private void TraverseAllNodes(CompositeNode parentNode)
        {
            // Walks the whole tree depth-first, so matches are collected in document order;
            // ParagraphSplitter relies on that order when it splits from the end.
            for (Node curNode = parentNode.FirstChild; curNode != null; curNode = curNode.NextSibling)
            {
                if (curNode is Run)
                {
                    Run textNode = (Run)curNode;
                    // Check if the text of this Run node is the tag.
                    if (m_TagName.Equals(textNode.Text, StringComparison.OrdinalIgnoreCase))
                    {
                        // Runs are stored by reference, so callers can move to or remove them
                        // later; FoundItems keeps growing across GetTag calls until Reset is
                        // called.
                        FoundItems.Add(textNode);
                    }
                }
                else if (curNode.IsComposite)
                {
                    // Recurse into the node if it is a composite node.
                    TraverseAllNodes((CompositeNode)curNode);
                }
            }
        }
    }

    internal class ReplaceEvaluatorList : IReplacingCallback
    {
        public List<string> FoundItems { get; set; }

        public ReplaceEvaluatorList()
        {
            FoundItems = new List<string>();
        }

        public ReplaceAction Replacing(ReplacingArgs args)
        {
            FoundItems.Add(args.Match.Value);
            // Skip leaves the document unchanged, so this callback only records every match value,
            // duplicates included.
            return ReplaceAction.Skip; // just list tags
        }
    }
}
