/*
 * Unit tests for Cybevex.Common helpers: HTML sanitising, working-day arithmetic, contrast
 * colours, string extensions, XML cleanup and ProjectLink rendering. Each test builds its input
 * inline and compares it with a literal expected result, sharing no state.
 */
using System;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Xunit;

// One class at a time: Mono 6.8 can crash the test host (SIGSEGV in g_str_hash) when these classes run side by side.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.Common.Tests
{
    public class CommonTests
    {
        [Fact]
        public void SanitizeDropsScriptTagsButKeepsAllowedOnesAndText()
        {
            // The script element's tags are removed but its text stays, so "alert(1)" is left as
            // plain text.
            Assert.Equal("<b>bold</b>alert(1)", HtmlParsing.Sanitize("<b>bold</b><script>alert(1)</script>"));
            Assert.Equal("<a href=\"https://x.org/a\">x</a>", HtmlParsing.Sanitize("<a href=\"https://x.org/a\">x</a>"));
            // With a javascript: href the opening anchor tag is dropped, while its text and
            // closing tag remain.
            Assert.Equal("x</a>", HtmlParsing.Sanitize("<a href=\"javascript:alert(1)\">x</a>"));
        }

        [Fact]
        public void FridayPlusOneWorkingDayIsMonday()
        {
            // Saturday and Sunday are skipped, so one working day after a Friday lands on the next
            // Monday.
            Assert.Equal(new DateTime(2024, 3, 11), new DateTime(2024, 3, 8).AddWorkingDays(1));
        }

        [Fact]
        public void ContrastColourPicksBlackOnLightAndWhiteOnDark()
        {
            Assert.Equal("#000000", SkinHelper.GetContrastColour("#FFFF00"));
            Assert.Equal("#FFFFFF", SkinHelper.GetContrastColour("#000080"));
            // Half-transparent black over white reads as a light grey.
            Assert.Equal("#000000", SkinHelper.GetContrastColour("#80000000"));
        }

        [Fact]
        public void StringHelpersHandleEmptyStrings()
        {
            Assert.False("".EndsWith('a'));
            Assert.False("".StartsWith('a'));
            // Matching ignores case, so a search for "X" replaces both lowercase "x" and leaves
            // "A" alone.
            Assert.Equal("a-b-A", "axbxA".ReplaceIgnoreCase("X", "-"));
            // A Hebrew letter anywhere in the string makes HasRtl true.
            Assert.True("abc \u05D0".HasRtl());
        }

        [Fact]
        public void GetStringDropsCharactersXmlCannotHold()
        {
            // The control character U+0001 is not allowed in XML 1.0 text and is dropped.
            Assert.Equal("ab", XmlHelper.GetString("a\u0001b"));
        }

        [Fact]
        public void DeletedCommentsGoAndNewMarkersAreCleared()
        {
            // The ct element with d="1" is expected to go, and the other loses its nw attribute
            // but keeps cid.
            var doc = XDocument.Parse("<a><ct d=\"1\"/><ct nw=\"1\" cid=\"2\"/></a>");
            XmlHelper.RemoveDeletedCommentsAndNewMarkers(doc);
            Assert.Equal("<a><ct cid=\"2\" /></a>", doc.ToString(SaveOptions.DisableFormatting));
        }

        [Fact]
        public void ProjectLinkWithoutProduceUrlGivesTheResourceText()
        {
            var link = new ProjectLink("", 0, Guid.Empty, "Lease", null, "Draft", null);
            // With an empty produce URL, the text is "[None configured]" whatever name is given.
            Assert.Equal("[None configured]", link.ToString(""));
        }

        [Fact]
        public void ProjectLinkEncodesItsTextAndAddsTheTenant()
        {
            var group = Guid.NewGuid();
            var link = new ProjectLink("http://h/", 3, group, "A & B", null, "", 7);
            // The 3 goes into the path after "b/", the group follows "wizard/", and 7 becomes
            // AnswerFileId. "&" in the name is encoded as "&amp;".
            Assert.Equal("<a href=\"http://h/b/3/wizard/" + group + "/?AnswerFileId=7\">A &amp; B</a>", link.ToString(""));
        }

        [Fact]
        public void ProjectLinkWithItsOwnUrlAddsTheGroupAsAQueryParameter()
        {
            var group = Guid.NewGuid();
            var link = new ProjectLink("http://h/", 3, group, "Lease", null, "", null);
            // When the argument gives a LinkUrl, that URL is used with projectGroupId appended,
            // and an empty LinkText gives the bare URL rather than an anchor.
            Assert.Equal("http://h/start?projectGroupId=" + group, link.ToString("LinkUrl=http://h/start|LinkText="));
        }
    }
}
