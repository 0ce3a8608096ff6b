/*
 * Holds a list of untyped locations that is created on first read of Locations, so the property
 * never returns null.
 */
using System.Collections.Generic;

namespace Cybevex.Generation
{
    internal class HintLocation
    {
        private List<object> m_Locations;

        public List<object> Locations
        {
            get
            {
                if (m_Locations == null)
                {
                    m_Locations = new List<object>();
                }

                return m_Locations;
            }
        }
    }
}
