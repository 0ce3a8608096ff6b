using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    /// <summary>
    /// Sign-offs in answer order; Spacing is the number of blank lines put between them.
    /// </summary>
    [Serializable]
    public class SignOffCollection : Collection<SignOff>
    {
        public int Spacing { get; set; }
    }
}
