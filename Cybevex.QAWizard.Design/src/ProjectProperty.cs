/*
 * Serializable record of a GUID identifier, a name and an initial value.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ProjectProperty
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string InitialValue { get; set; }
    }
}
