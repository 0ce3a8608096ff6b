/*
 * Authenticates sign-ins against an LDAP directory and mirrors the directory account into the
 * application's users, address book and external groups. A sign-in first binds with the user's own
 * credentials. It then reads the user's entry and group names with the configured query account
 * and expands nested groups. Those names are matched case-insensitively against the business
 * unit's external groups before the local user is created or updated and subscribed. A separate
 * sync path walks the external groups, the groups found under them and their members, creating
 * missing local users. Paths and filters come from the nested Settings object, read once per
 * instance, and each run's log text reaches the event log only when LDAP logging is on.
 */
#region
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Controller;
using Cybevex.DataObjects;
using Cybevex.Extension.IdentityExtension;
using Cybevex.Model;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Group = Cybevex.Model.Group;
using User = Cybevex.DataObjects.User;
using System.Globalization;
using Cybevex.Data.Service;
using Microsoft.Security.Application;
using GroupCollection = Cybevex.Model.GroupCollection;
using Encoder = Microsoft.Security.Application.Encoder;
#endregion
namespace Cybevex.Extension.IdentityBuiltin
{
    /// <summary>
    /// Serves both as the forms sign-in extension and as the directory sync provider; both roles
    /// share the one Settings instance, and the sync also sets the m_IsSyncing flag.
    /// </summary>
    public class LDAPIdentity : FormsIdentityExtension, IDirectorySync
    {
        /// <summary>
        /// Holds what one sign-in learns about the directory user. Profile is a list rather than a
        /// dictionary, so a multi-valued attribute keeps each value as its own pair under a
        /// repeated key. GroupMemberships uses the default case-sensitive comparison, so names
        /// differing only in case are both kept.
        /// </summary>
        private class LdapUser
        {
            public List<KeyValuePair<string, object>> Profile = new List<KeyValuePair<string, object>>();
            public HashSet<string> GroupMemberships = new HashSet<string>();
        }

        /// <summary>
        /// Reads every LDAP option once and applies a default for each missing key. It then turns
        /// the path and filter templates into concrete strings per call. Filter builders escape
        /// each substituted value, while path builders place the domain only after the server part.
        /// </summary>
        private class Settings
        {
            /// <summary>
            /// The placeholders are substituted with string.Replace, which matches
            /// case-sensitively, so templates must spell them exactly as written here.
            /// </summary>
            private const string USERDOMIANTAG = "{{domain}}";
            private const string USERUSERNAMETAG = "{{username}}";
            private const string GROUPNAMETAG = "{{groupname}}";
            private const string GROUPDISTINGUISHEDNAMETAG = "{{groupdistinguishedname}}";

            public bool Logging;
            private readonly string LdapPath;
            /// <summary>
            /// AuthenticationType is used only for the user's own bind in LDAPAuthenticate; every
            /// later search uses QueryAuthenticationType.
            /// </summary>
            public readonly AuthenticationTypes AuthenticationType;
            /// <summary>
            /// Template for the name sent in the user's own bind; whether it contains {{domain}}
            /// decides RequiresDomain.
            /// </summary>
            private readonly string UserAuthUsername;
            public readonly AuthenticationTypes QueryAuthenticationType;
            /// <summary>
            /// Query account used for every search after the user's bind and for the sync; either
            /// value is null when its key is absent.
            /// </summary>
            public readonly string QueryUsername;
            public readonly string QueryPassword;
            private readonly string UserLdapPath;
            private readonly string UserFilter;
            public readonly bool AddActiveDirectoryPrimaryGroup;
            public readonly string UserGroupMembershipAttribute;
            private readonly string UserGroupLdapPath;
            private readonly string UserGroupEntitiesFilter;
            /// <summary>
            /// Attribute read for group names, also passed as the component name to
            /// GetFirstPropertyValueFromDn, which throws unless the name has exactly two letters;
            /// the default cn meets that.
            /// </summary>
            public readonly string UserGroupNameProperty;
            private readonly string ParentGroupLdapPath;
            private readonly string ParentGroupEntityFilter;
            /// <summary>
            /// Filled from the key Authentication:LDAP:UserGroupAttribute, not from a key named
            /// after this field.
            /// </summary>
            public readonly string ParentGroupMembershipAttribute;
            private readonly string SyncLdapPath;
            private readonly string SyncGroupFilter;
            public readonly string SyncGroupDistinguishedNameAttribute;
            private readonly string SyncParentGroupFilter;
            private readonly string SyncGroupMemberFilter;
            public readonly string SyncMemberUsernameAttribute;
            public readonly string SyncMemberDistinguishedNameAttribute;

            /// <summary>
            /// Runs when the outer class is constructed, because m_Settings is a field initializer;
            /// a value that Enum.Parse rejects therefore makes construction of the extension itself
            /// throw.
            /// </summary>
            public Settings()
            {
                // Configuration is taken from the service locator, so an IConfigurationRoot must
                // be registered before the first instance is created.
                var configuration = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
                // A missing or unparseable value leaves Logging false, which keeps every log guard
                // in the outer class switched off.
                if (!bool.TryParse(configuration["Authentication:LDAP:Logging"], out Logging))
                {
                    Logging = false;
                }
                LdapPath = configuration["Authentication:LDAP:LdapPath"];
                if (!string.IsNullOrEmpty(configuration["Authentication:LDAP:AuthenticationType"]))
                {
                    // Parsing ignores case, so 'secure' and 'Secure' give the same flag; a name
                    // that is not a member of AuthenticationTypes throws.
                    AuthenticationType = (AuthenticationTypes)Enum.Parse(typeof(AuthenticationTypes), configuration["Authentication:LDAP:AuthenticationType"], true);
                }
                else
                {
                    AuthenticationType = AuthenticationTypes.Secure;
                }
                // With the default the bind name is the bare username and RequiresDomain is false;
                // a template such as '{{domain}}\{{username}}' turns the domain requirement on.
                UserAuthUsername = configuration["Authentication:LDAP:UserAuthUsername"] ?? USERUSERNAMETAG;
                QueryUsername = configuration["Authentication:LDAP:Username"];
                QueryPassword = configuration["Authentication:LDAP:Password"];
                if (!string.IsNullOrEmpty(configuration["Authentication:LDAP:QueryAuthenticationType"]))
                {
                    QueryAuthenticationType = (AuthenticationTypes)Enum.Parse(typeof(AuthenticationTypes), configuration["Authentication:LDAP:QueryAuthenticationType"], true);
                }
                else
                {
                    QueryAuthenticationType = AuthenticationTypes.Secure;
                }
                UserLdapPath = configuration["Authentication:LDAP:UserLdapPath"] ?? null;
                // The default filter finds a person whose sAMAccountName equals the escaped
                // username.
                UserFilter = configuration["Authentication:LDAP:UserFilter"] ?? "(&(ObjectClass=person)(sAMAccountName={{username}}))";
                // Unlike Logging, a missing or unparseable value here turns the primary-group
                // lookup on.
                if (!bool.TryParse(configuration["Authentication:LDAP:AddActiveDirectoryPrimaryGroup"], out AddActiveDirectoryPrimaryGroup))
                {
                    AddActiveDirectoryPrimaryGroup = true;
                }
                // Which group source is used depends only on whether this filter is set.
                UserGroupEntitiesFilter = configuration["Authentication:LDAP:UserGroupEntitiesFilter"] ?? null;
                // UserGroupEntitiesFilter must already be assigned here, because
                // SourceGroupsFromUserProfile reads it; only the settings of the chosen group
                // source are loaded, the other stays null.
                if (SourceGroupsFromUserProfile)
                {
                    UserGroupMembershipAttribute = configuration["Authentication:LDAP:UserGroupMembershipAttribute"] ?? "memberOf";
                }
                else
                {
                    UserGroupLdapPath = configuration["Authentication:LDAP:UserGroupLdapPath"] ?? null;
                }
                UserGroupNameProperty = configuration["Authentication:LDAP:UserGroupNameProperty"] ?? "cn";
                ParentGroupLdapPath = configuration["Authentication:LDAP:ParentGroupLdapPath"] ?? null;
                // The default finds a group whose sAMAccountName equals the name supplied by
                // GetParentGroupsRecursive, which takes that name from the component parsed out of
                // a DN.
                ParentGroupEntityFilter = configuration["Authentication:LDAP:ParentGroupEntityFilter"] ?? "(&(ObjectClass=group)(sAMAccountName={{groupname}}))";
                ParentGroupMembershipAttribute = configuration["Authentication:LDAP:UserGroupAttribute"] ?? "memberOf";
                SyncLdapPath = configuration["Authentication:LDAP:SyncLdapPath"] ?? null;
                // The sync default finds a group by its cn equal to the external group's name.
                SyncGroupFilter = configuration["Authentication:LDAP:SyncGroupFilter"] ?? "(&(objectCategory=group)(cn={{groupname}}))";
                SyncGroupDistinguishedNameAttribute = configuration["Authentication:LDAP:SyncGroupDistinguishedNameAttribute"] ?? "distinguishedName";
                // Both sync defaults match entries whose memberof holds a given group DN: groups
                // for this filter, persons for the member filter below.
                SyncParentGroupFilter = configuration["Authentication:LDAP:SyncParentGroupFilter"] ?? "(&(ObjectCategory=group)(memberof={{groupdistinguishedname}}))";
                SyncGroupMemberFilter = configuration["Authentication:LDAP:SyncGroupMemberFilter"] ?? "(&(ObjectCategory=person)(memberof={{groupdistinguishedname}}))";
                SyncMemberUsernameAttribute = configuration["Authentication:LDAP:SyncMemberUserNameAttribute"] ?? "samAccountName";
                SyncMemberDistinguishedNameAttribute = configuration["Authentication:LDAP:SyncMemberDistinguishedNameAttribute"] ?? "distinguishedName";
                // Settings are logged last, after every field is set, since LogSettings also calls
                // GetSyncLdapPath and reads the computed properties.
                if (Logging)
                {
                    LogSettings();
                }
            }

