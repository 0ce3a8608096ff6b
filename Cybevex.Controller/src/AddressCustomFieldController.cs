using System.Data.Common;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Address Custom Field Overview
    /// </summary>
    public class AddressCustomFieldController
    {
        /// <summary>
        /// Retrieves a collection of custom fields associated with an address.
        /// </summary>
        /// <param name="addressId">The address to get the custom fields for</param>
        /// <returns>A populated AddressCustomFieldCollection</returns>
        public static AddressCustomFieldCollection GetAddressCustomFields(int addressId)
        {
            // Returns an empty collection, not null, when the address has no custom field values.
            AddressCustomFieldCollection customFields = new AddressCustomFieldCollection();

            using (DbDataReader dr = Dal.DataService.Instance().GetAddressCustomFields(DbUtils.Conn(), addressId))
            {
                while (dr.Read())
                {
                    AddressCustomField customFieldInfo = new AddressCustomField();
                    FillCustomField(customFieldInfo, dr);
                    customFields.Add(customFieldInfo);
                }
            }
            return customFields;
        }

        #region Private Methods

        /// <summary>
        /// Fills the passed in CustomFieldInfo object with data from the database using the DataReader
        /// </summary>
        private static void FillCustomField(AddressCustomField customFieldInfo, DbDataReader dr)
        {
            // Convert.ToInt32 throws on DBNull, so the row id column must be present. The other
            // numeric columns use DbUtils.ToInt.
            customFieldInfo.AddressCustomFieldId = System.Convert.ToInt32(dr["Address_Book_Custom_Field_Id"]);
            customFieldInfo.AddressId = DbUtils.ToInt(dr["Address_ID"]);
            customFieldInfo.CustomFieldId = DbUtils.ToInt(dr["Custom_Field_ID"]);
            customFieldInfo.Value = dr["Custom_Value"].ToString();
            customFieldInfo.ValidationType = DbUtils.ToInt(dr["Validation_Type"]);
        }

        #endregion

        /// <summary>
        /// Saves an address custom field
        /// </summary>
        /// <param name="customFieldInfo">An AddressCustomField object</param>
        /// <remarks>
        /// Saves an addresses custom field value.
        /// </remarks>
        public static void Update(AddressCustomField customFieldInfo)
        {
            // A negative id is never passed to the data layer; it is sent as 0.
            Dal.DataService.Instance().UpdateAddressCustomField(DbUtils.Conn(),
                customFieldInfo.AddressCustomFieldId < 0 ? 0 : customFieldInfo.AddressCustomFieldId, customFieldInfo.AddressId, customFieldInfo.CustomFieldId, customFieldInfo.Value);
        }
    }
}
