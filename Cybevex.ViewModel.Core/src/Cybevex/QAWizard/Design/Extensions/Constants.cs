using System;

namespace Cybevex.QAWizard.Design.Extensions
{
    /// <summary>
    /// Text constants the view models build messages with.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// Line break between the parts of a message (turned into &lt;br&gt; for HTML).
        /// </summary>
        public static readonly string NewLine = Environment.NewLine;
    }
}
