/*
 * Loads, searches and changes user accounts through the DataService singleton, with every call
 * opening on DbUtils.Conn(). Each reader-based lookup maps rows through the private FillUser,
 * which expects the full set of user columns. Some lookups then copy extra address columns that
 * only their own query returns. Password checking picks one of four hash formats in
 * ConfirmPasswordMatch by the user's stored format number, alongside salt creation, password
 * history and lockout calls. Further methods cover access checks, time zones, reset tokens, device
 * tokens and access codes. Access codes are hashed with a fixed salt, so the same code always
 * yields the same stored hash.
 */
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Security.Cryptography;
using System.Text;

namespace Cybevex.Controller
{
    public class UserController
    {
        public static User GetUser(Guid userGuid)
        {
            User userInfo = null;

            // Only the first row is mapped, and an unknown guid leaves userInfo null. Besides the
            // columns FillUser needs, this query's Full_Name and Email_Address are copied into
            // AddressDetails.
            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetUser(DbUtils.Conn(), userGuid))
            {
                if (dr.Read())
                {
                    userInfo = new User();
                    FillUser(userInfo, dr);
                    userInfo.AddressDetails.FullName = dr["Full_Name"].ToString();
                    userInfo.AddressDetails.Email = dr["Email_Address"].ToString();
                }
            }

            return userInfo;
        }

        /// <summary>
        /// Scopes the lookup to one business unit. A user that exists but belongs to another unit
        /// comes back as null, the same as a missing user.
        /// </summary>
        public static User GetUser(Guid userGuid, Guid businessUnitGuid)
        {
            User u = GetUser(userGuid);
            if (u != null && u.BusinessUnitGuid != businessUnitGuid)
            {
                return null;
            }
            return u;
        }

        public static User GetUser(int userId)
        {
            User userInfo = null;

            // Unlike the guid lookup, only Full_Name is copied on top of FillUser, so
            // AddressDetails.Email stays unset here.
            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetUser(DbUtils.Conn(), userId))
            {
                if (dr.Read())
                {
                    userInfo = new User();
                    FillUser(userInfo, dr);
                    userInfo.AddressDetails.FullName = dr["Full_Name"].ToString();
                }
            }

