using System.Collections.Generic;
using Aspose.Words;
using Aspose.Words.Replacing;

namespace Cybevex.Generation
{
    /// <summary>
    /// Tag replacing callback that splits paragraphs at tags
    /// </summary>
    internal class ReplaceEvaluatorSplitter : IReplacingCallback
    {
        #region "Properties"

        /// <summary>
        /// Gets or sets the start paragraphs.
        /// </summary>
        public List<Paragraph> StartParagraphs { get; set; }

        /// <summary>
        /// Gets or sets the end paragraphs.
        /// </summary>
        public List<Paragraph> EndParagraphs { get; set; }

        #endregion

        #region "Constructors"

        /// <summary>
        /// Initializes a new instance of the <see cref="ReplaceEvaluatorSplitter"/> class.
        /// </summary>
        public ReplaceEvaluatorSplitter()
        {
            StartParagraphs = new List<Paragraph>();
            EndParagraphs = new List<Paragraph>();
        }

        #endregion

        #region IReplacingCallback "Implementation"

        /// <summary>
        /// This method is called by the Aspose.Words find and replace engine for each match.
        /// </summary>
        /// <param name="args">The args.</param>
        /// <returns></returns>
        public ReplaceAction Replacing(ReplacingArgs args)
        {
            /*
             This code splits the paragraph that contains the match into two parts:
             - One paragraph that contains the text before the match.
             - One paragraph that contains the text after the match.
             The match itself is removed together with the original paragraph.
            */
            // The paragraph that contains the match.
            Paragraph matchParagraph = (Paragraph)args.MatchNode.ParentNode;
            CompositeNode parentNode = matchParagraph.ParentNode;

            // Create the paragraphs which will contain the text before and after the match.
            Paragraph secondMatchParagraph = (Paragraph)matchParagraph.Clone(false);
            // Clone(false) keeps the paragraph formatting but copies no children, so both new
            // paragraphs start empty.
            Paragraph endParagraph = (Paragraph)matchParagraph.Clone(false);
            Paragraph selectedParagraph = endParagraph;

            // Each match adds one entry to both lists, so the same index pairs the before and
            // after paragraphs of one match.
            StartParagraphs.Add(secondMatchParagraph);
            EndParagraphs.Add(endParagraph);

            int nodeIndex = parentNode.IndexOf(matchParagraph);
            parentNode.ChildNodes.Insert(nodeIndex, secondMatchParagraph);
            // After the insert above, the original sits at nodeIndex + 1, so nodeIndex + 2 places
            // this paragraph just after it. For example, if the original is at 3, the new
            // paragraphs land at 3 and 5.
            parentNode.ChildNodes.Insert(nodeIndex + 2, endParagraph);

            // Move all nodes except the match node to the new paragraphs.
            for (int i = matchParagraph.ChildNodes.Count - 1; i >= 0; i--)
            {
                // The loop runs backwards because each node leaves this paragraph as it is moved,
                // and walking from the end keeps the remaining indices valid.
                Node currentNode = matchParagraph.ChildNodes[i];

                if (currentNode == args.MatchNode)
                {
                    // Nodes before the match go to the first paragraph. The match node itself is
                    // never moved and is dropped with the original.
                    selectedParagraph = secondMatchParagraph;
                }
                else 
                {
                    // Inserting at position 0 while walking backwards keeps the original run
                    // order.
                    selectedParagraph.ChildNodes.Insert(0, currentNode);
                }
            }

            // Remove the original paragraph containing the match now that it has been split in two.
            parentNode.RemoveChild(matchParagraph);

            // Signal to the replace engine to do nothing because we have already done all what we wanted.
            return ReplaceAction.Skip;
        }

        #endregion
    }
}
