using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A template document opened for editing by a user.
    /// </summary>
    [Serializable]
    public class TemplateEdit
    {
        public Guid Id { get; set; }
        public Guid UserGuid { get; set; }
        public DateTime DateModified { get; set; }
        public DateTime DateCreated { get; set; }
        public TemplateFormatType TemplateFormatType { get; set; }
    }
}