            /// <summary>
            /// Writes one Information event listing the effective settings after defaults; the
            /// fields of the unused group source print as empty because concatenating null gives an
            /// empty string.
            /// </summary>
            private void LogSettings()
            {
                var log = new StringBuilder();
                log.AppendLine("LDAP AUTHENTICATION SETTINGS");
                log.AppendLine("General");
                log.AppendLine("logmode: " + Logging.ToString());
                log.AppendLine("User Authentication");
                log.AppendLine("ldappath: " + LdapPath);
                log.AppendLine("authenticationtype: " + AuthenticationType.ToString());
                log.AppendLine("Queries");
                log.AppendLine("queryauthenticationtype: " + QueryAuthenticationType.ToString());
                log.AppendLine("username: " + (!string.IsNullOrEmpty(QueryUsername) ? QueryUsername : string.Empty));
                // The query password is replaced by one asterisk per character, so only its length
                // reaches the log.
                log.AppendLine("password: " + (!string.IsNullOrEmpty(QueryPassword) ? (new string('*', QueryPassword.Length)) : string.Empty));
                log.AppendLine("User Entity Query");
                log.AppendLine("userldappath: " + UserLdapPath);
                log.AppendLine("userfilter: " + UserFilter);
                log.AppendLine("Group Memberships");
                log.AppendLine("addactivedirectoryprimarygroup: " + AddActiveDirectoryPrimaryGroup.ToString());
                log.AppendLine("Group Membership Attribute");
                log.AppendLine("usergroupmembershipattribute: " + UserGroupMembershipAttribute);
                log.AppendLine("Group Membership Entities Query");
                log.AppendLine("usergroupldappath: " + UserGroupLdapPath);
                log.AppendLine("usergroupentitiesfilter: " + UserGroupEntitiesFilter);
                log.AppendLine("usergroupnameattribute: " + UserGroupNameProperty);
                log.AppendLine("Parent Group Query");
                log.AppendLine("parentgroupldappath: " + ParentGroupLdapPath);
                log.AppendLine("parentgroupentityfilter: " + ParentGroupEntityFilter);
                log.AppendLine("parentgroupmembershipattribute: " + ParentGroupMembershipAttribute);
                log.AppendLine("Sync");
                log.AppendLine("SyncLdapPath: " + GetSyncLdapPath());
                log.AppendLine("SyncGroupFilter: " + SyncGroupFilter);
                log.AppendLine("SyncGroupDistinguishedNameAttribute: " + SyncGroupDistinguishedNameAttribute);
                log.AppendLine("SyncParentGroupFilter: " + SyncParentGroupFilter);
                log.AppendLine("SyncGroupMemberFilter: " + SyncGroupMemberFilter);
                log.AppendLine("SyncMemberUsernameAttribute " + SyncMemberUsernameAttribute);
                log.AppendLine("SyncMemberDistinguishedNameAttribute " + SyncMemberDistinguishedNameAttribute);
                log.AppendLine("Other");
                log.AppendLine("RequiresDomain: " + RequiresDomain.ToString());
                log.AppendLine("SourceGroupsFromUserProfile: " + SourceGroupsFromUserProfile.ToString());

                EventLogController.Log(log.ToString(), Model.EventLevel.Information);
            }

            /// <summary>
            /// True when the bind template names {{domain}} anywhere, ignoring case; ExtractDomain,
            /// ExtractUsername, FormatUserName, UpdateTalrarixUser and the sync all change their
            /// name handling on it.
            /// </summary>
            public bool RequiresDomain
            {
                get
                {
                    return UserAuthUsername.IndexOf(USERDOMIANTAG, StringComparison.OrdinalIgnoreCase) >= 0;
                }
            }

            /// <summary>
            /// Bind path for the sign-in, and the fallback for the user, group and parent group
            /// paths when those are not configured.
            /// </summary>
            public string GetLdapPath(string domain)
            {
                return ReplaceDomain(LdapPath, domain);
            }

            // The login name's domain fills the placeholder only after the path's server part
            // ("LDAP://server/"), so it cannot choose the directory server. In the server part
            // the placeholder stays empty, as for a sign-in without a domain and for the sync.
            private static string ReplaceDomain(string path, string domain)
            {
                var serverEnd = path.IndexOf('/', path.IndexOf("//", StringComparison.Ordinal) + 2);
                // No '/' after the server means the whole path counts as server part, so the
                // placeholder is removed everywhere.
                if (serverEnd < 0)
                {
                    serverEnd = path.Length;
                }
                return path.Substring(0, serverEnd).Replace(USERDOMIANTAG, string.Empty) + path.Substring(serverEnd).Replace(USERDOMIANTAG, domain);
            }

            public string GetUserAuthUsername(string domain, string username)
            {
                // Checked here as well as in ExtractDomain, so a caller passing an empty domain
                // still fails before any bind.
                if (RequiresDomain && string.IsNullOrEmpty(domain))
                {
                    throw new Exception("Required domain is missing");
                }
                return UserAuthUsername.Replace(USERDOMIANTAG, domain).Replace(USERUSERNAMETAG, username);
            }

            /// <summary>
            /// Falls back to the bind path template when no separate user path is set; the domain
            /// is placed by the same rule either way.
            /// </summary>
            public string GetUserLdapPath(string domain)
            {
                if (string.IsNullOrEmpty(UserLdapPath))
                {
                    return GetLdapPath(domain);
                }
                return ReplaceDomain(UserLdapPath, domain);
            }

            /// <summary>
            /// Values are escaped before substitution so they match as literal text rather than
            /// being read as filter syntax; with the default filter, 'user1' gives
            /// '(&amp;(ObjectClass=person)(sAMAccountName=user1))'.
            /// </summary>
            public string GetUserFilter(string domain, string username)
            {
                return UserFilter.Replace(USERDOMIANTAG, Encoder.LdapFilterEncode(domain)).Replace(USERUSERNAMETAG, Encoder.LdapFilterEncode(username));
            }

