/*
 * Content kinds valued 0 to 6, plus AllUnapproved at -2, a negative value outside that range.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ContentType
    {
        None = 0,
        Image = 1,
        UnformattedText = 2,
        DocumentFragment = 3,
        Attachment = 4,
        Audio = 5,
        TableOfContents = 6,
        AllUnapproved = -2
    }
}
