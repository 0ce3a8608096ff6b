using System;

namespace Cybevex.Model
{
    /// <summary>
    /// An event to be written to the audit log by the caller's audit callback.
    /// </summary>
    [Serializable]
    public class AuditLog
    {
        public string Message { get; set; }
        public string ExtraDetails { get; set; }
    }
}
