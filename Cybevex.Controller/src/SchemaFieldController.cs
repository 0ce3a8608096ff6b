/*
 * Reads, writes and deletes the schema fields of a data object through the data layer. Each field
 * is identified by its data object GUID and field name. GetSchemaFields builds one SchemaField per
 * row with only those two values, and Update and Delete take the same pair.
 */
using System.Collections.Generic;
using Cybevex.Model;
using Cybevex.Dal;

namespace Cybevex.Controller
{
    public class SchemaFieldController
    {
        /// <summary>
        /// The list is empty when the data object has no schema fields.
        /// </summary>
        public static List<SchemaField> GetSchemaFields(System.Guid dataObjectGuid) {
            List<SchemaField> retVal = new List<SchemaField>();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetSchemaFields(DbUtils.Conn(), dataObjectGuid))
            {
                while (dr.Read())
                {
                    SchemaField schemaFieldInfo = new SchemaField();
                    schemaFieldInfo.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
                    schemaFieldInfo.Name = dr["Field_Name"].ToString();
                    retVal.Add(schemaFieldInfo);
                }
            }

            return retVal;
        }

        public static void Update(SchemaField schemaFieldInfo)
        {
            Cybevex.Dal.DataService.Instance().UpdateSchemaField(DbUtils.Conn(), schemaFieldInfo.DataObjectGuid, schemaFieldInfo.Name);
        }

        /// <summary>
        /// The field to delete is picked by data object GUID together with field name.
        /// </summary>
        public static void Delete(System.Guid dataObjectGuid, string name)
        {
            Cybevex.Dal.DataService.Instance().DeleteSchemaField(DbUtils.Conn(), dataObjectGuid, name);
        }
    }
}
