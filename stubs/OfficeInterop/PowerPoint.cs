// Stand-in for Microsoft.Office.Interop.PowerPoint. No PowerPoint application exists here: the
// objects hold their state, collections start empty, and calls that would drive it do nothing.
using System.Collections;
using System.Collections.Generic;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpSaveAsFileType
    {
        ppSaveAsPresentation = 1,
        ppSaveAsOpenXMLPresentation = 24
    }

    public delegate void EApplication_PresentationCloseEventHandler(Presentation Pres);
    public delegate void EApplication_PresentationSaveEventHandler(Presentation Pres);

    public class Application
    {
        /// <summary>
        /// Neither event is ever raised here, not even by Save or Close, whereas PowerPoint raises
        /// them as a presentation is closed or saved.
        /// </summary>
        public event EApplication_PresentationCloseEventHandler PresentationClose;
        public event EApplication_PresentationSaveEventHandler PresentationSave;

        public Presentations Presentations { get; } = new Presentations();
        public int Left { get; set; }

        public void Quit()
        {
        }
    }

    public class Presentations : IEnumerable
    {
        private readonly List<Presentation> m_Items = new List<Presentation>();

        public int Count => m_Items.Count;

        public Presentation Add(MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var pres = new Presentation();
            m_Items.Add(pres);
            return pres;
        }

        public IEnumerator GetEnumerator() => m_Items.GetEnumerator();
    }

    public interface _Presentation
    {
        void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, MsoTriState EmbedTrueTypeFonts = MsoTriState.msoFalse);
        void Close();
    }

    public class Presentation : _Presentation
    {
        public MsoTriState Saved { get; set; } = MsoTriState.msoTrue;
        public string FullName { get; set; } = "";

        public void Save() { Saved = MsoTriState.msoTrue; }
        /// <summary>
        /// Close leaves the presentation in Presentations, so Count does not drop as it does in
        /// PowerPoint.
        /// </summary>
        public void Close() { }

        public void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, MsoTriState EmbedTrueTypeFonts = MsoTriState.msoFalse)
        {
            FullName = FileName;
            Saved = MsoTriState.msoTrue;
        }
    }
}
