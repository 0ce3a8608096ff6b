// Stand-in for the WPF TextBox spell check (System.Windows.Controls.TextBox, SpellCheck, SpellingError,
// System.Windows.Documents.LogicalDirection, System.Windows.Markup.XmlLanguage). Words of the text are
// checked with the Hunspell dictionary of the box's language (/usr/share/hunspell/<ll_CC>.dic, else the
// first dictionary of the same language); a language without a dictionary reports no errors, as WPF does.
// Custom dictionaries are word lists, one word a line ('#' lines are headers, as in WPF .lex files).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Documents;
using System.Windows.Markup;
using WeCantSpell.Hunspell;

namespace System.Windows.Documents
{
    public enum LogicalDirection
    {
        Backward = 0,
        Forward = 1
    }
}

namespace System.Windows.Markup
{
    public sealed class XmlLanguage
    {
        private XmlLanguage(string ietfLanguageTag)
        {
            IetfLanguageTag = ietfLanguageTag;
        }

        public string IetfLanguageTag { get; }

        public static XmlLanguage GetLanguage(string ietfLanguageTag)
        {
            if (ietfLanguageTag == null) throw new ArgumentNullException(nameof(ietfLanguageTag));
            return new XmlLanguage(ietfLanguageTag);
        }
    }
}

namespace System.Windows.Controls
{
    public class SpellCheck
    {
        public bool IsEnabled { get; set; }
        public IList<Uri> CustomDictionaries { get; } = new List<Uri>();
    }

    /// <summary>
    /// Only Suggestions exists here, whereas WPF's SpellingError also has Correct and IgnoreAll,
    /// which replace the word in the text or ignore it from then on.
    /// </summary>
    public class SpellingError
    {
        internal SpellingError(IEnumerable<string> suggestions)
        {
            Suggestions = suggestions;
        }

        public IEnumerable<string> Suggestions { get; }
    }

    /// <summary>
    /// This is a plain object, not a control: nothing is drawn or underlined, and the errors are
    /// found afresh from Text at each call rather than kept up to date as the text is edited.
    /// </summary>
    public class TextBox
    {
        public const string DictionaryFolder = "/usr/share/hunspell";
        private static readonly ConcurrentDictionary<string, WordList> s_Dictionaries = new ConcurrentDictionary<string, WordList>();
        private static readonly Regex s_Word = new Regex(@"\p{L}+(?:['’]\p{L}+)*");

        public bool AcceptsReturn { get; set; }
        public bool AcceptsTab { get; set; }
        public XmlLanguage Language { get; set; } = XmlLanguage.GetLanguage("en-US");
        public SpellCheck SpellCheck { get; } = new SpellCheck();
        public string Text { get; set; } = string.Empty;

        /// <summary>Start of the next misspelled word at or after (or before) the index, else -1.</summary>
        public int GetNextSpellingErrorCharacterIndex(int charIndex, LogicalDirection direction)
        {
            List<Match> errors = Errors();
            Match found = direction == LogicalDirection.Forward
                ? errors.FirstOrDefault(m => m.Index + m.Length > charIndex)
                : errors.LastOrDefault(m => m.Index < charIndex);
            return found == null ? -1 : Math.Max(found.Index, direction == LogicalDirection.Forward ? charIndex : found.Index);
        }

        public int GetSpellingErrorLength(int charIndex)
        {
            Match error = ErrorAt(charIndex);
            return error == null ? 0 : error.Index + error.Length - charIndex;
        }

        public SpellingError GetSpellingError(int charIndex)
        {
            Match error = ErrorAt(charIndex);
            return error == null ? null : new SpellingError(Dictionary().Suggest(error.Value).ToList());
        }

        private Match ErrorAt(int charIndex)
        {
            return Errors().FirstOrDefault(m => m.Index <= charIndex && charIndex < m.Index + m.Length);
        }

        private List<Match> Errors()
        {
            WordList dictionary = SpellCheck.IsEnabled ? Dictionary() : null;
            if (dictionary == null)
            {
                return new List<Match>();
            }

            HashSet<string> custom = CustomWords();
            return s_Word.Matches(Text ?? string.Empty).Cast<Match>()
                .Where(m => !custom.Contains(m.Value) && !dictionary.Check(m.Value)).ToList();
        }

        private HashSet<string> CustomWords()
        {
            var words = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Uri uri in SpellCheck.CustomDictionaries)
            {
                // Each Uri is read as a file path, a relative one from the working directory,
                // whereas WPF also loads custom dictionaries given as pack URIs from application
                // resources.
                foreach (string line in File.ReadAllLines(uri.IsAbsoluteUri ? uri.LocalPath : uri.OriginalString))
                {
                    if (line.Trim().Length > 0 && !line.StartsWith("#", StringComparison.Ordinal)) words.Add(line.Trim());
                }
            }

            return words;
        }

        private WordList Dictionary()
        {
            string tag = (Language?.IetfLanguageTag ?? "en-US").Replace('-', '_');
            return s_Dictionaries.GetOrAdd(tag, key =>
            {
                string file = Path.Combine(DictionaryFolder, key + ".dic");
                if (!File.Exists(file) && Directory.Exists(DictionaryFolder))
                {
                    string language = key.Split('_')[0];
                    file = Directory.GetFiles(DictionaryFolder, language + "*.dic").OrderBy(f => f).FirstOrDefault();
                }

                return file != null && File.Exists(file) ? WordList.CreateFromFiles(file) : null;
            });
        }
    }
}
