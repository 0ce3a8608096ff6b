using System;
using System.Collections.Generic;
using System.Data.Common;
using Cybevex.Common;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Address Overview
    /// </summary>
    public class AddressController
    {
        /// <summary>
        /// Returns one Variable per address field name, in the order the data layer gives them. The
        /// type comes from the business unit's address book custom field of the same title, or is
        /// Text when there is none.
        /// </summary>
        public static List<Variable> GetAddressFields(Guid businessUnitGuid)
        {
            List<string> addressFields = DataService.Instance().GetAddressFields(DbUtils.Conn(), businessUnitGuid);
            List<Variable> result = new List<Variable>();

            CustomFieldCollection customFields = CustomFieldController.GetCustomFields(CustomFieldLocation.AddressBook, businessUnitGuid);

            foreach (string fieldName in addressFields)
            {
                Variable newVar = new Variable();
                bool found = false;
                newVar.Name = fieldName;

                // Titles match without regard to case, and the first match wins. For example, a
                // field "email" takes the validation type of a custom field titled "Email".
                foreach (CustomField customField in customFields)
                {
                    if (string.Equals(customField.Title, newVar.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        newVar.TypeId = (int)customField.ValidationType;
                        found = true;
                        break;
                    }
                }

                // Names with no matching custom field default to Text, so every Variable gets a
                // type.
                if (!found)
                {
                    newVar.TypeId = (int)ValidationType.Text;
                }

                result.Add(newVar);
            }

            return result;
        }

        /// <summary>
        /// Retrieves an address from the AddressBook
        /// </summary>
        /// <param name="addressId">The unique key of the address to retrieve</param>
        /// <remarks>
        /// Retrieves an address from the AddressBook, it includes all custom field values defined for that address.
        /// </remarks>
        /// <returns>A populated AddressBookItem</returns>
        public static AddressBookItem GetAddress(int addressId)
        {
            // Stays null when no address has this id, so callers must check for null.
            AddressBookItem addressInfo = null;

            using (DbDataReader dr = DataService.Instance().GetAddress(DbUtils.Conn(), addressId))
            {
                if (dr.Read())
                {
                    addressInfo = new AddressBookItem();
                    FillAddress(addressInfo, dr);
                    addressInfo.CustomFields = AddressCustomFieldController.GetAddressCustomFields(addressInfo.AddressId);
                }
            }

            return addressInfo;
        }

        /// <summary>
        /// Retrieves all address book entries for a user
        /// </summary>
        /// <param name="userId">The id of the user to retrieve the address book for</param>
        /// <remarks>
        /// Retrieves all address records for a user including custom field data. 
        /// </remarks>
        /// <returns>A populated AddressBookItemCollection</returns>
        public static AddressBookItemCollection GetAddressBook(int userId, bool getCustomFields = true)
        {
            AddressBookItemCollection addressItems = new AddressBookItemCollection();

            using (DbDataReader dr = DataService.Instance().GetAddressBook(DbUtils.Conn(), userId))
            {
                while (dr.Read())
                {
                    AddressBookItem addressInfo = new AddressBookItem();
                    FillAddress(addressInfo, dr);
                    // Skipping custom fields saves one extra query per address. CustomFields then
                    // keeps whatever a new AddressBookItem holds.
                    if (getCustomFields) { addressInfo.CustomFields = AddressCustomFieldController.GetAddressCustomFields(addressInfo.AddressId); }
                    addressItems.Add(addressInfo);
                }
            }
            return addressItems;
        }

        /// <summary>
        /// Retrieves a user address.
        /// </summary>
        /// <param name="userId">The id of the user</param>
        /// <remarks>Method is used for workflow.</remarks>
        /// <returns>Address item containing address details and custom field collection.</returns>
        public static AddressBookItem GetUserAddress(int userId)
        {
            // Unlike GetAddress, this never returns null. When the user has no address, the caller
            // gets an empty item with default ids.
            AddressBookItem addressInfo = new AddressBookItem();

            // Passing 0 as the user group id selects by user only.
            using (DbDataReader dr = DataService.Instance().GetAddress(DbUtils.Conn(), userId, 0))
            {
                if (dr.Read())
                {
                    FillAddress(addressInfo, dr);
                    addressInfo.CustomFields = AddressCustomFieldController.GetAddressCustomFields(addressInfo.AddressId);
                }
            }
            return addressInfo;
        }

        /// <summary>
        /// Retrieves a user group address.
        /// </summary>
        /// <param name="userGroupId">The id of the user group</param>
        /// <remarks>Method is used for workflow.</remarks>
        /// <returns>Address item containing address details and custom field collection.</returns>
        public static AddressBookItem GetUserGroupAddress(int userGroupId)
        {
            AddressBookItem addressInfo = new AddressBookItem();

            // Passing 0 as the user id selects by user group only.
            using (DbDataReader dr = DataService.Instance().GetAddress(DbUtils.Conn(), 0, userGroupId))
            {
                if (dr.Read())
                {
                    FillAddress(addressInfo, dr);
                    addressInfo.CustomFields = AddressCustomFieldController.GetAddressCustomFields(addressInfo.AddressId);
                }
            }
            return addressInfo;
        }

        /// <summary>
        /// Insert or Update an address in the Address Book
        /// </summary>
        /// <param name="addressInfo">Address to save</param>
        /// <param name="subscribeUserId">User to subscribe to the address changes</param>
        /// <remarks>
        /// Insert or Update an address in the Address Book.
        /// All associated custom field values will also be saved.
        /// </remarks>
        public static void Update(AddressBookItem addressInfo, int subscribeUserId)
        {
            // The data layer may replace the id through the ref argument, such as when a new row
            // is inserted. The new id is copied back to the item.
            int recordId = addressInfo.AddressId;

            DataService.Instance().UpdateAddress(DbUtils.Conn(), subscribeUserId, ref recordId, addressInfo.EmailAddress, addressInfo.FaxNumber, addressInfo.FirstName, addressInfo.FullName, addressInfo.LastName, addressInfo.Organisation,
                addressInfo.PhoneNumber, addressInfo.Prefix, addressInfo.Reference, addressInfo.Salutation, addressInfo.Title, addressInfo.TypeId, addressInfo.PostalAddress.Address1,
                addressInfo.PostalAddress.Address2, addressInfo.PostalAddress.Country, addressInfo.PostalAddress.Postcode, addressInfo.PostalAddress.State, addressInfo.PostalAddress.Suburb, addressInfo.StreetAddress.Address1,
                addressInfo.StreetAddress.Address2, addressInfo.StreetAddress.Country, addressInfo.StreetAddress.Postcode, addressInfo.StreetAddress.State, addressInfo.StreetAddress.Suburb, addressInfo.EmailIndividualMembers);

            // This must run before the loop so every custom field value is saved against the id
            // just written, including a newly inserted one.
            addressInfo.AddressId = recordId;

            // Each custom field is saved separately after the address. A failure leaves the
            // address and any earlier fields already saved.
            foreach (AddressCustomField customFieldInfo in addressInfo.CustomFields)
            {
                customFieldInfo.AddressId = addressInfo.AddressId;
                AddressCustomFieldController.Update(customFieldInfo);
            }
        }

        public static void Update(AddressBookItem addressInfo)
        {
            // 0 is passed as the user to subscribe to the address changes.
            Update(addressInfo, 0);
        }

        /// <summary>
        /// Delete an address
        /// </summary>
        /// <param name="id">The unique key of the address to be deleted</param>
        public static void Delete(int id)
        {
            DataService.Instance().DeleteAddress(DbUtils.Conn(), id);
        }

        public static bool HasAccess(Guid userGuid, int addressId)
        {
            return DataService.Instance().HasAccessAddress(DbUtils.Conn(), userGuid, addressId);
        }

        #region Private Methods

        /// <summary>
        /// Fills the passed in AddressBookItem with the values from the database
        /// </summary>
        private static void FillAddress(AddressBookItem addressInfo, DbDataReader dr)
        {
            // Convert.ToInt32 throws on DBNull, so this column must never be null. The other
            // numeric and flag columns go through DbUtils helpers.
            addressInfo.AddressId = Convert.ToInt32(dr["Address_ID"]);
            addressInfo.TypeId = DbUtils.ToInt(dr["AddressType_ID"]);
            addressInfo.Reference = dr["Address_Reference"].ToString();
            addressInfo.Prefix = dr["Prefix"].ToString();
            addressInfo.FirstName = dr["First_Name"].ToString();
            addressInfo.LastName = dr["Last_Name"].ToString();
            addressInfo.FullName = dr["Full_Name"].ToString();
            addressInfo.Salutation = dr["Salutation_Name"].ToString();
            addressInfo.Title = dr["Title"].ToString();
            addressInfo.Organisation = dr["Organisation_Name"].ToString();
            addressInfo.PhoneNumber = dr["Phone_Number"].ToString();
            addressInfo.FaxNumber = dr["Fax_Number"].ToString();
            addressInfo.EmailAddress = dr["Email_Address"].ToString();

            // StreetAddress and PostalAddress are written into, not assigned, so the item must
            // already hold both objects.
            addressInfo.StreetAddress.Address1 = dr["Street_Address_1"].ToString();
            addressInfo.StreetAddress.Address2 = dr["Street_Address_2"].ToString();
            addressInfo.StreetAddress.Suburb = dr["Street_Address_Suburb"].ToString();
            addressInfo.StreetAddress.State = dr["Street_Address_State"].ToString();
            addressInfo.StreetAddress.Postcode = dr["Street_Address_Postcode"].ToString();
            addressInfo.StreetAddress.Country = dr["Street_Address_Country"].ToString();

            addressInfo.PostalAddress.Address1 = dr["Postal_Address_1"].ToString();
            addressInfo.PostalAddress.Address2 = dr["Postal_Address_2"].ToString();
            addressInfo.PostalAddress.Suburb = dr["Postal_Address_Suburb"].ToString();
            addressInfo.PostalAddress.State = dr["Postal_Address_State"].ToString();
            addressInfo.PostalAddress.Postcode = dr["Postal_Address_Postcode"].ToString();
            addressInfo.PostalAddress.Country = dr["Postal_Address_Country"].ToString();
            addressInfo.EmailIndividualMembers = DbUtils.ToBool(dr["Email_Individual_Members"]);
        }

        #endregion
    }
}
