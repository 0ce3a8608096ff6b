/*
 * Reads and writes named configuration options kept in the database, each held either per business
 * unit or system-wide under Guid.Empty. Every public getter reaches GetOption, either directly or
 * through GetIntOption and GetBoolOption, which turn the raw text into a number or flag. Every
 * setter turns its value into text and passes it to UpdateOption. GetOption caches raw strings for
 * five seconds in the process-wide MemoryCache.Default. UpdateOption removes the entry with the
 * same key after writing, so both methods must build the key the same way. Some options need extra
 * handling: push secrets are encrypted and stored as Base64, URLs can take an https scheme and a
 * trailing slash, and dates and skin XML are written in forms their getters parse back.
 */
using System;
using System.Globalization;
using System.Runtime.Caching;
using System.Xml.Linq;

namespace Cybevex.Controller
{
    /// <summary>
    /// All members are static and share the one cache field, so every caller in the process sees
    /// the same cached option values.
    /// </summary>
    public class GlobalOptionsController
    {
        /// <summary>
        /// MemoryCache.Default is the single default instance for the whole process, so these
        /// entries sit beside those of any other code that uses it. Keys here are the unit's Guid
        /// string followed by the option name.
        /// </summary>
        private static ObjectCache m_Cache = MemoryCache.Default;
        /// <summary>
        /// The option is read under Guid.Empty, so it is system-wide. Stored text in a form the
        /// Guid constructor does not accept, such as "abc", throws FormatException.
        /// </summary>
        public static Guid GetDefaultTenant(bool bypassCache = false)
        {
            // The Guid constructor throws when the option is missing, because GetOption then
            // returns an empty string.
            return new Guid(GetOption("DEFAULT_TENANT", Guid.Empty, bypassCache));
        }

        public static string GetLicenseHolder(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("LICENSE_HOLDER", businessUnitGuid, bypassCache);
        }

        public static void UpdateLicenseHolder(string licenseHolder, Guid businessUnitGuid)
        {
            UpdateOption("LICENSE_HOLDER", licenseHolder, businessUnitGuid);
        }

        /// <summary>
        /// Goes through GetIntOption, so a missing value reads as 0 and not as an error.
        /// </summary>
        public static int GetMaxVersions(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("MAX_VERSIONS", businessUnitGuid, bypassCache);
        }

