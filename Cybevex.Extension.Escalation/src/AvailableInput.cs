using System;

namespace Cybevex.Extension.Escalation
{
    /// <summary>
    /// An input that an escalation offers for configuration.
    /// </summary>
    public class AvailableInput
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public bool Required { get; set; }

        public bool AllowTranslation { get; set; }

        /// <summary>
        /// How many times the input may be given; defaults to one.
        /// </summary>
        public int InstanceLimit { get; set; } = 1;
    }
}
