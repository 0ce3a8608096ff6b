/*
 * Loads and saves business unit records through the data service. The full readers
 * (GetBusinessUnits, GetBusinessUnit and both IdentifyBusinessUnit overloads) map each row through
 * FillBusinessUnit, while GetBusinessUnitsList reads only the guid and tenant key. GetTenantKey
 * keeps tenant keys in the process-wide default MemoryCache for ten minutes. Update and the other
 * writers do not touch that cache, so after a key changes GetTenantKey can return the old key
 * until its entry expires.
 */
using Cybevex.Dal;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Runtime.Caching;

namespace Cybevex.Controller
{
    /// <summary>
    /// Controller for access Business Unit data.
    /// </summary>
    public class BusinessUnitController
	{
        /// <summary>
        /// The default MemoryCache is shared by the whole process; entries here are keyed by the
        /// unit guid text plus "TenantKey".
        /// </summary>
        private static ObjectCache m_Cache = MemoryCache.Default;

        /// <summary>
        /// Call to get all Business Unit records.
        /// </summary>
        /// <returns>List(Of BusinessUnit)</returns>
        public static List<Model.BusinessUnit> GetBusinessUnits()
        {
            // Returns an empty list when the query yields no rows.
            var list = new List<Model.BusinessUnit>();

            using (DbDataReader dr = DataService.Instance().GetBusinessUnits(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    var bu = new Model.BusinessUnit();
                    FillBusinessUnit(bu, dr);
                    list.Add(bu);
                }
            }

            return list;
        }

        public static List<BusinessUnitListItem> GetBusinessUnitsList()
        {
            var list = new List<BusinessUnitListItem>();

            using (DbDataReader dr = DataService.Instance().GetBusinessUnits(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    // Reads only the two columns a list item needs instead of filling a whole
                    // BusinessUnit through FillBusinessUnit.
                    var bu = new BusinessUnitListItem { BusinessUnitGuid = (Guid)dr["Business_Unit_Guid"], TenantKey = DbUtils.ToBytes(dr["TenantKey"])};
                    list.Add(bu);
                }
            }

            return list;
        }

        /// <summary>
        /// Call to get the specific Business Unit record for the ID passed.
        /// </summary>
        /// <returns>BusinessUnit object.</returns>
        public static Model.BusinessUnit GetBusinessUnit(Guid id)
        {
            // Stays null when no business unit has this guid.
            Model.BusinessUnit output = null;

            using (DbDataReader dr = DataService.Instance().GetBusinessUnit(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    output = new Model.BusinessUnit();
                    FillBusinessUnit(output, dr);
                }
            }

            return output;
        }

        public static Guid GetBusinessUnitForUser(Guid userGuid)
        {
            return DataService.Instance().GetBusinessUnitForUser(DbUtils.Conn(), userGuid);
        }

        /// <summary>
        /// Looks the unit up by an integer identifier instead of its guid; returns null when no row
        /// matches.
        /// </summary>
        public static Model.BusinessUnit IdentifyBusinessUnit(Int32 id)
        {
            Model.BusinessUnit output = null;

            using (DbDataReader dr = DataService.Instance().IdentifyBusinessUnit(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    output = new Model.BusinessUnit();
                    FillBusinessUnit(output, dr);
                }
            }
            return output;
        }

        /// <summary>
        /// As above, but finds the business unit by the host name it is reached at.
        /// </summary>
        public static Model.BusinessUnit IdentifyBusinessUnit(string url)
        {
            Model.BusinessUnit output = null;

            using (DbDataReader dr = DataService.Instance().IdentifyBusinessUnit(DbUtils.Conn(), url))
            {
                if (dr.Read())
                {
                    output = new Model.BusinessUnit();
                    FillBusinessUnit(output, dr);
                }
            }
            return output;
        }


        /// <summary>
        /// Call to get the tenant key for the given business unit.
        /// </summary>
        /// <returns>byte[].</returns>
        public static byte[] GetTenantKey(Guid id)
        {
            // Example key: guid 3f2a…-… gives "3f2a…-…TenantKey".
            string cacheKey = id.ToString() + "TenantKey";

            byte[] tenantKey = (byte[])m_Cache[cacheKey];
            if (tenantKey == null)
            {
                // Loads the whole record to get its key. The id must exist, because
                // GetBusinessUnit returns null for an unknown one.
                tenantKey = GetBusinessUnit(id).TenantKey;

                var policy = new CacheItemPolicy();
                // The expiry is absolute, so an entry is reloaded ten minutes after it was stored,
                // however often it is read.
                policy.AbsoluteExpiration = DateTimeOffset.UtcNow.AddMinutes(10);

                // A null key is not cached, so every call for a unit without a key goes back to
                // the database.
                if (tenantKey != null)
                {
                    m_Cache.Set(cacheKey, tenantKey, policy);
                }
            }

            return tenantKey;
        }

