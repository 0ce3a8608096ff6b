/*
 * Keys categories by CategoryId as text and adds a lookup by name.
 */
using System;
using System.Linq;
using System.Xml.Serialization;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class CategoryCollection : KeyedCollection<string, Category>
    {
        protected override string GetKeyForItem(Category item)
        {
            return item.CategoryId.ToString();
        }

        /// <summary>
        /// Uses an exact, case-sensitive comparison in insertion order; returns the first match, or
        /// null when none matches.
        /// </summary>
        public Category FindCategoryByName(string name)
        {
            return Items.FirstOrDefault(c => c.Name == name);
        }
    }
}
