/*
 * Project kinds with explicit codes; 3 is skipped, so no member has it, and None is the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ProjectType
    {
        None = 0,
        Content = 1,
        Layout = 2,
        FragmentPage = 4,
        FragmentPortion = 5,
        Dashboard = 6
    }
}
