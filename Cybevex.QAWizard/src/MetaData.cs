/*
 * Stores named values as serializable ID and value pairs, and gathers them in a collection that
 * uses each item's ID as its key.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
	[Serializable()]
	public class MetaData
	{
        public string ID { get; set; }
		public object Value { get; set; }

		public MetaData()
		{
			ID = "";
			Value = null;
		}

		public MetaData(string name, object value)
		{
			ID = name;
			Value = value;
		}
	}

	[Serializable()]
	public class MetaDatas : CybevexCollectionBase<string, MetaData>
	{		
        /// <summary>
        /// The key is the ID string, so two items with the same ID get the same key.
        /// </summary>
        protected override string GetKeyForItem(MetaData item)
        {
            return item.ID.ToString();
        }
	}
}
