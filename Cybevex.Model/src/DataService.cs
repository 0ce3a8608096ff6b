/*
 * Describes one data service connection: identity, business unit, connection string, provider,
 * credentials, and schema, default-data and export flags.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class DataService
    {
        public DataService()
        {
            // Username and Password start as empty strings, not null; DataContractSerializer does
            // not run this constructor when it deserializes.
            CredentialMethod = CredentialMethodType.None;
            Username = "";
            Password = "";
        }

        public const int NameMaxLength = 100;

        /// <summary>
        /// Only DataServiceGuid, Name and ProviderName are data members, so data-contract
        /// serialization leaves out the connection string and credentials.
        /// </summary>
        [DataMember]
        public Guid DataServiceGuid { get; set; }
        [DataMember]
        public string Name { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string ConnectionString { get; set; }
        public CredentialMethodType CredentialMethod { get; set; }
        public Boolean AllowConnectionExport { get; set; }
        [DataMember]
        public string ProviderName { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public Boolean HasSchema { get; set; }
        public Boolean HasDefaultData { get; set; }
        public Boolean ExportDefaultData { get; set; }
        public DateTime UpdatedUTC { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }
}
