/*
 * Names a category by integer id; IgnoreDataMember leaves BusinessUnitGuid out of data contract
 * output.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
	[Serializable()]
    [DataContract]
	public class Category
	{
        [IgnoreDataMember]
        public Guid BusinessUnitGuid { get; set; }

        [DataMember]
        public int CategoryId { get; set; }

        [DataMember]
        public string Name { get; set; }
	}
}
