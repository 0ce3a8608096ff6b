using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A document an action is limited to: a template document, content item or repeater,
    /// and the format it is wanted in.
    /// </summary>
    [Serializable]
    public class ActionDocument
    {
        public Guid DocumentGuid { get; set; }
        public ActionDocumentType Type { get; set; }
        public OutputType Format { get; set; }

        public ActionDocument Clone()
        {
            return (ActionDocument)MemberwiseClone();
        }
    }
}