            /// <summary>
            /// True when no group search filter is configured; groups are then read from the values
            /// of UserGroupMembershipAttribute on the user entry instead of from a second search.
            /// </summary>
            public bool SourceGroupsFromUserProfile
            {
                get
                {
                    return string.IsNullOrEmpty(UserGroupEntitiesFilter);
                }
            }

            /// <summary>
            /// Falls back to the bind path template when no group path is set; also used for the
            /// primary group search.
            /// </summary>
            public string GetGroupLdapPath(string domain)
            {
                if (string.IsNullOrEmpty(UserGroupLdapPath))
                {
                    return GetLdapPath(domain);
                }
                return ReplaceDomain(UserGroupLdapPath, domain);
            }

            /// <summary>
            /// Called only when SourceGroupsFromUserProfile is false, which means
            /// UserGroupEntitiesFilter is non-empty here.
            /// </summary>
            public string GetGroupFilter(string domain, string username)
            {
                return UserGroupEntitiesFilter.Replace(USERDOMIANTAG, Encoder.LdapFilterEncode(domain)).Replace(USERUSERNAMETAG, Encoder.LdapFilterEncode(username));
            }

            /// <summary>
            /// Falls back to the bind path template when no parent group path is set.
            /// </summary>
            public string GetParentGroupLdapPath(string domain)
            {
                if (string.IsNullOrEmpty(ParentGroupLdapPath))
                {
                    return GetLdapPath(domain);
                }
                return ReplaceDomain(ParentGroupLdapPath, domain);
            }

            /// <summary>
            /// Fills {{domain}} and {{groupname}}, each escaped; {{username}} is not replaced in
            /// this template.
            /// </summary>
            public string GetParentGroupEntityFilter(string domain, string groupName)
            {
                return ParentGroupEntityFilter.Replace(USERDOMIANTAG, Encoder.LdapFilterEncode(domain)).Replace(GROUPNAMETAG, Encoder.LdapFilterEncode(groupName));
            }

            /// <summary>
            /// The sync has no login and so no domain. The fallback passes an empty domain, which
            /// removes {{domain}} from the bind path. A configured SyncLdapPath is returned
            /// verbatim with no placeholder replacement.
            /// </summary>
            public string GetSyncLdapPath()
            {
                if (string.IsNullOrEmpty(SyncLdapPath))
                {
                    return GetLdapPath(string.Empty);
                }
                return SyncLdapPath;
            }

            public string GetSyncGroupFilter(string groupName)
            {
                return SyncGroupFilter.Replace(GROUPNAMETAG, Encoder.LdapFilterEncode(groupName));
            }

            /// <summary>
            /// The DN comes from the directory, yet it is still escaped, since a DN can contain
            /// characters that are special in filters.
            /// </summary>
            public string GetSyncParentGroupFilter(string distinguishedGroupName)
            {
                return SyncParentGroupFilter.Replace(GROUPDISTINGUISHEDNAMETAG, Encoder.LdapFilterEncode(distinguishedGroupName));
            }

            public string GetSyncGroupMemberFilter(string distinguishedGroupName)
            {
                return SyncGroupMemberFilter.Replace(GROUPDISTINGUISHEDNAMETAG, Encoder.LdapFilterEncode(distinguishedGroupName));
            }
        }

        /// <summary>
        /// Built once per LDAPIdentity, so configuration changes take effect only for a new
        /// instance.
        /// </summary>
        private readonly Settings m_Settings = new Settings();

        /// <summary>
        /// A constant Guid and the name LDAP identify this extension to the host.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } =
             new ExtensionIdentity
             {
                 Id = new Guid("6DC7F9DE-4B77-4ED2-8DF1-C7982816FF8D"),
                 Name = "LDAP"
             };

