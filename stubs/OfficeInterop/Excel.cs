// Stand-in for Microsoft.Office.Interop.Excel. No Excel application exists here: the objects hold
// their state, collections start empty, and calls that would drive it do nothing.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat
    {
        xlOpenXMLWorkbook = 51
    }

    public enum XlSaveAsAccessMode
    {
        xlNoChange = 1
    }

    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_WorkbookBeforeSaveEventHandler(Workbook Wb, bool SaveAsUI, ref bool Cancel);

    public class Application
    {
        /// <summary>
        /// Neither event is ever raised here, not even by Save or Close, whereas Excel raises them
        /// before a workbook is closed or saved.
        /// </summary>
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WorkbookBeforeSaveEventHandler WorkbookBeforeSave;

        public Workbooks Workbooks { get; } = new Workbooks();
        public int Left { get; set; }
        public bool DisplayAlerts { get; set; } = true;

        public void Quit()
        {
        }
    }

    public class Workbooks : IEnumerable
    {
        private readonly List<Workbook> m_Items = new List<Workbook>();

        public int Count => m_Items.Count;

        public Workbook Add(object Template = null)
        {
            var wb = new Workbook();
            m_Items.Add(wb);
            return wb;
        }

        public IEnumerator GetEnumerator() => m_Items.GetEnumerator();
    }

    public interface _Workbook
    {
        void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword,
            object ReadOnlyRecommended, object CreateBackup, XlSaveAsAccessMode AccessMode,
            object ConflictResolution, object AddToMru, object TextCodepage, object TextVisualLayout,
            object Local);
        void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null);
    }

    public class Workbook : _Workbook
    {
        public bool Saved { get; set; } = true;
        public string FullName { get; set; } = "";

        public void Save() { Saved = true; }
        public void SaveCopyAs(object Filename) { }
        /// <summary>
        /// Close leaves the workbook in Workbooks, so Count does not drop as it does in Excel.
        /// </summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null) { }

        public void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword,
            object ReadOnlyRecommended, object CreateBackup, XlSaveAsAccessMode AccessMode,
            object ConflictResolution, object AddToMru, object TextCodepage, object TextVisualLayout,
            object Local)
        {
            FullName = Filename as string ?? FullName;
            Saved = true;
        }
    }
}
