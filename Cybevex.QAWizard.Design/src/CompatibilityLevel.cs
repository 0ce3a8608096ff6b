/*
 * Two compatibility levels; each value equals the number in its name.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public enum CompatibilityLevel
    {
        Version2001 = 2001,
        Version2014 = 2014
    }
}
