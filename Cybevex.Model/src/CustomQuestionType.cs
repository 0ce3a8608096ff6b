using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A registered custom question type with its icons and the licence module it needs, if any.
    /// </summary>
    [Serializable]
    public class CustomQuestionType
    {
        public Guid CustomQuestionTypeId { get; set; }
        public string Description { get; set; }
        public byte[] Icon16 { get; set; }
        public byte[] Icon48 { get; set; }
        public string ModuleId { get; set; }
    }
}