        /// <summary>
        /// Returns the local user's Guid on success and Guid.Empty on any failure. Every exception,
        /// from an empty password to a missing group or a directory error, is caught here and only
        /// written to the log, so callers get no reason. The work runs synchronously and the result
        /// is wrapped in a completed task.
        /// </summary>
        public async override Task<Guid> ValidateAndGetUserAsync(string username, string password)
        {
            Guid userGuid = Guid.Empty;
            var log = new StringBuilder();
            try
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine("LDAP VALIDATE START (" + username + ")");
                }
                // Rejected before the name is split and before any directory contact.
                if (string.IsNullOrEmpty(username) || string.IsNullOrEmpty(password))
                {
                    throw new Exception("Username or Password is empty");
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine("Process Username");
                }
                var domain = ExtractDomain(username);
                username = ExtractUsername(username);
                if (m_Settings.Logging)
                {
                    log.AppendLine("Domain: '" + domain + "'");
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine("Username: '" + username + "'");
                }
                // The bind proves the password first; only after it succeeds are the profile and
                // groups read with the query account and the local user written. If the bind
                // throws, no local data changes.
                LDAPAuthenticate(log, domain, username, password);
                userGuid = UpdateTalrarixUser(log, domain, username);
                if (m_Settings.Logging)
                {
                    log.AppendLine("LDAP VALIDATE END");
                }
            }
            catch (Exception ex)
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.Message);
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.StackTrace);
                }
            }
            finally
            {
                // The outcome is judged only by the Guid: a non-empty one logs as Information,
                // anything else, including every caught exception, as Errored.
                if (m_Settings.Logging)
                {
                    if (userGuid != Guid.Empty)
                    {
                        EventLogController.Log(log.ToString(), Model.EventLevel.Information);
                    }
                    else
                    {
                        EventLogController.Log(log.ToString(), Model.EventLevel.Errored);
                    }
                }
            }

            return await Task.FromResult(userGuid);
        }

        /// <summary>
        /// Returns the text before the first backslash. A name without one is accepted with an
        /// empty domain only when the bind template has no {{domain}}.
        /// </summary>
        private string ExtractDomain(string username)
        {
            if (username.Contains(@"\"))
            {
                return username.Substring(0, username.IndexOf(@"\"));
            }
            if (m_Settings.RequiresDomain)
            {
                throw new Exception("Username must be in the format domain\\username");
            }
            return string.Empty;
        }
        /// <summary>
        /// Returns the text after the first backslash, so 'a\b\c' gives 'b\c' while ExtractDomain
        /// gives 'a'.
        /// </summary>
        private string ExtractUsername(string username)
        {
            if (username.Contains(@"\"))
            {
                return username.Substring(username.IndexOf(@"\") + 1);
            }
            if (m_Settings.RequiresDomain)
            {
                throw new Exception("Username must be in the format domain\\username");
            }
            return username;
        }

        public override string FormatUserName(string username)
        {
            if (username == null) { return ""; }
            if (username.Contains(@"\") && !m_Settings.RequiresDomain)
            {
                return username.Substring(username.IndexOf(@"\") + 1).ToLower();
            }
            else
            {
                return username.ToLower();
            }
        }

        private void LDAPAuthenticate(StringBuilder log, string domain, string username, string password)
        {
            if (m_Settings.Logging)
            {
                log.AppendLine("LDAP AUTHENTICATION");
            }
            var ldapPath = m_Settings.GetLdapPath(domain);
            // The username argument is replaced by the bind name built from the template, so the
            // log shows the name actually sent to the directory.
            username = m_Settings.GetUserAuthUsername(domain, username);
            if (m_Settings.Logging)
            {
                log.AppendLine("ldapPath: " + ldapPath);
            }
            if (m_Settings.Logging)
            {
                log.AppendLine("username: " + username);
            }
            // Binds with the user's own password and AuthenticationType, unlike every later
            // search, which runs under the query account.
            using (DirectoryEntry entry = new DirectoryEntry(ldapPath, username, password, m_Settings.AuthenticationType))
            {
                var queryStart = DateTime.UtcNow;
                // DirectoryEntry binds lazily, so reading NativeObject forces the bind. Wrong
                // credentials or an unreachable server throw here and end the sign-in; the value
                // itself is not used.
                var nativeObject = entry.NativeObject;
                if (m_Settings.Logging)
                {
                    log.AppendLine("LDAP User Authenticated");
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                }
            }
        }

        /// <summary>
        /// Sign-in overload: the business unit comes from DetermineBusinessUnit, whereas
        /// SingleStart supplies one directly.
        /// </summary>
        private Guid UpdateTalrarixUser(StringBuilder log, string domain, string username)
        {
            return UpdateTalrarixUser(log, domain, username, DetermineBusinessUnit());
        }

        /// <summary>
        /// Reads the directory profile, checks group access and loads or prepares the local user.
        /// It then writes profile and address, and finally aligns external group subscriptions.
        /// Every step before UpdateUserProfile can throw without writing anything.
        /// </summary>
        private Guid UpdateTalrarixUser(StringBuilder log, string domain, string username, Guid businessUnitGuid)
        {
            var ldapUser = GetLdapUserProfile(log, domain, username);
            // The business unit's external groups are what directory group names are compared
            // with; they are loaded before the access check, which needs them.
            GroupCollection talrarixExternalGroups = GroupController.GetWindowsGroups(businessUnitGuid);

            if (m_Settings.RequiresDomain)
            {
                username = domain + @"\" + username;
            }
            // Throws unless at least one directory group name equals an external group name
            // ignoring case, so a user outside every external group is never created or updated.
            // Its boolean result is not used.
            ConfirmBusinessUnitAccess(ldapUser, talrarixExternalGroups);

            User endUser = new User("", "");

            var actualUser = UserController.FindUserByUsername(businessUnitGuid, username);
            if (actualUser != null)
            {
                // A disabled local account fails the sign-in even though the directory accepted
                // the password.
                if (actualUser.IsDisabled)
                {
                    throw new Exception("User " + username + " is disabled");
                }
                endUser.Load(actualUser.UserId, User.IDTypeEnum.typeUserID);
            }
            else
            {
                // ID 0 marks a user not stored yet; UpdateUserProfile saves it and the ID is
                // checked right after.
                endUser.ID = 0;
                endUser.Username = username;
                endUser.WinNTUser = true;
                endUser.BusinessUnitGuid = businessUnitGuid;
            }

            UpdateUserProfile(log, businessUnitGuid, endUser, ldapUser);
            // An ID still 0 after saving means the create failed; stopping here keeps the group
            // loop below from working on an unsaved user.
            if (endUser.ID == 0)
            {
                throw new Exception("Unable to create user " + username);
            }

            // Each external group is tested against the expanded directory set, which holds direct
            // groups, their ancestors and the primary group, comparing names ignoring case.
            foreach (Group talrarixExternalGroup in talrarixExternalGroups)
            {
                if (ldapUser.GroupMemberships.Any(ldapGroup => String.Equals(ldapGroup, talrarixExternalGroup.Name,
                    StringComparison.OrdinalIgnoreCase)))
                {
                    // UserGroups is indexed by the group id as text; a null entry means no link
                    // exists yet, so the subscription is added only once.
                    if (endUser.UserGroups[talrarixExternalGroup.GroupId.ToString()] == null)
                    {
                        endUser.SubscribeUserGroup(talrarixExternalGroup.GroupId, false);
                    }
                }
                else
                {
                    if (endUser.UserGroups[talrarixExternalGroup.GroupId.ToString()] == null)
                    {
                        endUser.UnsubscribeUserGroup(talrarixExternalGroup.GroupId);
                    }
                }
            }
            return endUser.UserGuid;
        }

        /// <summary>
        /// Builds the LdapUser in four steps: the user entry's attributes, the direct group names
        /// from one of two sources, all parent groups, and optionally the primary group. It throws
        /// when the user is not found exactly once or has no direct groups, before any local
        /// change.
        /// </summary>
        private LdapUser GetLdapUserProfile(StringBuilder log, string domain, string username)
        {
            if (m_Settings.Logging)
            {
                log.AppendLine("USER PROFILE LDAP QUERY");
            }
            var ldapUser = new LdapUser();
            var userProfileLdapPath = m_Settings.GetUserLdapPath(domain);
            var userProfileFilter = m_Settings.GetUserFilter(domain, username);
            if (m_Settings.Logging)
            {
                log.AppendLine("userProfileLdapPath: " + userProfileLdapPath);
            }
            if (m_Settings.Logging)
            {
                log.AppendLine("userProfileFilter: " + userProfileFilter);
            }
            // Searches run under the query account and QueryAuthenticationType, not the
            // credentials the user signed in with.
            using (DirectoryEntry entry = new DirectoryEntry(userProfileLdapPath, m_Settings.QueryUsername, m_Settings.QueryPassword, m_Settings.QueryAuthenticationType))
            {
                using (DirectorySearcher searcher = new DirectorySearcher(entry))
                {
                    searcher.SearchScope = SearchScope.Subtree;
                    // Referral chasing lets the search follow referrals to entries held in other
                    // partitions or domains.
                    searcher.ReferralChasing = ReferralChasingOption.All;
                    searcher.Filter = userProfileFilter;
                    var queryStart = DateTime.UtcNow;
                    using (SearchResultCollection searchResults = searcher.FindAll())
                    {
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                        }
                        // Zero matches and several matches both fail the sign-in, since with
                        // several there would be no single entry to take attributes and groups
                        // from.
                        if (searchResults.Count == 1)
                        {
                            // Every value of every returned attribute is copied, so a membership
                            // attribute listing three groups yields three Profile pairs with the
                            // same key.
                            foreach (string propertyName in searchResults[0].Properties.PropertyNames)
                            {
                                foreach (var propertyValue in searchResults[0].Properties[propertyName])
                                {
                                    if (m_Settings.Logging)
                                    {
                                        log.AppendLine(propertyName + ": " + propertyValue.ToString());
                                    }
                                    ldapUser.Profile.Add(new KeyValuePair<string, object>(propertyName, propertyValue));
                                }
                            }
                        }
                        else
                        {
                            throw new Exception("User Directory Search returned " + searchResults.Count + "result(s). Must return exactly 1 result.");
                        }
                    }
                }
            }

            if (m_Settings.Logging)
            {
                log.AppendLine("USERGROUPS");
            }
            if (m_Settings.SourceGroupsFromUserProfile)
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine("RETRIEVE GROUPS FROM USER PROFILE");
                }
                // Takes every value of the membership attribute, matching the key ignoring case.
                // Each value is a DN such as 'CN=Sales,OU=Groups,DC=corp,DC=local', from which the
                // name component yields 'Sales'.
                foreach (var userGroup in ldapUser.Profile.FindAll(a => string.Equals(a.Key, m_Settings.UserGroupMembershipAttribute, StringComparison.OrdinalIgnoreCase)).Select(g => g.Value).ToList())
                {
                    var groupEntityName = GetFirstPropertyValueFromDn(log, m_Settings.UserGroupNameProperty, userGroup.ToString());
                    // A DN without the name component gives null and is skipped.
                    if (!string.IsNullOrEmpty(groupEntityName))
                    {
                        ldapUser.GroupMemberships.Add(groupEntityName);
                    }
                }
            }
            else
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine("USER GROUPS LDAP QUERY");
                }
                var userGroupldapPath = m_Settings.GetGroupLdapPath(domain);
                var userGroupFilter = m_Settings.GetGroupFilter(domain, username);
                if (m_Settings.Logging)
                {
                    log.AppendLine("userGroupldapPath: " + userGroupldapPath);
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine("userGroupFilter: " + userGroupFilter);
                }
                using (DirectoryEntry entry = new DirectoryEntry(userGroupldapPath, m_Settings.QueryUsername, m_Settings.QueryPassword, m_Settings.QueryAuthenticationType))
                {
                    using (DirectorySearcher searcher = new DirectorySearcher(entry))
                    {
                        searcher.SearchScope = SearchScope.Subtree;
                        searcher.ReferralChasing = ReferralChasingOption.All;
                        // The filter is rebuilt from the same inputs, so it equals the
                        // userGroupFilter logged above.
                        searcher.Filter = m_Settings.GetGroupFilter(domain, username);
                        // Only the name attribute is requested, which is all the loop below reads.
                        searcher.PropertiesToLoad.Add(m_Settings.UserGroupNameProperty);
                        var queryStart = DateTime.UtcNow;
                        using (SearchResultCollection result = searcher.FindAll())
                        {
                            if (m_Settings.Logging)
                            {
                                log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                            }
                            for (var i = 0; i < result.Count; i++)
                            {
                                foreach (var propertyName in result[i].Properties.PropertyNames)
                                {
                                    // Returned property names may differ in case from the
                                    // configured name, hence the case-insensitive comparison.
                                    if (string.Equals((string)propertyName, m_Settings.UserGroupNameProperty, StringComparison.OrdinalIgnoreCase))
                                    {
                                        foreach (var propertyValue in result[i].Properties[(string)propertyName])
                                        {
                                            // Each value passes through the same DN parser as on
                                            // the profile path, so only values in DN form that
                                            // contain the name component give a group name.
                                            var groupEntityName = GetFirstPropertyValueFromDn(log, m_Settings.UserGroupNameProperty, propertyValue.ToString());
                                            if (!string.IsNullOrEmpty(groupEntityName))
                                            {
                                                ldapUser.GroupMemberships.Add(groupEntityName);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // A user with no direct groups is rejected before the parent lookup; the primary group
            // does not count here because it is added later.
            if (ldapUser.GroupMemberships.Count == 0)
            {
                throw new Exception("No Group Memberships found for user " + username);
            }
            // The set is replaced by one holding the direct groups plus every ancestor found.
            ldapUser.GroupMemberships = GetParentGroups(log, ldapUser.GroupMemberships, domain);

            // Added after expansion, so the primary group's own parents are not looked up.
            if (m_Settings.AddActiveDirectoryPrimaryGroup)
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine("ACTIVE DIRECTORY PRIMARY GROUP");
                }
                var primaryGroup = GetActiveDirectoryPrimaryGroup(ldapUser, domain);
                if (!string.IsNullOrEmpty(primaryGroup))
                {
                    ldapUser.GroupMemberships.Add(primaryGroup);
                }
            }
            return ldapUser;
        }

        /// <summary>
        /// Seeds a fresh set with each direct group and lets the recursion add every ancestor into
        /// that same set, so one query runs per distinct group reached.
        /// </summary>
        private HashSet<string> GetParentGroups(StringBuilder log, HashSet<string> groups, string domain)
        {
            if (m_Settings.Logging)
            {
                log.AppendLine("PARENT GROUPS");
            }
            var allGroups = new HashSet<string>();
            foreach (string group in groups)
            {
                allGroups.Add(group);
                GetParentGroupsRecursive(log, allGroups, domain, group);
            }
            return allGroups;
        }

        /// <summary>
        /// Looks up one group entry by name, reads its membership attribute, and recurses into each
        /// parent not yet in currentGroups. For Sales inside Europe inside All, the calls go Sales,
        /// then Europe, then All, leaving the set {Sales, Europe, All}.
        /// </summary>
        private void GetParentGroupsRecursive(StringBuilder log, HashSet<string> currentGroups, string domain, string childGroupName)
        {
            if (m_Settings.Logging)
            {
                log.AppendLine("Parent Groups of " + childGroupName);
            }
            var parentGroupLdapPath = m_Settings.GetParentGroupLdapPath(domain);
            var parentGroupFilter = m_Settings.GetParentGroupEntityFilter(domain, childGroupName);
            if (m_Settings.Logging)
            {
                log.AppendLine("parentGroupLdapPath: " + parentGroupLdapPath);
            }
            if (m_Settings.Logging)
            {
                log.AppendLine("parentGroupFilter: " + parentGroupFilter);
            }
            using (DirectoryEntry entry = new DirectoryEntry(parentGroupLdapPath, m_Settings.QueryUsername, m_Settings.QueryPassword, m_Settings.QueryAuthenticationType))
            {
                using (DirectorySearcher searcher = new DirectorySearcher(entry))
                {
                    searcher.SearchScope = SearchScope.Subtree;
                    searcher.ReferralChasing = ReferralChasingOption.All;
                    searcher.Filter = parentGroupFilter;
                    // Only the membership attribute is requested, which is all the loop reads.
                    searcher.PropertiesToLoad.Add(m_Settings.ParentGroupMembershipAttribute);
                    var queryStart = DateTime.UtcNow;
                    using (SearchResultCollection result = searcher.FindAll())
                    {
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                        }
                        // No match ends this branch quietly, so that group contributes no parents;
                        // more than one match throws and fails the whole sign-in.
                        if (result.Count == 1)
                        {
                            foreach (var propertyName in result[0].Properties.PropertyNames)
                            {
                                if (string.Equals((string)propertyName, m_Settings.ParentGroupMembershipAttribute, StringComparison.OrdinalIgnoreCase))
                                {
                                    foreach (var parentGroup in result[0].Properties[(string)propertyName])
                                    {
                                        // Parent DNs are parsed with UserGroupNameProperty, so
                                        // parent names use the same component as direct group
                                        // names and compare with external groups the same way.
                                        string parentGroupEntity = GetFirstPropertyValueFromDn(log, m_Settings.UserGroupNameProperty, parentGroup.ToString());
                                        // HashSet.Add returns false for a name already present,
                                        // which stops the recursion on cycles such as A inside B
                                        // inside A and avoids querying one group twice.
                                        if (!string.IsNullOrEmpty(parentGroupEntity) && currentGroups.Add(parentGroupEntity))
                                        {
                                            GetParentGroupsRecursive(log, currentGroups, domain, parentGroupEntity);
                                        }
                                    }
                                }
                            }
                        }
                        else if (result.Count > 1)
                        {
                            throw new Exception("Group entity query for group " + childGroupName + " returned multiple results.");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Active Directory keeps the primary group only as a relative id in primaryGroupId, not in
        /// the membership attribute. The method rebuilds that group's SID from the user's SID and
        /// the id, then searches for a group with that objectSID and returns its cn or null. It
        /// runs only when the profile holds exactly one objectSid value.
        /// </summary>
        private string GetActiveDirectoryPrimaryGroup(LdapUser ldapUser, string domain)
        {
            //Use the Users primary group
            if (ldapUser.Profile.Where(p => string.Equals(p.Key, "objectSid", StringComparison.OrdinalIgnoreCase)).Count() == 1)
            {
                // When primaryGroupId is missing, FirstOrDefault yields an empty pair whose Value
                // is null, and Convert.ToInt32 turns null into 0.
                var groupId = ldapUser.Profile.Where(p => String.Equals(p.Key, "PrimaryGroupId", StringComparison.OrdinalIgnoreCase)).FirstOrDefault().Value;
                var sb = new StringBuilder();
                // objectSid is a binary attribute, so its value arrives as a byte array.
                byte[] sidBytes = (byte[])ldapUser.Profile.Where(p => string.Equals(p.Key, "objectSid", StringComparison.OrdinalIgnoreCase)).First().Value;
                int lastRid = Convert.ToInt32(groupId);
                // Copies every byte but the last four, which hold the user's own relative id,
                // leaving the domain part of the SID.
                for (int i = 0; i <= sidBytes.Length - 5; i++)
                {
                    // Each byte is written as a backslash and two hex digits, the escaped form an
                    // LDAP filter uses to match binary values.
                    sb.AppendFormat(@"\{0:x2}", sidBytes[i]);
                }
                // Appends the group id as four bytes, lowest first; for 513, which is 0x201, this
                // writes \01\02\00\00.
                for (int i = 0; i <= 3; i++)
                {
                    sb.AppendFormat(@"\{0:x2}", lastRid & 0xFF);
                    lastRid >>= 8;
                }

                // Searches under the group path with the query account; credentials are set on the
                // entry's properties rather than passed to the constructor.
                using (var entry = new DirectoryEntry(m_Settings.GetGroupLdapPath(domain)))
                {
                    entry.Username = m_Settings.QueryUsername;
                    entry.Password = m_Settings.QueryPassword;
                    entry.AuthenticationType = m_Settings.QueryAuthenticationType;
                    using (DirectorySearcher searcher = new DirectorySearcher(entry))
                    {
                        searcher.SearchScope = SearchScope.Subtree;
                        searcher.ReferralChasing = ReferralChasingOption.All;
                        searcher.Filter = "(&(objectCategory=Group)(objectSID=" + sb.ToString() + "))";
                        searcher.PropertiesToLoad.Add("cn");
                        // FindOne returns null when no group has that SID, and the
                        // null-conditional passes null back, so the caller adds nothing.
                        return searcher.FindOne()?.Properties["cn"][0].ToString();
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Copies directory attributes into the user's address record and user settings through the
        /// business unit's configured mappings. Standard fields go first, then custom fields, and
        /// the address is saved before the user.
        /// </summary>
        private void UpdateUserProfile(StringBuilder log, Guid businessUnitGuid, User endUser, LdapUser ldapUser)
        {
            bool hasChanged = true;

            var mappings = new UserProfileMapService().GetConfiguredMapping(businessUnitGuid).ToList();
            // Captured before saving, because Update assigns the ID and the audit text must still
            // say Create for a new user.
            var isNewUser = endUser.ID == 0;

            // A user without an address gets a new record, which AddressController.Update stores
            // below.
            AddressBookItem address = new AddressBookItem();
            if (endUser.AddressId != 0)
            {
                address = AddressController.GetAddress(endUser.AddressId);
            }

            // FieldFrom picks the local field by a fixed code, and FieldTo names the directory
            // attribute read. A missing attribute yields an empty string, so a mapped text field
            // is cleared rather than kept; codes not listed here are ignored.
            foreach (var map in mappings.Where(f => !f.CustomFieldId.HasValue))
            {
                if (map.FieldFrom == "EMAIL")
                {
                    address.EmailAddress = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "FIRSTNAME")
                {
                    address.FirstName = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "LASTNAME")
                {
                    address.LastName = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PREFIX")
                {
                    address.Prefix = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "ORGANISATION")
                {
                    address.Organisation = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "JOBTITLE")
                {
                    address.Title = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "FULLNAME")
                {
                    address.FullName = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PHONENUMBER")
                {
                    address.PhoneNumber = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "FAXNUMBER")
                {
                    address.FaxNumber = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "CULTURE")
                {
                    // GetCultureInfo throws for an unknown name, leaving Culture unchanged. An
                    // empty string gives the invariant culture, so a missing attribute stores an
                    // empty culture.
                    var culture = GetLdapValue(ldapUser.Profile, map.FieldTo)?.ToString() ?? "";
                    try
                    {
                        CultureInfo.GetCultureInfo(culture);
                        endUser.Culture = culture;
                    }
                    catch
                    {
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("Culture string \"" + culture + "\" not recognised");
                        }
                    }

                }
                else if (map.FieldFrom == "TIMEZONE")
                {
                    var zone = GetLdapValue(ldapUser.Profile, map.FieldTo)?.ToString() ?? "";
                    try
                    {
                        // Only a system time zone id is accepted, and the found zone's own Id is
                        // stored; a failed lookup is caught and the current timezone stays.
                        endUser.Timezone = TimeZoneInfo.FindSystemTimeZoneById(zone).Id;
                    }
                    catch
                    {
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("Timezone string \"" + zone + "\" not recognised");
                        }
                    }
                }
                else if (map.FieldFrom == "LANGUAGE")
                {
                    var lang = GetLdapValue(ldapUser.Profile, map.FieldTo)?.ToString() ?? "";

                    // An empty value clears the language; a non-empty one must parse as a culture
                    // and also be listed in SupportedUICultures, or it is only logged.
                    if (!string.IsNullOrEmpty(lang))
                    {
                        try
                        {
                            if (LocalisationHelper.SupportedUICultures.Contains(new CultureInfo(lang)))
                            {
                                endUser.Language = lang;
                            }
                            else
                            {
                                if (m_Settings.Logging)
                                {
                                    log.AppendLine("Language \"" + lang + "\" not supported by Talrarix");
                                }
                            }
                        }
                        catch
                        {
                            if (m_Settings.Logging)
                            {
                                log.AppendLine("Language \"" + lang + "\" not recognised");
                            }
                        }
                    }
                    else
                    {
                        endUser.Language = "";
                    }

                }
                else if (map.FieldFrom == "SADDRESS1")
                {
                    address.StreetAddress.Address1 = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "SADDRESS2")
                {
                    address.StreetAddress.Address2 = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "SSUBURB")
                {
                    address.StreetAddress.Suburb = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "SSTATE")
                {
                    address.StreetAddress.State = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "SPOSTAL")
                {
                    address.StreetAddress.Postcode = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "SCOUNTRY")
                {
                    address.StreetAddress.Country = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PADDRESS1")
                {
                    address.PostalAddress.Address1 = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PADDRESS2")
                {
                    address.PostalAddress.Address2 = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PSUBURB")
                {
                    address.PostalAddress.Suburb = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PSTATE")
                {
                    address.PostalAddress.State = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PPOSTAL")
                {
                    address.PostalAddress.Postcode = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
                else if (map.FieldFrom == "PCOUNTRY")
                {
                    address.PostalAddress.Country = GetLdapValue(ldapUser.Profile, map.FieldTo).ToString();
                }
            }

            var customMappings = mappings.Where(f => f.CustomFieldId.HasValue);

            if (customMappings.Any())
            {

                var customFields = CustomFieldController.GetCustomFields(CustomFieldLocation.User, businessUnitGuid);
                foreach (var map in customMappings)
                {
                    var ldapFieldValue = GetLdapValue(ldapUser.Profile, map.FieldTo);
                    string fieldValue = string.Empty;
                    var customField = customFields.FirstOrDefault(f => f.Id == map.CustomFieldId);

                    // A mapping whose custom field is not among the business unit's user custom
                    // fields is skipped.
                    if (customField != null)
                    {

                        if (ldapFieldValue != null)
                        {
                            switch (customField.ValidationType)
                            {
                                // Date fields accept only a DateTime, stored as year-month-day in
                                // the invariant culture. Any other value, such as the empty string
                                // for a missing attribute, logs a mismatch and stores an empty
                                // string.
                                case ValidationType.DateType:

                                    switch (ldapFieldValue)
                                    {
                                        case DateTime dtVal:
                                            fieldValue = dtVal.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                            break;
                                        default:
                                            if (m_Settings.Logging)
                                            {

                                                log.AppendLine("Custom date field type mismatch when converting " + customField.Title + " to " + map.FieldTo);
                                            }
                                            break;
                                    }
                                    break;
                                // All other validation types store the value's text form.
                                default:
                                    fieldValue = ldapFieldValue.ToString();
                                    break;
                            }
                        }

                        // An existing entry for the field is overwritten; otherwise a new one is
                        // added.
                        if (address.CustomFields.Any(f => f.CustomFieldId == map.CustomFieldId))
                        {
                            address.CustomFields.First(f => f.CustomFieldId == map.CustomFieldId).Value = fieldValue;
                        }
                        else
                        {
                            // A new entry's AddressCustomFieldId is the negated custom field id,
                            // so field 7 gives -7.
                            var cf = new AddressCustomField()
                            {
                                CustomFieldId = customField.Id,
                                AddressCustomFieldId = -customField.Id,
                                Value = fieldValue
                            };

                            address.CustomFields.Add(cf);
                        }
                    }
                }
            }

            // The address is saved first, so its AddressId exists when the user is saved with it.
            AddressController.Update(address);
            endUser.AddressId = address.AddressId;
            // Update receives hasChanged by reference and may change it; the audit below depends
            // on the value it leaves.
            endUser.Update(ref hasChanged);

            if (!hasChanged && endUser.ID != 0)
            {
                // The client address comes from HttpContext.Current, so this branch needs a
                // current web request.
                AuditController.LogEvent(endUser.UserGuid, endUser.Username, (isNewUser ? "Create" : "Edit") + " User - LDAP Authentication", "User Guid: " + endUser.UserGuid + " | User Name: " + endUser.Username, HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]);
            }
        }

        /// <summary>
        /// Returns the first value for the attribute, matching the name ignoring case. A DateTime
        /// stays a DateTime for custom date fields, and anything else becomes its string form. A
        /// missing attribute, seen as the default pair's null Key, gives an empty string rather
        /// than null.
        /// </summary>
        private object GetLdapValue(List<KeyValuePair<string, object>> ldapUserProfile, string fieldFrom)
        {
            KeyValuePair<string, object> attribute = ldapUserProfile.FirstOrDefault(v => string.Equals(v.Key, fieldFrom, StringComparison.OrdinalIgnoreCase));
            if (attribute.Key == null)
            {
                return string.Empty;
            }

            if (attribute.Value is DateTime dt)
            {
                return dt;
            }

            return attribute.Value.ToString();
        }

        /// <summary>
        /// Returns true at the first directory group whose name equals an external group's name
        /// ignoring case; when none matches it throws, which is what blocks the sign-in.
        /// </summary>
        private bool ConfirmBusinessUnitAccess(LdapUser ldapGroupMemberships, GroupCollection talrarixExternalGroups)
        {
            foreach (var ldapGroupMembership in ldapGroupMemberships.GroupMemberships)
            {
                foreach (Group talrarixExternalGroup in talrarixExternalGroups)
                {
                    if (ldapGroupMembership.Equals(talrarixExternalGroup.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        return true;
                    }
                }
            }
            throw new Exception("Unable to match an external group");
        }

        /// <summary>
        /// Returns the value of the first component with the given two-letter name in a DN, or null
        /// when there is none. Components are split at each comma followed by two letters and '=',
        /// as the regex finds them.
        /// </summary>
        private string GetFirstPropertyValueFromDn(StringBuilder log, string propertyName, string dn)
        {
            // Accepts 'cn' or 'cn=' alike; the '=' is trimmed and added back, so the prefix test
            // looks for 'cn='.
            propertyName = propertyName.TrimEnd('=');
            if (m_Settings.Logging)
            {
                log.AppendLine("Extracting first occurrence of '" + propertyName + "' from '" + dn + "'");
            }
            if (propertyName.TrimEnd('=').Length != 2)
            {
                throw new ApplicationException("Distinguished name parsing supports two letter propertyNames only");
            }
            propertyName += "=";
            string propertyValue = null;
            var regex = new Regex(@",[a-z|A-Z]{2}=");
            var regexMatch = regex.Match(dn);
            // Leading component: 'CN=Sales,OU=Groups,DC=corp' starts with 'cn=', the first
            // boundary ',OU=' is at index 8, and the value is Substring(3, 5), 'Sales'. Without
            // any boundary the rest of the DN is the value.
            if (dn.StartsWith(propertyName, StringComparison.OrdinalIgnoreCase))
            {
                if (regexMatch.Success)
                {
                    propertyValue = dn.Substring(propertyName.Length, regexMatch.Index - propertyName.Length);
                }
                else
                {
                    propertyValue = dn.Substring(propertyName.Length);
                }
            }
            else
            {
                while (regexMatch.Success)
                {
                    //Search within the DN
                    var propertyCheck = dn.Substring(regexMatch.Index, 4).TrimStart(',');
                    if (string.Equals(propertyName, propertyCheck, StringComparison.OrdinalIgnoreCase))
                    {
                        // Trace for 'dc' in 'CN=User1,OU=Staff,DC=corp,DC=local': ',OU=' at 8 is
                        // skipped, ',DC=' at 17 matches, and the value runs from 21 to the next
                        // boundary at 25, giving 'corp'. Only the first dc is returned.
                        int start = regexMatch.Index + 4;
                        if (regexMatch.NextMatch().Success)
                        {
                            propertyValue = dn.Substring(start, regexMatch.NextMatch().Index - start);
                        }
                        else
                        {
                            propertyValue = dn.Substring(start);
                        }
                        break;
                    }
                    regexMatch = regexMatch.NextMatch();
                }
            }
            if (m_Settings.Logging)
            {
                log.AppendLine("Extracted: " + propertyValue);
            }
            return propertyValue;
        }
        /// <summary>
        /// Syncs one business unit. It resolves each external group name to a DN, adds to that list
        /// the groups found by the parent filter, and for every listed DN creates local users for
        /// members not yet present. It only adds users, without group subscriptions or profile
        /// data. Any exception stops the remaining work and is logged, not rethrown.
        /// </summary>
        public void Start(Guid businessUnitGuid)
        {
            StringBuilder log = new StringBuilder();
            var success = false;

            try
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine("LDAP SYNC START (" + businessUnitGuid.ToString() + ")");
                }

                // Set inside the try so the finally always clears it, and InProgress cannot stay
                // true after a failure.
                m_IsSyncing = true;

                var talrarixExternalGroups = GroupController.GetWindowsGroups(businessUnitGuid);
                // Existing users are loaded once; names created during this run are appended so
                // later groups see them.
                var ldapUsers = UserController.GetUsers(businessUnitGuid);

                List<string> searchDistinguishedParentGroupNames = new List<string>();

                string syncLdapPath = m_Settings.GetSyncLdapPath();
                string syncGroupDistinguishedNameAttribute = m_Settings.SyncGroupDistinguishedNameAttribute;

                if (m_Settings.Logging)
                {
                    log.AppendLine("syncLdapPath: " + syncLdapPath);
                }
                if (m_Settings.Logging)
                {
                    log.AppendLine("syncGroupDistinguishedNameAttribute: " + syncGroupDistinguishedNameAttribute);
                }
                // One entry under the query account serves every search of the run.
                using (DirectoryEntry entry = new DirectoryEntry(syncLdapPath, m_Settings.QueryUsername, m_Settings.QueryPassword))
                {
                    foreach (var talrarixExternalGroup in talrarixExternalGroups)
                    {
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("TALRARIX GROUP SEARCH: " + talrarixExternalGroup.Name);
                        }
                        using (DirectorySearcher searcher = new DirectorySearcher(entry))
                        {
                            var groupFilter = m_Settings.GetSyncGroupFilter(talrarixExternalGroup.Name);
                            if (m_Settings.Logging)
                            {
                                log.AppendLine("groupFilter: " + groupFilter);
                            }

                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = m_Settings.GetSyncGroupFilter(talrarixExternalGroup.Name);
                            searcher.PropertiesToLoad.Add(syncGroupDistinguishedNameAttribute);

                            var queryStart = DateTime.UtcNow;
                            using (SearchResultCollection searchResults = searcher.FindAll())
                            {
                                if (m_Settings.Logging)
                                {
                                    log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                                }
                                // A name matching no directory group or several is only logged and
                                // skipped, so one bad name does not stop the sync.
                                if (searchResults.Count == 1)
                                {
                                    var result = searchResults[0];
                                    // The DN is the first value of the configured attribute on the
                                    // single result.
                                    string distinguishedGroupName = result.Properties[syncGroupDistinguishedNameAttribute][0].ToString();
                                    if (m_Settings.Logging)
                                    {
                                        log.AppendLine("groupDn: " + distinguishedGroupName);
                                    }
                                    searchDistinguishedParentGroupNames.Add(distinguishedGroupName);
                                }
                                else
                                {
                                    if (m_Settings.Logging)
                                    {
                                        log.AppendLine("Group search returned " + searchResults.Count + ", should be exactly 1.");
                                    }
                                }
                            }
                        }
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("TALRARIX GROUP SEARCH END");
                        }
                    }
                    // The list works as a queue: Count is read on each pass, so DNs appended
                    // inside the loop are processed in later iterations.
                    for (int i = 0; i < searchDistinguishedParentGroupNames.Count; i++)
                    {
                        string searchDistinguishedParentGroupName = searchDistinguishedParentGroupNames[i];
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("LDAP PARENT GROUP SEARCH: " + searchDistinguishedParentGroupName);
                        }
                        using (DirectorySearcher searcher = new DirectorySearcher(entry))
                        {
                            var parentGroupFilter = m_Settings.GetSyncParentGroupFilter(searchDistinguishedParentGroupName);
                            if (m_Settings.Logging)
                            {
                                log.AppendLine("parentGroupFilter: " + parentGroupFilter);
                            }

                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = parentGroupFilter;
                            searcher.PropertiesToLoad.Add(syncGroupDistinguishedNameAttribute);

                            var queryStart = DateTime.UtcNow;
                            using (SearchResultCollection searchResults = searcher.FindAll())
                            {
                                if (m_Settings.Logging)
                                {
                                    log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                                }
                                foreach (SearchResult result in searchResults)
                                {
                                    var distinguishedGroupName = result.Properties[syncGroupDistinguishedNameAttribute][0].ToString();
                                    // The Contains check keeps each DN in the queue once, which
                                    // also ends cycles between groups; it scans the list linearly.
                                    if (!searchDistinguishedParentGroupNames.Contains(distinguishedGroupName))
                                    {
                                        searchDistinguishedParentGroupNames.Add(distinguishedGroupName);
                                        if (m_Settings.Logging)
                                        {
                                            log.AppendLine("found parent Group: " + distinguishedGroupName);
                                        }
                                    }
                                }
                            }
                        }

                        if (m_Settings.Logging)
                        {
                            log.AppendLine("GROUP Member Search: " + searchDistinguishedParentGroupName);
                        }

                        var syncMemberUsernameAttribute = m_Settings.SyncMemberUsernameAttribute;
                        var syncMemberDistinguishedNameAttribute = m_Settings.SyncMemberDistinguishedNameAttribute;
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("syncMemberUsernameAttribute: " + syncMemberUsernameAttribute);
                        }
                        if (m_Settings.Logging)
                        {
                            log.AppendLine("syncMemberDistinguishedNameAttribute: " + syncMemberDistinguishedNameAttribute);
                        }
                        using (DirectorySearcher searcher = new DirectorySearcher(entry))
                        {
                            var groupMemberFilter = m_Settings.GetSyncGroupMemberFilter(searchDistinguishedParentGroupName);
                            if (m_Settings.Logging)
                            {
                                log.AppendLine("groupMemberFilter: " + groupMemberFilter);
                            }

                            // Setting a page size makes FindAll page through results, so large
                            // groups are not cut off at the server's per-query limit.
                            searcher.PageSize = 1000;
                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = groupMemberFilter;
                            searcher.PropertiesToLoad.Add(syncMemberUsernameAttribute);
                            searcher.PropertiesToLoad.Add(syncMemberDistinguishedNameAttribute);

                            var queryStart = DateTime.UtcNow;
                            using (SearchResultCollection searchResults = searcher.FindAll())
                            {
                                if (m_Settings.Logging)
                                {
                                    log.AppendLine("Query: " + (DateTime.UtcNow - queryStart).TotalMilliseconds.ToString() + "ms");
                                }
                                foreach (SearchResult searchResult in searchResults)
                                {
                                    // The username goes through FormatUserName, so it is
                                    // lowercased and, when no domain is required, stripped of any
                                    // domain part.
                                    var userName = FormatUserName(searchResult.Properties[syncMemberUsernameAttribute][0].ToString());
                                    if (m_Settings.Logging)
                                    {
                                        log.AppendLine("Found Member: " + userName);
                                    }

                                    if (m_Settings.RequiresDomain)
                                    {
                                        var domain = GetFirstPropertyValueFromDn(log, "dc", searchResult.Properties[syncMemberDistinguishedNameAttribute][0].ToString());
                                        if (!string.IsNullOrEmpty(domain))
                                        {
                                            userName = domain + @"\" + userName;
                                        }
                                        else
                                        {
                                            throw new ApplicationException("Unable to find domain for user " + userName);
                                        }
                                    }
                                    if (m_Settings.Logging)
                                    {
                                        log.AppendLine("Final username: " + userName);
                                    }
                                    Model.User endUser = null;
                                    // Compared ignoring case against every known username,
                                    // including those created earlier in this run.
                                    foreach (var ldapUser in ldapUsers)
                                    {
                                        if (userName.Equals(ldapUser.Username, StringComparison.OrdinalIgnoreCase))
                                        {
                                            endUser = ldapUser;
                                            if (m_Settings.Logging)
                                            {
                                                log.AppendLine(userName + " already exists.");
                                            }
                                            break;
                                        }
                                    }
                                    if (endUser == null)
                                    {
                                        if (m_Settings.Logging)
                                        {
                                            log.AppendLine("Creating user " + userName);
                                        }
                                        var changed = false;
                                        var newUser = new User("", "");
                                        newUser.ID = 0;
                                        newUser.Username = userName;
                                        newUser.WinNTUser = true;
                                        newUser.BusinessUnitGuid = businessUnitGuid;
                                        // The first Update saves the user and assigns an ID; only
                                        // then can an address be fetched for it and linked by a
                                        // second Update.
                                        newUser.Update(ref changed);
                                        if (newUser.ID != 0)
                                        {
                                            var address = AddressController.GetUserAddress(newUser.ID);
                                            AddressController.Update(address);

                                            newUser.AddressId = address.AddressId;
                                            newUser.Update(ref changed);

                                            AuditController.LogEvent(Guid.Empty, string.Empty, "Create User - LDAP Authentication Sync", "User Guid: " + newUser.UserGuid + " | User Name: " + newUser.Username, string.Empty);
                                        }
                                        // Added even when the save did not assign an ID, so the
                                        // same name is not attempted again for another group in
                                        // this run.
                                        ldapUsers.Add(new Model.User() { Username = userName, UserGuid = newUser.UserGuid });
                                    }
                                }
                            }
                        }
                    }
                }
                // Reached only when every group and member was processed without an exception.
                success = true;
                if (m_Settings.Logging)
                {
                    log.AppendLine("LDAP SYNC END");
                }
            }
            catch (Exception ex)
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.Message);
                }

                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.StackTrace);
                }
            }
            finally
            {
                // Cleared whatever the outcome, before the log is written.
                m_IsSyncing = false;
                if (m_Settings.Logging)
                {
                    if (success)
                    {
                        EventLogController.Log(log.ToString(), Model.EventLevel.Information);
                    }
                    else
                    {
                        EventLogController.Log(log.ToString(), Model.EventLevel.Errored);
                    }
                }
            }
        }

        public void SingleStart(Guid businessUnitGuid, string userName)
        {
            var log = new StringBuilder();

            try
            {
                UpdateTalrarixUser(log, ExtractDomain(userName), ExtractUsername(userName), businessUnitGuid);
            }
            catch (Exception ex)
            {
                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.Message);
                }

                if (m_Settings.Logging)
                {
                    log.AppendLine(ex.StackTrace);
                }
            }
            finally
            {
                if (m_Settings.Logging)
                {
                    EventLogController.Log(log.ToString(), Model.EventLevel.Information);
                }
            }
        }

        /// <summary>
        /// Written only by Start and read through InProgress.
        /// </summary>
        private bool m_IsSyncing = false;

        public bool InProgress
        {
            get
            {
                return m_IsSyncing;
            }
        }
    }
}
