namespace Cybevex.Library
{
    using Cybevex.Common;
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Configuration;
    using System.Configuration.Provider;
    using System.IO;
    using System.Threading.Tasks;

    /// <summary>
    /// The numbers are stored values: Yes is 2 and NoExpired is 1, so the order of the members does
    /// not follow their numbers.
    /// </summary>
    public enum ApprovedState
    {
        Yes = 2,
        No = 0,
        NoExpired = 1,
    }

    public class LibraryService
    {
        #region Properties
        private static LibraryCollection m_Providers = null;

        /// <summary>
        /// Reading this property loads the providers on first use, so configuration errors show up
        /// at the first access.
        /// </summary>
        public static LibraryCollection Providers
        {
            get
            {
                LoadProviders();
                return m_Providers;
            }
        }
        #endregion

        #region Public Methods

        public static bool SupportsVersioning(string providerName)
        {
            LoadProviders();
            // Looking up an unknown provider name gives whatever the collection indexer returns
            // for a missing key; there is no check here.
            return m_Providers[providerName].SupportsVersioning;
        }
        
        public static bool IsLink(string providerName)
        {
            LoadProviders();
            return m_Providers[providerName].IsLink;
        }

        /// <summary>
        /// Gets the data for the item with the specified reference id.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="referenceId">The reference id.</param>
        /// <param name="publishedBy">The published by.</param>
        /// <returns></returns>
        public static byte[] GetData(string providerName, string uniqueId, string referenceId, System.DateTime publishedBy)
        {
            LoadProviders();
            // First try the lookup with the caller's date; a null result means nothing matched
            // that date.
            byte[] contentData = m_Providers[providerName].GetBinary(TalrarixConn(), uniqueId, referenceId, publishedBy);
            if (contentData == null)
            {
                // Try without publishedBy date - Since the content was not found the publishedBy date we specified may
                // not be valid
                contentData = m_Providers[providerName].GetBinary(TalrarixConn(), uniqueId, referenceId, System.DateTime.Today.AddDays(1));
            }
            return contentData;
        }
        
        /// <summary>
        /// Gets the data stream asynchronous.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="referenceId">The reference id.</param>
        /// <param name="publishedBy">The published by.</param>
        /// <returns></returns>
        public static async Task<Stream> GetDataStreamAsync(string providerName, string uniqueId, string referenceId, System.DateTime publishedBy)
        {
            LoadProviders();
            // Same two-step lookup as the byte-array overload: a null stream triggers a retry with
            // tomorrow's date.
            Stream contentData = await m_Providers[providerName].GetBinaryStreamAsync(TalrarixConn(), uniqueId, referenceId, publishedBy);
            if (contentData == null)
            {
                // Try without publishedBy date - Since the content was not found the publishedBy date we specified may
                // not be valid
                contentData = await m_Providers[providerName].GetBinaryStreamAsync(TalrarixConn(), uniqueId, referenceId, System.DateTime.Today.AddDays(1));
            }

            return contentData;
        }
        
        /// <summary>
        /// Gets the data.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="referenceId">The reference id.</param>
        /// <param name="version">The version.</param>
        /// <returns></returns>
        public static byte[] GetData(string providerName, string uniqueId, string referenceId, string version)
        {
            LoadProviders();
            // A version lookup passes DateTime.MaxValue, so the publish date does not filter out
            // the requested version.
            return m_Providers[providerName].GetBinary(TalrarixConn(), uniqueId, referenceId, version, System.DateTime.MaxValue);
        }
        
        /// <summary>
        /// Gets the data.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="dataGuid">The data unique identifier.</param>
        /// <returns></returns>
        public static byte[] GetData(string providerName, System.Guid dataGuid)
        {
            LoadProviders();
            return m_Providers[providerName].GetBinary(TalrarixConn(), dataGuid);
        }

        /// <summary>
        /// Updates the data.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="extension">The extension.</param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="versionComment">The version comment.</param>
        public static void UpdateData(string providerName, string uniqueId, byte[] itemData, string extension, System.Guid userGuid, string versionComment)
        {
            LoadProviders();
            // Providers that do not support versioning get the overload without user and comment,
            // so those values are dropped for them.
            if (m_Providers[providerName].SupportsVersioning == true)
            {
                m_Providers[providerName].UpdateBinary(TalrarixConn(), uniqueId, itemData, extension, userGuid, versionComment);
            }
            else
            {
                m_Providers[providerName].UpdateBinary(TalrarixConn(), uniqueId, itemData, extension);
            }
        }
        
