/*
 * Flags in which each specific orientation includes its base bit: PortraitUp is 4+1=5 and
 * LandscapeLeft is 16+2=18, so HasFlag(Portrait) is true for PortraitUp.
 */
using System;

namespace Cybevex.Model
{
    [Flags]
    public enum DeviceOrientation
    {
        None = 0,
        Portrait = 1,
        Landscape = 2,
        PortraitUp = 4 + Portrait,
        PortraitDown = 8 + Portrait,
        LandscapeLeft = 16 + Landscape,
        LandscapeRight = 32 + Landscape
    }
}
