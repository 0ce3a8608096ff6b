namespace Cybevex.Designer
{
    /// <summary>
    /// Starting and ending the Office applications the designer drives. Each application is
    /// started hidden with this class's close and save handlers attached, and quit again when it
    /// is let go.
    /// </summary>
    public partial class DocumentInterface
    {
        private void CreateWord()
        {
            m_WordApp = new Microsoft.Office.Interop.Word.Application();
            m_WordApp.Visible = false;
            m_WordApp.DocumentBeforeClose += WordApp_DocumentBeforeClose;
            m_WordApp.DocumentBeforeSave += WordApp_DocumentBeforeSave;
        }

        private void CreatePowerPoint()
        {
            m_PowerPointApp = new Microsoft.Office.Interop.PowerPoint.Application();
            m_PowerPointApp.PresentationClose += PowerPointApp_PresentationClose;
            m_PowerPointApp.PresentationSave += PowerPointApp_PresentationSave;
        }

        private void CreateExcel()
        {
            m_ExcelApp = new Microsoft.Office.Interop.Excel.Application();
            m_ExcelApp.WorkbookBeforeClose += ExcelApp_WorkbookBeforeClose;
            m_ExcelApp.WorkbookBeforeSave += ExcelApp_WorkbookBeforeSave;
        }

        /// <summary>
        /// Quits Word. Any document of the user's own that is still open is left to Word's own save
        /// prompt.
        /// </summary>
        private void TerminateWordApp()
        {
            if (m_WordApp == null)
            {
                return;
            }

            m_WordApp.DocumentBeforeClose -= WordApp_DocumentBeforeClose;
            m_WordApp.DocumentBeforeSave -= WordApp_DocumentBeforeSave;
            var app = m_WordApp;
            m_WordApp = null;
            app.Quit();
            GcCollect();
        }

        /// <summary>
        /// Lets PowerPoint go. At shutdown it is quit only when no presentation of the user's own
        /// is still open; otherwise it is left running for them.
        /// </summary>
        private void TerminatePowerPointApp(bool shutdown)
        {
            if (m_PowerPointApp == null)
            {
                return;
            }

            m_PowerPointApp.PresentationClose -= PowerPointApp_PresentationClose;
            m_PowerPointApp.PresentationSave -= PowerPointApp_PresentationSave;
            var app = m_PowerPointApp;
            m_PowerPointApp = null;
            if (!shutdown || app.Presentations.Count == 0)
            {
                app.Quit();
            }
            GcCollect();
        }

        /// <summary>
        /// Lets Excel go, in the same way as PowerPoint.
        /// </summary>
        private void TerminateExcelApp(bool shutdown)
        {
            if (m_ExcelApp == null)
            {
                return;
            }

            m_ExcelApp.WorkbookBeforeClose -= ExcelApp_WorkbookBeforeClose;
            m_ExcelApp.WorkbookBeforeSave -= ExcelApp_WorkbookBeforeSave;
            var app = m_ExcelApp;
            m_ExcelApp = null;
            if (!shutdown || app.Workbooks.Count == 0)
            {
                app.Quit();
            }
            GcCollect();
        }
    }
}
