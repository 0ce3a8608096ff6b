/*
 * Loads, saves, deletes and name-checks the data objects of a data service, turning rows from
 * Cybevex.Dal.DataService into DataObject or DataObjectDetailed instances. Each database call
 * takes its connection string from DbUtils.Conn(), so the sync settings held in DbUtils decide
 * which database is used. FillDataObject is the shared row mapper for GetDataObject and
 * GetDataObjects. The two detailed readers repeat a similar mapping into DataObjectDetailed's
 * differently named fields. Cache durations are stored as whole minutes and become TimeSpans on
 * read, and Update turns them back into minutes.
 */
using System;
using System.Collections.Generic;
using Talrarix.Model.Apis;
using Cybevex.Dal;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class DataObjectController
    {
        /// <summary>
        /// Copies one reader row into dataObject, so the caller must already have advanced the
        /// reader with Read. Through the DbUtils converters, DBNull Guid columns become Guid.Empty,
        /// DBNull minute columns become zero and DBNull flag columns become false.
        /// </summary>
        private static void FillDataObject(DataObject dataObject, System.Data.Common.DbDataReader dr)
        {
            dataObject.DataServiceGuid = DbUtils.ToGuid(dr["Data_Service_Guid"]);
            dataObject.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
            dataObject.Name = dr["Object_Name"].ToString();
            dataObject.DisplayName = dr["Display_Name"].ToString();
            // MergeSource is true only when the column's text is exactly "1". Any other text gives
            // false, and so does DBNull, whose text is empty.
            dataObject.MergeSource = (dr["Merge_Source"].ToString() == "1" ? true : false);
            dataObject.ObjectType = DbUtils.ToGuid(dr["Object_Type"]);
            dataObject.AllowCache = DbUtils.ToBool(dr["Allow_Cache"]);
            // Minutes become a TimeSpan, and the TimeSpan constructor normalises values above 59:
            // a Cache_Duration of 90 gives 1 hour 30 minutes.
            dataObject.RefreshRate = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Duration"]), 0);
            dataObject.CacheWarning = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Warning"]), 0);
            dataObject.CacheWarningMessage = dr["Cache_Warning_Message"].ToString();
            dataObject.CacheExpiry = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Expiry"]), 0);
            dataObject.UseAnswerFileData = DbUtils.ToBool(dr["UseAnswerFileData"]);
        }

        /// <summary>
        /// Returns null when the id matches no row, and only the first row is read.
        /// </summary>
        public static DataObject GetDataObject(Guid id)
        {
            DataObject obj = null;

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataObject(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    obj = new DataObject();
                    FillDataObject(obj, dr);
                }
            }

            return obj;
        }

        /// <summary>
        /// Returns an empty collection, not null, when the data service has no objects.
        /// </summary>
        public static DataObjectCollection GetDataObjects(Guid dataServiceGuid)
        {
            DataObjectCollection list = new DataObjectCollection();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataObjects(DbUtils.Conn(), dataServiceGuid))
            {
                while (dr.Read())
                {
                    DataObject info = new DataObject();
                    FillDataObject(info, dr);

                    list.Add(info);
                }
            }

            return list;
        }

        /// <summary>
        /// Projects each row of the dependency query into a DataObjectDetailed. MergeSource and
        /// ObjectType are not read here.
        /// </summary>
        public static List<DataObjectDetailed> GetCachedDataSourceDependencies(Guid projectGuid)
        {
            List<DataObjectDetailed> list = new List<DataObjectDetailed>();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetCachedDataSourceDependencies(DbUtils.Conn(), projectGuid))
            {
                while (dr.Read())
                {
                    DataObjectDetailed d = new DataObjectDetailed();
                    d.DataServiceGuid = DbUtils.ToGuid(dr["Data_Service_Guid"]);
                    d.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
                    d.ObjectName = dr["Object_Name"].ToString();
                    d.DisplayName = dr["Display_Name"].ToString();
                    d.CacheDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Duration"]), 0);
                    d.CacheWarningDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Warning"]), 0);
                    d.CacheWarningMessage = dr["Cache_Warning_Message"].ToString();
                    d.CacheExpiryDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Expiry"]), 0);
                    d.UseAnswerFileData = DbUtils.ToBool(dr["UseAnswerFileData"]);
                    d.AllowCache = DbUtils.ToBool(dr["Allow_Cache"]);

                    list.Add(d);
                }
            }

            return list;
        }

        /// <summary>
        /// Uses the same DAL query as GetDataObject. Unlike GetDataObject, it returns a default
        /// DataObjectDetailed instead of null when no row matches, so a missing object can't be
        /// detected with a null check.
        /// </summary>
        public static DataObjectDetailed GetCachedDataObjectDetailed(Guid dataObject)
        {
            DataObjectDetailed d = new DataObjectDetailed();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataObject(DbUtils.Conn(), dataObject))
            {
                if (dr.Read())
                {
                    d = new DataObjectDetailed();
                    d.DataServiceGuid = DbUtils.ToGuid(dr["Data_Service_Guid"]);
                    d.DataObjectGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
                    d.ObjectName = dr["Object_Name"].ToString();
                    d.DisplayName = dr["Display_Name"].ToString();
                    d.CacheDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Duration"]), 0);
                    d.CacheWarningDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Warning"]), 0);
                    d.CacheWarningMessage = dr["Cache_Warning_Message"].ToString();
                    d.CacheExpiryDuration = new TimeSpan(0, DbUtils.ToInt(dr["Cache_Expiry"]), 0);
                    d.UseAnswerFileData = DbUtils.ToBool(dr["UseAnswerFileData"]);
                    d.AllowCache = DbUtils.ToBool(dr["Allow_Cache"]);
                }
            }

            return d;
        }

        /// <summary>
        /// Durations are written back as whole minutes, with any seconds floored away. A
        /// RefreshRate of 2 minutes 50 seconds is saved as 2, so a later read gives exactly 2
        /// minutes.
        /// </summary>
        public static void Update(DataObject dataObjectInfo)
        {
            Cybevex.Dal.DataService.Instance().UpdateDataObject(DbUtils.Conn(), dataObjectInfo.DataObjectGuid, dataObjectInfo.DataServiceGuid, dataObjectInfo.Name, dataObjectInfo.DisplayName, dataObjectInfo.MergeSource, dataObjectInfo.ObjectType, dataObjectInfo.AllowCache, Convert.ToInt32(Math.Floor(dataObjectInfo.RefreshRate.TotalMinutes)), Convert.ToInt32(Math.Floor(dataObjectInfo.CacheWarning.TotalMinutes)), dataObjectInfo.CacheWarningMessage, Convert.ToInt32(Math.Floor(dataObjectInfo.CacheExpiry.TotalMinutes)), dataObjectInfo.UseAnswerFileData);
        }

        public static void Delete(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteDataObject(DbUtils.Conn(), id);
        }

        public static bool UserHasAccess(Guid dataObjectGuid, Guid userGuid, Guid businessUnitGuid)
        {
            return Cybevex.Dal.DataService.Instance().UserHasAccessToDataSource(DbUtils.Conn(), dataObjectGuid, userGuid, businessUnitGuid);
        }

        /// <summary>
        /// Compares displayName, ignoring case, with the other objects of the same data service.
        /// The object whose guid equals id is skipped, so saving an object under its own name
        /// passes. If another object is already named "Orders", the name "orders" returns false.
        /// </summary>
        public static bool ConfirmUniqueName(string displayName, Guid id, Guid datasourceId)
        {
            DataObjectCollection objects = GetDataObjects(datasourceId);
            foreach (DataObject obj in objects)
            {
                if (obj.DataObjectGuid != id && string.Equals(obj.DisplayName, displayName, StringComparison.OrdinalIgnoreCase))
                    return false;
            }

            return true;
        }
    }
}