        /// <summary>
        /// The number is stored as plain text with no range check. Any int, including zero or a
        /// negative one, is written as given.
        /// </summary>
        public static void UpdateMaxVersions(int maxVersions, Guid businessUnitGuid)
        {
            UpdateOption("MAX_VERSIONS", maxVersions.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// System-wide option. Gives an empty string, not null, when no value is stored.
        /// </summary>
        public static string GetTempDocFolder(bool bypassCache = false)
        {
            return GetOption("TEMP_DOC_FOLDER", Guid.Empty, bypassCache);
        }

        public static void UpdateTempDocFolder(string tempDocFolder)
        {
            UpdateOption("TEMP_DOC_FOLDER", tempDocFolder, Guid.Empty);
        }

        /// <summary>
        /// System-wide option. Reads as 0 when it is missing.
        /// </summary>
        public static int GetCleanupHours(bool bypassCache= false)
        {
            return GetIntOption("CLEANUP_HOURS", Guid.Empty, bypassCache);
        }

        public static void UpdateCleanupHours(int hours)
        {
            UpdateOption("CLEANUP_HOURS", hours.ToString(), Guid.Empty);
        }

        public static bool GetContentApproval(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("REQUIRE_CONTENT_APPROVAL", businessUnitGuid, bypassCache);
        }

        /// <summary>
        /// bool.ToString writes "True" or "False", which GetBoolOption passes on to
        /// Convert.ToBoolean. Every bool setter in this class works the same way.
        /// </summary>
        public static void UpdateContentApproval(bool enabled, Guid businessUnitGuid)
        {
            UpdateOption("REQUIRE_CONTENT_APPROVAL", enabled.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Any stored whole number is returned as is. Nothing here checks it against a set of
        /// allowed format values.
        /// </summary>
        public static int GetPdfFormat(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("PDF_FORMAT", businessUnitGuid, bypassCache);
        }

        public static void UpdatePdfFormat(int value, Guid businessUnitGuid)
        {
            UpdateOption("PDF_FORMAT", value.ToString(), businessUnitGuid);
        }

        public static int GetDocxFormat(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("DOCX_FORMAT", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocxFormat(int value, Guid businessUnitGuid)
        {
            UpdateOption("DOCX_FORMAT", value.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Unlike the password and the Android key below, the certificate text is stored and cached
        /// without encryption.
        /// </summary>
        public static string GetApplePushCertificate(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("APPLE_PUSH_CERT", businessUnitGuid, bypassCache);
        }

        public static void UpdateApplePushCertificate(string value, Guid businessUnitGuid)
        {
            UpdateOption("APPLE_PUSH_CERT", value, businessUnitGuid);
        }

        /// <summary>
        /// bypassCache affects only the option read. The tenant key is looked up through
        /// BusinessUnitController on every call.
        /// </summary>
        public static string GetApplePushCertificatePassword(Guid businessUnitGuid, bool bypassCache = false)
        {
            // The stored value is Base64 text of data encrypted with the tenant key, which is
            // itself decrypted first. It must be written through
            // UpdateApplePushCertificatePassword. An empty or missing value does not decode into
            // anything that can be decrypted.
            return Talrarix.Encryption.Security.Decrypt(Convert.FromBase64String(GetOption("APPLE_PUSH_CERT_PASSWORD", businessUnitGuid, bypassCache)), Talrarix.Encryption.Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)));
        }

        /// <summary>
        /// The getter decrypts with whatever tenant key the unit has when it reads, so the value
        /// can only be read back with the key that was used to write it.
        /// </summary>
        public static void UpdateApplePushCertificatePassword(string value, Guid businessUnitGuid)
        {
            // Encrypts with the business unit's tenant key and stores the result as Base64 text,
            // the form the getter expects.
            UpdateOption("APPLE_PUSH_CERT_PASSWORD", Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(value, Talrarix.Encryption.Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)))), businessUnitGuid);
        }

        public static string GetAndroidPushNotificationAPIKey(Guid businessUnitGuid, bool bypassCache = false)
        {
            // Stored in the same encrypted Base64 form as the push certificate password, so it
            // must only be written through UpdateAndroidPushNotificationAPIKey.
            return Talrarix.Encryption.Security.Decrypt(Convert.FromBase64String(GetOption("ANDROID_PUSH_API_KEY", businessUnitGuid, bypassCache)), Talrarix.Encryption.Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)));
        }

        /// <summary>
        /// Written in the same encrypted Base64 form as the push certificate password, with the
        /// same tenant key lookup.
        /// </summary>
        public static void UpdateAndroidPushNotificationAPIKey(string value, Guid businessUnitGuid)
        {
            UpdateOption("ANDROID_PUSH_API_KEY", Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(value, Talrarix.Encryption.Security.AppDecrypt(BusinessUnitController.GetTenantKey(businessUnitGuid)))), businessUnitGuid);
        }

        /// <summary>
        /// A missing value reads as false, so fonts are not embedded until the option has been
        /// stored as true.
        /// </summary>
        public static bool GetEmbedFonts(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("PDF_EMBED_FONTS", businessUnitGuid, bypassCache);
        }

        public static void UpdateEmbedFonts(bool value, Guid businessUnitGuid)
        {
            UpdateOption("PDF_EMBED_FONTS", value.ToString(), businessUnitGuid);
        }

        public static bool GetLogInteraction(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("FORM_INTERACTION_LOG", businessUnitGuid, bypassCache);
        }

        public static void UpdateLogInteraction(bool value, Guid businessUnitGuid)
        {
            UpdateOption("FORM_INTERACTION_LOG", value.ToString(), businessUnitGuid);
        }

