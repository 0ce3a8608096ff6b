/*
 * Layout directions in which Column2, Column3 and Column4 have values equal to their column
 * counts.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum DisplayDirection
    {
        Vertical = 0,
        Horizontal = 1,
        Column2 = 2,
        Column3 = 3,
        Column4 = 4
    }
}
