/*
 * Reads and writes custom field definitions through the DataService singleton, with each call
 * opening its own reader or command on DbUtils.Conn() and keeping no state between calls. Both
 * read methods map reader columns onto CustomField properties in the same way. ConfirmUniqueTitle
 * builds on GetCustomFields to find title clashes within one location and business unit.
 */
using System;
using Cybevex.Model;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using System.Data.Common;
using Cybevex.Common;

namespace Cybevex.Controller
{
    public class CustomFieldController
    {
        public static CustomField GetCustomField(int id, Guid businessUnitGuid)
        {
            // Stays null when the reader yields no row, so callers must handle a missing field.
            CustomField result = null;

            using (var rdr = DataService.Instance().GetCustomField(DbUtils.Conn(), id, businessUnitGuid))
            {
                // Only the first row is read, and any further rows are ignored.
                if (rdr.Read())
                {
                    result = new CustomField();
                    result.BusinessUnitGuid = DbUtils.ToGuid(rdr["BusinessUnitGuid"]);
                    result.Id = DbUtils.ToInt(rdr["Custom_Field_Id"]);
                    result.Title = rdr["Title"].ToString();
                    // The stored integer is cast straight to the enum, so a number with no
                    // matching member still produces a value instead of failing.
                    result.ValidationType = (Cybevex.Model.ValidationType)DbUtils.ToInt(rdr["Validation_Type"]);
                    result.FieldLength = DbUtils.ToInt(rdr["Field_Length"]);
                    result.Location = DbUtils.ToInt(rdr["Location"]);
                }
            }

            return result;
        }

        public static CustomFieldCollection GetCustomFields(CustomFieldLocation location, Guid businessUnitGuid)
        {
            // An empty collection, not null, is returned when no field matches.
            var result = new CustomFieldCollection();

            using (var rdr = DataService.Instance().GetCustomFields(DbUtils.Conn(), ((int)location), businessUnitGuid))
            {
                while (rdr.Read())
                {
                    var customFieldInfo = new CustomField();
                    customFieldInfo.BusinessUnitGuid = DbUtils.ToGuid(rdr["BusinessUnitGuid"]);
                    customFieldInfo.Id = DbUtils.ToInt(rdr["Custom_Field_Id"]);
                    customFieldInfo.Title = rdr["Title"].ToString();
                    customFieldInfo.ValidationType = (Cybevex.Model.ValidationType)DbUtils.ToInt(rdr["Validation_Type"]);
                    customFieldInfo.FieldLength = DbUtils.ToInt(rdr["Field_Length"]);
                    customFieldInfo.Location = DbUtils.ToInt(rdr["Location"]);

                    result.Add(customFieldInfo);
                }
            }

            return result;
        }

        public static void Update(CustomField customFieldInfo)
        {
            // Every property is written back, so the caller should pass a fully loaded field, and
            // the enum is sent as its integer.
            DataService.Instance().UpdateCustomField(DbUtils.Conn(), customFieldInfo.BusinessUnitGuid, customFieldInfo.Id, customFieldInfo.Title, (int)customFieldInfo.ValidationType, customFieldInfo.FieldLength, customFieldInfo.Location);
        }

        public static void Delete(int id)
        {
            DataService.Instance().DeleteCustomField(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Returns false as soon as any other field at the same location and business unit has the
        /// same title, and true otherwise.
        /// </summary>
        public static bool ConfirmUniqueTitle(string title, int id, CustomFieldLocation location, Guid businessUnitGuid)
        {
            foreach (var customField in GetCustomFields(location, businessUnitGuid))
            {
                // Skipping the field's own id lets an edit keep its title. For example, "Region"
                // checked for id 5 passes when id 5 is titled "REGION", but fails for id 0 because
                // the comparison ignores case.
                if (customField.Id != id && string.Equals(customField.Title, title, StringComparison.OrdinalIgnoreCase))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