        /// <summary>
        /// Update a single Business Unit record with the information passed.
        /// </summary>
        public static void Update(Model.BusinessUnit businessUnitInfo)
        {
            // Disabled, TenantType, Tracker and IdentifyBusinessUnit are read by FillBusinessUnit
            // but not sent here, so this call does not change them.
            DataService.Instance().UpdateBusinessUnit(DbUtils.Conn(),
                businessUnitInfo.BusinessUnitGuid,
                businessUnitInfo.Name,
                businessUnitInfo.DefaultCulture,
                businessUnitInfo.DefaultLanguage,
                businessUnitInfo.DefaultTimezone,
                businessUnitInfo.SamlEnabled,
                businessUnitInfo.SamlCertificate,
                (int)businessUnitInfo.SamlCertificateType,
                businessUnitInfo.SamlCreateUsers,
                businessUnitInfo.SamlIssuer,
                businessUnitInfo.SamlLoginUrl,
                businessUnitInfo.SamlLogoutUrl,
                businessUnitInfo.SamlManageEntityId,
                businessUnitInfo.SamlProduceEntityId,
                businessUnitInfo.SamlLastLoginFail,
                businessUnitInfo.SamlLog,
                businessUnitInfo.TenantKey,
                businessUnitInfo.Eula,
                businessUnitInfo.EnforceEula,
                businessUnitInfo.TenancyKeyDateUtc);
        }

        public static void ResetEulaAcceptance(Guid businessUnitGuid)
        {
            DataService.Instance().ResetEulaAcceptance(
                DbUtils.Conn(), 
                businessUnitGuid);
        }

        /// <summary>
        /// Shared row mapper. The reader must be positioned on a row that has every column named
        /// below.
        /// </summary>
        private static void FillBusinessUnit(Model.BusinessUnit businessUnitInfo, DbDataReader dr)
        {
            businessUnitInfo.BusinessUnitGuid = (Guid)dr["Business_Unit_Guid"];
            businessUnitInfo.Name = dr["Name"].ToString();
            businessUnitInfo.DefaultCulture = dr["DefaultCulture"].ToString();
            businessUnitInfo.DefaultLanguage = dr["DefaultLanguage"].ToString();
            businessUnitInfo.DefaultTimezone = dr["DefaultTimezone"].ToString();
            businessUnitInfo.SamlEnabled = DbUtils.ToBool(dr["SamlEnabled"]);
            businessUnitInfo.SamlCertificate = dr["SamlCertificate"].ToString();
            businessUnitInfo.SamlCertificateType = (Model.CertificateType)DbUtils.ToInt(dr["SamlCertificateType"]);
            businessUnitInfo.SamlCreateUsers = DbUtils.ToBool(dr["SamlCreateUsers"]);
            businessUnitInfo.SamlIssuer = dr["SamlIssuer"].ToString();
            businessUnitInfo.SamlLoginUrl = dr["SamlLoginUrl"].ToString();
            businessUnitInfo.SamlLogoutUrl = dr["SamlLogoutUrl"].ToString();
            businessUnitInfo.SamlLog = DbUtils.ToBool(dr["SamlLog"]);
            businessUnitInfo.SamlManageEntityId = dr["SamlManageEntityId"].ToString();
            businessUnitInfo.SamlProduceEntityId = dr["SamlProduceEntityId"].ToString();
            businessUnitInfo.SamlLastLoginFail = dr["SamlLastLoginFail"].ToString();
            businessUnitInfo.IdentifyBusinessUnit = DbUtils.ToInt(dr["IdentifyBusinessUnit"]);
            businessUnitInfo.Disabled = DbUtils.ToBool(dr["Disabled"]);
            businessUnitInfo.TenantKey= DbUtils.ToBytes(dr["TenantKey"]);

            // A missing tenant type defaults to None.
            if ((dr["TenantType"] != System.DBNull.Value)
                && (dr["TenantType"] != null))
            {
                businessUnitInfo.TenantType= (Model.TenantType)DbUtils.ToInt(dr["TenantType"]);
            }
            else
            {
                businessUnitInfo.TenantType = Model.TenantType.None;
            }

            businessUnitInfo.Eula = dr["Eula"].ToString();
            businessUnitInfo.EnforceEula = DbUtils.ToBool(dr["EnforceEula"]);

            // Unlike the DbUtils conversions above, Convert.ToInt32 throws on DBNull, so the
            // Tracker column must hold a value.
            businessUnitInfo.Tracker = Convert.ToInt32(dr["Tracker"]);

            if (dr["TenancyKeyDateUtc"] == System.DBNull.Value)
            {
                //Use an old date for null values.
                businessUnitInfo.TenancyKeyDateUtc = DateTime.UtcNow.AddDays(-7);
            }
            else
            {
                businessUnitInfo.TenancyKeyDateUtc = Convert.ToDateTime(dr["TenancyKeyDateUtc"]);
            }
        }

        public static void IncrementTracker(Guid businessUnitGuid)
        {
            // Passes straight through to the data service, which does the increment.
            DataService.Instance().IncrementTracker(DbUtils.Conn(), businessUnitGuid);
        }
    }
}