        /// <summary>
        /// Gets the text.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="publishedBy">The published by.</param>
        /// <returns></returns>
        public static string GetText(string providerName, string uniqueId, System.DateTime publishedBy)
        {
            LoadProviders();
            string contentText = m_Providers[providerName].GetText(TalrarixConn(), uniqueId, publishedBy);
            if (contentText == null)
            {
                // Try without publishedBy date - Since the content was not found the publishedBy date we specified may
                // not be valid
                contentText = m_Providers[providerName].GetText(TalrarixConn(), uniqueId, System.DateTime.Today.AddDays(1));
            }
            return contentText;
        }
        
        /// <summary>
        /// Gets the text.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="version">The version.</param>
        /// <returns></returns>
        public static string GetText(string providerName, string uniqueId, string version)
        {
            LoadProviders();
            // DateTime.MaxValue keeps the publish date from filtering out the requested version.
            return m_Providers[providerName].GetText(TalrarixConn(), uniqueId, version, System.DateTime.MaxValue);
        }
        
        /// <summary>
        /// Updates the text.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="versionComment">The version comment.</param>
        public static void UpdateText(string providerName, string uniqueId, string itemData, System.Guid userGuid, string versionComment)
        {
            LoadProviders();
            // The user and version comment only reach providers that support versioning.
            if (m_Providers[providerName].SupportsVersioning == true)
            {
                m_Providers[providerName].UpdateText(TalrarixConn(), uniqueId, itemData, userGuid, versionComment);
            }
            else
            {
                m_Providers[providerName].UpdateText(TalrarixConn(), uniqueId, itemData);
            }
        }

        /// <summary>
        /// Together with IsSource, this decides which database TalrarixConn returns.
        /// </summary>
        public static bool IsSyncing
        {
            get;
            set;
        }