        public static string GetProduceUrl(Guid businessUnitGuid, bool bypassCache = false, bool ssl = false)
        {
            // GetOption never returns null. A missing row comes back as an empty string.
            string producerUrl = GetOption("PRODUCER_URL", businessUnitGuid, bypassCache);
            // The scheme is changed before the slash check, so the slash test runs on the final
            // address.
            if (ssl) producerUrl = ToHttps(producerUrl);

            //Guarantee ending slash
            if (!string.IsNullOrEmpty(producerUrl) && !producerUrl.EndsWith("/"))
            {
                producerUrl += "/";
            }

            return producerUrl;
        }

        /// <summary>
        /// Leaving out the Guid gives default(Guid), which is Guid.Empty, so the system-wide row is
        /// written.
        /// </summary>
        public static void UpdateProduceUrl(string value, Guid businessUnitGuid = default(Guid))
        {
            // The value is stored exactly as given. The https scheme and trailing slash are added
            // only when it is read back.
            UpdateOption("PRODUCER_URL", value, businessUnitGuid);
        }

        /// <summary>
        /// Adds a trailing slash in the same way as GetProduceUrl.
        /// </summary>
        public static string GetManageUrl(Guid businessUnitGuid, bool bypassCache = false, bool ssl = false)
        {
            // The option name is DIRECTOR_URL, the same name UpdateManageUrl writes.
            string directorUrl = GetOption("DIRECTOR_URL", businessUnitGuid, bypassCache);
            // Uses the same ToHttps step as GetProduceUrl, so a URL that is not http, or is
            // already https, passes through unchanged.
            if (ssl) directorUrl = ToHttps(directorUrl);

            //Guarantee ending slash
            if (!string.IsNullOrEmpty(directorUrl) && !directorUrl.EndsWith("/"))
            {
                directorUrl += "/";
            }

            return directorUrl;
        }

        /// <summary>
        /// The address with its "http://" scheme turned into "https://" (links handed out over SSL).
        /// </summary>
        private static string ToHttps(string url)
        {
            return url != null && url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) ? "https://" + url.Substring(7) : url;
        }

        /// <summary>
        /// As with UpdateProduceUrl, leaving out the Guid writes the system-wide row.
        /// </summary>
        public static void UpdateManageUrl(string value, Guid businessUnitGuid = default(Guid))
        {
            UpdateOption("DIRECTOR_URL", value, businessUnitGuid);
        }

        /// <summary>
        /// System-wide count. Reads as 0 when it is missing.
        /// </summary>
        public static int GetDownloadableDocNum(bool bypassCache = false)
        {
            return GetIntOption("DOWNLOADABLE_DOC_NUM", Guid.Empty, bypassCache);
        }
 
        /// <summary>
        /// Written under Guid.Empty, matching the getter's scope.
        /// </summary>
        public static void UpdateDownloadableDocNum(int value)
        {
            UpdateOption("DOWNLOADABLE_DOC_NUM", value.ToString(), Guid.Empty);
        }

        /// <summary>
        /// Per-unit option. Gives an empty string when no address is stored.
        /// </summary>
        public static string GetFromEmailAddress(Guid businessUnitGuid, bool bypassCache=false)
        {
           return GetOption("FROM_EMAIL_ADDRESS", businessUnitGuid, bypassCache);
        }

        public static void UpdateFromEmailAddress(string value, Guid businessUnitGuid)
        {
            UpdateOption("FROM_EMAIL_ADDRESS", value, businessUnitGuid);
        }

        public static string GetGoogleMapsApiKey(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("GOOGLE_MAPS_API_KEY", businessUnitGuid, bypassCache);
        }

        /// <summary>
        /// The Guid comes first here, unlike most setters. Guid and string are different types, so
        /// passing them in the wrong order does not compile.
        /// </summary>
        public static void UpdateGoogleMapsApiKey(Guid businessUnitGuid, string value)
        {
            UpdateOption("GOOGLE_MAPS_API_KEY", value, businessUnitGuid);
        }

