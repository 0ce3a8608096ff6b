using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Value 1 is unused. None is 0 and is the default.
    /// </summary>
    [Serializable]
    public enum CredentialMethodType
    {
        None = 0,
        Provided = 2, //Provided username and password
        Windows = 3, //Windows Integrated Auth
        AccessToken = 4
    }
}
