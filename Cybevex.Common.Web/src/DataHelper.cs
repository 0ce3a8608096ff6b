/*
 * Builds an extension datasource Authentication object from a DataService's credential method.
 * Windows, AccessToken and Provided map to their modes and anything else maps to None.
 */
using System.Security.Claims;
using Cybevex.Model;

namespace Cybevex.Common.Web
{
	using Extension = Cybevex.Extension;
	public class DataHelper
	{
		public static Extension.Datasource.Authentication CreateAuthObject(DataService data)
		{
			Extension.Datasource.Authentication auth = new Extension.Datasource.Authentication()
			{
				Mode = data.CredentialMethod == CredentialMethodType.Windows ? Extension.Datasource.AuthenticationMode.Windows :
				data.CredentialMethod == CredentialMethodType.AccessToken ? Extension.Datasource.AuthenticationMode.AccessToken :
				data.CredentialMethod == CredentialMethodType.Provided ? Extension.Datasource.AuthenticationMode.UserNameAndPassword : Extension.Datasource.AuthenticationMode.None
			};
			// Only the user-name-and-password mode copies the stored credentials; every other mode
			// leaves Username and Password unset.
			if (auth.Mode == Extension.Datasource.AuthenticationMode.UserNameAndPassword)
			{
				auth.Username = data.Username;
				auth.Password = data.Password;
			}

			if (auth.Mode == Extension.Datasource.AuthenticationMode.AccessToken)
			{
				// The token comes from the current claims principal's AccessToken claim, not from
				// the DataService, and stays unset when that claim is absent.
				var claim = ClaimsPrincipal.Current.FindFirst("AccessToken");
				if (claim != null)
					auth.Token = claim.Value;
			}
			return auth;
		}
	}
}
