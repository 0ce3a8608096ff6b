/*
 * Sort direction with Asc as 0, so an unset direction reads as ascending.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum SortFieldDirection
    {
        Asc = 0,
        Desc = 1
    }
}
