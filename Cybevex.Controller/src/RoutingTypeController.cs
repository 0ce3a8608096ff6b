/*
 * Registers routing types and reads them back as RoutingType objects through the shared
 * DataService. GetRoutingTypes and GetRoutingTypeDetails copy the same seven columns from each
 * row. GetActionsRunForAll filters the list from GetRoutingTypes in memory. The short RegisterType
 * overload sets every optional setting to false, null or zero before forwarding.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

namespace Cybevex.Controller
{
    /// <summary>
    /// Reads routing type data from the database
    /// </summary>
    public class RoutingTypeController
    {
        /// <summary>
        /// Gets a list of available routing types for the given provider type
        /// </summary>
        public static RoutingTypeCollection GetRoutingTypes(int providerType)
        {
            // Holds one RoutingType per row, in reader order, and is empty rather than null when
            // nothing matches providerType.
            RoutingTypeCollection escalationTypes = new RoutingTypeCollection();
            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetRoutingTypes(DbUtils.Conn(), providerType))
            {
                while (dr.Read())
                {
                    RoutingType escalationTypeInfo = new RoutingType();
                    escalationTypeInfo.RoutingTypeId = DbUtils.ToGuid(dr["RoutingTypeId"]);
                    escalationTypeInfo.Description = dr["RoutingTypeDescription"].ToString();
                    escalationTypeInfo.RunForAllProjects = DbUtils.ToBool(dr["RunForAllProjects"]);
                    escalationTypeInfo.SupportsRun = DbUtils.ToBool(dr["SupportsRun"]);
                    escalationTypeInfo.SupportsUI = DbUtils.ToBool(dr["SupportsUI"]);
                    escalationTypeInfo.SupportsRecurring = DbUtils.ToBool(dr["SupportsRecurring"]);
                    escalationTypeInfo.ModuleId = dr["ModuleId"].ToString();
                    escalationTypes.Add(escalationTypeInfo);
                }
            }
            return escalationTypes;
        }

        public static List<RoutingType> GetActionsRunForAll()
        {
            // Loads every routing type for provider type 4, then keeps only those with
            // RunForAllProjects set; the filter runs in memory after the full read.
            return (from r in GetRoutingTypes(4) where r.RunForAllProjects select r).ToList();
        }

        public static void RegisterType(Guid id, string description, ProviderType providerType)
        {
            RegisterType(id, description, providerType, false, false, false, false, null);
        }

        public static void RegisterType(Guid id, string description, ProviderType providerType, bool runForAllProjects, bool supportsRun, bool supportsUI, bool supportsRecurring, string moduleId, int usesDocuments = 0)
        {
            // The ProviderType enum is sent as its underlying int, the same form GetRoutingTypes
            // takes as its filter.
            Dal.DataService.Instance().RegisterRoutingType(DbUtils.Conn(), id, description, (int)providerType, runForAllProjects, supportsRun, supportsUI, supportsRecurring, moduleId, usesDocuments);
        }

        public static RoutingType GetRoutingTypeDetails(Guid routingTypeId)
        {
            // Starts from a new RoutingType, so an unknown id returns an object with default field
            // values instead of null, unlike GetRoutingElementType.
            RoutingType result = new RoutingType();

            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetRoutingType(DbUtils.Conn(), routingTypeId))
            {
                // Each row overwrites the previous one, so when the query returns several rows the
                // last one wins.
                while (dr.Read())
                {
                    result.RoutingTypeId = DbUtils.ToGuid(dr["RoutingTypeId"]);
                    result.Description = dr["RoutingTypeDescription"].ToString();
                    result.RunForAllProjects = DbUtils.ToBool(dr["RunForAllProjects"]);
                    result.SupportsRun = DbUtils.ToBool(dr["SupportsRun"]);
                    result.SupportsUI = DbUtils.ToBool(dr["SupportsUI"]);
                    result.SupportsRecurring = DbUtils.ToBool(dr["SupportsRecurring"]);
                    result.ModuleId = dr["ModuleId"].ToString();
                }
            }
            return result;
        }
    }
}
