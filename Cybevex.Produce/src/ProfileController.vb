' Serves the signed-in caller's own profile and manages that caller's push device tokens. Both
' actions identify the caller through HttpContext.Current.User.UserGuid() and never take a user id
' from the request. The profile action joins two sources: the stored user record supplies identity
' and locale settings, and the user's address book entry supplies names and contact details.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Talrarix.Model.Apis
Imports Cybevex.Controller
Imports Cybevex.Model

<TokenAuthorize>
Public Class ProfileController
    Inherits ApiController

    Public Function [Get]() As Talrarix.Model.Apis.User
        Dim model = UserController.GetUser(HttpContext.Current.User.UserGuid())

        Dim address = AddressController.GetUserAddress(model.UserId)

        Dim customFields As List(Of KeyValuePair(Of Integer, String)) = Nothing
        ' When the user has no address book entry, a new empty item takes its place so the mapping
        ' below still has properties to read.
        If address Is Nothing Then
            address = New AddressBookItem()
        End If
        ' CustomFields stays Nothing when the address has none, so the response carries Nothing
        ' rather than an empty list. Otherwise each field becomes an (id, value) pair, kept in the
        ' source order.
        If address.CustomFields IsNot Nothing Then
            customFields = (From [field] As AddressCustomField In address.CustomFields
                           Select New KeyValuePair(Of Integer, String)([field].CustomFieldId, [field].Value)).ToList()
        End If
        ' Culture, language, timezone and ids come from the user record. Everything else comes
        ' from the address, and both street and postal addresses are copied field by field into
        ' API Address objects.
        Return New Talrarix.Model.Apis.User() With {
            .Culture = model.Culture,
            .Email = address.EmailAddress,
            .FaxNumber = address.FaxNumber,
            .FirstName = address.FirstName,
            .FullName = address.FullName,
            .JobTitle = address.Title,
            .Language = model.Language,
            .LastName = address.LastName,
            .Organisation = address.Organisation,
            .PhoneNumber = address.PhoneNumber,
            .Prefix = address.Prefix,
            .Salutation = address.Salutation,
            .Timezone = model.Timezone,
            .UserId = model.UserId,
            .UserGuid = model.UserGuid,
            .Username = model.Username,
            .StreetAddress = New Talrarix.Model.Apis.Address() With {
                .Address1 = address.StreetAddress.Address1,
                .Address2 = address.StreetAddress.Address2,
                .Country = address.StreetAddress.Country,
                .Postcode = address.StreetAddress.Postcode,
                .State = address.StreetAddress.State,
                .Suburb = address.StreetAddress.Suburb
            },
            .PostalAddress = New Talrarix.Model.Apis.Address() With {
                .Address1 = address.PostalAddress.Address1,
                .Address2 = address.PostalAddress.Address2,
                .Country = address.PostalAddress.Country,
                .Postcode = address.PostalAddress.Postcode,
                .State = address.PostalAddress.State,
                .Suburb = address.PostalAddress.Suburb
            },
            .CustomFields = customFields
        }
    End Function

    <HttpPostOrRedirect()>
    Public Function RegisterDeviceToken(ByVal data As DeviceRegistrationToken) As HttpResponseMessage
        Dim userGuid = HttpContext.Current.User.UserGuid()
        ' ToRemove picks removal, and removal passes only the token, so DeviceType and
        ' DeviceEnvironment are ignored in that case.
        If data.ToRemove Then
            UserController.RemoveDeviceToken(userGuid, data.Token)
        Else
            UserController.RegisterDeviceToken(userGuid, data.Token, data.DeviceType, data.DeviceEnvironment)
        End If

        ' The response is a bare 200 with no body on both paths.
        Return New HttpResponseMessage(HttpStatusCode.OK)
    End Function

End Class
