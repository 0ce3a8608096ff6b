/*
 * Sort field name and direction; Clone copies both through MemberwiseClone, a shallow copy.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class SortField { public string Name { get; set; }
        public SortFieldDirection Direction { get; set; }

        public SortField Clone()
        {
            return (SortField)MemberwiseClone();
        }
    }
}
