/*
 * Names seven chart kinds with explicit, non-sequential numbers, so reordering members leaves
 * their stored values unchanged.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    /// <summary>
    /// Report chart types
    /// </summary>
    public enum ChartType
    {
        Bar = 7,
        Column = 10,
        Line = 3,
        Pie = 17,
        Point = 0,
        StackedColumn = 11,
        StackedBar = 8
    }
}
