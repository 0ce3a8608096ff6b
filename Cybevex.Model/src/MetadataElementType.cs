/*
 * Data types for metadata elements, with TypeNone as the explicit zero default and five typed
 * members after it.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum MetadataElementType
    {
        TypeNone = 0,
        TypeNumber = 1,
        TypeBoolean = 2,
        TypeDate = 3,
        TypeString = 4,
        TypeFloat = 5
    }
}
