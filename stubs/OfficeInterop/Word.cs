// Stand-in for Microsoft.Office.Interop.Word. No Word application exists here: the objects hold
// their state, collections start empty, and calls that would drive Word do nothing.
using System.Collections;
using System.Collections.Generic;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public enum WdColor
    {
        wdColorAutomatic = -16777216
    }

    public enum WdThemeColorIndex
    {
        wdThemeColorMainDark1 = 0,
        wdThemeColorMainLight1 = 1,
        wdThemeColorMainDark2 = 2,
        wdThemeColorMainLight2 = 3,
        wdThemeColorAccent1 = 4,
        wdThemeColorAccent2 = 5,
        wdThemeColorAccent3 = 6,
        wdThemeColorAccent4 = 7,
        wdThemeColorAccent5 = 8,
        wdThemeColorAccent6 = 9,
        wdThemeColorHyperlink = 10,
        wdThemeColorHyperlinkFollowed = 11,
        wdThemeColorBackground1 = 12,
        wdThemeColorText1 = 13,
        wdThemeColorBackground2 = 14,
        wdThemeColorText2 = 15
    }

    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatXMLDocument = 12,
        wdFormatXMLDocumentMacroEnabled = 13
    }

    public enum WdCompatibilityMode
    {
        wdWord2010 = 14
    }

    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);
    public delegate void ApplicationEvents4_DocumentBeforeSaveEventHandler(Document Doc, ref bool SaveAsUI, ref bool Cancel);

    public class Application
    {
        /// <summary>
        /// Neither event is ever raised here, not even by Save or Close, whereas Word raises them
        /// before a document is closed or saved.
        /// </summary>
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        public event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;

        public Documents Documents { get; } = new Documents();
        public int Left { get; set; }
        public bool Visible { get; set; }
        /// <summary>
        /// This is a fixed "0.0" here, where Word reports its own version number.
        /// </summary>
        public string Version { get; } = "0.0";

        /// <summary>No speller is here, so every word passes.</summary>
        public bool CheckSpelling(string Word)
        {
            return true;
        }

        /// <summary>
        /// This always returns an empty list here, where Word returns its suggestions for the word.
        /// </summary>
        public SpellingSuggestions GetSpellingSuggestions(string Word)
        {
            return new SpellingSuggestions();
        }

        public void Quit(object SaveChanges = null)
        {
        }
    }

    public class Documents : IEnumerable
    {
        private readonly List<Document> m_Items = new List<Document>();

        public int Count => m_Items.Count;

        public Document Add()
        {
            var doc = new Document();
            m_Items.Add(doc);
            return doc;
        }

        /// <summary>
        /// Every argument is ignored here, so no template is applied and Visible has no effect,
        /// unlike Word.
        /// </summary>
        public Document Add(ref object Template, ref object NewTemplate, ref object DocumentType, object Visible)
        {
            return Add();
        }

        public IEnumerator GetEnumerator() => m_Items.GetEnumerator();
    }

    public interface _Document
    {
        void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null);
    }

    public class Document : _Document
    {
        public bool Saved { get; set; } = true;
        public string FullName { get; set; } = "";
        public DocumentTheme DocumentTheme { get; } = new DocumentTheme();

        public void Save() { Saved = true; }
        public void Activate() { }
        /// <summary>
        /// Close leaves the document in Documents, so Count does not drop as it does in Word.
        /// </summary>
        public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null) { }

        public void SaveAs(object FileName = null, object FileFormat = null, object LockComments = null,
            object Password = null, object AddToRecentFiles = null, object ReadOnlyRecommended = null)
        {
            FullName = FileName as string ?? FullName;
            Saved = true;
        }

        public void SaveAs2(object FileName = null, object FileFormat = null, object LockComments = null,
            object Password = null, object AddToRecentFiles = null, object ReadOnlyRecommended = null,
            object CompatibilityMode = null)
        {
            SaveAs(FileName, FileFormat, LockComments, Password, AddToRecentFiles);
        }
    }

    public class DocumentTheme
    {
        public ThemeColorScheme ThemeColorScheme { get; } = new ThemeColorScheme();
    }

    public class ThemeColorScheme
    {
        /// <summary>No theme is loaded: each scheme colour reads as black.</summary>
        public ThemeColor Colors(MsoThemeColorSchemeIndex Index)
        {
            return new ThemeColor();
        }
    }

    public class ThemeColor
    {
        public int RGB { get; set; }
    }

    public class SpellingSuggestions : IEnumerable
    {
        private readonly List<SpellingSuggestion> m_Items = new List<SpellingSuggestion>();
        public int Count => m_Items.Count;
        public IEnumerator GetEnumerator() => m_Items.GetEnumerator();
    }

    public class SpellingSuggestion
    {
        public string Name { get; set; }
    }
}
