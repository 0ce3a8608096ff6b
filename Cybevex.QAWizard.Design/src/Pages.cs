using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Class used to create a list of pages
    /// </summary>
    [Serializable()]
    public class Pages : List<Page>
    {
        /// <summary>
        /// This is an ordered list of pages with no behaviour of its own.
        /// </summary>
        public Pages()
        {
        }
    }
}
