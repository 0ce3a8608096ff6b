/*
 * Splits each paragraph holding a Run whose whole text equals the placeholder (case-insensitive,
 * found by TagFinder) into a paragraph before the tag and one after it, discarding the tag Run.
 * Split records each before half in StartParagraphs and each after half in EndParagraphs. Both
 * halves are shallow clones, so they keep the original paragraph formatting.
 */
using Aspose.Words;
using System;
using System.Collections.Generic;

namespace Cybevex.Generation
{
    /// <summary>
    /// Split a paragraph into two based on a tag
    /// </summary>
    internal class ParagraphSplitter
    {
        public List<Paragraph> StartParagraphs { get; set; }
        public List<Paragraph> EndParagraphs { get; set; }

        public ParagraphSplitter()
        {
            StartParagraphs = new List<Paragraph>();
            EndParagraphs = new List<Paragraph>();
        }

        public void Run(Document doc, string placeholderName)
        {
            TagFinder tagFinder = new TagFinder(doc);
            tagFinder.GetTag(placeholderName);

            // reverse order (don't lose reference) 
            for (int pos = tagFinder.FoundItems.Count - 1; pos >= 0; pos--)
            {
                Split(tagFinder.FoundItems[pos]);
            }
        }

        /// <summary>
        /// Splits the specified match node.
        /// </summary>
        /// <param name="matchNode">The match node.</param>
        private void Split(Run matchNode)
        {
            Paragraph origInsertBeforePara = (Paragraph)matchNode.ParentNode;
            CompositeNode parentNode = origInsertBeforePara.ParentNode;

            Paragraph afterInsertPara;
            Paragraph beforeInsertPara = (Paragraph)origInsertBeforePara.Clone(false);
            afterInsertPara = (Paragraph)origInsertBeforePara.Clone(false);

            // When one paragraph holds two tags, the later tag is split first and the earlier tag
            // then sits in a before half already listed here; that entry is swapped for this
            // split's after half so it still points into the document.
            int startIndex = StartParagraphs.IndexOf(origInsertBeforePara);
            if (startIndex >= 0) StartParagraphs[startIndex] = afterInsertPara;

            StartParagraphs.Add(beforeInsertPara);
            EndParagraphs.Add(afterInsertPara);

            int pos = parentNode.IndexOf(origInsertBeforePara);
            // The before half goes in at pos, pushing the original to pos+1, so pos+2 places the
            // after half directly behind the original.
            parentNode.ChildNodes.Insert(pos, beforeInsertPara);
            parentNode.ChildNodes.Insert(pos + 2, afterInsertPara);

            // copy
            for (int index = origInsertBeforePara.ChildNodes.Count - 1; index >=0; index--)
            {
                Node childNode = origInsertBeforePara.ChildNodes[index];
                // Walking from last child to first and inserting at index 0 keeps run order; after
                // the tag is passed, the target switches to the before half.
                if (childNode == matchNode)
                {
                    afterInsertPara = beforeInsertPara;
                    continue;
                }

                afterInsertPara.ChildNodes.Insert(0, childNode);
            }

            // Only the tag Run is still left in the original paragraph.
            parentNode.RemoveChild(origInsertBeforePara);
        }
    }
}
