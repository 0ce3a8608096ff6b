/*
 * Reads, checks and caches the license for each business unit, which is a JSON document signed by
 * hashing its other properties, and answers questions about modules and project limits from it.
 * ImportLicenseFile and GetLicense both go through GetLicenseFromFile. Import also checks the
 * tenancy key and then stores the text encrypted with the tenant key, while GetLicense decrypts
 * the stored copy and skips that check. Valid results are kept in the shared MemoryCache under the
 * business unit guid followed by "LicenseV10". The tenancy key is built from the connection
 * string, the license holder and a stored date that GetTenancyKey renews after 14 days, so a key
 * handed out earlier stops matching once that date is renewed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Caching;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using Talrarix.Encryption;
using Newtonsoft.Json.Linq;

namespace Cybevex.Controller
{
    using License = Cybevex.Model.License;

    public class LicenseController
    {
        /// <summary>
        /// ConstructTenancyKey returns this in place of a key when the business unit has no license
        /// holder, and GetLicenseFromFile treats it as a mismatch even if a file carries the same
        /// text.
        /// </summary>
        public const string LICENSE_HOLDER_EMPTY = "License Holder Empty";
        /// <summary>
        /// One process-wide cache is shared by every business unit, and entries are told apart by
        /// the guid at the start of the key.
        /// </summary>
        static ObjectCache m_Cache = MemoryCache.Default;
        /// <summary>
        /// Returns a default License with nothing set when the text is empty, when it lacks token,
        /// tenancyKey or type, or when its tenancy key matches neither the current key nor the
        /// new-site key. Type is set only for a bad signature, an expiry or success. The fields
        /// read after the signature check (expiryUTC, the limits, the two other dates and modules)
        /// must be present, because a missing one makes the parse or conversion throw.
        /// </summary>
        private static License GetLicenseFromFile(string licenseFile, Guid businessUnitGuid, bool checkTenancyKey)
        {
            License license = new License();

            if (string.IsNullOrEmpty(licenseFile))
            {
                return license;
            }

            var licenseJson = JObject.Parse(licenseFile);

            string signature = GetProperty(licenseJson, "token");
            string tenancyKey = GetProperty(licenseJson, "tenancyKey");
            string licenseType = GetProperty(licenseJson, "type");
            DateTime expiryDate = DateTime.MaxValue;

            if (string.IsNullOrEmpty(signature) || string.IsNullOrEmpty(tenancyKey) || string.IsNullOrEmpty(licenseType))
            {
                return license;
            }

            // The signature covers the JSON without its token, as JObject.ToString formats it,
            // hashed with tenancyKey followed by type as the salt, so any change to another
            // property gives a different hash.
            licenseJson.Remove("token");
            if (UserController.HashPasswordFormat3(licenseJson.ToString(), tenancyKey + licenseType) != signature)
            {
                license.Type = LicenseType.NotAuthorised;
                return license;
            }

            // The date is parsed with the invariant culture, so it does not depend on the server
            // locale, and an expired license still carries its expiry date.
            expiryDate = DateTime.Parse((string)licenseJson["expiryUTC"], CultureInfo.InvariantCulture);

            if (expiryDate < DateTime.UtcNow)
            {
                license.Type = LicenseType.Expired;
                license.ExpiryDateUtc = expiryDate;
                return license;
            }

            // Only imports check the tenancy key. The file passes when its key equals the current
            // tenancy key, and a holder-empty result never passes.
            if (checkTenancyKey)
            {
                string tenancy = GetTenancyKey(businessUnitGuid);
                if (tenancyKey != tenancy || tenancy == LICENSE_HOLDER_EMPTY)
                {
                    // The fallback is a key made from the license holder alone, with no date or
                    // connection string, which marks a new-site license. One whose expiry is
                    // exactly DateTime.MaxValue.Date is refused here, so a new-site license needs
                    // a real expiry date.
                    if (ConstructNewSiteTenancyKey(GlobalOptionsController.GetLicenseHolder(businessUnitGuid, true)) == tenancyKey)
                    {
                        if (expiryDate == DateTime.MaxValue.Date)
                        {
                            return license;
                        }
                        license.NewSiteOnly = true;
                    }
                    else
                    {
                        return license;
                    }
                }
            }

            // Enum.Parse is case-sensitive and throws on a type name that LicenseType does not
            // define.
            license.Type = (LicenseType)Enum.Parse(typeof(LicenseType), licenseJson["type"].ToString());
            license.ExpiryDateUtc = expiryDate;
            // Each limit is either "unlimited", read as int.MaxValue, or an integer string.
            license.NumUsersAllowed = ReadIntFromJson(licenseJson["knownUserLimit"]);
            license.NumAppUsersAllowed = ReadIntFromJson(licenseJson["appUserLimit"]);
            license.NumInternalProjectsAllowed = ReadIntFromJson(licenseJson["internalProjectLimit"]);
            license.NumAnonymousProjectsAllowed = ReadIntFromJson(licenseJson["anonymousProjectLimit"]);

            license.ExpiryWarningDateUtc = DateTime.Parse((string)licenseJson["expiryWarningDateUTC"], CultureInfo.InvariantCulture);

            license.SupportExpiryDateUtc = DateTime.Parse((string)licenseJson["supportExpiryDateUTC"], CultureInfo.InvariantCulture);

            license.Modules = ReadModuleList((JArray)licenseJson["modules"]);

            return license;
        }

        /// <summary>
        /// Validates the license file and, when valid, caches it and saves it encrypted with the tenant key
        /// </summary>
        /// <param name="licenseFile">License file contents</param>
        /// <returns>The license read from the file</returns>
        public static License ImportLicenseFile(string licenseFile, Guid businessUnitGuid)
        {
            // Import always checks the tenancy key, while GetLicense later rereads the stored copy
            // without that check, so the license stays readable after the key's date is renewed.
            License licenseDetails = GetLicenseFromFile(licenseFile, businessUnitGuid, true);

            if (licenseDetails.IsValid)
            {
                // A new-site license is refused once any license file is stored for the business
                // unit, and in that case nothing is cached or saved.
                if (licenseDetails.NewSiteOnly && HasLicense(businessUnitGuid))
                {
                    licenseDetails.Type = LicenseType.InvalidNewSiteOnly;
                    return licenseDetails;
                }

                // The cache is filled before the save, so if SaveLicenseFile throws, the cached
                // copy still answers GetLicense until the entry lapses.
                AddLicenseToCache(businessUnitGuid.ToString() + "LicenseV10", licenseDetails);
                // The raw file text is stored rather than the parsed license, encrypted with the
                // tenant key after AppDecrypt unwraps it, and GetLicense reverses this with the
                // same pair.
                var licenseByte = Security.Encrypt(licenseFile, Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)));
                DataService.Instance().SaveLicenseFile(DbUtils.Conn(), businessUnitGuid, licenseByte);
            }

            return licenseDetails;
        }

        /// <summary>
        /// Returns an existing valid cached license or creates a new one based on the current database settings
        /// </summary>
        /// <returns>Valid license</returns>
        public static License GetLicense(Guid businessUnitGuid)
        {
            string cacheKey = businessUnitGuid.ToString() + "LicenseV10";
            License licenseDetails = (License)m_Cache[cacheKey];

            // On a miss the stored file is decrypted and parsed again. Invalid results are never
            // cached, so a business unit with no license or an expired one goes to the database on
            // every call.
            if (licenseDetails == null)
            {
                var licenseByte = DataService.Instance().GetLicenseFile(DbUtils.Conn(), businessUnitGuid);
                var licenseString = Security.Decrypt(licenseByte, Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)));
                licenseDetails = GetLicenseFromFile(licenseString, businessUnitGuid, false);

                AddLicenseToCache(cacheKey, licenseDetails);
            }

            return licenseDetails;
        }

        private static bool HasLicense(Guid businessUnitGuid)
        {
            var licenseByte = DataService.Instance().GetLicenseFile(DbUtils.Conn(), businessUnitGuid);
            // Any non-empty stored bytes count as a license, whether or not they would parse as
            // valid.
            return licenseByte != null && licenseByte.Length > 0;
        }

        private static void AddLicenseToCache(string cacheKey, License licenseFile)
        {
            if (licenseFile.IsValid)
            {
                var policy = new CacheItemPolicy();
                // The expiration is absolute, not sliding, so a cached license is reread at most
                // ten minutes after it was added, and one that expires while cached is still
                // returned until then.
                policy.AbsoluteExpiration = DateTimeOffset.UtcNow.AddMinutes(10.0);

                m_Cache.Set(cacheKey, licenseFile, policy);
            }
        }

        /// <summary>
        /// Returns the existing, valid tenancy key or creates one if expired.
        /// </summary>
        public static string GetTenancyKey(Guid businessUnitGuid)
        {
            BusinessUnit bu = BusinessUnitController.GetBusinessUnit(businessUnitGuid);

            // For example, a key date of the 1st is renewed on the 16th, 15 days later, and saved,
            // which changes the key.
            if (bu.TenancyKeyDateUtc.AddDays(14) < DateTime.UtcNow)
            {
                bu.TenancyKeyDateUtc = DateTime.UtcNow;
                BusinessUnitController.Update(bu);
            }

            return ConstructTenancyKey(bu);
        }

        private static string ConstructTenancyKey(BusinessUnit bu)
        {
            string tenancyKey = "";
            // The key starts from the connection string hashed with the business unit guid, so the
            // same holder on another database gives a different key.
            tenancyKey = DbUtils.Conn();
            tenancyKey = UserController.HashPasswordFormat3(tenancyKey, bu.BusinessUnitGuid.ToString());
            string licenseHolder = GlobalOptionsController.GetLicenseHolder(bu.BusinessUnitGuid, false);
            if (string.IsNullOrEmpty(licenseHolder))
            {
                return LICENSE_HOLDER_EMPTY;
            }
            // The holder and the stored key date as yyyy-MM-dd are appended, so the key stays the
            // same until that date is renewed.
            tenancyKey += licenseHolder;
            tenancyKey += bu.TenancyKeyDateUtc.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            tenancyKey = Convert.ToBase64String(Security.AppEncrypt(tenancyKey));

            return tenancyKey;
        }

        private static string ConstructNewSiteTenancyKey(string licenseHolder)
        {
            // This key uses only the holder, so it matches on any database and at any date.
            return Convert.ToBase64String(Security.AppEncrypt(licenseHolder));
        }

        /// <summary>
        /// Forces a new tenancy key to be generated
        /// </summary>
        public static string NewTenancyKey(Guid businessUnitGuid)
        {
            BusinessUnit bu = BusinessUnitController.GetBusinessUnit(businessUnitGuid);

            // Unlike GetTenancyKey, this renews the date whatever its age, so the previous key
            // stops matching at once.
            bu.TenancyKeyDateUtc = DateTime.UtcNow;
            BusinessUnitController.Update(bu);

            return ConstructTenancyKey(bu);
        }

        /// <summary>
        /// This function checks if the module is in the license file.
        /// </summary>
        public static bool HasModule(Guid businessUnitGuid, CybevexModule moduleId)
        {
            List<CybevexModule> mods = GetLicense(businessUnitGuid).Modules;

            foreach (CybevexModule m in mods)
            {
                if (m == moduleId) return true;
            }

            return false;
        }

        /// <summary>
        /// This function checks if the module is in the license file.
        /// </summary>
        public static bool HasModule(Guid businessUnitGuid, string moduleId)
        {
            List<CybevexModule> mods = GetLicense(businessUnitGuid).Modules;

            foreach (CybevexModule m in mods)
            {
                // A module matches by its enum name ignoring case or by its numeric value as a
                // string, so for a module whose value is 3, "3" matches.
                if (string.Compare(m.ToString(), moduleId, true) == 0 || ((int)m).ToString() == moduleId)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Checks number of projects in use.
        /// </summary>
        public static bool IsProjectLicenseAvailable(Guid businessUnitGuid, bool chkAnonymous, int requiredLicenses)
        {
            License l = GetLicense(businessUnitGuid);
            int namedCount = 0;
            int anonymousCount = 0;

            GetInUseProjectLicenseCount(businessUnitGuid, ref namedCount, ref anonymousCount);

            // chkAnonymous picks which limit and which count are used. For example, a limit of 10
            // with 8 in use and 2 required gives 10 >= 10, which is true, while 3 required gives
            // false.
            if (!chkAnonymous && l.NumInternalProjectsAllowed >= (namedCount + requiredLicenses))
            {
                return true;
            }
            else if (chkAnonymous && l.NumAnonymousProjectsAllowed >= (anonymousCount + requiredLicenses))
            {
                return true;
            }

            return false;
        }

        public static void GetInUseProjectLicenseCount(Guid businessUnitGuid, ref int namedCount, ref int anonymousCount)
        {
            DataService.Instance().GetInUseProjectLicenseCount(DbUtils.Conn(), businessUnitGuid, ref namedCount, ref anonymousCount);
        }

        /// <summary>
        /// Checks number of projects in use and returns message.
        /// </summary>
        public static bool CheckForProjectLicense(Guid businessUnitGuid, Guid folderGuid, Guid projectGuid, bool skipProjectUserAccessCheck, int requiredLicenses, ref LicenseCheckError message)
        {
            // Any invalid license, whether missing, unauthorised or expired, is reported as
            // LicenseExpired.
            if (!GetLicense(businessUnitGuid).IsValid)
            {
                message = LicenseCheckError.LicenseExpired;
                return false;
            }

            // The anonymous limit is checked only when the folder passes the access check with
            // true. A project that already passes the project check with the same flag is exempt
            // unless skipProjectUserAccessCheck is set. The internal check below runs only when
            // this one does not fail.
            if (UserController.CheckUserAccessByFolder(folderGuid, true) && (!UserController.CheckUserAccessByProject(projectGuid, true) || skipProjectUserAccessCheck) && !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, true, requiredLicenses))
            {
                message = LicenseCheckError.AnonymousProjectLicensesExceedsLimit;
                return false;
            }
            else if (UserController.CheckUserAccessByFolder(folderGuid, false) && (!UserController.CheckUserAccessByProject(projectGuid, false) || skipProjectUserAccessCheck) && !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, false, requiredLicenses))
            {
                message = LicenseCheckError.InternalProjectLicensesExceedsLimit;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Check the license holder is just an existing license holder moving to a new database... or it's a new client that's trying to reuse license
        /// </summary>
        public static bool IsLicenseHolderAlreadyUsed(Guid businessUnitGuid, string licenseHolder)
        {
            // Any positive count from the data layer means the holder is treated as already used.
            return DataService.Instance().GetLicenseHolderCount(DbUtils.Conn(), businessUnitGuid, licenseHolder) > 0;
        }

        /// <summary>
        /// Does the business unit have transactional licencing.
        /// </summary>
        public static bool HasTransactionalLicense(Guid businessUnitGuid)
        {
            return GetLicense(businessUnitGuid).Type == LicenseType.Transactional;
        }

        private static string GetProperty(JObject licenseJson, string prop)
        {
            // A missing property gives an empty string, which GetLicenseFromFile treats as an
            // incomplete file.
            var jsonProperty = licenseJson[prop];
            if (jsonProperty != null)
            {
                return jsonProperty.ToString();
            }

            return "";
        }

        private static int ReadIntFromJson(JToken jsonToken)
        {
            // A missing token throws here, and any value other than "unlimited" must parse as an
            // int.
            string value = jsonToken.ToString();
            if (value == "unlimited")
            {
                return int.MaxValue;
            }

            return int.Parse(value);
        }

        private static List<CybevexModule> ReadModuleList(JArray jsonArray)
        {
            List<CybevexModule> modules = new List<CybevexModule>();
            foreach(var module in jsonArray)
            {
                // Each entry is read as an integer and cast without a check, so a number that has
                // no CybevexModule member is still added.
                modules.Add((CybevexModule)Convert.ToInt32(module.ToString()));
            }

            return modules;
        }
    }
}
