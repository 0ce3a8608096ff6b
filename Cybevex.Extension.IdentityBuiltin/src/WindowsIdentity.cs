/*
 * Handles Windows (IIS-authenticated) sign-in and Active Directory user sync for the identity
 * extension framework. On each request, ProcessRequestAsync either rebuilds claims from a
 * machine-key-protected cookie or, for a bare Windows identity, calls
 * ProcessUnauthenticatedResponseAsync. That method runs ValidateUser and then either returns a
 * fresh login identity or writes the cookie and merges the claims. ValidateUser maps the
 * LOGON_USER account to a local user by comparing its AD groups (memberOf, optionally nested, plus
 * the primary group) with the business unit's Windows groups. It creates or updates the user, its
 * group subscriptions and its profile to match. Start and SingleStart reuse the same directory
 * queries to create local users in bulk or to validate one named account; settings come from
 * configuration once, in the constructor.
 */
using Cybevex.Auth;
using Cybevex.Controller;
using Cybevex.Model;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Microsoft.Security.Application;
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using System.Security.Claims;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace Cybevex.Extension.IdentityBuiltin
{
    public class WindowsIdentity : Extension.IdentityExtension.IdentityExtension, Extension.IdentityExtension.IDirectorySync
    {
        /// <summary>
        /// Fixed identifier and display name that the extension framework sees for this provider.
        /// </summary>
        public override Extension.IdentityExtension.ExtensionIdentity ExtensionIdentity { get; protected set; } = new Extension.IdentityExtension.ExtensionIdentity
        {
            Id = new Guid("CEA7E11B-4B29-48BD-BB7F-CEFDDFFF4069"),
            Name = "Windows"
        };

        private string m_ADPath;
        /// <summary>
        /// m_KeepDomain keeps the "DOMAIN\" prefix in stored usernames; m_Logging gates every
        /// diagnostic StringBuilder and event-log write.
        /// </summary>
        private bool m_KeepDomain, m_Logging;
        /// <summary>
        /// Defaults to true, so nested group membership is followed unless NestedGroups is set to
        /// false.
        /// </summary>
        private bool m_RecursiveGroups = true;
        /// <summary>
        /// Set for the duration of Start and exposed through InProgress; reset in a finally block
        /// so a failed sync does not leave it set.
        /// </summary>
        private bool m_IsSyncing = false;
        /// <summary>
        /// Domain name used by GetUserName only when there is no HttpContext, for example when
        /// Start runs outside a request.
        /// </summary>
        private string m_ADName;
        /// <summary>
        /// m_Basic skips the directory and only checks the local user table; m_AutoCreateUser lets
        /// Basic mode create missing users; m_ReplaceIdentity chooses between returning a new login
        /// identity and merging claims via cookie.
        /// </summary>
        private bool m_Basic, m_AutoCreateUser, m_ReplaceIdentity;

        public WindowsIdentity()
        {
            // Each setting is read once, here; a missing or empty key leaves the field default,
            // and a non-empty value that is not "true"/"false" makes Convert.ToBoolean throw,
            // failing construction.
            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
            var value = config["Authentication:Windows:KeepDomain"];

            if (!String.IsNullOrEmpty(value))
            {
                m_KeepDomain = Convert.ToBoolean(value);
            }

            value = config["Authentication:Windows:Logging"];
            if (!String.IsNullOrEmpty(value))
            {
                m_Logging = Convert.ToBoolean(value);
            }

            value = config["Authentication:Windows:NestedGroups"];
            if (!String.IsNullOrEmpty(value))
            {
                m_RecursiveGroups = Convert.ToBoolean(value);
            }

            value = config["Authentication:Windows:ADPath"];
            if (!String.IsNullOrEmpty(value))
            {
                m_ADPath = value;
            }

            value = config["Authentication:Windows:ADName"];
            if (!String.IsNullOrEmpty(value))
            {
                m_ADName = value;
            }

            value = config["Authentication:Windows:Basic"];
            if (!String.IsNullOrEmpty(value))
            {
                m_Basic = Convert.ToBoolean(value);
            }

            value = config["Authentication:Windows:AutoCreateUser"];
            if (!String.IsNullOrEmpty(value))
            {
                m_AutoCreateUser = Convert.ToBoolean(value);
            }

            value = config["Authentication:Windows:ReplaceIdentity"];
            if (!String.IsNullOrEmpty(value))
            {
                m_ReplaceIdentity = Convert.ToBoolean(value);
            }

            if (m_Logging) LogSettings();
        }

        public override async Task<Extension.IdentityExtension.RequestDetails> ProcessRequestAsync()
        {
            var requestDetails = new Extension.IdentityExtension.RequestDetails();

            // The Windows auth cookie and the TempId cookie decide which of the three branches
            // below runs.
            var token = GetCookieValue(SessionProperties.WinCookieName());
            var tempId = GetCookieValue("TempId");

            var context = HttpContext.Current;

            // Cookie present: an earlier request already validated this user, so its claims are
            // replayed onto the current Windows identity without querying AD again.
            if (!string.IsNullOrEmpty(token))
            {
                var existingIdentity = context.User.Identity as ClaimsIdentity;
                // The purpose string "WinAuth" must match the one passed to MachineKey.Protect in
                // ProcessUnauthenticatedResponseAsync or Unprotect fails.
                var strings = Encoding.UTF8.GetString(System.Web.Security.MachineKey.Unprotect(Convert.FromBase64String(token), "WinAuth"));
                // The payload is "type=value|type=value"; splitting on '|' and then on the first
                // '=' means a value may contain '=' but no piece may contain '|'.
                var splitStrings = strings.Split('|');

                foreach (var item in splitStrings)
                {
                    var split = item.IndexOf('=');
                    var name = item.Substring(0, split);
                    existingIdentity.AddClaim(new Claim(name, item.Substring(split + 1), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
                }
            }
            else if (string.IsNullOrEmpty(tempId))
            {
                // When the principal carries a non-Windows identity as well, that identity becomes
                // the current user on both the thread and HttpContext, which makes the Windows
                // check below false so no Windows login is attempted.
                if (ClaimsPrincipal.Current.Identities.Count() > 1)
                {
                    foreach (var identity in ClaimsPrincipal.Current.Identities)
                    {
                        if (!(identity is System.Security.Principal.WindowsIdentity))
                        {
                            var principal = new ClaimsPrincipal(identity);
                            Thread.CurrentPrincipal = principal;
                            HttpContext.Current.User = principal;
                            break;
                        }
                    }
                }

                // Only a request that is still authenticated purely as Windows reaches the
                // validation and login path.
                if (context.User != null && context.Request.IsAuthenticated && context.User.Identity is System.Security.Principal.WindowsIdentity)
                {
                    var response = await ProcessUnauthenticatedResponseAsync();
                    if (response.ResponseAction == Extension.IdentityExtension.ResponseAction.Unauthorized)
                    {
                        requestDetails.RequestAction = Extension.IdentityExtension.RequestAction.Unauthorized;
                    }
                    else if (response.LoginIdentity != null)
                    {
                        requestDetails.LoginIdentity = response.LoginIdentity;
                        // The login identity is paired with the current path and query as the
                        // redirect target.
                        requestDetails.RedirectUrl = GetRequestUrl().PathAndQuery;
                    }
                }
            }

            return requestDetails;
        }

        public override Task<Extension.IdentityExtension.ResponseDetails> ProcessUnauthenticatedResponseAsync()
        {
            var retVal = new Extension.IdentityExtension.ResponseDetails();
            var context = HttpContext.Current;
            // Anything other than an authenticated WindowsIdentity returns a default
            // ResponseDetails with no login identity and no Unauthorized action.
            if (context.User != null && context.Request.IsAuthenticated && context.User.Identity is System.Security.Principal.WindowsIdentity)
            {
                var existingIdentity = context.User.Identity as ClaimsIdentity;
                var businessUnitGuid = DetermineBusinessUnit();
                // ValidateUser creates or syncs the local user as a side effect, so the lookup
                // below can find a user that did not exist before this call.
                if (ValidateUser(businessUnitGuid))
                {
                    // GetUserName() yields the same stored form of the name (with or without
                    // domain per KeepDomain) that ValidateUser used to create the user.
                    var user = UserController.FindUserByUsername(businessUnitGuid, GetUserName());
                    var newIdentity = SessionProperties.GetClaimsIdentity(user.UserId, user.CurrentAnswerFileId, false);
                    // ReplaceIdentity hands the new identity to the caller; otherwise its claims
                    // are merged into the Windows identity and persisted in a cookie for later
                    // requests.
                    if (m_ReplaceIdentity)
                    {
                        retVal.LoginIdentity = newIdentity;
                    }
                    else
                    {
                        var sb = new StringBuilder();
                        foreach (var claim in newIdentity.Claims)
                        {
                            sb.Append(claim.Type);
                            sb.Append('=');
                            sb.Append(claim.Value);
                            sb.Append('|');
                        }

                        // Drops the trailing '|' left by the loop; e.g. two claims give "a=1|b=2|"
                        // before and "a=1|b=2" after.
                        sb.Length--;

                        var data = Convert.ToBase64String(System.Web.Security.MachineKey.Protect(Encoding.UTF8.GetBytes(sb.ToString()), "WinAuth"));

                        // The cookie lives 30 minutes and is HttpOnly; after it expires the next
                        // request revalidates against AD.
                        var cookie = new HttpCookie(SessionProperties.WinCookieName())
                        {
                            Value = data,
                            Expires = DateTime.UtcNow.AddMinutes(30),
                            HttpOnly = true
                        };

                        HttpContext.Current.Response.Cookies.Add(cookie);

                        // Merges the claims now so this request is already treated as logged in,
                        // without waiting for the cookie on the next one.
                        existingIdentity.AddClaims(newIdentity.Claims);
                    }

                    AuditController.LogEvent(user.UserGuid, user.Username, "Login User - Windows Authentication", string.Empty, HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]);
                }
                else
                {
                    retVal.ResponseAction = Extension.IdentityExtension.ResponseAction.Unauthorized;
                }
            }

            return Task.FromResult(retVal);
        }

        /// <summary>
        /// Wrapper that gathers the user's names, runs the full validation and turns any exception,
        /// including the "no matching groups" one, into false. With logging on, the collected trace
        /// is written as Information on success and Errored on failure.
        /// </summary>
        private bool ValidateUser(Guid businessUnitGuid)
        {
            var success = false;

            var sb = new StringBuilder();

            try
            {
                string username = null;
                string userId = null;
                string domainUser = null;

                if (m_Logging) sb.AppendLine("WINDOWS AUTHENTICATION VALIDATE START");
                // Arguments are positional: userId receives the domain, username the bare account
                // name, domainUser the name as stored locally.
                GetUserName(ref userId, ref username, ref domainUser);

                if (m_Logging) sb.AppendLine("Domain: '" + userId + "'");
                if (m_Logging) sb.AppendLine("Username: '" + username + "'");
                if (m_Logging) sb.AppendLine("DomainUser: '" + domainUser + "'");

                success = ValidateUser(businessUnitGuid, sb, userId, username, domainUser);
            }
            catch (Exception ex)
            {
                if (m_Logging) sb.AppendLine(ex.Message);
                if (m_Logging) sb.AppendLine(ex.StackTrace);
            }
            finally
            {
                if (m_Logging)
                {
                    if (success)
                        EventLogController.Log(sb.ToString(), EventLevel.Information);
                    else
                        EventLogController.Log(sb.ToString(), EventLevel.Errored);
                }
            }

            return success;
        }

        /// <summary>
        /// Core validation. In Basic mode only the local user table is consulted. Otherwise the AD
        /// user and its groups are loaded, matched against the business unit's Windows groups, and
        /// the local user is created or updated with matching subscriptions and profile. Throws
        /// when no group matches, so callers must catch.
        /// </summary>
        private bool ValidateUser(Guid businessUnitGuid, StringBuilder log, string domainName, string username, string domainUser)
        {
            // Basic mode: a match is any existing, enabled local user with this name; a missing
            // user is created only when AutoCreateUser is set.
            if (m_Basic)
            {
                var basicUser = UserController.FindUserByUsername(businessUnitGuid, domainUser);
                if (basicUser == null)
                {
                    if (m_AutoCreateUser)
                    {
                        var isErr = false;

                        var dataUser = new DataObjects.User("", "");
                        dataUser.ID = 0;
                        dataUser.Username = domainUser;
                        dataUser.WinNTUser = true;
                        dataUser.BusinessUnitGuid = businessUnitGuid;
                        // Update assigns the new ID; its error flag is checked before the address
                        // is created for that ID.
                        dataUser.Update(ref isErr);

                        if (isErr) return false;

                        // GetUserAddress is called with the new ID, and the result is saved and
                        // linked by a second Update.
                        var address = AddressController.GetUserAddress(dataUser.ID);
                        AddressController.Update(address);

                        dataUser.AddressId = address.AddressId;
                        dataUser.Update(ref isErr);

                        AuditController.LogEvent(dataUser.UserGuid, dataUser.Username, "Create User - Basic Authentication", "User Guid: " + dataUser.UserGuid + " | User Name: " + dataUser.Username, HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]);
                        return true;
                    }
                    else
                    {
                        return false;
                    }

                }

                if (basicUser.IsDisabled)
                {
                    return false;
                }

                return true;
            }
            var validWinGroups = new List<string>();

            SearchResult adObject;
            Model.GroupCollection groups;
            var success = false;
            var editUser = false;
            var userValid = false;
            User user;
            
            string directoryPath = m_ADPath;
            if (string.IsNullOrEmpty(directoryPath))
            {
                directoryPath = "LDAP://" + domainName;
            }
            if (m_Logging) log.AppendLine("directoryPath: '" + directoryPath + "'");

            using (var root = new DirectoryEntry(directoryPath))
            {
                // Returns null when no person has that sAMAccountName; the group list then stays
                // empty and the match below fails.
                adObject = GetUserObject(log, root, username);

                if (adObject != null)
                {
                    using (var searcher = new DirectorySearcher(root))
                    {
                        searcher.SearchScope = SearchScope.Subtree;
                        searcher.ReferralChasing = ReferralChasingOption.All;
                        searcher.PropertiesToLoad.Add("cn");
                        searcher.PropertiesToLoad.Add("memberof");

                        // Collects group CNs from memberOf, recursing into nested groups when
                        // enabled.
                        GetWindowsGroups(log, searcher, validWinGroups, adObject.Properties["MemberOf"]);
                        // AD's memberOf does not list the primary group, so it is resolved
                        // separately from the primary group RID and the user's objectSid.
                        validWinGroups.Add(GetPrimaryGroup(log, root, Convert.ToInt32(adObject.Properties["PrimaryGroupId"][0].ToString()), (byte[])adObject.Properties["objectSid"][0]));
                    }
                }
            }

            // Only groups the business unit marks as Windows groups take part in the match and in
            // the subscription sync.
            groups = GroupController.GetWindowsGroups(businessUnitGuid);

            // Case-insensitive match; a single shared group name is enough for success.
            foreach (var groupName in validWinGroups)
            {
                foreach (Group group in groups)
                {
                    if (groupName.Equals(group.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        success = true;
                        break;
                    }
                }

                if (success) break;
            }


            user = UserController.FindUserByUsername(businessUnitGuid, domainUser);
            editUser = user != null;

            // Throwing here rather than returning false sends the failure through the callers'
            // catch blocks, which log the message and stack trace.
            if (!success)
            {
                userValid = false;
                throw new Exception("No matching Talrarix groups found");
            }
            else if (user != null && user.IsDisabled)
            {
                userValid = false;
            }
            else
            {
                if (m_Logging) log.AppendLine("AD user and matching Talrarix groups found");

                DataObjects.User dataUser;
                var isErr = false;

                if (!editUser)
                {
                    dataUser = new DataObjects.User("", "");
                    dataUser.ID = 0;
                    dataUser.Username = domainUser;
                    dataUser.WinNTUser = true;
                    dataUser.BusinessUnitGuid = businessUnitGuid;
                    dataUser.Update(ref isErr);

                    // ID stays 0 when the insert failed; userValid false then skips the group sync
                    // below.
                    if (dataUser.ID == 0)
                    {
                        userValid = false;
                    }
                    else
                    {
                        dataUser.UserGroups.Load(Guid.Empty, DataObjects.DataMemberBase.IDTypeEnum.typeUserID, dataUser.ID);
                        userValid = true;
                    }
                }
                else
                {
                    dataUser = new DataObjects.User("", "");
                    dataUser.Load(user.UserId, DataObjects.DataMemberBase.IDTypeEnum.typeUserID);

                    dataUser.UserGroups.Load(Guid.Empty, DataObjects.DataMemberBase.IDTypeEnum.typeUserID, user.UserId);
                }

                // Non-short-circuit OR of the two flags: sync runs for an existing user or a
                // successfully created one.
                if ((editUser | userValid))
                {
                    // Makes local subscriptions mirror AD for the business unit's Windows groups:
                    // subscribe where AD lists the group, unsubscribe where it does not. Groups
                    // outside this collection are left untouched.
                    foreach (Group group in groups)
                    {
                        if ((IsMember(validWinGroups, group.Name)))
                        {
                            // UserGroups is indexed by the group Guid as a string and returns null
                            // when the user is not subscribed.
                            if (dataUser.UserGroups[group.GroupId.ToString()] == null)
                            {
                                dataUser.SubscribeUserGroup(group.GroupId, false);
                            }
                        }
                        else if (dataUser.UserGroups[group.GroupId.ToString()] != null)
                        {
                            dataUser.UnsubscribeUserGroup(group.GroupId);
                        }
                    }
                }

                // Looked up again so the result reflects the row just created or updated; validity
                // depends on this lookup, not on the earlier flags.
                user = UserController.FindUserByUsername(businessUnitGuid, domainUser);
                userValid = user != null;
                if (userValid)
                {
                    //Update User Profile
                    try
                    {
                        // adObject is non-null here, since a missing AD user leaves the group list
                        // empty and throws above.
                        var address = AddressController.GetUserAddress(user.UserId);
                        // Each AD attribute overwrites the profile field only when present on the
                        // user; absent attributes keep the stored value.
                        if (adObject.Properties.Contains("givenName")) address.FirstName = adObject.Properties["givenName"][0].ToString();
                        if (adObject.Properties.Contains("SN")) address.LastName = adObject.Properties["SN"][0].ToString();
                        if (adObject.Properties.Contains("displayName")) address.FullName = adObject.Properties["displayName"][0].ToString();
                        if (adObject.Properties.Contains("mail")) address.EmailAddress = adObject.Properties["mail"][0].ToString();
                        AddressController.Update(address);

                        dataUser.AddressId = address.AddressId;
                        dataUser.Update(ref isErr);

                        AuditController.LogEvent(dataUser.UserGuid, dataUser.Username, (editUser ? "Edit" : "Create") + " User - Windows Authentication", "User Guid: " + dataUser.UserGuid + " | User Name: " + dataUser.Username, HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]);
                    }
                    catch { }
                }

            }

            return userValid;
        }

        public string GetUserName()
        {
            string userId = null;
            string username = "";
            string domainUser = "";

            GetUserName(ref username, ref domainUser, ref userId);
            return userId;
        }

        private void GetUserName(ref string domain, ref string userName, ref string domainUser)
        {
            var context = HttpContext.Current;
            if (context != null)
            {
                var userString = context.Request.ServerVariables["LOGON_USER"];

                if (userString.Length > 0 && userString.IndexOf("\\") >= 0)
                {
                    domain = userString.Substring(0, userString.IndexOf("\\"));
                    userName = userString.Substring(userString.IndexOf("\\") + 1);
                }
                else if (userString.Length > 0)
                {
                    domain = "";
                    userName = userString;
                }
                else
                {
                    domain = "";
                    userName = "";
                }

                if (m_KeepDomain)
                {
                    domainUser = userString;
                }
                else
                {
                    domainUser = userName;
                }
            }
            else
            {
                domain = m_ADName;
                userName = null;
                domainUser = null;
            }
        }

        /// <summary>
        /// Adds each group's CN from a list of distinguished names, recursing through nested groups
        /// when enabled. The Contains check keeps duplicates out and stops cycles where groups are
        /// members of each other.
        /// </summary>
        private void GetWindowsGroups(StringBuilder log, DirectorySearcher searcher, List<string> winGroups, ResultPropertyValueCollection adGroups)
        {
            if ((adGroups != null))
            {
                for (int counter = 0; counter < adGroups.Count; counter++)
                {
                    var dn = adGroups[counter].ToString();
                    // Takes the first RDN and strips "CN="; e.g.
                    // "CN=Sales,OU=Groups,DC=example,DC=com" becomes "Sales".
                    var groupName = dn.Substring(0, dn.IndexOf(','));
                    groupName = groupName.Replace("CN=", "");

                    if (!winGroups.Contains(groupName))
                    {
                        winGroups.Add(groupName);
                        if (m_RecursiveGroups)
                        {
                            // The nested group is looked up by sAMAccountName using its CN text; a
                            // null result ends recursion for that branch.
                            var subgroup = GetGroupObject(log, "group", searcher, groupName);

                            GetWindowsGroups(log, searcher, winGroups, subgroup);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the primary group name from the user's SID. The user's RID is swapped for the
        /// primary group RID and the group is searched by that binary SID.
        /// </summary>
        private string GetPrimaryGroup(StringBuilder log, DirectoryEntry root, int primaryGroupId, byte[] objectSid)
        {
            if (m_Logging) log.AppendLine("PRIMARY GROUP SEARCH");

            StringBuilder primaryString = new StringBuilder();

            // Copies every SID byte except the last four (the user's RID), each escaped as \xx for
            // a binary LDAP filter match.
            for (int i = 0; i < objectSid.Length - 4; i++)
            {
                primaryString.AppendFormat("\\{0:x2}", objectSid[i]);
            }

            // Appends the group RID as four little-endian bytes; e.g. 513 (0x201) becomes
            // \01\02\00\00.
            for (int i = 0; i < 4; i++)
            {
                primaryString.AppendFormat("\\{0:x2}", primaryGroupId & 0xFF);
                primaryGroupId >>= 8;
            }

            using (var searcher = new DirectorySearcher(root)) {
                searcher.SearchScope = SearchScope.Subtree;
                searcher.ReferralChasing = ReferralChasingOption.All;
                searcher.Filter = "(objectSID=" + primaryString.ToString() + ")";
                if (m_Logging) log.AppendLine("filter '" + searcher.Filter + "'");
                searcher.PropertiesToLoad.Add("cn");

                DateTime timer = DateTime.UtcNow;
                // FindOne returns the first match; the group's cn is its name as it appears in the
                // matching lists.
                var groupName = searcher.FindOne().Properties["cn"][0].ToString();
                if (m_Logging) log.AppendLine("Query: " + (DateTime.UtcNow - timer).TotalMilliseconds.ToString() + "ms");

                return groupName;
            }
        }

        /// <summary>
        /// Finds the person whose sAMAccountName equals the escaped name and loads every attribute
        /// ValidateUser later reads: groups, SID, primary group and profile fields. Returns null
        /// when there is no match.
        /// </summary>
        private SearchResult GetUserObject(StringBuilder log, DirectoryEntry root, string adsName)
        {
            if (m_Logging) log.AppendLine("USER PROFILE QUERY");
            string Filter = string.Format("(&(ObjectClass=person)(sAMAccountName={0}))", EscapeValue(adsName));
            if (m_Logging) log.AppendLine("Filter: " + Filter);

            using (var searcher = new DirectorySearcher(root))
            {
                searcher.SearchScope = SearchScope.Subtree;
                searcher.ReferralChasing = ReferralChasingOption.All;
                searcher.Filter = Filter;
                searcher.PropertiesToLoad.Add("cn");
                searcher.PropertiesToLoad.Add("memberof");
                searcher.PropertiesToLoad.Add("objectSid");
                searcher.PropertiesToLoad.Add("PrimaryGroupID");
                searcher.PropertiesToLoad.Add("givenName");
                searcher.PropertiesToLoad.Add("SN");
                searcher.PropertiesToLoad.Add("displayName");
                searcher.PropertiesToLoad.Add("mail");

                // Elapsed time of the query is recorded in the diagnostic log only.
                DateTime timer = DateTime.UtcNow;
                var result = searcher.FindOne();
                if (m_Logging) log.AppendLine("Query: " + (DateTime.UtcNow - timer).TotalMilliseconds.ToString() + "ms");
                return result;
            }
        }

        /// <summary>
        /// Reuses the caller's searcher, overwriting its filter, so each recursive call replaces
        /// the previous filter. Returns the group's MemberOf values, or null when the group is not
        /// found.
        /// </summary>
        private ResultPropertyValueCollection GetGroupObject(StringBuilder log, string ADsType, DirectorySearcher searcher, string groupName)
        {
            if (m_Logging) log.AppendLine("GROUP QUERY (" + groupName + ")");
            string Filter = string.Format("(&(ObjectClass={0})(sAMAccountName={1}))", ADsType, EscapeValue(groupName));
            if (m_Logging) log.AppendLine("Filter: " + Filter);

            searcher.Filter = Filter;
            DateTime timer = DateTime.UtcNow;
            var result = searcher.FindOne();
            if (m_Logging) log.AppendLine("Query: " + (DateTime.UtcNow - timer).TotalMilliseconds.ToString() + "ms");

            if (result != null)
            {
                return result.Properties["MemberOf"];
            }
            else
            {
                return null;
            }
        }

        private bool IsMember(List<string> myWinGroups, string ixGroup)
        {
            // Same case-insensitive comparison as the match loop in ValidateUser, so a group that
            // caused success is also subscribed.
            return myWinGroups.Any(winGroup => string.Equals(winGroup, ixGroup, StringComparison.OrdinalIgnoreCase));
        }


        /// <summary>
        /// Null or empty input is returned unchanged; other text is escaped with the AntiXSS LDAP
        /// filter encoder so characters such as '*', '(' and ')' cannot change the filter.
        /// </summary>
        private string EscapeValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }

            return Microsoft.Security.Application.Encoder.LdapFilterEncode(value);
        }

        private void LogEntry(string value)
        {
            EventLogController.Log(value, EventLevel.Information);
        }

        /// <summary>
        /// True only while Start is running, for the IDirectorySync caller.
        /// </summary>
        public bool InProgress
        {
            get { return m_IsSyncing; }
        }

        /// <summary>
        /// Bulk sync: creates a local user for every AD person in any business-unit Windows group
        /// or its nested groups. No group subscriptions are set here. Exceptions are always written
        /// to the event log, whether or not logging is on.
        /// </summary>
        public void Start(Guid businessUnitGuid)
        {
            try
            {
                m_IsSyncing = true;

                string username = null;
                string userId = null;
                string domainUser = null;
                string ADName = m_ADPath;

                Model.GroupCollection ixGroups = GroupController.GetWindowsGroups(businessUnitGuid);
                Model.UserCollection users = UserController.GetUsers(businessUnitGuid);

                List<string> validWinGroups = new List<string>();

                // Only the domain (in userId) is used, for the LDAP path and the KeepDomain
                // prefix; outside a request it comes from ADName.
                GetUserName(ref userId, ref username, ref domainUser);
                if (string.IsNullOrEmpty(ADName))
                {
                    ADName = "LDAP://" + userId;
                }

                using (var root = new DirectoryEntry(ADName))
                {
                    // Resolves each local Windows group name to its AD distinguished name by cn;
                    // names with no AD match are skipped.
                    foreach (var ixGroup in ixGroups)
                    {
                        using (var searcher = new DirectorySearcher(root))
                        {
                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = string.Format("(&(objectCategory=group)(cn={0}))", EscapeValue(ixGroup.Name));
                            searcher.PropertiesToLoad.Add("distinguishedName");

                            var result = searcher.FindOne();

                            if (result != null)
                            {
                                validWinGroups.Add(result.Properties["distinguishedName"][0].ToString());
                            }
                        }
                    }

                    // The list grows while iterating and Count is re-read each pass, so nested
                    // groups found below are processed in later passes. Contains prevents
                    // re-adding, so each group is handled once.
                    for (int counter = 0; counter < validWinGroups.Count; counter++)
                    {
                        var win = validWinGroups[counter];

                        using (var searcher = new DirectorySearcher(root))
                        {
                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = string.Format("(&(ObjectCategory=group)(memberof={0}))", EscapeValue(win));
                            searcher.PropertiesToLoad.Add("distinguishedName");

                            using (var resultCollection = searcher.FindAll())
                            {
                                foreach (SearchResult result in resultCollection)
                                {
                                    var newGroup = result.Properties["distinguishedName"][0].ToString();

                                    if (!validWinGroups.Contains(newGroup))
                                    {
                                        validWinGroups.Add(newGroup);
                                    }
                                }
                            }
                        }

                        using (var searcher = new DirectorySearcher(root))
                        {
                            // A non-zero PageSize makes FindAll page through results, so groups
                            // with more members than the server's size limit return every member.
                            searcher.PageSize = 1000;
                            searcher.SearchScope = SearchScope.Subtree;
                            searcher.ReferralChasing = ReferralChasingOption.All;
                            searcher.Filter = string.Format("(&(ObjectCategory=person)(memberof={0}))", EscapeValue(win));
                            searcher.PropertiesToLoad.Add("givenName");
                            searcher.PropertiesToLoad.Add("SN");
                            searcher.PropertiesToLoad.Add("displayName");
                            searcher.PropertiesToLoad.Add("mail");
                            searcher.PropertiesToLoad.Add("samAccountName");

                            try
                            {
                                using (var resultCollection = searcher.FindAll())
                                {
                                    foreach (SearchResult result in resultCollection)
                                    {
                                        username = result.Properties["samAccountName"][0].ToString();

                                        if (m_KeepDomain)
                                        {
                                            username = userId + "\\" + username;
                                        }

                                        Model.User existingUser = null;
                                        // Linear, case-insensitive scan of the in-memory user list
                                        // loaded at the start.
                                        foreach (Model.User item in users)
                                        {
                                            if (username.Equals(item.Username, StringComparison.OrdinalIgnoreCase))
                                            {
                                                existingUser = item;
                                                break;
                                            }
                                        }

                                        if (existingUser == null)
                                        {
                                            var newUser = new DataObjects.User("", "");
                                            var isErr = false;

                                            newUser.ID = 0;
                                            newUser.Username = username;
                                            newUser.WinNTUser = true;
                                            newUser.BusinessUnitGuid = businessUnitGuid;
                                            newUser.Update(ref isErr);

                                            // The profile and audit entry are written only when
                                            // the insert produced an ID.
                                            if (newUser.ID != 0)
                                            {
                                                var address = AddressController.GetUserAddress(newUser.ID);
                                                if (result.Properties.Contains("givenName")) address.FirstName = result.Properties["givenName"][0].ToString();
                                                if (result.Properties.Contains("SN")) address.LastName = result.Properties["SN"][0].ToString();
                                                if (result.Properties.Contains("displayName")) address.FullName = result.Properties["displayName"][0].ToString();
                                                if (result.Properties.Contains("mail")) address.EmailAddress = result.Properties["mail"][0].ToString();
                                                AddressController.Update(address);

                                                newUser.AddressId = address.AddressId;
                                                newUser.Update(ref isErr);

                                                AuditController.LogEvent(Guid.Empty, string.Empty, "Create User - Windows Authentication Sync", "User Guid: " + newUser.UserGuid + " | User Name: " + newUser.Username, "");
                                            }

                                            // Added to the in-memory list even when the insert
                                            // left ID at 0, so a person in several groups is
                                            // attempted only once per run.
                                            users.Add(new Model.User { Username = username, UserGuid = newUser.UserGuid });
                                        }
                                    }
                                }
                            }
                            finally
                            {
                                if (m_Logging) LogEntry("Finish user search");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogEntry(ex.ToString());
            }
            finally
            {
                m_IsSyncing = false;
            }
        }

        /// <summary>
        /// Runs full directory validation and sync for one named account, using the request's
        /// domain (or ADName outside a request). The given name is passed as both the AD
        /// sAMAccountName and the local username. The result is discarded, and with logging on the
        /// trace is always written at Information level.
        /// </summary>
        public void SingleStart(Guid businessUnitGuid, string userName)
        {
            var sb = new StringBuilder();

            try
            {
                string domainName = null;
                string domainUser = null;
                string tempUser = null;
                GetUserName(ref domainName, ref tempUser, ref domainUser);

                ValidateUser(businessUnitGuid, sb, domainName, userName, userName);
            }
            catch (Exception ex)
            {
                if (m_Logging) sb.AppendLine(ex.Message);
                if (m_Logging) sb.AppendLine(ex.StackTrace);
            }
            finally
            {
                if (m_Logging)
                {
                    EventLogController.Log(sb.ToString(), EventLevel.Information);
                }
            }
        }

        /// <summary>
        /// Writes the directory-related settings to the event log once, when the constructor runs
        /// with logging enabled.
        /// </summary>
        private void LogSettings()
        {
            var sb = new StringBuilder();
            sb.AppendLine("WINDOWS AUTHENTICATION SETTINGS");
            sb.AppendLine("KeepDomain: " + m_KeepDomain.ToString());
            sb.AppendLine("RecursiveGroups: " + m_RecursiveGroups.ToString());
            sb.AppendLine("ADPath: " + m_ADPath);
            sb.AppendLine("ADName: " + m_ADName);

            EventLogController.Log(sb.ToString(), EventLevel.Information);
        }
    }
}
