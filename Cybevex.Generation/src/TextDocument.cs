/*
 * Holds a text template as a doubly linked chain of CharSpan nodes starting at FirstSpan; Save
 * writes the spans in order to rebuild the text. The replace, remove and clone methods match a
 * span only when its whole text equals the name (ordinal, ignoring case). A placeholder inside a
 * longer run of text is therefore found only after IsolatePlaceholders has split it into its own
 * span. Edits change only links and span positions; the underlying strings are shared. CloseSpans
 * does every unlinking and moves FirstSpan when the head is removed.
 */
using System.Collections.Generic;
using System.IO;
using System;
using System.Runtime.CompilerServices;
using System.Text;
using Newtonsoft.Json.Linq;

[assembly: InternalsVisibleTo("Cybevex.Generation.Test")]

namespace Cybevex.Generation
{
    internal class TextDocument
    {
        /// <summary>
        /// FirstSpan is null only after the parameterless constructor, which Clone uses before
        /// setting it.
        /// </summary>
        public CharSpan FirstSpan { get; private set; }

        public TextDocument()
        {
        }

        /// <summary>
        /// The whole text becomes one span starting at index 0.
        /// </summary>
        public TextDocument(string text)
        {
            FirstSpan = new CharSpan();
            FirstSpan.BaseString = text;
            FirstSpan.Length = text.Length;
        }

        public TextDocument(Stream textFile)
        {
            FirstSpan = new CharSpan();
            // The reader detects a byte order mark and otherwise decodes as UTF-8. The caller's
            // stream is left open.
            using (var sr = new StreamReader(textFile, Encoding.UTF8, true, 4035, leaveOpen: true))
                FirstSpan.BaseString = sr.ReadToEnd();

            if (FirstSpan.BaseString == null)
                throw new Exception("Text template is null");

            FirstSpan.Length = FirstSpan.BaseString.Length;
        }

        /// <summary>
        /// The other document's spans are linked in, not copied, so later edits through either
        /// document change the joined chain. If this document has no spans, nothing is appended.
        /// </summary>
        public void AppendDocument(TextDocument doc)
        {
            for (CharSpan span = FirstSpan; span != null; span = span.Next)
            {
                if (span.Next == null)
                {
                    span.Next = doc.FirstSpan;
                    if (doc.FirstSpan != null)
                        doc.FirstSpan.Previous = span;
                    return;
                }
            }
        }

        /// <summary>
        /// Each node is copied and the links are rebuilt, while the base strings are shared.
        /// FirstSpan must be non-null.
        /// </summary>
        public TextDocument Clone()
        {
            var clone = new TextDocument();
            var cSpan = FirstSpan.Clone();
            clone.FirstSpan = cSpan;
            var sourceSpan = FirstSpan.Next;
            while (sourceSpan != null)
            {
                var nextSpan = sourceSpan.Clone();
                nextSpan.Previous = cSpan;
                cSpan.Next = nextSpan;
                cSpan = nextSpan;

                sourceSpan = sourceSpan.Next;
            }

            return clone;
        }

