// Stand-in for Aspose.Words.Range and the find-and-replace API (Aspose.Words.Replacing). Text is
// searched run sequence by run sequence (the runs directly inside one paragraph, smart tag or
// content control), so a match may span several runs of a paragraph but never two paragraphs.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Aspose.Words.Replacing;

namespace Aspose.Words
{
    public class Range
    {
        private readonly Node m_Node;

        internal Range(Node node)
        {
            m_Node = node;
        }

        public BookmarkCollection Bookmarks =>
            new BookmarkCollection(new[] { m_Node }.Concat(m_Node.Descendants()).OfType<BookmarkStart>().Select(b => b.Bookmark));

        public int Replace(string pattern, string replacement, FindReplaceOptions options)
        {
            // Aspose.Words reads meta-characters such as &p (paragraph break) and &l (line break)
            // in string patterns. This stub escapes the whole pattern and searches for it
            // literally.
            string text = Regex.Escape(pattern ?? "");
            if (options.FindWholeWordsOnly) text = @"(?<!\w)" + text + @"(?!\w)";
            return Replace(new Regex(text, options.MatchCase ? RegexOptions.None : RegexOptions.IgnoreCase), replacement, options);
        }

        /// <summary>
        /// Offers each match to the options' callback (when set) and replaces it unless told to skip;
        /// Backward works from the last match to the first. Returns the number replaced.
        /// </summary>
        public int Replace(Regex pattern, string replacement, FindReplaceOptions options)
        {
            if (!(m_Node is CompositeNode)) return 0;
            bool backward = options?.Direction == FindReplaceDirection.Backward;
            var callback = options?.ReplacingCallback;
            var holders = new[] { m_Node }.Concat(m_Node.Descendants()).OfType<CompositeNode>().Where(c => c.Kids().Any(k => k is Run)).ToList();
            if (backward) holders.Reverse();
            int count = 0;
            foreach (var holder in holders)
            {
                bool attached = holder.El.Parent != null;
                int from = 0, limit = int.MaxValue;
                while (!attached || holder.El.Parent != null)
                {
                    var runs = holder.Kids().OfType<Run>().ToList();
                    var texts = runs.Select(r => r.Text).ToList();
                    var starts = new int[runs.Count];
                    for (int i = 1; i < runs.Count; i++) starts[i] = starts[i - 1] + texts[i - 1].Length;
                    var matches = pattern.Matches(string.Concat(texts)).Cast<Match>().Where(m => m.Length > 0);
                    var match = backward ? matches.LastOrDefault(m => m.Index + m.Length <= limit) : matches.FirstOrDefault(m => m.Index >= from);
                    if (match == null) break;
                    int first = Enumerable.Range(0, runs.Count).Last(i => starts[i] <= match.Index && texts[i].Length > 0);

                    var action = callback?.Replacing(new ReplacingArgs(match, runs[first], match.Index - starts[first])) ?? ReplaceAction.Replace;
                    if (action == ReplaceAction.Stop) return count;
                    from = match.Index + match.Length;
                    limit = match.Index;
                    if (action == ReplaceAction.Replace)
                    {
                        ReplaceText(runs, texts, starts, match.Index, match.Length, replacement ?? "");
                        from = match.Index + (replacement ?? "").Length;
                        count++;
                    }
                }
            }
            return count;
        }

        private static void ReplaceText(List<Run> runs, List<string> texts, int[] starts, int index, int length, string replacement)
        {
            bool written = false;
            for (int i = 0; i < runs.Count; i++)
            {
                int runStart = starts[i], runEnd = runStart + texts[i].Length;
                if (runEnd <= index || runStart >= index + length) continue;
                int cut = System.Math.Max(index, runStart) - runStart, keep = System.Math.Min(index + length, runEnd) - runStart;
                string text = texts[i].Substring(0, cut) + (written ? "" : replacement) + texts[i].Substring(keep);
                written = true;
                if (text.Length == 0) runs[i].Remove();
                else runs[i].Text = text;
            }
        }
    }
}

namespace Aspose.Words.Replacing
{
    public enum ReplaceAction { Replace, Skip, Stop }

    public enum FindReplaceDirection { Forward, Backward }

    public interface IReplacingCallback
    {
        ReplaceAction Replacing(ReplacingArgs args);
    }

    public class ReplacingArgs
    {
        /// <summary>
        /// Unlike Aspose.Words, these arguments have no settable Replacement, so a callback can
        /// only replace, skip or stop. It cannot change the text put in for a match.
        /// </summary>
        internal ReplacingArgs(Match match, Node matchNode, int matchOffset)
        {
            Match = match;
            MatchNode = matchNode;
            MatchOffset = matchOffset;
        }

        public Match Match { get; }

        /// <summary>The run in which the match starts.</summary>
        public Node MatchNode { get; }

        /// <summary>Where the match starts in MatchNode's text.</summary>
        public int MatchOffset { get; }
    }

    public class FindReplaceOptions
    {
        public bool MatchCase { get; set; }

        public bool FindWholeWordsOnly { get; set; }

        public FindReplaceDirection Direction { get; set; }

        public IReplacingCallback ReplacingCallback { get; set; }
    }
}
