using System;
using System.Collections.Generic;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A user's profile as a client sees it: the account, the address book entry and the values of the
    /// user's custom fields (custom field id, value).
    /// </summary>
    public class User
    {
        public int UserId { get; set; }
        public Guid UserGuid { get; set; }
        public string Username { get; set; }
        public string Culture { get; set; }
        public string Language { get; set; }
        public string Timezone { get; set; }
        public string Prefix { get; set; }
        public string Salutation { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string FullName { get; set; }
        public string JobTitle { get; set; }
        public string Organisation { get; set; }
        public string Email { get; set; }
        public string PhoneNumber { get; set; }
        public string FaxNumber { get; set; }
        public Address StreetAddress { get; set; }
        public Address PostalAddress { get; set; }
        public List<KeyValuePair<int, string>> CustomFields { get; set; }
    }
}
