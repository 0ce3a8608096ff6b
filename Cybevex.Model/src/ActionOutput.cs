using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One named output of an action run; Value holds whatever the action produced.
    /// </summary>
    [Serializable]
    public class ActionOutput
    {
        public Guid ID { get; set; }
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
