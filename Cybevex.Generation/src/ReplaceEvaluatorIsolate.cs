using Aspose.Words.Replacing;
using Aspose.Words;
using Aspose.Words.Fields;
using Aspose.Words.Tables;
using System;
using System.Collections.Generic;

namespace Cybevex.Generation
{
    /// <summary>
    /// Records each match and skips it during the find. Complete later merges every match into a
    /// single run, so the document is not changed while Replacing runs.
    /// </summary>
    internal class ReplaceEvaluatorIsolate : IReplacingCallback
    {
        private bool m_DebugMode;
        private List<RunGroup> m_FoundRunGroups = new List<RunGroup>();
        public ReplaceEvaluatorIsolate(bool debugMode)
        {
            m_DebugMode = debugMode;
        }

        public ReplaceAction Replacing(ReplacingArgs args)
        {
            var node = args.MatchNode;

            //The matched node may only contain the first part of the replacement string.
            //We need to check the replacement length, and then pull in any further nodes
            //into our runGroup until we have all the nodes for the replacement.
            var group = new List<Run>();

            //The first node doesn't need any adjustment, we edit everything else based
            //on this node.
            int i = args.MatchOffset + args.Match.Value.Length;
            // i is the distance from the start of the first run to the end of the match. Whole
            // runs are consumed while they fit. For example, offset 2 and length 5 give i = 7;
            // with runs of 4 and 6 characters, the first is consumed (i = 3) and the second is
            // added with an end offset of 3.
            while (i > 0 && node != null && node.GetText().Length <= i)
            {
                group.Add((Run)node);
                i -= node.GetText().Length;

                //Start of next node
                do { node = node.NextSibling; } while (node != null && node.NodeType != NodeType.Run);
            }

            if (node != null && i > 0)
            {
                group.Add((Run)node);
            }

            // An EndOffset of 0 means the match ends exactly on a run boundary, so no split is
            // needed.
            m_FoundRunGroups.Add(new RunGroup() { StartOffset = args.MatchOffset, EndOffset = i, Group = group });

            return ReplaceAction.Skip;
        }

        private class RunGroup
        {
            public int StartOffset { get; set; }
            public int EndOffset { get; set; }
            public List<Run> Group { get; set; }
        }

        public void Complete()
        {
            for (int i = 0; i < m_FoundRunGroups.Count; i++)
            {
                RunGroup runGroup = m_FoundRunGroups[i];
                // The tail is split before the head. With a single run, both offsets count from
                // that run's start, and this order keeps StartOffset valid.
                if (runGroup.EndOffset > 0)
                {
                    //Grab the last part of the replacement string to run group 1
                    SplitRun(runGroup.Group[runGroup.Group.Count - 1], runGroup.EndOffset);
                }
                if (runGroup.StartOffset > 0)
                {
                    //Grab the first part of the replacement string to run group 1
                    runGroup.Group[0] = (Run)SplitRun(runGroup.Group[0], runGroup.StartOffset);
                }

                // The merged text takes the first run's formatting, and the other runs are
                // removed.
                if (runGroup.Group.Count > 1)
                {
                    var firstRun = runGroup.Group[0];
                    for (int j = 1; j < runGroup.Group.Count; j++)
                    {
                        firstRun.Text += runGroup.Group[j].Text;
                        runGroup.Group[j].Remove();
                    }
                }

                if (m_DebugMode)
                {
                    // Because Words doesn't support Bookmark indexing at all, we add a comment with author/date for users to find it easily.
                    var firstRun = runGroup.Group[0];
                    var doc = firstRun.Document;
                    Comment comment = new Comment(doc, "Talrarix", "I", DateTime.Now);
                    firstRun.ParentParagraph.AppendChild(comment);
                    comment.Paragraphs.Add(new Paragraph(doc));
                    comment.FirstParagraph.Runs.Add(new Run(doc, " " + firstRun.GetText() + " "));

                    CommentRangeStart commentStart = new CommentRangeStart(doc, comment.Id);
                    CommentRangeEnd commentEnd = new CommentRangeEnd(doc, comment.Id);
                    firstRun.ParentNode.InsertBefore(commentStart, firstRun);
                    firstRun.ParentNode.InsertAfter(commentEnd, firstRun);
                    commentEnd.ParentNode.InsertAfter(comment, commentEnd);
                }
            }
        }

        private static Run SplitRun(Run run, int position)
        {
            string text = run.Text;
            // A position at or past the last character returns the run unchanged, so no empty tail
            // is created. For example, "abc" at position 3 stays whole.
            if (text.Length - 1 < position)
            {
                return run;
            }

            Run afterRun = (Run)run.Clone(true);
            afterRun.Text = text.Substring(position);
            run.Text = text.Substring(0, position);

            run.ParentNode.InsertAfter(afterRun, run);
            return afterRun;
        }
    }
}
