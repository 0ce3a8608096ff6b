/*
 * Serializable holder for one response metadata field's Guid.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ResponseMetadataField
    {
        public ResponseMetadataField()
        {
        }

        public Guid ResponseMetadataFieldGuid { get; set; }
    }
}