        /// <summary>
        /// Syncs the text.
        /// </summary>
        /// <param name="contentDataGuid">The content data unique identifier.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="contentDataVersion">The content data version.</param>
        /// <param name="modifiedDate">The modified date.</param>
        /// <param name="modifiedBy">The modified by.</param>
        public static void SyncText(System.Guid contentDataGuid, string itemData, string contentDataVersion, System.DateTime modifiedDate, System.Guid modifiedBy)
        {
            // Each sync call opens and disposes its own connection and writes straight to the
            // stored procedure, bypassing the providers.
            using (var conn = new System.Data.OleDb.OleDbConnection(TalrarixConn()))
            {
                conn.Open();
                var command = conn.CreateCommand();
                // OLE DB binds parameters by position, not by name, so the AddWithValue calls
                // below must stay in the order the procedure expects.
                command.CommandText = "spSync_LibraryText ?, ?, ?, ?, ?";
                command.Parameters.AddWithValue("@ContentData_Guid", contentDataGuid);
                command.Parameters.AddWithValue("@ContentData", itemData);
                command.Parameters.AddWithValue("@ContentDataVersion", contentDataVersion);
                command.Parameters.AddWithValue("@Modified_Date", modifiedDate);
                command.Parameters.AddWithValue("@Modified_By", modifiedBy);

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Syncs the version text.
        /// </summary>
        /// <param name="contentDataGuid">The content data unique identifier.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="contentDataVersion">The content data version.</param>
        /// <param name="modifiedDate">The modified date.</param>
        /// <param name="modifiedBy">The modified by.</param>
        /// <param name="approved">The approved state.</param>
        public static void SyncVersionText(System.Guid contentDataGuid, string itemData, string contentDataVersion, System.DateTime modifiedDate, System.Guid modifiedBy, int approved)
        {
            using (var conn = new System.Data.OleDb.OleDbConnection(TalrarixConn()))
            {
                conn.Open();
                var command = conn.CreateCommand();
                command.CommandText = "spSync_LibraryVersionText ?, ?, ?, ?, ?, ?";
                command.Parameters.AddWithValue("@ContentData_Guid", contentDataGuid);
                command.Parameters.AddWithValue("@ContentData", itemData);
                command.Parameters.AddWithValue("@ContentDataVersion", contentDataVersion);
                command.Parameters.AddWithValue("@Modified_Date", modifiedDate);
                command.Parameters.AddWithValue("@Modified_By", modifiedBy);
                // The approved value is passed as a raw int; ApprovedState maps 0, 1 and 2.
                command.Parameters.AddWithValue("@Approved", approved);

                command.ExecuteNonQuery();
            }
        }
        
        /// <summary>
        /// Syncs the binary.
        /// </summary>
        /// <param name="contentDataGuid">The content data unique identifier.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="fileType">Type of the file.</param>
        /// <param name="contentDataVersion">The content data version.</param>
        /// <param name="modifiedDate">The modified date.</param>
        /// <param name="modifiedBy">The modified by.</param>
        public static void SyncBinary(System.Guid contentDataGuid, byte[] itemData, string fileType, string contentDataVersion, System.DateTime modifiedDate, System.Guid modifiedBy)
        {
            using (var conn = new System.Data.OleDb.OleDbConnection(TalrarixConn()))
            {
                conn.Open();
                var command = conn.CreateCommand();
                command.CommandText = "spSync_LibraryBinary ?, ?, ?, ?, ?, ?";
                command.Parameters.AddWithValue("@ContentData_Guid", contentDataGuid);
                command.Parameters.AddWithValue("@ContentData", itemData);
                command.Parameters.AddWithValue("@FileType", fileType);
                command.Parameters.AddWithValue("@ContentDataVersion", contentDataVersion);
                command.Parameters.AddWithValue("@Modified_Date", modifiedDate);
                command.Parameters.AddWithValue("@Modified_By", modifiedBy);

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Syncs the version binary.
        /// </summary>
        /// <param name="contentDataGuid">The content data unique identifier.</param>
        /// <param name="itemData">The item data.</param>
        /// <param name="fileType">Type of the file.</param>
        /// <param name="contentDataVersion">The content data version.</param>
        /// <param name="modifiedDate">The modified date.</param>
        /// <param name="modifiedBy">The modified by.</param>
        /// <param name="approved">The approved state.</param>
        public static void SyncVersionBinary(System.Guid contentDataGuid, byte[] itemData, string fileType, string contentDataVersion, System.DateTime modifiedDate, System.Guid modifiedBy, int approved)
        {
            using (var conn = new System.Data.OleDb.OleDbConnection(LibraryService.TalrarixConn()))
            {
                conn.Open();
                var command = conn.CreateCommand();
                command.CommandText = "spSync_LibraryVersionBinary ?, ?, ?, ?, ?, ?, ?";
                command.Parameters.AddWithValue("@ContentData_Guid", contentDataGuid);
                command.Parameters.AddWithValue("@ContentData", itemData);
                command.Parameters.AddWithValue("@FileType", fileType);
                command.Parameters.AddWithValue("@ContentDataVersion", contentDataVersion);
                command.Parameters.AddWithValue("@Modified_Date", modifiedDate);
                command.Parameters.AddWithValue("@Modified_By", modifiedBy);
                command.Parameters.AddWithValue("@Approved", approved);

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Restores the version.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="contentItemGuid">The content item unique identifier.</param>
        /// <param name="versionNumber">The version number.</param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="restoreVersionComment">The restore version comment.</param>
        public static void RestoreVersion(string providerName, System.Guid contentItemGuid, int versionNumber, System.Guid userGuid, string restoreVersionComment)
        {
            LoadProviders();
            m_Providers[providerName].RestoreVersion(TalrarixConn(), contentItemGuid, versionNumber, userGuid, restoreVersionComment);
        }

        /// <summary>
        /// Gets the content versions.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="contentItemGuid">The content item unique identifier.</param>
        /// <returns></returns>
        public static List<ContentVersion> GetContentVersions(string providerName, System.Guid contentItemGuid)
        {
            LoadProviders();
            return m_Providers[providerName].GetContentVersions(TalrarixConn(), contentItemGuid);
        }

        /// <summary>
        /// Approves the version.
        /// </summary>
        /// <param name="providerName">Name of the provider.</param>
        /// <param name="connectionString">The connection string.</param>
        /// <param name="contentItemGuid">The content item unique identifier.</param>
        /// <param name="versionNumber">The version number.</param>
        /// <param name="userGuid">The user unique identifier.</param>
        /// <param name="expiryDate">The expiry date.</param>
        public static void ApproveVersion(string providerName, string connectionString, System.Guid contentItemGuid, int versionNumber, System.Guid userGuid, System.DateTime expiryDate)
        {
            LoadProviders();
            // This call uses the connection string from the caller, not TalrarixConn, so the sync
            // flags have no effect on approvals.
            m_Providers[providerName].ApproveVersion(connectionString, contentItemGuid, versionNumber, userGuid, expiryDate);
        }
        #endregion

        private static object m_Lock = new object();
        #region Private Methods

        private static void LoadProviders()
        {
            if (m_Providers == null)
            {
                // Double-checked locking: the outer null test skips the lock once providers are
                // loaded, and the inner test stops a second thread that waited on the lock from
                // building the collection again.
                lock (m_Lock)
                {
                    if (m_Providers == null)
                    {
                        // Only a null section is tolerated; a section with entries adds providers
                        // after the default, so a configured provider also named "Cybevex" would
                        // collide with it in the collection.
                        LibrarySection section = (LibrarySection)ConfigurationManager.GetSection("library");

                        var providerCollection = new LibraryCollection();

                        ProviderSettings defaultSettings = new ProviderSettings();
                        defaultSettings.Name = "Cybevex";
                        defaultSettings.Type = "Cybevex.Library.CybevexLibraryProvider, Cybevex.Library";
                        
                        // The default provider is added first and always, whether or not a
                        // "library" section exists, so callers can rely on "Cybevex" being
                        // present.
                        providerCollection.Add(InstantiateProvider(defaultSettings));

                        if (section != null)
                        {
                            InstantiateProviders(section.Providers, providerCollection);
                        }

                        // The field is assigned only after every provider has been created and
                        // initialized, so a reader that sees a non-null value never gets a
                        // half-filled collection.
                        m_Providers = providerCollection;
                    }
                }
            }
        }

        private static ProviderBase InstantiateProvider(ProviderSettings providerSettings)
        {
            ProviderBase provider = null;
            try
            {
                // The type lookup throws on failure and ignores case, so a misspelled type fails
                // at load time instead of yielding a null provider.
                Type providerType = System.Type.GetType(providerSettings.Type, true, true);
                provider = (ProviderBase)System.Activator.CreateInstance(providerType);

                NameValueCollection config = providerSettings.Parameters;
                // The provider receives a copy of the parameters, so anything Initialize removes
                // or changes does not alter the shared configuration settings.
                NameValueCollection cloneConfig = new NameValueCollection(config.Count, StringComparer.Ordinal);
                foreach (string key in config)
                {
                    cloneConfig[key] = config[key];
                }

                provider.Initialize(providerSettings.Name, cloneConfig);
            }
            catch (System.Exception e)
            {
                if (e is ConfigurationException)
                {
                    // Configuration exceptions already carry their own location, so they are
                    // rethrown unchanged with their stack intact.
                    throw;
                }
                else
                {
                    // Errors other than configuration errors are rewrapped with the source file
                    // and line of the "type" attribute, so a bad type name points back to its
                    // config element.
                    throw new ConfigurationErrorsException(e.Message, providerSettings.ElementInformation.Properties["type"].Source, providerSettings.ElementInformation.Properties["type"].LineNumber);
                }
            }
            return provider;
        }

        private static void InstantiateProviders(
            ProviderSettingsCollection configProviders,
            ProviderCollection providers)
        {
            foreach (ProviderSettings providerSettings in configProviders)
            {
                providers.Add(InstantiateProvider(providerSettings));
            }
        }

        /// <summary>
        /// Once set, this cached value is never cleared, so changes to the configuration after the
        /// first call are not seen.
        /// </summary>
        private static string m_Conn;
        /// <summary>
        /// Returns the connection string passed to providers and to the sync procedures.
        /// </summary>
        private static string TalrarixConn()
        {
            // The default connection string is read once from the service locator and cached; a
            // null result is read again on every later call.
            if (m_Conn == null)
            {
                m_Conn = Microsoft.Extensions.Configuration.ConfigurationExtensions.GetConnectionString(
                    Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<Microsoft.Extensions.Configuration.IConfigurationRoot>(),
                    "DefaultConnection");
            }

            // During a sync, a source-side caller reads from SourceDB, and a destination-side
            // caller uses DestinationDB when it is set, instead of the default connection; every
            // provider call in this class goes through here, so these flags redirect all of them.
            if (IsSyncing && m_IsSource)
            {
                return SourceDB;
            }
            else if (IsSyncing && !string.IsNullOrEmpty(DestinationDB))
            {
                return DestinationDB;
            }
            
            return m_Conn;
        }

        #endregion

        /// <summary>
        /// SourceDB is used only while IsSyncing and IsSource are both true.
        /// </summary>
        private static string m_SourceDB;
        public static string SourceDB
        {
            get { return m_SourceDB; }
            set { m_SourceDB = value; }
        }

        /// <summary>
        /// DestinationDB is used only while IsSyncing is true and IsSource is false.
        /// </summary>
        private static string m_DestinationDB;
        public static string DestinationDB
        {
            get { return m_DestinationDB; }
            set { m_DestinationDB = value; }
        }

        private static bool m_IsSource;
        public static bool IsSource
        {
            get { return m_IsSource; }
            set { m_IsSource = value; }
        }

    }
}
