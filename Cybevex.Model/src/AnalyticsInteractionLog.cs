using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One interaction (focus, save, submit, download...) captured on a form page.
    /// </summary>
    [Serializable]
    public class AnalyticsInteractionLog
    {
        public Guid LogGuid { get; set; }
        public string ControlID { get; set; }
        public string EventType { get; set; }
        public DateTime FocusTimeUtc { get; set; }
        public DateTime BlurTimeUtc { get; set; }
        public string PageTitle { get; set; }
    }
}
