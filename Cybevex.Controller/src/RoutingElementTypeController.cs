/*
 * Registers routing element type attributes and escalation properties through the shared
 * DataService, and reads element types and escalation properties back into model objects. Each
 * read runs a DataService query, walks the returned DbDataReader inside a using block, and copies
 * columns into new items. Both element type reads share FillRoutingElementType, so their column
 * mapping stays identical. The RegisterTypeAttribute overloads chain from fewest to most
 * parameters, filling in defaults along the way.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;

namespace Cybevex.Controller
{
    public class RoutingElementTypeController
    {
        /// <summary>
        /// Adds one item per row, in reader order; the collection is empty, not null, when the
        /// routing type has no element types.
        /// </summary>
        public static RoutingElementTypeCollection GetRoutingElementTypes(Guid routingTypeId)
        {
            RoutingElementTypeCollection routingTypes = new RoutingElementTypeCollection();
            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetRoutingElementTypes(DbUtils.Conn(), routingTypeId))
            {
                while (dr.Read())
                {
                    RoutingElementType routingTypeInfo = new RoutingElementType();
                    FillRoutingElementType(routingTypeInfo, dr);
                    routingTypes.Add(routingTypeInfo);
                }
            }
            return routingTypes;
        }

        public static RoutingElementType GetRoutingElementType(Guid routingElementTypeId)
        {
            RoutingElementType item = null;
            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetRoutingElementType(DbUtils.Conn(), routingElementTypeId))
            {
                // Only the first row is read, and when the query returns none the method returns
                // null, so callers must check the result before using it.
                if (dr.Read())
                {
                    item = new RoutingElementType();
                    FillRoutingElementType(item, dr);
                }
            }
            return item;
        }

        /// <summary>
        /// Forwards with isKeyValue set to false.
        /// </summary>
        public static void RegisterTypeAttribute(Guid routingTypeId, Guid id, string description, int elementLimit, bool required, bool allowTranslation)
        {
            RegisterTypeAttribute(routingTypeId, id, description, elementLimit, required, allowTranslation, false);
        }

        /// <summary>
        /// Calls the data service overload that takes no parent, value type or enumerated values,
        /// unlike the ten-argument version below.
        /// </summary>
        public static void RegisterTypeAttribute(Guid routingTypeId, Guid id, string description, int elementLimit, bool required, bool allowTranslation, bool isKeyValue)
        {
            Dal.DataService.Instance().RegisterRoutingTypeAttribute(DbUtils.Conn(), routingTypeId, id, description, elementLimit, required, allowTranslation, isKeyValue);
        }

        /// <summary>
        /// Registers an attribute under a parent attribute (Guid.Empty at the top), with its value
        /// type and allowed values, which are stored joined with "|".
        /// </summary>
        public static void RegisterTypeAttribute(Guid routingTypeId, Guid parentRoutingElementTypeId, Guid id, string description, int elementLimit, bool required, bool allowTranslation, bool isKeyValue, int valueType, string[] enumValues)
        {
            // For example, enumValues {"Low","High"} is sent as "Low|High", while a null array is
            // passed through as null instead of being joined.
            Dal.DataService.Instance().RegisterRoutingTypeAttribute(DbUtils.Conn(), routingTypeId, id, description, elementLimit, required, allowTranslation, isKeyValue, parentRoutingElementTypeId, valueType, enumValues == null ? null : string.Join("|", enumValues));
        }

        public static void InsertEscalationProperty(Guid escalationId, Guid escalationTypeId, string escalationInputValue, string language)
        {
            Dal.DataService.Instance().InsertEscalationProperty(DbUtils.Conn(), escalationId, escalationTypeId, escalationInputValue, language);
        }

        /// <summary>
        /// Only the escalation id is passed, so the data service gets no type or language to narrow
        /// what it deletes.
        /// </summary>
        public static void DeleteEscalationPropertiesByEscalationId(Guid escalationId)
        {
            Dal.DataService.Instance().DeleteEscalationPropertiesByEscalationId(DbUtils.Conn(), escalationId);
        }

        public static void UpdateEscalationProperty(Guid escalationId, Guid escalationTypeId, string escalationInputValue, string language)
        {
            Dal.DataService.Instance().UpdateEscalationProperty(DbUtils.Conn(), escalationId, escalationTypeId, escalationInputValue, language);
        }

        public static List<EscalationOutput> GetEscalationProperties(Guid escalationId)
        {
            List<EscalationOutput> escalationList = new List<EscalationOutput>();
            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetEscalationProperties(DbUtils.Conn(), escalationId))
            {
                while (dr.Read())
                {
                    EscalationOutput item = new EscalationOutput();
                    item.EscalationId = DbUtils.ToGuid(dr["EscalationId"]);
                    item.EscalationTypeId = DbUtils.ToGuid(dr["EscalationTypeId"]);
                    // Value keeps the raw column object, so a database null arrives as
                    // DBNull.Value rather than as null or text.
                    item.Value = dr["EscalationInputValue"];
                    item.ID = DbUtils.ToGuid(dr["Id"]);
                    // A database null Language leaves the item's Language at whatever
                    // EscalationOutput initialises it to, instead of assigning text.
                    if (dr["Language"] != System.DBNull.Value)
                    {
                        item.Language = dr["Language"].ToString();
                    }
                    escalationList.Add(item);
                }
            }
            return escalationList;
        }

        /// <summary>
        /// Shared by both element type reads. The reader must expose all seven columns named below,
        /// because a missing column name makes the indexer throw.
        /// </summary>
        private static void FillRoutingElementType(RoutingElementType routingElementTypeInfo, System.Data.Common.DbDataReader dr)
        {
            routingElementTypeInfo.RoutingElementTypeId = DbUtils.ToGuid(dr["RoutingElementTypeId"]);
            routingElementTypeInfo.RoutingTypeId = DbUtils.ToGuid(dr["RoutingTypeId"]);
            routingElementTypeInfo.Description = dr["ElementTypeDescription"].ToString();
            routingElementTypeInfo.ElementLimit = DbUtils.ToInt(dr["ElementLimit"]);
            routingElementTypeInfo.Required = DbUtils.ToBool(dr["Required"]);
            routingElementTypeInfo.AllowTranslation = DbUtils.ToBool(dr["AllowTranslation"]);
            routingElementTypeInfo.IsKeyValue = DbUtils.ToBool(dr["IsKeyValue"]);
        }
    }
}
