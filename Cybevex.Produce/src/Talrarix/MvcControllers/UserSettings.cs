using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Web;
using Cybevex.Auth;
using Cybevex.Controller;
using Cybevex.Model;

namespace Talrarix.MvcControllers
{
    /// <summary>
    /// The signed-in user of the current web request, read from the claims that
    /// Cybevex.Auth.SessionProperties issues at sign-in (issuer "Talrarix").
    /// </summary>
    public static class UserSettings
    {
        private static ClaimsPrincipal Principal
        {
            get { return (HttpContext.Current?.User as ClaimsPrincipal) ?? ClaimsPrincipal.Current; }
        }

        private static string ClaimValue(string type)
        {
            return Principal?.FindFirst(c => c.Issuer == "Talrarix" && c.Type == type)?.Value;
        }

        private static bool HasFlag(string type)
        {
            return Principal != null && Principal.HasClaim(c => c.Type == type);
        }

        /// <summary>Guid.Empty when nobody is signed in.</summary>
        public static Guid BusinessUnit
        {
            get { return Guid.TryParse(ClaimValue("BusinessUnit"), out Guid value) ? value : Guid.Empty; }
        }

        /// <summary>Guid.Empty when nobody is signed in.</summary>
        public static Guid UserGuid
        {
            get { return Guid.TryParse(ClaimValue(ClaimTypes.NameIdentifier), out Guid value) ? value : Guid.Empty; }
        }

        public static int UserId
        {
            get { return int.TryParse(ClaimValue("UserId"), out int value) ? value : 0; }
        }

        public static byte[] TenantKey
        {
            get { return BusinessUnitController.GetTenantKey(BusinessUnit); }
        }

        public static bool IsLoggedIn
        {
            get { return Principal != null && Principal.HasClaim(c => c.Issuer == "Talrarix" && c.Type == "BusinessUnit"); }
        }

        public static bool IsGuest
        {
            get { return HasFlag("IsGuest"); }
        }

        public static bool IsTemporaryUser
        {
            get { return HasFlag("IsTemporaryUser"); }
        }

        /// <summary>The answer file the user was signed in for (SessionID links), else null.</summary>
        public static int? CurrentAnswerFileId
        {
            get { return int.TryParse(ClaimValue("CurrentAnswerFileID"), out int value) ? value : (int?)null; }
        }

        public static bool HasAccess(Permissions area)
        {
            return Principal != null && Principal.HasClaim(c => c.Issuer == "Talrarix" && c.Type == "HasRole" && c.Value == area.ToString());
        }

        /// <summary>A given user's right (the claims a sign-in of that user would carry).</summary>
        public static bool HasAccess(Guid userGuid, Permissions area)
        {
            return GetAccessPermissions(userGuid).Contains(area.ToString());
        }

        /// <summary>The names of a given user's rights (HasRole claims).</summary>
        public static List<string> GetAccessPermissions(Guid userGuid)
        {
            var user = UserController.GetUser(userGuid);
            return SessionProperties.GetClaimsIdentity(user.UserId, null, false).FindAll("HasRole").Select(c => c.Value).ToList();
        }

        /// <summary>Signs the user in again (e.g. after a licence change), keeping the answer file, so new rights apply.</summary>
        public static void ResetAccess(Guid userGuid, int? currentAnswerFileId)
        {
            var user = UserController.GetUser(userGuid);
            user.CurrentAnswerFileId = currentAnswerFileId;
            SessionProperties.SignIn(user, true, ApplicationSettings.LocationApiUrl);
        }

        /// <summary>A date and time the user entered (in the user's time zone) as UTC.</summary>
        public static DateTime ToUniversalTime(DateTime local)
        {
            return Cybevex.Common.DateHelper.TimezoneToUtc(local, GetTimezone());
        }

        public static DateTime GetNow()
        {
            return Cybevex.Common.DateHelper.UtcNowToTimezone(GetTimezone());
        }

        public static DateTime GetToday()
        {
            return GetNow().Date;
        }

        /// <summary>
        /// The user's time zone: the "Timezone" cookie written at sign-in, else the user's business unit
        /// default; an id this machine does not know gives the local zone.
        /// </summary>
        public static TimeZoneInfo GetTimezone()
        {
            string id = HttpContext.Current?.Request.Cookies["Timezone"]?.Value;
            if (string.IsNullOrEmpty(id) && IsLoggedIn)
            {
                id = LocalisationHelper.GetTimeZone(null, BusinessUnit);
            }

            if (!string.IsNullOrEmpty(id))
            {
                try
                {
                    return TimeZoneInfo.FindSystemTimeZoneById(id);
                }
                catch (TimeZoneNotFoundException)
                {
                }
                catch (InvalidTimeZoneException)
                {
                }
            }

            return TimeZoneInfo.Local;
        }

        /// <summary>
        /// A UTC date shown in the user's time zone and culture; an empty format gives the general
        /// date/time ("g").
        /// </summary>
        public static string FormatLocalDate(DateTime utcDate, string format, bool includeTimeZone)
        {
            TimeZoneInfo timezone = GetTimezone();
            DateTime local = Cybevex.Common.DateHelper.UtcToTimezone(DateTime.SpecifyKind(utcDate, DateTimeKind.Utc), timezone);
            string text = local.ToString(string.IsNullOrEmpty(format) ? "g" : format);
            return includeTimeZone ? text + " (" + timezone.DisplayName + ")" : text;
        }
    }
}