        /// <summary>
        /// Every matching span is repointed at the whole value. A null or empty value unlinks the
        /// span instead of leaving a zero-length span.
        /// </summary>
        public void ReplacePlaceholder(string name, string value)
        {
            var span = FirstSpan;
            while (span != null)
            {
                if (span.Length == name.Length && string.Compare(span.BaseString, span.StartIndex, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    if (value == null || value == "")
                    {
                        // Next is saved before CloseSpans, because CloseSpans clears the removed
                        // span's links.
                        var tmp = span.Next;
                        CloseSpans(span.Previous, span.Next);
                        span = tmp;
                        continue;
                    }

                    span.BaseString = value;
                    span.StartIndex = 0;
                    span.Length = value.Length;
                }

                span = span.Next;
            }
        }

        /// <summary>
        /// Each occurrence is replaced by clones of one span list. With exactly one list, every
        /// occurrence gets that list; otherwise the n-th occurrence gets the n-th list. For
        /// example, lists [L0,L1] give L0 to the first occurrence and L1 to the second.
        /// </summary>
        public void ReplacePlaceholder(string name, List<List<CharSpan>> sourceContentList)
        {
            var span = FirstSpan;
            var contentIndex = 0;
            while (span != null)
            {
                if (span.Length == name.Length && string.Compare(span.BaseString, span.StartIndex, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    var oldNextSpan = span.Next;
                    var insertSpan = span;

                    List<CharSpan> sourceContent;
                    if (sourceContentList.Count == 1)
                    {
                        sourceContent = sourceContentList[0];
                    }
                    else
                    {
                        sourceContent = sourceContentList[contentIndex];
                    }
                    contentIndex += 1;

                    //copy source content
                    foreach (var sourceSpan in sourceContent)
                    {
                        // Clone drops the source links, so the copies are chained only to each
                        // other and to the placeholder.
                        var newInsertSpan = sourceSpan.Clone();
                        newInsertSpan.Previous = insertSpan;
                        insertSpan.Next = newInsertSpan;
                        insertSpan = newInsertSpan;
                    }

                    insertSpan.Next = oldNextSpan;
                    if (oldNextSpan != null)
                        oldNextSpan.Previous = insertSpan;

                    // Once the clones hang after the placeholder, the placeholder is unlinked.
                    // Scanning resumes after the last clone, so inserted content is not searched
                    // again.
                    CloseSpans(span.Previous, span.Next);
                    span = insertSpan;
                }

                span = span.Next;
            }
        }

        public void ReplacePlaceholder(string name, TextDocument insertDoc)
        {
            var tmpSpan = FirstSpan;
            while (tmpSpan != null)
            {
                if (tmpSpan.Length == name.Length && string.Compare(tmpSpan.BaseString, tmpSpan.StartIndex, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    // A fresh clone per occurrence keeps each insertion's nodes separate from
                    // insertDoc and from each other.
                    var insertDocClone = insertDoc.Clone();

                    var oldNextSpan = tmpSpan.Next;
                    insertDocClone.FirstSpan.Previous = tmpSpan;
                    tmpSpan.Next = insertDocClone.FirstSpan;

                    var cloneLastSpan = insertDocClone.FirstSpan;
                    while (cloneLastSpan.Next != null)
                    {
                        cloneLastSpan = cloneLastSpan.Next;
                    }

                    cloneLastSpan.Next = oldNextSpan;
                    if (oldNextSpan != null)
                        oldNextSpan.Previous = cloneLastSpan;

                    CloseSpans(tmpSpan.Previous, tmpSpan.Next);
                    // Resuming at the old next span skips the inserted content, so a matching name
                    // inside insertDoc is not expanded.
                    tmpSpan = oldNextSpan;
                }
                else
                {
                    tmpSpan = tmpSpan.Next;
                }
            }
        }

        public void RemovePlaceholder(string name, CharSpan startSpan = null)
        {
            // Every match from startSpan onward is removed; spans before startSpan are not
            // checked.
            var span = startSpan == null ? FirstSpan : startSpan;
            while (span != null)
            {
                if (span.Length == name.Length && string.Compare(span.BaseString, span.StartIndex, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    var tmp = span.Next;
                    CloseSpans(span.Previous, span.Next);
                    span = tmp;
                }
                else
                {
                    span = span.Next;
                }
            }
        }

        /// <summary>
        /// Removes each start marker, the end marker and everything between them. After a removal,
        /// scanning looks for a new start marker. Start markers inside an open pair are ignored,
        /// and an unclosed start marker removes nothing.
        /// </summary>
        public void RemovePlaceholderContents(string startName, string endName)
        {
            var firstSpan = default(CharSpan);
            var tmpSpan = FirstSpan;
            while (tmpSpan != null)
            {
                if (firstSpan == null)
                {
                    if (tmpSpan.Length == startName.Length && string.Compare(tmpSpan.BaseString, tmpSpan.StartIndex, startName, 0, startName.Length, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        firstSpan = tmpSpan;
                    }
                }
                else if (tmpSpan.Length == endName.Length && string.Compare(tmpSpan.BaseString, tmpSpan.StartIndex, endName, 0, endName.Length, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    var tmp = tmpSpan.Next;
                    CloseSpans(firstSpan.Previous, tmpSpan.Next);
                    tmpSpan = tmp;
                    firstSpan = null;
                    continue;
                }

                tmpSpan = tmpSpan.Next;
            }
        }

        /// <summary>
        /// Returns one list per start..end pair, holding linked clones of the markers and all spans
        /// between them; an unclosed pair is dropped. This is the shape that the list overload of
        /// ReplacePlaceholder consumes.
        /// </summary>
        public List<List<CharSpan>> CloneContents(string startName, string endName)
        {
            var result = new List<List<CharSpan>>();
            var firstSpan = default(List<CharSpan>);
            var tmpSpan = FirstSpan;
            while (tmpSpan != null)
            {
                if (firstSpan == null)
                {
                    if (tmpSpan.Length == startName.Length && string.Compare(tmpSpan.BaseString, tmpSpan.StartIndex, startName, 0, startName.Length, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        firstSpan = new List<CharSpan>();
                        firstSpan.Add(tmpSpan.Clone());
                    }
                }
                else
                {
                    firstSpan.Add(tmpSpan.Clone());
                    firstSpan[firstSpan.Count - 1].Previous = firstSpan[firstSpan.Count - 2];
                    firstSpan[firstSpan.Count - 2].Next = firstSpan[firstSpan.Count - 1];
                    if (tmpSpan.Length == endName.Length && string.Compare(tmpSpan.BaseString, tmpSpan.StartIndex, endName, 0, endName.Length, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        result.Add(firstSpan);
                        firstSpan = null;
                    }
                }

                tmpSpan = tmpSpan.Next;
            }

            return result;
        }

        /// <summary>
        /// Splits spans so that each "{{...}}" sits in its own span. For example, "ab{{x}}cd"
        /// becomes "ab", "{{x}}" and "cd". A "{{" with no later "}}" in the same span is left as it
        /// is.
        /// </summary>
        public void IsolatePlaceholders()
        {
            var span = FirstSpan;
            while (span != null)
            {
                var s = span.BaseString.IndexOf("{{", span.StartIndex, span.Length, StringComparison.Ordinal);
                while (s > -1)
                {
                    var e = span.BaseString.IndexOf("}}", s, span.StartIndex + span.Length - s, StringComparison.Ordinal);
                    if (e > -1)
                    {
                        // Excess starts as the whole span length; the prefix and placeholder
                        // lengths are subtracted from it, leaving the length of the text after
                        // "}}".
                        var excess = span.Length;
                        var start = s;
                        var length = e + 2 - s;
                        if (s > span.StartIndex)
                        {
                            var prevSpan = new CharSpan { BaseString = span.BaseString, StartIndex = span.StartIndex, Length = s - span.StartIndex };
                            if (span.Previous != null)
                            {
                                span.Previous.Next = prevSpan;
                            }
                            else
                            {
                                FirstSpan = prevSpan;
                            }

                            prevSpan.Next = span;
                            span.Previous = prevSpan;
                            span.StartIndex = s;

                            excess -= prevSpan.Length;

                        }

                        span.Length = length;
                        excess -= length;

                        if (excess > 0)
                        {
                            var suffixSpan = new CharSpan { BaseString = span.BaseString, StartIndex = s + length, Length = excess };
                            if (span.Next != null)
                            {
                                span.Next.Previous = suffixSpan;
                            }
                            suffixSpan.Next = span.Next;
                            suffixSpan.Previous = span;
                            span.Next = suffixSpan;

                            // Scanning continues inside the suffix span, so further placeholders
                            // in the same text are split off one by one.
                            span = suffixSpan;
                            start = span.StartIndex;
                        }

                        s = start;
                    }
                    else
                    {
                        break;
                    }

                    // When no suffix was made, this search covers only the closing "}}", finds
                    // nothing and ends the inner loop.
                    s = span.BaseString.IndexOf("{{", e, span.StartIndex + span.Length - e, StringComparison.Ordinal);
                }

                span = span.Next;
            }
        }

        /// <summary>
        /// A span covering its whole string is written directly. Other spans are copied through a
        /// 1024-character buffer to avoid substrings; for example, StartIndex 100 and Length 2500
        /// are written in chunks of 1024, 1024 and 452. The stream stays open after writing.
        /// </summary>
        public void Save(Stream textFile)
        {
            var bufferSize = 1024;
            var buffer = new char[bufferSize];
            var span = FirstSpan;

            using (var sw = new StreamWriter(textFile, Encoding.UTF8, 4028, leaveOpen: true))
            {
                while (span != null)
                {
                    if (span.StartIndex == 0 && span.BaseString.Length == span.Length)
                    {
                        sw.Write(span.BaseString);
                    }
                    else
                    {
                        for (var i = span.StartIndex; i < span.StartIndex + span.Length; i += bufferSize)
                        {
                            var length = Math.Min(bufferSize, (span.StartIndex + span.Length) - i);
                            span.BaseString.CopyTo(i, buffer, 0, length);
                            sw.Write(buffer, 0, length);
                        }
                    }
                    span = span.Next;
                }
            }
        }

        /// <summary>
        /// Links startSpan straight to endSpan and drops every span between them. The first dropped
        /// span loses its Previous link and the last one loses its Next link, which is why callers
        /// read Next beforehand. A null startSpan means the removal starts at the head, so
        /// FirstSpan becomes endSpan.
        /// </summary>
        private void CloseSpans(CharSpan startSpan, CharSpan endSpan)
        {
            if (startSpan != null)
            {
                if (startSpan.Next != null)
                {
                    startSpan.Next.Previous = null;
                }
                startSpan.Next = endSpan;
            }
            if (endSpan != null)
            {
                if (endSpan.Previous != null)
                {
                    endSpan.Previous.Next = null;
                }
                endSpan.Previous = startSpan;
            }
            if (startSpan == null)
                FirstSpan = endSpan;
        }
    }
}
