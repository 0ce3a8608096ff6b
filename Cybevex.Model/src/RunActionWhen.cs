/*
 * Conditions for running an action; Always is 0, so an unset value reads as Always.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum RunActionWhen
    {
        Always = 0,
        Never = 1,
        OnDocGenFail = 2,
        OnDocGenSuccess = 3
    }
}
