using System;

namespace Cybevex.Extension
{
    /// <summary>
    /// Thrown when a form uses a custom question whose extension is not loaded (NoLicense false)
    /// or not licensed for the business unit (NoLicense true).
    /// </summary>
    public class CustomQuestionLaunchException : Exception
    {
        public bool NoLicense { get; set; }

        public CustomQuestionLaunchException(bool noLicense)
        {
            NoLicense = noLicense;
        }
    }
}
