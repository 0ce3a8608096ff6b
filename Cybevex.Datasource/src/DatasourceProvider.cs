/*
 * Defines the synchronous contract that a legacy data source provider implements. Concrete
 * providers must fetch schemas, key fields, tables or readers for a query against an object type
 * chosen by Guid, list objects, test connections and describe their object types. Update support,
 * licensing module, child table fields and filter comparisons are optional, with virtual defaults
 * here. LegacyDatasource<T> creates one provider, configures it, and forwards each connector call
 * to these members. A static helper writes audit events to the SQL database named by the
 * DefaultConnection string.
 */
using System;
using System.Collections.Generic;
using System.Configuration.Provider;
using System.Data;
using Cybevex.Model;
using Provider.TalrarixProviderBase;
using Cybevex.QAWizard;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.Datasource
{
    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public abstract class DatasourceProvider : TalrarixProviderBase
    {
        /// <summary>
        /// Describes one kind of queryable object a provider exposes; LegacyDatasource copies every
        /// field into the connector's own ObjectType.
        /// </summary>
        public class ObjectType
        {
            public Guid Id { get; set; }
            public string Name { get; set; }
            public bool Multiline { get; set; }
            public bool CanCache { get; set; }

            /// <summary>
            /// This overload leaves CanCache false, so an object type is cacheable only when built
            /// with the four-argument constructor.
            /// </summary>
            public ObjectType (Guid Id, string Name, bool Multiline)
            {
                this.Id = Id;
                this.Name = Name;
                this.Multiline = Multiline;
                this.CanCache = false;
            }

            public ObjectType(Guid Id, string Name, bool Multiline, bool CanCache)
            {
                this.Id = Id;
                this.Name = Name;
                this.Multiline = Multiline;
                this.CanCache = CanCache;
            }
        }

        /// <summary>
        /// Every data method below takes the raw connection string, the provider-specific query
        /// text, the object type Guid, an optional filter and credentials, where
        /// windowsAuthentication is true when the caller uses Windows authentication instead of
        /// username and password.
        /// </summary>
        public abstract DataTable GetSchema(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication);
        public abstract DataTable GetAvailableKeyFields(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication);
        public abstract DataTable GetData(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication);
        public abstract IDataReader GetDataReader(string connectionString, string query, Guid objectType, DataFilter criteria, string username, string password, bool windowsAuthentication);

        /// <summary>
        /// Both capability flags default to false, so a provider that overrides neither advertises
        /// no write support.
        /// </summary>
        public virtual bool CanUpdate 
        { 
            get 
            {
                return false; 
            } 
        }

        public virtual bool CanInsert 
        { 
            get 
            {
                return false; 
            } 
        }

        /// <summary>
        /// The base version ignores every argument, writes nothing and returns true.
        /// </summary>
        public virtual bool Update(string connectionString, string query, Guid objectType, DataFilter criteria, DataTable data, string username, string password, bool windowsAuthentication)
        {
            return true;
        }

        public abstract DatasourceProvider.ObjectType[] ObjectTypes();

        public abstract string[] ObjectList(string connectionString, System.Guid objectType, string username, string password, bool windowsAuthentication, string prefixText);

        public abstract bool TestConnection(string connectionString, string userName, string password, bool windowsAuthentication);

        /// <summary>
        /// A null or empty result means the provider needs no licence module, and
        /// LegacyDatasource.IsLicensed then reports it as licensed for every business unit.
        /// </summary>
        public virtual string ModuleId()
        {
            return null;
        }

        public virtual bool HasChildTableFields()
        {
            return false;
        }

        /// <summary>
        /// Both virtual comparison lists default to the full set regardless of objectType, so an
        /// override is needed to restrict filters for a particular object type.
        /// </summary>
        public virtual List<ComparisonType> SuppportedFilterComparisions(Guid objectType)
        {
            return GetAllComparisionTypes();
        }

        public virtual List<ComparisonType> SupportedHierarchicalFilterComparisons(Guid objectType)
        {
            return GetAllComparisionTypes();
        }

        /// <summary>
        /// Builds a fresh list of all twelve comparison types on each call, so a caller may modify
        /// the returned list without affecting later results.
        /// </summary>
        private List<ComparisonType> GetAllComparisionTypes()
        {
            List<ComparisonType> result = new List<ComparisonType>();

            result.Add(ComparisonType.Equals);
            result.Add(ComparisonType.GreaterThan);
            result.Add(ComparisonType.GreaterThanOrEquals);
            result.Add(ComparisonType.ContainedIn);
            result.Add(ComparisonType.NotContainedIn);
            result.Add(ComparisonType.LessThan);
            result.Add(ComparisonType.LessThanOrEquals);
            result.Add(ComparisonType.BeginsWith);
            result.Add(ComparisonType.EndsWith);
            result.Add(ComparisonType.NotEqualTo);
            result.Add(ComparisonType.Contains);
            result.Add(ComparisonType.NotContain);

            return result;
        }

        /// <summary>
        /// Opens a new connection for each event and closes it through using; any connection or
        /// procedure error propagates to the caller.
        /// </summary>
        public static void LogEvent(string message, int levelID)
        {
            string connString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
            using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(connString))
            {
                System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand("spAudit_UpdateSiteEvent", conn);
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                // The timestamp is taken in UTC at the moment of the call, not from the message.
                cmd.Parameters.AddWithValue("@DateTime", DateTime.UtcNow);
                cmd.Parameters.AddWithValue("@Message", message);
                cmd.Parameters.AddWithValue("@LevelID", levelID);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }
    }
}