            return userInfo;
        }

        public static UserCollection GetUsers(string usernameOrEmail)
        {
            UserCollection col = new UserCollection();

            // Guid.Empty is passed as the business unit guid. The search string goes through
            // untrimmed, unlike the business-unit searches below.
            using (DbDataReader dr = DataService.Instance().GetUsers(DbUtils.Conn(), Guid.Empty, usernameOrEmail))
            {
                while (dr.Read())
                {
                    User userInfo = new User();
                    FillUser(userInfo, dr);
                    col.Add(userInfo);
                }
            }

            return col;
        }

        public static DeletedUser GetDeletedUser(Guid userGuid)
        {
            DeletedUser deletedInfo = null;

            using (DbDataReader dr = DataService.Instance().GetDeletedUser(DbUtils.Conn(), userGuid))
            {
                if (dr.Read())
                {
                    deletedInfo = new DeletedUser();
                    deletedInfo.Username = dr["UserName"].ToString();
                    deletedInfo.UserGuid = DbUtils.ToGuid(dr["UserGuid"]);
                    deletedInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
                    deletedInfo.FirstName = dr["FirstName"].ToString();
                    deletedInfo.LastName = dr["LastName"].ToString();
                    deletedInfo.Email = dr["Email"].ToString();

                    // User_ID is parsed from its text form. When it is null or not an integer,
                    // UserID keeps its default instead of throwing.
                    if (int.TryParse(dr["User_ID"].ToString(), out int userId))
                    {
                        deletedInfo.UserID = userId;
                    }
                }
            }

            return deletedInfo;
        }

        public static void UpdatePassword(Guid userGuid, string passwordHash, string passwordSalt)
        {
            // The constant 4 is passed as the password format. ConfirmPasswordMatch checks format
            // 4 with HashPasswordFormat4, so passwordHash should be produced by that method from
            // passwordSalt for later matches to succeed.
            DataService.Instance().UpdatePassword(DbUtils.Conn(), userGuid, passwordHash, passwordSalt, 4);
        }

        /// <summary>
        /// Unfiltered search: group 0, empty name filters and showActive 0 are handed to the full
        /// overload.
        /// </summary>
        public static UserCollection GetUsers(Guid businessUnitGuid)
        {
            return GetUsers(businessUnitGuid, 0, "", "", "", 0);
        }

        public static UserCollection GetUsers(Guid businessUnitGuid, string searchUserName)
        {
            return GetUsers(businessUnitGuid, 0, searchUserName, "", "", 0);
        }

        public static UserCollection GetUsers(Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive)
        {
            UserCollection col = new UserCollection();

            // Trim is called on each search string, so none of them may be null. Callers pass
            // empty strings to mean no filter.
            using (DbDataReader dr = DataService.Instance().GetUsers(DbUtils.Conn(), businessUnitGuid, searchGroup, searchUserName.Trim(), searchFirstName.Trim(), searchLastName.Trim(), showActive))
            {
                while (dr.Read())
                {
                    User userInfo = new User();
                    FillUser(userInfo, dr);
                    col.Add(userInfo);
                }
            }

            return col;
        }

        public static UserCollection GetUsers(Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive, int startRowIndex, int maximumRows)
        {
            UserCollection col = new UserCollection();

            // startRowIndex and maximumRows select one page at the data layer. Each row here also
            // carries the name, email and full-name columns copied below, which the unpaged search
            // does not read.
            using (var dr = DataService.Instance().GetUsersPaging(DbUtils.Conn(), businessUnitGuid, searchGroup, searchUserName.Trim(), searchFirstName.Trim(), searchLastName.Trim(), showActive, startRowIndex, maximumRows))
            {
                while (dr.Read())
                {
                    User userInfo = new User();
                    FillUser(userInfo, dr);
                    userInfo.AddressDetails.FirstName = dr["First_Name"].ToString();
                    userInfo.AddressDetails.LastName = dr["Last_Name"].ToString();
                    userInfo.AddressDetails.Email = dr["Email_Address"].ToString();
                    userInfo.AddressDetails.FullName = dr["Full_Name"].ToString();
                    col.Add(userInfo);
                }
            }

            return col;
        }

        /// <summary>
        /// Applies the same filters and trimming as the unpaged search, so a pager can pair this
        /// count with the paged GetUsers.
        /// </summary>
        public static int GetUsersCount(Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive)
        {
            return DataService.Instance().GetUsersCount(DbUtils.Conn(), businessUnitGuid, searchGroup,
                searchUserName.Trim(), searchFirstName.Trim(), searchLastName.Trim(), showActive);
        }

        public static int GetUsersCount(Guid businessUnitGuid, int searchGroup, string searchUserName, string searchFirstName, string searchLastName, int showActive, int startRowIndex, int maximumRows)
        {
            return GetUsersCount(businessUnitGuid, searchGroup, searchUserName, searchFirstName,
                searchLastName, showActive);
        }

        public static User GetGuestUser(Guid businessUnitGuid)
        {
            User userInfo = null;

            // Returns null when the business unit has no guest row. Only the first row is mapped.
            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetGuestUser(DbUtils.Conn(), businessUnitGuid))
            {
                if (dr.Read())
                {
                    userInfo = new User();
                    FillUser(userInfo, dr);
                }
            }

            return userInfo;
        }

        public static bool CheckUserAccessByProject(Guid projectGuid, bool chkAnonymous)
        {
            return DataService.Instance().CheckUserAccessByProject(DbUtils.Conn(), projectGuid, chkAnonymous);
        }

        public static bool CheckUserAccessByFolder(Guid folderGuid, bool chkAnonymous)
        {
            return DataService.Instance().CheckUserAccessByFolder(DbUtils.Conn(), folderGuid, chkAnonymous);
        }

        public static bool CheckUserAccessByGroup(Guid groupGuid, bool chkAnonymous)
        {
            return DataService.Instance().CheckUserAccessByGroup(DbUtils.Conn(), groupGuid, chkAnonymous);
        }

        /// <summary>
        /// When the user has no default group, returns the default pair with key 0 and Guid.Empty.
        /// Group_Guid is cast straight to Guid rather than converted through DbUtils.ToGuid.
        /// </summary>
        public static KeyValuePair<int, Guid> GetDefaultGroup(Guid userGuid)
        {
            using (var dr = (DbDataReader)DataService.Instance().GetDefaultGroup(DbUtils.Conn(), userGuid))
            {
                if (dr.Read())
                    return new KeyValuePair<int, Guid>(DbUtils.ToInt(dr["User_Group_Id"]), (Guid)dr["Group_Guid"]);
                else
                    return new KeyValuePair<int, Guid>();
            }
        }

        public static User FindUserByUsername(string username)
        {
            return FindUser(DataService.Instance().FindUserByUsername(DbUtils.Conn(), username));
        }

        /// <summary>
        /// The user of that name in the business unit, or null.
        /// </summary>
        public static User FindUserByUsername(Guid businessUnitGuid, string username)
        {
            return FindUser(DataService.Instance().FindUserByUsername(DbUtils.Conn(), businessUnitGuid, username));
        }

        /// <summary>
        /// Takes ownership of the reader, which is disposed here whether or not a row is found, so
        /// callers must not use it afterwards. Only the first row becomes a User.
        /// </summary>
        private static User FindUser(DbDataReader reader)
        {
            User user = null;
            using (DbDataReader dr = reader)
            {
                if (dr.Read())
                {
                    user = new User();
                    UserController.FillUser(user, dr);
                }
            }
            return user;
        }

        public static bool HasPasswordBeenUsed(Guid userGuid, string hash)
        {
            return DataService.Instance().HasUserUsedPassword(DbUtils.Conn(), userGuid, hash);
        }

        public static void InsertPasswordHistory(Guid businessUnitGuid, Guid userGuid, string hash)
        {
            DataService.Instance().InsertPasswordHistory(DbUtils.Conn(), businessUnitGuid, userGuid, hash);
        }

        public static void InvalidLogonAttempt(string username)
        {
            DataService.Instance().InvalidLogonAttempt(DbUtils.Conn(), username);
        }

        public static void ClearInvalidLogonAttempts(string username)
        {
            DataService.Instance().ClearInvalidLogonAttempts(DbUtils.Conn(), username);
        }

        public static void SetLockedOutUtc(string username, DateTime lockTimeUtc)
        {
            DataService.Instance().SetLockedOutUtc(DbUtils.Conn(), username, lockTimeUtc);
        }

        public static bool IsLockedOut(string username)
        {
            return DataService.Instance().IsLockedOut(DbUtils.Conn(), username);
        }

        /// <summary>
        /// Resolves the username from the guid and delegates to the username overload, so the lock
        /// is stored against that name.
        /// </summary>
        public static void SetLockedOutUtc(Guid userGuid, DateTime lockTimeUtc)
        {
            SetLockedOutUtc(GetUser(userGuid).Username, lockTimeUtc);
        }

        public static bool IsLockedOut(Guid userGuid)
        {
            return IsLockedOut(GetUser(userGuid).Username);
        }

        /// <summary>
        /// Returns true only when all three hold: a positive maximum age is set, the stored date is
        /// not the never-expires marker, and that many days have passed. Example: with a 90-day
        /// maximum and a password set 100 days ago, set + 90 days lies 10 days in the past, so the
        /// result is true. A maximum of 0 or less means passwords never expire.
        /// </summary>
        public static bool HasPasswordExpired(Guid userGuid, Guid businessUnitGuid)
        {
            int maxPwdAge = GlobalOptionsController.GetMaximumPasswordAge(businessUnitGuid, false);
            User u = GetUser(userGuid);

            if (maxPwdAge > 0 && DoesPasswordExpire(u.PasswordSetUtc))
                if (u.PasswordSetUtc.AddDays(maxPwdAge) < DateTime.UtcNow) return true;

            return false;
        }

        public static User GetUserByResetPwdToken(string token)
        {
            User userInfo = null;

            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetUserByResetPwdToken(DbUtils.Conn(), token))
            {
                // Needs both a found row and a non-null expiry at or after the current UTC time.
                // An expired or missing expiry yields null, just as an unknown token does.
                if (dr.Read() && dr["ResetPwdTokenExpiresOn_Utc"] != DBNull.Value &&
                    DbUtils.ToDate(dr["ResetPwdTokenExpiresOn_Utc"]) >= DateTime.UtcNow)
                {
                    userInfo = new User();
                    FillUser(userInfo, dr);
                }
            }

            return userInfo;
        }

        /// <summary>
        /// Any date in a year before DateTime.MaxValue's year counts as expiring. A PasswordSetUtc
        /// in that final year, such as DateTime.MaxValue itself, marks a password that never
        /// expires.
        /// </summary>
        public static bool DoesPasswordExpire(DateTime passwordSetUtc)
        {
            if (passwordSetUtc.Year < DateTime.MaxValue.Year) return true;

            return false;
        }

        /// <summary>
        /// Reads every listed column by name, so each query whose reader reaches here must return
        /// all of them or the indexer throws. Strings come from ToString, so a database null
        /// becomes an empty string.
        /// </summary>
        private static void FillUser(User userInfo, DbDataReader dr)
        {
            userInfo.UserId = DbUtils.ToInt(dr["User_ID"]);
            userInfo.Username = dr["UserName"].ToString();
            userInfo.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
            userInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            userInfo.Culture = dr["Culture"].ToString();
            userInfo.Language = dr["Language"].ToString();
            userInfo.Timezone = dr["Timezone"].ToString();
            userInfo.SelectedTheme = dr["SelectedTheme"].ToString();
            userInfo.ChangePassword = DbUtils.ToBool(dr["ChangePassword"]);
            userInfo.Password = dr["PwdHash"].ToString();
            userInfo.PasswordFormat = DbUtils.ToInt(dr["PwdFormat"]);
            userInfo.PasswordSalt = dr["PwdSalt"].ToString();
            userInfo.IsDisabled = DbUtils.ToBool(dr["Disabled"]);
            userInfo.AddressId = DbUtils.ToInt(dr["Address_Id"]);
            userInfo.InvalidLogonAttempts = DbUtils.ToInt(dr["Invalid_Logon_Attempts"]);
            userInfo.PasswordSetUtc = DbUtils.ToDate(dr["Password_Set_Utc"]);
            userInfo.LockedUntilUtc = DbUtils.ToDate(dr["Locked_Until_Utc"]);
            userInfo.IsGuest = DbUtils.ToBool(dr["IsGuest"]);
            // A null EulaAcceptanceUtc, or a date in year 1 such as DateTime.MinValue, is stored
            // as null, meaning not accepted. Any later date is kept.
            if (dr["EulaAcceptanceUtc"] != DBNull.Value && DbUtils.ToDate(dr["EulaAcceptanceUtc"]).Date.Year > DateTime.MinValue.Year)
            {
                userInfo.EulaAcceptanceUtc = DbUtils.ToDate(dr["EulaAcceptanceUtc"]);
            }
            else
            {
                userInfo.EulaAcceptanceUtc = null;
            }
            userInfo.TwoFactorSecret = dr["TwoFactorSecret"].ToString();
            userInfo.IsTemporaryUser = DbUtils.ToBool(dr["IsTemporaryUser"]);
        }

        /// <summary>
        /// Format 1 is an unsalted SHA-256 of the ASCII bytes, where characters outside ASCII
        /// encode as '?'. The result is written as 64 lowercase hex characters, two per byte of the
        /// 32-byte hash. Null or empty input gives an empty string.
        /// </summary>
        public static string HashPasswordFormat1(string password)
        {
            if (string.IsNullOrEmpty(password))
                return "";

            using (SHA256 algorithm = SHA256.Create())
            {
                byte[] hash = algorithm.ComputeHash(Encoding.ASCII.GetBytes(password));
                StringBuilder hashString = new StringBuilder();
                foreach (byte x in hash)
                {
                    hashString.AppendFormat("{0:x2}", x);
                }
                return hashString.ToString();
            }
        }

        /// <summary>
        /// Format 2 is SHA-256 over the UTF-8 bytes of the password with the salt appended, written
        /// as 64 lowercase hex characters.
        /// </summary>
        public static string HashPasswordFormat2(string password, string salt)
        {
            if (string.IsNullOrEmpty(password))
                return "";

            using (SHA256 algorithm = SHA256.Create())
            {
                byte[] hash = algorithm.ComputeHash(Encoding.UTF8.GetBytes(password + salt));
                StringBuilder hashString = new StringBuilder();
                foreach (byte x in hash)
                {
                    hashString.AppendFormat("{0:x2}", x);
                }
                return hashString.ToString();
            }
        }

        /// <summary>
        /// Format 3 is PBKDF2 (Rfc2898DeriveBytes with its default HMAC-SHA1) at 1000 iterations.
        /// It takes 32 derived bytes as Base64, which is 44 characters. The salt must encode to at
        /// least 8 bytes, or the constructor throws.
        /// </summary>
        public static string HashPasswordFormat3(string password, string salt)
        {
            if (string.IsNullOrEmpty(password))
                return "";

            using (var hasher = new Rfc2898DeriveBytes(password, Encoding.UTF8.GetBytes(salt), 1000))
            {
                return Convert.ToBase64String(hasher.GetBytes(32));
            }
        }

        /// <summary>
        /// Format 4 matches format 3 except for its 20000 iterations, so the two formats give
        /// different hashes for the same password and salt.
        /// </summary>
        public static string HashPasswordFormat4(string password, string salt)
        {
            if (string.IsNullOrEmpty(password))
                return "";

            using (var hasher = new Rfc2898DeriveBytes(password, Encoding.UTF8.GetBytes(salt), 20000))
            {
                return Convert.ToBase64String(hasher.GetBytes(32));
            }
        }

        /// <summary>
        /// Hashes the candidate with the scheme named by the user's PasswordFormat and compares the
        /// result to the stored hash by string equality. Any format number other than 1 to 4 never
        /// matches.
        /// </summary>
        public static bool ConfirmPasswordMatch(User user, string password)
        {
            switch (user.PasswordFormat)
            {
                case 1:
                    return HashPasswordFormat1(password) == user.Password;
                case 2:
                    return HashPasswordFormat2(password, user.PasswordSalt) == user.Password;
                case 3:
                    return HashPasswordFormat3(password, user.PasswordSalt) == user.Password;
                case 4:
                    return HashPasswordFormat4(password, user.PasswordSalt) == user.Password;
                default:
                    return false;
            }

        }

        public static void Delete(Guid id)
        {
            DataService.Instance().DeleteUser(DbUtils.Conn(), id);
        }

        public static Guid IdToGuid(int id)
        {
            return DataService.Instance().UserIdToGuid(DbUtils.Conn(), id);
        }

        public static Guid GroupIdToGuid(int id)
        {
            return DataService.Instance().UserGroupIdToGuid(DbUtils.Conn(), id);
        }

        public static int GuidToId(Guid id)
        {
            return DataService.Instance().UserGuidToId(DbUtils.Conn(), id);
        }

        /// <summary>
        /// The ref parameter is handed to the data layer as out, so that call overwrites userId.
        /// </summary>
        public static bool TryGuidToId(Guid userGuid, ref int userId)
        {
            return DataService.Instance().TryUserGuidToId(DbUtils.Conn(), userGuid, out userId);
        }

        /// <summary>
        /// Returns the open reader itself, so the caller owns it and must dispose it. The argument
        /// order differs from GetUsers: showActiveUsers comes before the first and last name
        /// filters.
        /// </summary>
        public static DbDataReader GetUserData(Guid businessUnitGuid, int searchGroup, string searchUserName, int showActiveUsers, string searchFirstName, string searchLastName)
        {
            return DataService.Instance().GetUserData(DbUtils.Conn(), businessUnitGuid, searchGroup, searchUserName, showActiveUsers, searchFirstName, searchLastName);
        }

        /// <summary>
        /// localTimezone is set from the user's own zone id when there is one; otherwise it keeps
        /// whatever the caller passed. systemTimezone is the business unit's default zone, falling
        /// back to the server's local zone. FindSystemTimeZoneById throws TimeZoneNotFoundException
        /// for an unknown id.
        /// </summary>
        public static void GetUserTimezone(Guid userGuid, ref TimeZoneInfo localTimezone, ref TimeZoneInfo systemTimezone)
        {
            User u = null;

            u = GetUser(userGuid);

            if (!string.IsNullOrEmpty(u.Timezone))
            {
                localTimezone = TimeZoneInfo.FindSystemTimeZoneById(u.Timezone);
            }

            BusinessUnit bu = BusinessUnitController.GetBusinessUnit(u.BusinessUnitGuid);
            if (string.IsNullOrEmpty(bu.DefaultTimezone))
            {
                systemTimezone = TimeZoneInfo.FindSystemTimeZoneById(TimeZoneInfo.Local.Id);
            }
            else
            {
                systemTimezone = TimeZoneInfo.FindSystemTimeZoneById(bu.DefaultTimezone);
            }

            //If local timezone is empty, use the system timezone
            if (localTimezone == null)
            {
                // Only a null value is replaced. If the user has no zone but the caller passed a
                // non-null value, that value is kept.
                localTimezone = systemTimezone;
            }
        }

        /// <summary>
        /// Fills 33 random bytes from the cryptographic generator and Base64-encodes them to 44
        /// characters. There is no padding because 33 is a multiple of 3.
        /// </summary>
        public static string CreateSalt()
        {
            using (RNGCryptoServiceProvider rngCsp = new RNGCryptoServiceProvider())
            {
                byte[] salt = new byte[33];
                rngCsp.GetBytes(salt);
                return Convert.ToBase64String(salt);
            }
        }

        public static int GetUserCount(Guid businessUnitGuid)
        {
            return DataService.Instance().GetUserCount(DbUtils.Conn(), businessUnitGuid);
        }

        /// <summary>
        /// Counts active users (showActive 1) in the first system group named exactly "Mobile App
        /// Users", compared ordinally and case-sensitively. Without such a group the count is 0.
        /// </summary>
        public static int GetMobileAppUserCount(Guid businessUnitGuid)
        {
            GroupCollection groups = GroupController.GetGroups(businessUnitGuid);

            foreach (Group g in groups)
            {
                if (g.IsSystemGroup && g.Name.Equals("Mobile App Users", StringComparison.Ordinal))
                {
                    return GetUsersCount(businessUnitGuid, g.GroupId, "", "", "", 1);
                }
            }

            return 0;
        }

        public static void UpdateResetPwdRequest(Guid userGuid, string token, DateTime tokenExpiresOn)
        {
            DataService.Instance().UpdateResetPwdRequest(DbUtils.Conn(), userGuid, token, tokenExpiresOn);
        }

        public static bool ConfirmUniqueUsername(string userName, int id)
        {
            return DataService.Instance().ConfirmUniqueUsername(DbUtils.Conn(), userName, id);
        }

        /// <summary>
        /// True when no other user of the business unit has this user name.
        /// </summary>
        public static bool ConfirmUniqueUsername(Guid businessUnitGuid, string userName, Guid userGuid)
        {
            // Only the first matching row is read. The name counts as unique if nothing matches or
            // if the match is the user being checked, so keeping a user's current name passes.
            using (DbDataReader dr = DataService.Instance().FindUserByUsername(DbUtils.Conn(), businessUnitGuid, userName))
            {
                return !dr.Read() || DbUtils.ToGuid(dr["User_Guid"]) == userGuid;
            }
        }

        public static void RegisterDeviceToken(Guid userGuid, string token, DeviceType deviceType, DeviceEnvironment deviceEnvironment)
        {
            // Both enums are stored as their integer values. GetDeviceTokens casts them back, so
            // renumbering either enum would misread stored rows.
            DataService.Instance().RegisterDeviceToken(DbUtils.Conn(), userGuid, token, (int)deviceType, (int)deviceEnvironment);
        }

        public static void RemoveDeviceToken(Guid userGuid, string token)
        {
            DataService.Instance().RemoveDeviceToken(DbUtils.Conn(), userGuid, token);
        }

        public static List<Talrarix.Model.Apis.DeviceRegistrationToken> GetDeviceTokens(Guid userGuid, DeviceType deviceType)
        {
            List<Talrarix.Model.Apis.DeviceRegistrationToken> result = new List<Talrarix.Model.Apis.DeviceRegistrationToken>();
            using (var dr = DataService.Instance().GetDeviceTokens(DbUtils.Conn(), userGuid, (int)deviceType))
            {
                while (dr.Read())
                {
                    var token = new Talrarix.Model.Apis.DeviceRegistrationToken();
                    token.Token = dr["DeviceToken"].ToString();
                    token.DeviceType = (DeviceType)DbUtils.ToInt(dr["DeviceType"]);
                    token.DeviceEnvironment = (DeviceEnvironment)DbUtils.ToInt(dr["DeviceEnvironment"]);
                    result.Add(token);
                }
            }

            return result;
        }

        /// <summary>
        /// Every access code shares this fixed salt, so hashing a code is deterministic and
        /// GetUserFromAccessCode can find the row by the hash alone.
        /// </summary>
        private const string TEMPORARYUSER_SALT = "TEMPORARY_USER_SALT_PLACEHOLDER";

        /// <summary>
        /// Uses the caller's code, or asks the data layer to generate one when it is null or empty.
        /// Only the code's format-3 hash is stored, and the plain code is returned. Any exception
        /// from generation, hashing or the insert is swallowed and the error text is returned
        /// instead. Callers must therefore compare the result with that text before treating it as
        /// a code.
        /// </summary>
        public static string InsertIntoAccessCode(Guid userGuid, string accessCode)
        {
            try
            {
                if (string.IsNullOrEmpty(accessCode))
                {
                    accessCode = DataService.Instance().GenerateAccessCode(DbUtils.Conn());
                }
                // The code is trimmed before hashing, matching the trim in GetUserFromAccessCode,
                // so surrounding spaces do not change the lookup.
                string hashedAccessCode = HashPasswordFormat3(accessCode.Trim(), TEMPORARYUSER_SALT);

                DataService.Instance().InsertIntoAccessCode(DbUtils.Conn(), userGuid, hashedAccessCode);
                return accessCode;
            }
            catch
            {
                return "ERROR_BAD_ACCESS_CODE";
            }
        }

        public static User GetUserFromAccessCode(string accessCode)
        {
            User user = null;

            // Rebuilds the stored hash with the same format-3 scheme and fixed salt, so the lookup
            // is an exact match on the hash.
            string hashedAccessCode = HashPasswordFormat3(accessCode.Trim(), TEMPORARYUSER_SALT);

            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetUserFromAccessCode(DbUtils.Conn(), hashedAccessCode))
            {
                if (dr.Read())
                {
                    user = new User();
                    FillUser(user, dr);
                    // Email_Address is copied on top of the columns FillUser reads.
                    user.AddressDetails.Email = dr["Email_Address"].ToString();
                }
            }

            return user;
        }
    }
}
