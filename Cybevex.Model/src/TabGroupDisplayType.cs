/*
 * Tab group layouts, with Classic as 0, and so the default, and Accordion as 1.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum TabGroupDisplayType
    {
        Classic = 0,
        Accordion = 1
    }
}
