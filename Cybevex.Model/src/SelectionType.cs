/*
 * Selection modes where Single, not None, is 0 and therefore the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum SelectionType
    {
        Single = 0,
        Multiple = 1,
        None = 2
    }
}
