using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace Cybevex.Controller
{
    /// <summary>
    /// DisplayFieldController Class.
    /// </summary>
    public class DisplayFieldController
    {
        /// <summary>
        /// Gets the display fields.
        /// </summary>
        /// <param name="dataObjectGuid">The data object GUID.</param>
        /// <returns>The display fields.</returns>
        public static List<DisplayField> GetDisplayFields(Guid dataObjectGuid)
        {
            List<DisplayField> displayVals = new List<DisplayField>();

            // Every row becomes one DisplayField. No rows give an empty list, not null.
            using (DbDataReader objReader = DataService.Instance().GetDisplayFields(DbUtils.Conn(), dataObjectGuid))
            {
                while (objReader.Read())
                {
                    DisplayField displayInfo = new DisplayField();
                    displayInfo.DataObjectGuid = DbUtils.ToGuid(objReader["Data_Object_Guid"]);
                    displayInfo.Name = objReader["Field_Name"].ToString();
                    displayInfo.DisplayName = objReader["Display_Name"].ToString();

                    displayVals.Add(displayInfo);
                }
            }

            return displayVals;

        }

        /// <summary>
        /// Updates the specified display field info.
        /// </summary>
        /// <param name="displayFieldInfo">The display field info.</param>
        public static void Update(DisplayField displayFieldInfo)
        {
            // The data object GUID and field name identify the row; only the display name is
            // written.
            DataService.Instance().UpdateDisplayField(DbUtils.Conn(), displayFieldInfo.DataObjectGuid, displayFieldInfo.Name, displayFieldInfo.DisplayName);
        }

        /// <summary>
        /// Deletes the specified data object GUID.
        /// </summary>
        /// <param name="dataObjectGuid">The data object GUID.</param>
        /// <param name="name">The name.</param>
        public static void Delete(Guid dataObjectGuid, string name)
        {
            // A field is identified by its data object GUID and its name together.
            DataService.Instance().DeleteDisplayField(DbUtils.Conn(), dataObjectGuid, name);
        }
    }
}
