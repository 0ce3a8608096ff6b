/*
 * Four action document kinds with fixed serializable values, from Document 0 to Action 3.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ActionDocumentType
    {
        Document = 0,
        ContentItem = 1,
        Question = 2,
        Action = 3
    }
}
