using System;
using System.Collections.Generic;
#if PORTABLE
using System.Xml.Serialization;
#endif

namespace Cybevex.Model
{
	/// <summary>
	/// Represents a data link data filter.
	/// </summary>
	[Serializable()]
	public class DataFilter
	{
        public DataFilter()
        {
            DataFilterType = ClauseType.Comparison;
        }

		public ClauseType DataFilterType { get; set; }
		public ComparisonType CompareType { get; set; }
		public string FieldName { get; set; }
		public string FieldValue { get; set; }

        private List<DataFilter> m_SubFilters;
		public List<DataFilter> SubFilters 
		{ 
			get 
			{
                if (m_SubFilters == null) m_SubFilters = new List<DataFilter>();
				return m_SubFilters;
			}
            set
            {
                m_SubFilters = value;
            }
		}

        public DataFilter FindByFieldName(string fieldName)
        {
            if (FieldName == fieldName)
            {
                return this;
            }

            switch (DataFilterType)
            {
                case ClauseType.AllOf:
                case ClauseType.AnyOf:
                    foreach (DataFilter filter in SubFilters)
                    {
                        DataFilter match = filter.FindByFieldName(fieldName);

                        if (match != null)
                        {
                            return match;
                        }
                    }
                break;
            }

            return null;
        }

		/// <summary>
		/// Adds a data filter as a required filter. If this clause type is not AllOf then
		/// a new sub clause is inserted to store the current clause and the supplied data filter.
		/// </summary>
        /// <param name="newDataFilter">Filter to add</param>
		/// <returns>The newly added filter</returns>
		public DataFilter AddRequired(DataFilter newDataFilter)
		{
			switch (DataFilterType)
			{
				default:
				{
					DataFilter clone = this.Clone();

					//Clear current values
					this.SubFilters = new List<DataFilter>();
					SubFilters.Add(clone);
					SubFilters.Add(newDataFilter);
					this.DataFilterType = ClauseType.AllOf;
					this.FieldName = null;
					this.FieldValue = null;
					return this;
				}
				case ClauseType.AllOf:
				{
					SubFilters.Add(newDataFilter);
					return newDataFilter;
				}
			}
		}

		/// <summary>
		/// Adds a data filter. If this clause type is Comparison then
		/// a new sub clause is inserted to store the current clause and the supplied data filter.
		/// </summary>
        /// <param name="newDataFilter">Filter to add</param>
		/// <returns>The filter that represents the sub clause</returns>
		public DataFilter Add(DataFilter newDataFilter)
		{
			switch (DataFilterType)
			{
				case ClauseType.Comparison:
				{
					DataFilter clone = this.Clone();

					//Clear current values
					this.SubFilters = new List<DataFilter>();
					SubFilters.Add(clone);
					SubFilters.Add(newDataFilter);
					this.DataFilterType = ClauseType.AllOf;
					this.FieldName = null;
					this.FieldValue = null;
					return this;
				}
				default:
				{
					SubFilters.Add(newDataFilter);
					return newDataFilter;
				}
			}

		}

        public DataFilter Clone()
        {
            DataFilter dataFilter = new DataFilter();
            dataFilter.FieldName = this.FieldName;
            dataFilter.FieldValue = this.FieldValue;
            dataFilter.DataFilterType = this.DataFilterType;
            dataFilter.CompareType = this.CompareType;

            foreach (DataFilter filter in SubFilters)
            {
                dataFilter.SubFilters.Add(filter.Clone());
            }

            return dataFilter;
        }
	}
}
