using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A configured style: its name and the web class it applies.
    /// </summary>
    [Serializable]
    public class CssStyle
    {
        public string CssName { get; set; }
        public string WebClass { get; set; }
    }
}
