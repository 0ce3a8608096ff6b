/*
 * Maps the key-field rows of a data object from the shared DataService into KeyField objects, and
 * sends updates and deletes back. A key field is identified by its data object GUID and field
 * name. Both readers map the same columns, except that only the list query reads
 * HierarchyParentName. GetRequiredKeyFields filters the list query's result in memory.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Controls operations for the key fields
    /// </summary>
    public class KeyFieldController
    {
        #region Methods

        /// <summary>
        /// Returns null when no row matches, and reads only the first row. HierarchyParentName is
        /// left unset.
        /// </summary>
        public static KeyField GetKeyField(Guid dataObjectGuid, string name)
        {
            KeyField returnValue = null;

            using (DbDataReader dr = DataService.Instance().GetKeyField(DbUtils.Conn(), dataObjectGuid, name))
            {
                if (dr.Read())
                {
                    returnValue = new KeyField();
                    returnValue.KeyFieldId = DbUtils.ToInt(dr["Data_Object_Key_Id"]);
                    // IsDisplay is true only when the Required column's text is exactly "1"; a
                    // value whose text is "True" or "0" leaves it false.
                    returnValue.IsDisplay = dr["Required"].ToString() == "1";
                    returnValue.DisplayName = dr["Display_Name"].ToString();
                    returnValue.Name = dr["Field_Name"].ToString();
                    returnValue.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
                    returnValue.IsRequiredInFilter = DbUtils.ToBool(dr["Required_In_Filter"]);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Retrieves all KeyFields for a Data Object
        /// </summary>
        /// <param name="dataObjectGuid">Data Object Guid</param>
        /// <returns>List of KeyFields</returns>
        public static List<KeyField> GetKeyFields(Guid dataObjectGuid)
        {
            List<KeyField> returnValue = new List<KeyField>();

            using (DbDataReader dr = DataService.Instance().GetKeyFields(DbUtils.Conn(), dataObjectGuid))
            {
                while (dr.Read())
                {
                    KeyField keyFieldInfo = new KeyField();
                    keyFieldInfo.KeyFieldId = DbUtils.ToInt(dr["Data_Object_Key_Id"]);
                    keyFieldInfo.IsDisplay = dr["Required"].ToString() == "1";
                    keyFieldInfo.DisplayName = dr["Display_Name"].ToString();
                    keyFieldInfo.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
                    keyFieldInfo.Name = dr["Field_Name"].ToString();
                    keyFieldInfo.IsRequiredInFilter = DbUtils.ToBool(dr["Required_In_Filter"]);
                    keyFieldInfo.HierarchyParentName = dr["HierarchyParentName"].ToString();

                    returnValue.Add(keyFieldInfo);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Filters on IsDisplay, which both readers load from the Required column. The result keeps
        /// the order in which GetKeyFields returned the rows.
        /// </summary>
        public static List<KeyField> GetRequiredKeyFields(Guid dataObjectGuid)
        {
            return GetKeyFields(dataObjectGuid).Where(keyField => keyField.IsDisplay).ToList();
        }

        /// <summary>
        /// Updates a Key Field
        /// </summary>
        /// <param name="keyFieldInfo">Key Field to update</param>
        public static void Update(KeyField keyFieldInfo)
        {
            // The field is located by DataObjectGuid and Name, and KeyFieldId is not sent.
            DataService.Instance().UpdateKeyField(DbUtils.Conn(), keyFieldInfo.DataObjectGuid, keyFieldInfo.Name, keyFieldInfo.IsDisplay, keyFieldInfo.DisplayName, keyFieldInfo.IsRequiredInFilter, keyFieldInfo.HierarchyParentName);
        }

        public static void Delete(Guid dataObjectGuid, string name)
        {
            DataService.Instance().DeleteKeyField(DbUtils.Conn(), dataObjectGuid, name);
        }
        #endregion
    }
}
