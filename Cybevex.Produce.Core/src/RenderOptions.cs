/*
 * Settings flags for rendering a wizard page, all false by default except ScrollToTop; each caller
 * sets only the flags it needs.
 */
namespace Cybevex.Produce
{
    public class RenderOptions
    {
        public bool IsPageNav { get; set; }
        public bool ShowSavedMessage { get; set; }
        public bool ShowTaskCompletedMessage { get; set; }
        public bool LogRenderPage { get; set; }
        public bool ShowTempUserSaveMessage { get; set; }
        public bool HasReassigned { get; set; }
        public bool HasSaved { get; set; }
        public bool ScrollToTop { get; set; } = true;
    }
}
