/*
 * Placeholder kinds numbered implicitly, with Bookmark as 0, which is also the default value.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum PlaceholderType
    {
        Bookmark,
        Mustache,
        Slide,
        Xml,
        XmlRepeat,
        NamedRange,
        Worksheet,
        Broken,
        PdfField,
        Json
    }
}
