/*
 * Name and reference pair, both starting empty, with a Clone that returns a new object holding the
 * same two strings.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ProtectedField
    {
        public string Name { get; set; } = "";

        public string Reference { get; set; } = "";

        public ProtectedField Clone()
        {
            ProtectedField result = new ProtectedField();
            result.Reference = this.Reference;
            result.Name = this.Name;
            return result;
        }
    }
}
