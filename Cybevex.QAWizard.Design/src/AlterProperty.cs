/*
 * Serializable pairing of a GUID identifier with a string value.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class AlterProperty
    {
        public Guid Id { get; set; }

        public string Value { get; set; }
    }
}
