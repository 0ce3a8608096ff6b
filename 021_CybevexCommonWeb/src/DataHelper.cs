using System.Security.Claims;
using Cybevex.Model;

namespace Cybevex.Common.Web
{
	public class DataHelper
	{
		public static Extension.Datasource.Authentication CreateAuthObject(DataService data)
		{
			Extension.Datasource.Authentication auth = new Extension.Datasource.Authentication()
			{
				Mode = data.CredentialMethod == CredentialMethodType.UserSpecified ? Extension.Datasource.AuthenticationMode.UserSpecified :
				data.CredentialMethod == CredentialMethodType.AzureDomain ? Extension.Datasource.AuthenticationMode.AzureDomain :
				data.CredentialMethod == CredentialMethodType.StoredUserName ? Extension.Datasource.AuthenticationMode.StoredUserPassword : Extension.Datasource.AuthenticationMode.Default
			};
			if (auth.Mode == Extension.Datasource.AuthenticationMode.StoredUserPassword)
			{
				auth.Username = data.Username;
				auth.Password = data.Password;
			}

			if (auth.Mode == Extension.Datasource.AuthenticationMode.AzureDomain)
			{
				var claim = ClaimsPrincipal.Current.FindFirst("AccessToken");
				if (claim != null)
					auth.Token = claim.Value;
			}
			return auth;
		}
	}
}
