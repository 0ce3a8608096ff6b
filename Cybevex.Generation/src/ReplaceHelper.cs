using Aspose.Words;
using Aspose.Words.Replacing;
using Cybevex.Common.Extensions;
using System.Collections.Generic;

namespace Cybevex.Generation
{
    /// <summary>
    /// Wrapper around Aspose string replacement
    /// </summary>
    internal class ReplaceHelper
    {
        /// <summary>
        /// Replaces the specified old text.
        /// </summary>
        /// <param name="doc">The doc.</param>
        /// <param name="docBuilder">The doc builder.</param>
        /// <param name="oldText">The old text.</param>
        /// <param name="newText">The new text.</param>
        public static void Replace(Document doc, DocumentBuilder docBuilder, string oldText, string newText)
        {
            TagFinder tagFinder = new TagFinder(doc);

            // Computed once, since the same text is written at every match.
            bool textHasRtl = newText.HasRtl();

            tagFinder.GetTag(oldText);

            foreach (Run found in tagFinder.FoundItems)
            {
                docBuilder.MoveTo(found);

                // Bidi is set only when it differs, so each match gets the right-to-left direction
                // of the new text rather than the formatting of the previous one.
                if (textHasRtl != docBuilder.Font.Bidi)
                {
                    docBuilder.Font.Bidi = textHasRtl;
                }

                docBuilder.Write(newText);
                // The builder writes before the tag run, so removing the run afterwards leaves
                // only the new text.
                found.Remove();
            }
        }
    }
}
