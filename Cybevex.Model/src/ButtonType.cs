/*
 * Five button behaviours valued 0 to 4; an unset ButtonType defaults to Toggle.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ButtonType
    {
        Toggle = 0,
        OpenUrl = 1,
        GoToPage = 2,
        GoToProject = 3,
        Refresh = 4
    };
}
