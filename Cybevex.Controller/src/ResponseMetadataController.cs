/*
 * Static wrappers that read and change response metadata fields through the DataService singleton,
 * with each call opening on DbUtils.Conn(). The readers map the BusinessUnitGuid, FieldGuid and
 * Name columns onto ResponseMetadataField objects. ConfirmUniqueTitle reuses
 * GetResponseMetadataFields to check names within one business unit. The remaining methods pass
 * their arguments straight to the data layer for updates, deletes, field values and finishing a
 * run.
 */
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Data.Common;

namespace Cybevex.Controller
{
    public class ResponseMetadataController
    {
        public static ResponseMetadataField GetResponseMetadataField(Guid fieldGuid)
        {
            ResponseMetadataField fieldInfo = null;

            // Only the first row is mapped. With no row the method returns null, so callers must
            // check for it.
            using (DbDataReader dr = (DbDataReader)DataService.Instance().GetResponseMetadataField(DbUtils.Conn(), fieldGuid))
            {
                if (dr.Read())
                {
                    fieldInfo = new ResponseMetadataField();
                    fieldInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
                    fieldInfo.ResponseMetadataFieldGuid = DbUtils.ToGuid(dr["FieldGuid"]);
                    fieldInfo.Name = dr["Name"].ToString();
                }
            }

            return fieldInfo;
        }

        public static ResponseMetadataFieldCollection GetResponseMetadataFields(Guid businessUnitGuid)
        {
            ResponseMetadataFieldCollection col = new ResponseMetadataFieldCollection();

            // The reader is disposed when the using block ends, after the collection holds every
            // row. A business unit with no fields yields an empty collection, not null.
            using (DbDataReader dr = DataService.Instance().GetResponseMetadataFields(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    ResponseMetadataField fieldInfo = new ResponseMetadataField();
                    fieldInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
                    fieldInfo.ResponseMetadataFieldGuid = DbUtils.ToGuid(dr["FieldGuid"]);
                    fieldInfo.Name = dr["Name"].ToString();
                    col.Add(fieldInfo);
                }
            }

            return col;
        }

        public static void FinishResponseMetadata(Guid runId)
        {
            DataService.Instance().FinishResponseMetadata(DbUtils.Conn(), runId);
        }

        #region Update/Delete

        public static void UpdateField(ResponseMetadataField customFieldInfo)
        {
            DataService.Instance().UpdateResponseMetadataField(DbUtils.Conn(), customFieldInfo.BusinessUnitGuid,
                customFieldInfo.ResponseMetadataFieldGuid, customFieldInfo.Name);
        }

        public static void DeleteField(Guid fieldGuid, Guid businessUnitGuid)
        {
            DataService.Instance().DeleteResponseMetadataField(DbUtils.Conn(), fieldGuid, businessUnitGuid);
        }

        #endregion

        /// <summary>
        /// Returns false when another field in the same business unit already has this name,
        /// compared ordinally and ignoring case, so "Region" and "REGION" clash. The field whose
        /// guid equals fieldGuid is skipped, which lets a rename keep its own name. Each call
        /// reloads the full field list from the database.
        /// </summary>
        public static bool ConfirmUniqueTitle(string name, Guid fieldGuid, Guid businessUnitGuid)
        {
            foreach (ResponseMetadataField field in GetResponseMetadataFields(businessUnitGuid))
            {
                if (field.ResponseMetadataFieldGuid != fieldGuid && string.Equals(field.Name, name, StringComparison.OrdinalIgnoreCase))
                    return false;
            }

            return true;
        }

        public static void UpdateFieldValue(Guid fieldGuid, Guid runId, string value)
        {
            DataService.Instance().UpdateResponseMetadataFieldValue(DbUtils.Conn(), fieldGuid, runId, value);
        }
    }
}
