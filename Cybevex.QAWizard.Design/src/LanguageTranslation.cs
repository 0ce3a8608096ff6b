/*
 * Public-field record that maps string keys to translations for one language, tied to a control
 * and its parent.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class LanguageTranslation
    {
        public string Lang;
        public Guid ControlGuid = new Guid("00000000-0000-0000-0000-000000000000");
        public Guid ParentGuid = new Guid("00000000-0000-0000-0000-000000000000");
        /// <summary>
        /// Each instance gets its own dictionary.
        /// </summary>
        public Dictionary<string, string> Translations = new Dictionary<string, string>();
        public string Description;
    }
}
