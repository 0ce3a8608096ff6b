/*
 * Works out which business unit the current HTTP request belongs to and returns its Guid. An
 * integer id is taken from the IxBUIdentifier cookie, or from the buIdentifier query string when
 * the cookie is empty, and then looked up. If that gives nothing, the unit is matched by the
 * request host. DetermineBusinessUnit adds a last fallback to the default tenant.
 */
using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Web;

namespace Cybevex.Common.Web
{
	public static class BusinessUnitLogic
	{
		private static string GetCookieValue(string name)
		{
			return HttpContext.Current.Request.Cookies[name]?.Value;
		}

		private static string GetQueryStringValue(string name)
		{
			return HttpContext.Current.Request.QueryString[name];
		}

		private static Uri GetRequestUrl()
		{
			return HttpContext.Current.Request.Url;
		}

		public static Guid RequestedBusinessUnit()
		{
			int requestedBusinessUnit = 0;

			// The cookie wins whenever it is non-empty, even if it isn't numeric; in that case the
			// query string is never read and the id stays 0.
			if (!string.IsNullOrEmpty(GetCookieValue("IxBUIdentifier")))
				int.TryParse(GetCookieValue("IxBUIdentifier"), out requestedBusinessUnit);
			else if (!string.IsNullOrEmpty(GetQueryStringValue("buIdentifier")))
				int.TryParse(GetQueryStringValue("buIdentifier"), out requestedBusinessUnit);

			// Ids that are zero or negative, or that match no unit, fall through to the host
			// lookup.
			if (requestedBusinessUnit > 0)
			{
				BusinessUnit bu = BusinessUnitController.IdentifyBusinessUnit(requestedBusinessUnit);
				if (bu != null)
					return bu.BusinessUnitGuid;
			}

			BusinessUnit buHost = BusinessUnitController.IdentifyBusinessUnit(GetRequestUrl().Host);
			if (buHost != null)
				return buHost.BusinessUnitGuid;

			return Guid.Empty;
		}

		public static Guid DetermineBusinessUnit()
		{
			Guid buGuid = RequestedBusinessUnit();

			if (buGuid == Guid.Empty)
				return GlobalOptionsController.GetDefaultTenant(false);
			else
				return buGuid;
		}
	} 
}
