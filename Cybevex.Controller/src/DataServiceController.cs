/*
 * Manages data service records: it reads and saves their connection details and serves their
 * schema and default data text through a process-wide memory cache. On Update, the connection
 * string, username and password are each encrypted with a per-tenant key and stored as Base64
 * text, and GetDataService decrypts them. The tenant key arrives as bytes and is first turned into
 * a key string by Securi.Security.AppDecrypt. Default data is held in either a plain or an
 * encrypted column, and the global encryption option read in UpdateDataServiceDefaultData picks
 * which column a write fills. UpdateEncryption walks the data services of each listed business
 * unit and rewrites their default data, so the stored form follows that option.
 */
using System;
using System.Runtime.Caching;
using Securi = Talrarix.Encryption;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class DataServiceController
    {
        /// <summary>
        /// MemoryCache.Default is shared by the whole process, so cached schema and default data
        /// are seen by all callers and outlive any single call.
        /// </summary>
        static ObjectCache m_Cache = MemoryCache.Default;
        /// <summary>
        /// Sliding lifetime for both kinds of cache entry: an entry that is read at least once
        /// every 10 minutes stays cached.
        /// </summary>
        const int m_CacheMin = 10;     // in minutes

        /// <summary>
        /// Returns null when no row matches. The three secret columns need the tenant key of the
        /// business unit that owns the service. Text that is not Base64 makes
        /// Convert.FromBase64String throw a FormatException.
        /// </summary>
        public static DataService GetDataService(Guid id, byte[] tenantKey)
        {
            DataService obj = null;
            string tenantKeyString = Securi.Security.AppDecrypt(tenantKey);
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataService(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    obj = new DataService();
                    obj.AllowConnectionExport = DbUtils.ToBool(dr["Allow_Connection_Export"]);
                    obj.ConnectionString = Securi.Security.Decrypt(Convert.FromBase64String(dr["Connection_String"].ToString()), tenantKeyString);
                    // These two guid columns are unboxed directly, so unlike with DbUtils.ToGuid a
                    // DBNull value here throws InvalidCastException.
                    obj.DataServiceGuid = (Guid)dr["Data_Service_Guid"];
                    obj.Name = dr["Name"].ToString();
                    obj.CredentialMethod = (CredentialMethodType) DbUtils.ToInt(dr["Credential_Method"]);
                    obj.BusinessUnitGuid = (Guid)dr["Business_Unit_Guid"];
                    obj.ProviderName = dr["Provider_Name"].ToString();
                    obj.Username = Securi.Security.Decrypt(Convert.FromBase64String(dr["Username"].ToString()), tenantKeyString);
                    obj.Password = Securi.Security.Decrypt(Convert.FromBase64String(dr["PasswordHash"].ToString()), tenantKeyString);
                    obj.HasSchema = DbUtils.ToBool(dr["HasSchema"]);
                    obj.HasDefaultData = DbUtils.ToBool(dr["HasDefaultData"]);
                    // ToUtcDate only labels the stored time as UTC. This value also forms part of
                    // the schema and default data cache keys.
                    obj.UpdatedUTC = DbUtils.ToUtcDate(dr["UpdatedUTC"]);
                    obj.ExportDefaultData = DbUtils.ToBool(dr["ExportDefaultData"]);
                }
            }

            return obj;
        }

        /// <summary>
        /// Reads only the service guid and the business unit guid, so no tenant key is needed and
        /// no decryption runs.
        /// </summary>
        public static DataService GetDataServiceBasicInfo(Guid id)
        {
            DataService obj = null;
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataService(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    obj = new DataService();
                    obj.DataServiceGuid = (Guid)dr["Data_Service_Guid"];
                    obj.BusinessUnitGuid = (Guid)dr["Business_Unit_Guid"];
                }
            }

            return obj;
        }

        /// <summary>
        /// List entries carry only the guid, name, business unit and provider. Connection details
        /// and flags stay at their defaults, so GetDataService is needed to get them.
        /// </summary>
        public static DataServiceCollection GetDataServices(Guid businessUnitGuid)
        {
            DataServiceCollection list = new DataServiceCollection();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataServices(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    DataService info = new DataService();
                    info.DataServiceGuid = (Guid)dr["Data_Service_Guid"];
                    info.Name = dr["Name"].ToString();
                    info.BusinessUnitGuid = (Guid)dr["Business_Unit_Guid"];
                    info.ProviderName = dr["Provider_Name"].ToString();

                    list.Add(info);
                }
            }

            return list;
        }

        /// <summary>
        /// Mirrors GetDataService: each secret is encrypted with the tenant key string and stored
        /// as Base64. The same key must therefore be supplied when the secret is read back.
        /// </summary>
        public static void Update(DataService dataServiceInfo, byte[] tenantKey)
        {
            string tenantKeyString = Securi.Security.AppDecrypt(tenantKey);
            Cybevex.Dal.DataService.Instance().UpdateDataService(DbUtils.Conn(), dataServiceInfo.DataServiceGuid, dataServiceInfo.Name, Convert.ToBase64String(Securi.Security.Encrypt(dataServiceInfo.ConnectionString, tenantKeyString)), dataServiceInfo.AllowConnectionExport, (int)dataServiceInfo.CredentialMethod, dataServiceInfo.BusinessUnitGuid, dataServiceInfo.ProviderName, Convert.ToBase64String(Securi.Security.Encrypt(dataServiceInfo.Username, tenantKeyString)), Convert.ToBase64String(Securi.Security.Encrypt(dataServiceInfo.Password, tenantKeyString)), dataServiceInfo.UpdatedUTC, dataServiceInfo.ExportDefaultData);
        }

        public static void Delete(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteDataService(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Returns null without querying when the service is flagged as having no schema. With
        /// bypassCache set, the DAL is read directly, and the cache is neither read nor filled.
        /// </summary>
        public static string GetDataServiceSchema(DataService dataSourceInfo, bool bypassCache)
        {
            if (dataSourceInfo.HasSchema)
            {
                if (bypassCache)
                {
                    return Cybevex.Dal.DataService.Instance().GetDataServiceSchema(DbUtils.Conn(), dataSourceInfo.DataServiceGuid);
                }
                else
                {
                    // The key joins "s", the service guid and UpdatedUTC, so a record with a
                    // different UpdatedUTC misses the old entry, which then drops out after 10
                    // idle minutes. The "s" prefix keeps this entry apart from the "d" default
                    // data entry of the same service.
                    string cacheKey = "s" + dataSourceInfo.DataServiceGuid.ToString() + dataSourceInfo.UpdatedUTC;

                    string cachedSchema = (string)m_Cache[cacheKey];
                    if (cachedSchema == null)
                    {
                        cachedSchema = Cybevex.Dal.DataService.Instance().GetDataServiceSchema(DbUtils.Conn(), dataSourceInfo.DataServiceGuid);
                        CacheItemPolicy policy = new CacheItemPolicy();
                        policy.SlidingExpiration = new TimeSpan(0, m_CacheMin, 0);
                        m_Cache.Set(cacheKey, cachedSchema, policy);
                    }

                    return cachedSchema;
                }
            }
            else
            {
                return null;
            }
        }

        public static void UpdateDataServiceSchema(Guid id, string schema)
        {
            Cybevex.Dal.DataService.Instance().UpdateDataServiceSchema(DbUtils.Conn(), id, schema);
        }

        public static void DeleteDataServiceSchema(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteDataServiceSchema(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Uses the same flag check, bypass and caching as GetDataServiceSchema. The value comes
        /// from the private loader, so the cached string is already decrypted and a cache hit needs
        /// no tenant key work.
        /// </summary>
        public static string GetDataServiceDefaultData(DataService dataSourceInfo, byte[] tenantKey, bool bypassCache)
        {
            if (dataSourceInfo.HasDefaultData == true)
            {
                if (bypassCache)
                {
                    return GetDataServiceDefaultData(dataSourceInfo, tenantKey);
                }
                else
                {
                    string cacheKey = "d" + dataSourceInfo.DataServiceGuid.ToString() + dataSourceInfo.UpdatedUTC;

                    string cachedSchema = (string)m_Cache[cacheKey];
                    if (cachedSchema == null)
                    {
                        cachedSchema = GetDataServiceDefaultData(dataSourceInfo, tenantKey);
                        CacheItemPolicy policy = new CacheItemPolicy();
                        policy.SlidingExpiration = new TimeSpan(0, m_CacheMin, 0);
                        m_Cache.Set(cacheKey, cachedSchema, policy);
                    }

                    return cachedSchema;
                }
            }
            else
            {
                return null;
            }
        }

        public static void DeleteDataServiceDefaultData(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteDataServiceDefaultData(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Reads the first row. The plain DefaultData column wins when both columns are filled. The
        /// encrypted column is read as raw bytes, not as Base64 text like the connection secrets.
        /// Returns null when there is no row or both columns are DBNull.
        /// </summary>
        private static string GetDataServiceDefaultData(DataService dataSourceInfo, byte[] tenantKey)
        {
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataServiceDefaultData(DbUtils.Conn(), dataSourceInfo.DataServiceGuid))
            {
                if (dr.Read())
                {
                    if (dr["DefaultData"] != DBNull.Value)
                    {
                        return dr["DefaultData"].ToString();
                    }
                    else if (dr["EncryptedDefaultData"] != DBNull.Value)
                    {
                        return Securi.Security.Decrypt(DbUtils.ToBytes(dr["EncryptedDefaultData"]), Securi.Security.AppDecrypt(tenantKey));
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Fills exactly one of the two columns and passes null for the other. After a write, the
        /// loader finds the data in the form chosen by the option in force at that moment.
        /// </summary>
        public static void UpdateDataServiceDefaultData(Guid id, byte[] tenantKey, string defaultData)
        {
            if (GlobalOptionsController.GetEncryptData(false))
            {
                Cybevex.Dal.DataService.Instance().UpdateDataServiceDefaultData(DbUtils.Conn(), id, null, Securi.Security.Encrypt(defaultData, Securi.Security.AppDecrypt(tenantKey)));
            }
            else
            {
                Cybevex.Dal.DataService.Instance().UpdateDataServiceDefaultData(DbUtils.Conn(), id, defaultData, null);
            }
        }

        /// <summary>
        /// Returns an empty string, not null, when no row matches.
        /// </summary>
        public static string GetDataServiceProviderName(Guid id)
        {
            string providerName = string.Empty;
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataServiceProviderName(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    providerName = dr["Provider_Name"].ToString();
                }
            }

            return providerName;
        }

        /// <summary>
        /// Checks Name within one business unit, ignoring case and skipping the service whose guid
        /// is id.
        /// </summary>
        public static bool ConfirmUniqueName(string name, Guid id, Guid businessUnit)
        {
            DataServiceCollection services = GetDataServices(businessUnit);
            foreach (DataService service in services)
            {
                if (service.DataServiceGuid != id && string.Equals(service.Name, name, StringComparison.OrdinalIgnoreCase))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// This method and DecryptDefaultData run the same pass. The direction comes from the
        /// global option that UpdateDataServiceDefaultData reads at write time, so that option must
        /// be switched before either method is called.
        /// </summary>
        public static void EncryptDefaultData()
        {
            UpdateEncryption();
        }

        public static void DecryptDefaultData()
        {
            UpdateEncryption();
        }

        /// <summary>
        /// For each business unit, loads every data service returned for it with that unit's tenant
        /// key. For services with default data, it reads the data and writes it back, which stores
        /// it encrypted or plain according to the current option.
        /// </summary>
        private static void UpdateEncryption()
        {
            try
            {
                var buList = BusinessUnitController.GetBusinessUnitsList();
                foreach (BusinessUnitListItem bu in buList)
                {
                    DataServiceCollection dataSources = GetDataServices(bu.BusinessUnitGuid);
                    foreach (DataService dataServiceInfo in dataSources)
                    {
                        DataService detailed = GetDataService(dataServiceInfo.DataServiceGuid, bu.TenantKey);
                        if (detailed.HasDefaultData)
                        {
                            // bypassCache is true, so the value comes from the database in its
                            // stored form rather than from a cached copy.
                            UpdateDataServiceDefaultData(detailed.DataServiceGuid, bu.TenantKey, GetDataServiceDefaultData(detailed, bu.TenantKey, true));
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }
    }
}
