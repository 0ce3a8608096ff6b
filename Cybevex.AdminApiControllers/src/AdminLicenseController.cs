/*
 * Serves the business unit's license over three routes: reading its terms, importing a new license
 * from the request body, and reading the tenancy key. Each action checks the Licensing permission
 * and throws a 403 before doing any work. Get turns the license into display strings through three
 * helpers, which map sentinel values to words instead of printing them. Post hands the body to
 * LicenseController.ImportLicenseFile. When the result is not valid, Post turns its license type
 * into a JSON error whose inner error names the reason.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using System.Web.Http.Results;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;

namespace Cybevex.AdminApiControllers
{
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/license")]
	public class AdminLicenseController : ApiController
	{
        [Route("", Name = "GetLicense")]
		public JObject Get()
		{
			if (!UserSettings.HasAccess(Permissions.Licensing))
				throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

			var license = LicenseController.GetLicense(UserSettings.BusinessUnit);

			var modules = new JArray(license.Modules);

			return new JObject
			{
				{"type", LicenseTypeString(license) },
				{"expiryUTC", GetDateString(license.ExpiryDateUtc) },
				{"knownUserLimit", GetLimitString(license.NumUsersAllowed) },
				{"appUserLimit", GetLimitString(license.NumAppUsersAllowed) },
				{"anonymousProjectLimit", GetLimitString(license.NumAnonymousProjectsAllowed) },
				{"internalProjectLimit", GetLimitString(license.NumInternalProjectsAllowed) },
				{"expiryWarningDateUTC", GetDateString(license.ExpiryWarningDateUtc) },
                {"supportExpiryDateUTC", GetDateString(license.SupportExpiryDateUtc) },
				{"modules", modules }
			};
        }

        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postLicense)
        {
            if (!UserSettings.HasAccess(Permissions.Licensing))
                throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

            // A missing body binds as null and is answered with a bare 400 that carries no error
            // object.
            if (postLicense == null)
            {
                return StatusCode(System.Net.HttpStatusCode.BadRequest);
            }

            // The body is serialized back to JSON text with JObject.ToString, which indents it,
            // and that text is what gets imported.
            var importLicense = LicenseController.ImportLicenseFile(postLicense.ToString(), UserSettings.BusinessUnit);
            if (!importLicense.IsValid)
            {
                JObject errorObj = ErrorHelper.Create("ImportFailed", "License import failed", null);
                // Only three invalid types get their own inner message; any other failing type is
                // reported as "Invalid License".
                switch (importLicense.Type)
                {
                    case Model.LicenseType.InvalidNewSiteOnly:
                        errorObj["innererror"] = ErrorHelper.CreateInner("LicenseInvalid", "License can only be used on a new site");
                        break;
                    case Model.LicenseType.TenancyKeyInvalid:
                        errorObj["innererror"] = ErrorHelper.CreateInner("LicenseInvalid", "Invalid Tenancy Key");
                        break;
                    case Model.LicenseType.Expired:
                        // The expiry date is written as yyyy-MM-dd in the invariant culture, so
                        // the message does not change with the server's locale.
                        errorObj["innererror"] = ErrorHelper.CreateInner("LicenseExpired", "License expired on " + importLicense.ExpiryDateUtc.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture));
                        break;
                    default:
                        errorObj["innererror"] = ErrorHelper.CreateInner("LicenseInvalid", "Invalid License");
                        break;
                }

                // The response is built by hand as UTF-8 application/json, so the 400 carries the
                // error object in its body.
                var resp = new HttpResponseMessage(System.Net.HttpStatusCode.BadRequest);

                resp.Content = new StringContent(errorObj.ToString(), Encoding.UTF8, "application/json");
                return new ResponseMessageResult(resp);
            }

            // Success gives 201 with no body and no Location header.
            return StatusCode(System.Net.HttpStatusCode.Created);
        }

        [Route("tenancyKey", Name = "GetTenancyKey")]
        public JObject GetTenancyKey()
        {
            if (!UserSettings.HasAccess(Permissions.Licensing))
                throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

            string key = LicenseController.GetTenancyKey(UserSettings.BusinessUnit);

            return new JObject { { "key", key } };
        }

        private string LicenseTypeString(Model.License license)
        {
            // Any type not listed, including the failure types handled in Post, is shown as
            // "None".
            switch (license.Type)
            {
                case Model.LicenseType.Standard:
                    return "Standard";
                case Model.LicenseType.Transactional:
                    return "Transactional";
                case Model.LicenseType.Demo:
                    return "Demo";
                case Model.LicenseType.Test:
                    return "Test";
                default:
                    return "None";
            }
        }

        private string GetDateString(DateTime date)
        {
            // DateTime.MaxValue is shown as "None"; any other date becomes yyyy-MM-dd in the
            // invariant culture.
            if (date == DateTime.MaxValue)
            {
                return "None";
            }
            return date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
        }

        private string GetLimitString(int limit)
        {
            // Int32.MaxValue is shown as "Unlimited", so 25 becomes "25" but the maximum never
            // appears as a number.
            if (limit == Int32.MaxValue)
            {
                return "Unlimited";
            }
            return limit.ToString();
        }
    }
}
