/*
 * A scheduled job definition: owner, enabled flag, creation, modification and run dates in UTC,
 * definition XML, watch folder, data source and days before deletion.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class JobDefinition
    {
        public JobDefinition()
        {
            // Name and WatchFolder start empty, not null; DataContractSerializer skips this
            // constructor, so values absent from the data deserialize as null.
            Name = "";
            WatchFolder = "";
        }

        [DataMember]
        public Guid JobDefinitionId { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public DateTime NextRunDateUtc { get; set; }

        [DataMember]
        public bool IsEnabled { get; set; }

        [DataMember]
        public Guid OwnerGuid { get; set; }

        [DataMember]
        public DateTime DateCreatedUtc { get; set; }

        [DataMember]
        public DateTime DateModifiedUtc { get; set; }

        [DataMember]
        public string DefinitionXml { get; set; }

        [DataMember]
        public string WatchFolder { get; set; }

        [DataMember]
        public Guid DataSourceGuid { get; set; }

        [DataMember]
        public int DeleteAfterDays { get; set; }

        [DataMember]
        public DateTime LastRunDateUtc { get; set; }
    }
}