        /// <summary>
        /// System-wide flag, read under Guid.Empty.
        /// </summary>
        public static bool GetEnableAuditing(bool bypassCache = false)
        {
            return GetBoolOption("ENABLE_AUDITING", Guid.Empty, bypassCache);
        }

        public static void UpdateEnableAuditing(bool enabled)
        {
            UpdateOption("ENABLE_AUDITING", enabled.ToString(), Guid.Empty);
        }

        public static bool GetEnableAnalytics(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("ENABLE_ANALYTICS", businessUnitGuid, bypassCache);
        }
 
        /// <summary>
        /// Takes the Guid first, like UpdateGoogleMapsApiKey.
        /// </summary>
        public static void UpdateEnableAnalytics(Guid businessUnitGuid, bool enabled)
        {
            UpdateOption("ENABLE_ANALYTICS", enabled.ToString(), businessUnitGuid);
        }

        public static bool GetKeepWorkflowHistory(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("KEEP_WORKFLOW_HISTORY", businessUnitGuid, bypassCache);
        }

        public static void UpdateKeepWorkflowHistory(bool enabled, Guid businessUnitGuid)
        {
            UpdateOption("KEEP_WORKFLOW_HISTORY", enabled.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Reads as 0 when it is missing, so a unit with no stored value gets a minimum length of
        /// 0.
        /// </summary>
        public static int GetMinimumPasswordLength(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("MINIMUM_PASSWORD_LENGTH", businessUnitGuid, bypassCache);
        }

        public static void UpdateMinimumPasswordLength(int length, Guid businessUnitGuid)
        {
            UpdateOption("MINIMUM_PASSWORD_LENGTH", length.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Stored per unit under MINIMUM_NUMERIC_CHARACTERS as plain integer text.
        /// </summary>
        public static void UpdateMinimumNumericCharacters(int minCharacters, Guid businessUnitGuid)
        {
            UpdateOption("MINIMUM_NUMERIC_CHARACTERS", minCharacters.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Reads as 0 when it is missing.
        /// </summary>
        public static int GetInvalidPasswordAttempts(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("INVALID_PASSWORD_ATTEMPTS", businessUnitGuid, bypassCache);
        }

        public static void UpdateInvalidPasswordAttempts(int invalidPasswordAttempts, Guid businessUnitGuid)
        {
            UpdateOption("INVALID_PASSWORD_ATTEMPTS", invalidPasswordAttempts.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Reads as 0 when it is missing.
        /// </summary>
        public static int GetPasswordHistoryCount(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("PASSWORD_HISTORY_COUNT", businessUnitGuid, bypassCache);
        }

        public static void UpdatePasswordHistoryCount(int minCharacters, Guid businessUnitGuid)
        {
            UpdateOption("PASSWORD_HISTORY_COUNT", minCharacters.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Reads as 0 when it is missing. The unit of the number is left to callers.
        /// </summary>
        public static int GetMaximumPasswordAge(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetIntOption("MAXIMUM_PASSWORD_AGE", businessUnitGuid, bypassCache);
        }

        public static void UpdateMaximumPasswordAge(int minCharacters, Guid businessUnitGuid)
        {
            UpdateOption("MAXIMUM_PASSWORD_AGE", minCharacters.ToString(), businessUnitGuid);
        }

        public static bool GetComplexPasswords(Guid businessUnitGuid, bool bypassCache = false)
        {
            // Uses GetBoolOption, so an empty value or "0"/"1" is handled the same way as the
            // other flags.
            return GetBoolOption("COMPLEX_PASSWORDS", businessUnitGuid, bypassCache);
        }

        public static void UpdateComplexPasswords(bool enabled, Guid businessUnitGuid)
        {
            UpdateOption("COMPLEX_PASSWORDS", enabled.ToString(), businessUnitGuid);
        }

        public static bool GetDisallowCommonPwds(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("DISALLOW_COMMON_PASSWORDS", businessUnitGuid, bypassCache);
        }

        public static void UpdateDisallowCommonPwds(bool enabled, Guid businessUnitGuid)
        {
            UpdateOption("DISALLOW_COMMON_PASSWORDS", enabled.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// System-wide flag, read under Guid.Empty.
        /// </summary>
        public static bool GetEncryptData(bool bypassCache = false)
        {
            return GetBoolOption("ENCRYPT_DATA", Guid.Empty, bypassCache);
        }

        public static void UpdateEncryptData(bool enabled)
        {
            UpdateOption("ENCRYPT_DATA", enabled.ToString(), Guid.Empty);
        }

        /// <summary>
        /// System-wide integer. Reads as 0 when it is missing.
        /// </summary>
        public static int GetWaitTimeBetweenLogonAttempts(bool bypassCache = false)
        {
            return GetIntOption("WAIT_TIME_BETWEEN_LOGON_ATTEMPTS", Guid.Empty, bypassCache);
        }

        public static void UpdateWaitTimeBetweenLogonAttempts(int waitTime)
        {
            UpdateOption("WAIT_TIME_BETWEEN_LOGON_ATTEMPTS", waitTime.ToString(), Guid.Empty);
        }

        /// <summary>
        /// The setter's parameter is days. Reads as 0 when it is missing.
        /// </summary>
        public static int GetGenerationRetention(bool bypassCache = false)
        {
            return GetIntOption("GENERATION_RETENTION", Guid.Empty, bypassCache);
        }

        public static void UpdateGenerationRetention(int days)
        {
            UpdateOption("GENERATION_RETENTION", days.ToString(), Guid.Empty);
        }

        /// <summary>
        /// Same pattern as GenerationRetention: a system-wide count of days, 0 when missing.
        /// </summary>
        public static int GetAuditRetention(bool bypassCache=false)
        {
            return GetIntOption("AUDIT_RETENTION", Guid.Empty, bypassCache);
        }                

        public static void UpdateAuditRetention(int days)
        {
            UpdateOption("AUDIT_RETENTION", days.ToString(), Guid.Empty);
        }

        /// <summary>
        /// Same pattern: a system-wide count of days, 0 when missing.
        /// </summary>
        public static int GetWorkflowRetention(bool bypassCache=false)
        {
            return GetIntOption("WORKFLOW_RETENTION", Guid.Empty, bypassCache);
        }
        
        public static void UpdateWorkflowRetention(int days)
        {
            UpdateOption("WORKFLOW_RETENTION", days.ToString(), Guid.Empty);
        }

        /// <summary>
        /// System-wide text option.
        /// </summary>
        public static string GetUsernameText(bool bypassCache=false)
        {
            return GetOption("USERNAME_TEXT", Guid.Empty, bypassCache);
        }

        public static void UpdateUsernameText(string usernameText)
        {
            UpdateOption("USERNAME_TEXT", usernameText, Guid.Empty);
        }

        /// <summary>
        /// Per-unit text. Gives an empty string when none is stored.
        /// </summary>
        public static string GetSystemName(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("SYSTEM_NAME", businessUnitGuid, bypassCache);
        }

        public static void UpdateSystemName(string name, Guid businessUnitGuid)
        {
            UpdateOption("SYSTEM_NAME", name, businessUnitGuid);
        }

        /// <summary>
        /// The stored text is returned as it was written, with no checks.
        /// </summary>
        public static string GetGoogleAnalytics(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("GOOGLE_ANALYTICS", businessUnitGuid, bypassCache);
        }

        public static void UpdateGoogleAnalytics(string trackingCode, Guid businessUnitGuid)
        {
            UpdateOption("GOOGLE_ANALYTICS", trackingCode, businessUnitGuid);
        }

        public static bool GetShowOptional(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("SHOW_OPTIONAL", businessUnitGuid, bypassCache);
        }

        public static void UpdateShowOptional(bool showOptional, Guid businessUnitGuid)
        {
            UpdateOption("SHOW_OPTIONAL", showOptional.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Goes through GetBoolOption, so "0", "1", "True" and "False" are all accepted.
        /// </summary>
        public static bool GetStoreLocation(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("STORE_LOCATION", businessUnitGuid, bypassCache);
        }

        public static void UpdateStoreLocation(bool storeLocation, Guid businessUnitGuid)
        {
            UpdateOption("STORE_LOCATION", storeLocation.ToString(), businessUnitGuid);
        }

        public static bool GetShowProfilePage(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("SHOW_PROFILE_PAGE", businessUnitGuid, bypassCache);
        }

        public static void UpdateShowProfilePage(bool value, Guid businessUnitGuid)
        {
            UpdateOption("SHOW_PROFILE_PAGE", value.ToString(), businessUnitGuid);
        }

        /// <summary>
        /// Reads as false when missing, so nothing counts as production until the option is stored
        /// as true.
        /// </summary>
        public static bool GetDocuSignProductionEnvironment(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("DOCUSIGN_PRODUCTION_ENVIRONMENT", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignProductionEnvironment(bool value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_PRODUCTION_ENVIRONMENT", value.ToString(), businessUnitGuid);
        }

        public static bool GetDocuSignLogMode(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("DOCUSIGN_LOG_MODE", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignLogMode(bool value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_LOG_MODE", value.ToString(), businessUnitGuid);
        }

        public static string GetDocuSignAdminAPIUsername(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("DOCUSIGN_ADMIN_API_USERNAME", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignAdminAPIUsername(string value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_ADMIN_API_USERNAME", value, businessUnitGuid);
        }

        public static string GetDocuSignIntegratorKey(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("DOCUSIGN_INTEGRATOR_KEY", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignIntegratorKey(string value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_INTEGRATOR_KEY", value, businessUnitGuid);
        }

        public static string GetDocuSignEmbeddedSigningReturnUrl(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("DOCUSIGN_EMBEDDED_SIGNING_RETURN_URL", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignEmbeddedSigningReturnUrl(string value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_EMBEDDED_SIGNING_RETURN_URL", value, businessUnitGuid);
        }

        /// <summary>
        /// The private key is stored and cached as plain option text, unlike the encrypted push
        /// secrets above.
        /// </summary>
        public static string GetDocuSignRSAPrivateKey(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("DOCUSIGN_RSA_PRIVATE_KEY", businessUnitGuid, bypassCache);
        }

        public static void UpdateDocuSignRSAPrivateKey(string value, Guid businessUnitGuid)
        {
            UpdateOption("DOCUSIGN_RSA_PRIVATE_KEY", value, businessUnitGuid);
        }

        public static string GetGenDocStamp(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetOption("GEN_DOC_STAMP", businessUnitGuid, bypassCache);
        }

        /// <summary>
        /// The Guid comes before the value, as in UpdateGoogleMapsApiKey.
        /// </summary>
        public static void UpdateGenDocStamp(Guid businessUnitGuid, string value)
        {
            UpdateOption("GEN_DOC_STAMP", value, businessUnitGuid);
        }

        /// <summary>
        /// A missing or empty value gives an empty XDocument instead of throwing. Stored text that
        /// is not valid XML makes XDocument.Parse throw.
        /// </summary>
        public static XDocument GetSkinXml(Guid businessUnitGuid, bool bypassCache= false)
        {
            // The raw stored text, which UpdateSkin writes from XDocument.ToString.
            string value = GetOption("SKIN_XML", businessUnitGuid, bypassCache);

            if (!string.IsNullOrEmpty(value))
                return XDocument.Parse(value);
            else
                return new XDocument();
        }

        /// <summary>
        /// XDocument.ToString writes indented XML without the XML declaration, and GetSkinXml
        /// parses that back. A null skin throws NullReferenceException before anything is written.
        /// </summary>
        public static void UpdateSkin(XDocument skin, Guid businessUnitGuid)
        {
            UpdateOption("SKIN_XML", skin.ToString(), businessUnitGuid);
        }

        public static DateTime GetLastLogEmailDate(bool bypassCache = false)
        {
            // Convert.ToDateTime uses the current culture. The value is written in the round-trip
            // "o" form, for example "2020-01-31T00:00:00.0000000Z".
            return Convert.ToDateTime(GetOption("LAST_LOG_EMAIL_DATE_UTC", Guid.Empty, bypassCache));
        }

        /// <summary>
        /// The "o" format keeps the DateTime's Kind. A UTC value ends in "Z", a local one carries
        /// an offset, and an unspecified one has neither. Parsing "Z" or offset text in the getter
        /// gives back a local time.
        /// </summary>
        public static void UpdateLastLogEmailDate(DateTime lastLogEmailDate)
        {
            UpdateOption("LAST_LOG_EMAIL_DATE_UTC", lastLogEmailDate.ToString("o"), Guid.Empty);
        }

        /// <summary>
        /// System-wide text option. There is no setter in this class, so it is only read here.
        /// </summary>
        public static string GetInstanceName(bool bypassCache = false)
        {
            return GetOption("INSTANCE_NAME", Guid.Empty, bypassCache);
        }

        public static string GetInstanceFromAddress(bool bypassCache = false)
        {
            return GetOption("INSTANCE_FROM_ADDRESS", Guid.Empty, bypassCache);
        }

        /// <summary>
        /// System-wide text option. Empty when none is stored.
        /// </summary>
        public static string GetTransactionEmail(bool bypassCache = false)
        {
            return GetOption("TRANSACTION_EMAIL", Guid.Empty, bypassCache);
        }

        public static void UpdateTransactionEmail(string name)
        {
            UpdateOption("TRANSACTION_EMAIL", name, Guid.Empty);
        }

        /// <summary>
        /// Per-unit flag. Reads as false when it is missing.
        /// </summary>
        public static bool GetEnableCommentsPurge(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("ENABLE_COMMENTS_PURGE", businessUnitGuid, bypassCache);
        }

        public static DateTime GetDailyScheduleLastRun(bool bypassCache=false)
        {
            // The date is parsed with the invariant culture to match the fixed "yyyy-MM-dd" form
            // that UpdateDailyScheduleLastRun writes. A missing value makes the parse throw.
            return DateTime.Parse(GetOption("DAILY_SCHEDULE", Guid.Empty, bypassCache), CultureInfo.InvariantCulture);

        }

        public static void UpdateDailyScheduleLastRun(DateTime lastRun)
        {
            // Only the date is stored, so the time of day is lost. For example 14:30 on 31 Jan
            // 2020 is saved as "2020-01-31".
            UpdateOption("DAILY_SCHEDULE", lastRun.ToString("yyyy-MM-dd"), Guid.Empty);
        }

        /// <summary>
        /// System-wide flag, read under Guid.Empty.
        /// </summary>
        public static bool GetLogActions(bool bypassCache = false)
        {
            return GetBoolOption("LOG_ACTIONS", Guid.Empty, bypassCache);
        }

        public static void UpdateLogActions(bool logActions)
        {
            UpdateOption("LOG_ACTIONS", logActions.ToString(), Guid.Empty);
        }

        /// <summary>
        /// Gives 0 for a missing or empty value. Any other text that is not a whole number makes
        /// Convert.ToInt32 throw.
        /// </summary>
        private static int GetIntOption(string optionName, Guid businessUnitGuid, bool bypassCache)
        {
            // The raw text, which may be an empty string for a missing row.
            string value = GetOption(optionName, businessUnitGuid, bypassCache);

            // For example, "30" gives 30. "abc" throws FormatException and "3000000000" throws
            // OverflowException, because it is larger than int can hold.
            if (string.IsNullOrEmpty(value))
                return 0;
            else
                return Convert.ToInt32(value);
        }

        /// <summary>
        /// Takes "0" and "1" as well as "True"/"False" in any case, the form bool.ToString writes.
        /// Missing or empty counts as false, and any other text makes Convert.ToBoolean throw.
        /// </summary>
        private static bool GetBoolOption(string optionName, Guid businessUnitGuid, bool bypassCache)
        {
            // The raw text, which may be an empty string for a missing row.
            string value = GetOption(optionName, businessUnitGuid, bypassCache);

            // Only the exact strings "0" and "1" are caught here. For example, "01" goes on to
            // Convert.ToBoolean and throws FormatException.
            if (string.IsNullOrEmpty(value) || value == "0")
                return false;
            else if (value == "1")
                return true;
            else 
                return Convert.ToBoolean(value);
        }

        /// <summary>
        /// Reads one option for a business unit, using Guid.Empty for system-wide options, and
        /// caches the raw string for five seconds under the unit plus the option name. A missing
        /// row is cached as an empty string, so the database is not queried again for that option
        /// until the entry expires.
        /// </summary>
        private static string GetOption(string optionName, Guid businessUnitGuid, bool bypassCache)
        {
            // The unit's Guid string comes before the option name, so the same option held by
            // different business units never shares a cache entry.
            string cacheKey = $"{businessUnitGuid}{optionName}";

            // The indexer gives null for a key that is absent or has expired, and that is what
            // triggers a database read.
            var cached = m_Cache[cacheKey];
            // Setting bypassCache forces a database read and then also replaces the cached value,
            // so the next cached read sees the fresh value as well.
            if (cached is null || bypassCache)
            {
                // The using block disposes the reader once the single value has been read.
                using (var dr = Dal.DataService.Instance().GetGlobalOption(DbUtils.Conn(), optionName, businessUnitGuid))
                {
                    // Only the first row is read. Any more rows the data layer returns are
                    // ignored.
                    if(dr.Read())
                    {
                        // A database NULL turns into an empty string through ToString, so it reads
                        // the same as a missing row.
                        cached = dr["OptionValue"].ToString();
                    }
                    else
                    {
                        // An empty string marks a row that does not exist and is not null, so it
                        // is cached like any other value and is not treated as a cache miss on the
                        // next call.
                        cached = "";
                    }
                }

                // Storing for 5 seconds is to avoid hammering the database on every HTML page load.
                var policy = new CacheItemPolicy
                {
                    AbsoluteExpiration = DateTimeOffset.UtcNow.AddSeconds(5)
                };
                // Set replaces any existing entry. Callers that miss at the same time each query
                // the database and write in turn, and the last write stays.
                m_Cache.Set(cacheKey, cached, policy);
            }

            // The cache holds strings only, so this conversion just gives back the stored value.
            return Convert.ToString(cached);
        }

        /// <summary>
        /// Writes the value to the database first and only then drops the cache entry, so a read in
        /// between cannot store the old value again after the update. Other processes keep their
        /// own caches and may serve the old value for up to five seconds.
        /// </summary>
        private static void UpdateOption(string optionName, string value, Guid businessUnitGuid)
        {
            // Must match the key built in GetOption exactly, or Remove would miss the cached
            // entry.
            string cacheKey = $"{businessUnitGuid}{optionName}";

            // If this write throws, the Remove below is not reached, and the old cached value
            // stays until it expires.
            Dal.DataService.Instance().UpdateGlobalOption(DbUtils.Conn(), optionName, value, businessUnitGuid);

            // Removing a key that is not cached does nothing, so updating an option that was never
            // read is fine.
            m_Cache.Remove(cacheKey);
        }

        /// <summary>
        /// Per-unit flag. Reads as false when it is missing.
        /// </summary>
        public static bool GetEscapeExcelFormula(Guid businessUnitGuid, bool bypassCache = false)
        {
            return GetBoolOption("ESCAPE_EXCEL_FORMULA", businessUnitGuid, bypassCache);
        }

        public static void UpdateEscapeExcelFormula(bool value, Guid businessUnitGuid)
        {
            // Writes "True" or "False", which GetBoolOption reads back.
            UpdateOption("ESCAPE_EXCEL_FORMULA", value.ToString(), businessUnitGuid);
        }
    }
}
