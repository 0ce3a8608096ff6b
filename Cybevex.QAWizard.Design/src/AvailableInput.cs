/*
 * Serializable routing element type that adds a DefaultValue string to its RoutingElementType
 * base.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class AvailableInput : RoutingElementType
    {
        public string DefaultValue { get; set; }
    }
}
