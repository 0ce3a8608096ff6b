/*
 * Reasons a project import can fail, numbered implicitly, so None is 0 and the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ImportFailure
    {
        None,
        ProjectAlreadyExists,
        InvalidFile,
        ProjectLockedByAnotherUser,
        InvalidVersion,
        TooManyDataSourcesForBasicLicence
    }
}
