/*
 * Id and name pair whose ToString returns Name, which may be null.
 */
using System;
    
namespace Cybevex.Model
{
    [Serializable]
    public class SearchResults
    {
        public Guid Id { get; set; }
        public string Name { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }
}
