/*
 * Registers custom question types, with their inputs and outputs, through the data service, and
 * reads them back as model objects. Types are read with both icons and an optional module id.
 * Inputs are read into RoutingElementType objects and outputs into CustomQuestionOutput objects;
 * both put the question type in RoutingTypeId and the input or output id in RoutingElementTypeId.
 * The register methods pass their arguments straight through with a connection from DbUtils.
 */
using System;
using System.Collections.Generic;
using Cybevex.Dal;
using System.Data.Common;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class CustomQuestionController
    {
        public static List<CustomQuestionType> GetCustomQuestionTypes()
        {
            var types = new List<CustomQuestionType>();
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetCustomQuestionTypes(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    var type = new CustomQuestionType();
                    type.CustomQuestionTypeId = DbUtils.ToGuid(dr["CustomQuestionTypeId"]);
                    type.Description = dr["Description"].ToString();
                    // The Icon column feeds Icon16 and Icon48 feeds Icon48, both converted by
                    // DbUtils.ToBytes.
                    type.Icon16 = DbUtils.ToBytes(dr["Icon"]);
                    type.Icon48 = DbUtils.ToBytes(dr["Icon48"]);
                    // ModuleId keeps its default when the column is DBNull, rather than becoming
                    // the empty string that ToString would give.
                    if (dr["ModuleId"] != DBNull.Value)
                        type.ModuleId = dr["ModuleId"].ToString();
                    
                    types.Add(type);
                }
            }

            return types;
        }

        public static void RegisterType(Guid id, string description, byte[] icon16x16Png, byte[] icon48x48Png, string moduleId)
        {
            Cybevex.Dal.DataService.Instance().RegisterCustomQuestionType(DbUtils.Conn(), id, description, icon16x16Png, icon48x48Png, moduleId);
        }

        public static void RegisterCustomQuestionInput(Guid customQuestionTypeId, Guid inputId, string description,int elementLimit,bool required)
        {
            // The shorter overload always registers the input as not key-value.
            RegisterCustomQuestionInput(customQuestionTypeId, inputId, description, elementLimit, required, false);
        }

        public static void RegisterCustomQuestionInput(Guid customQuestionTypeId, Guid inputId, string description, int elementLimit, bool required, bool isKeyValue)
        {
            Cybevex.Dal.DataService.Instance().RegisterCustomQuestionInput(DbUtils.Conn(), customQuestionTypeId, inputId, description, elementLimit, required, isKeyValue);
        }

        public static void RegisterCustomQuestionOutput(Guid customQuestionTypeID, Guid outputId, string description, CustomQuestionOutputType outputType)
        {
            // The output type is stored as its integer value and cast back to
            // CustomQuestionOutputType when read in GetCustomQuestionOutputTypeList.
            Cybevex.Dal.DataService.Instance().RegisterCustomQuestionOutput(DbUtils.Conn(), customQuestionTypeID, outputId, description, (int)outputType);
        }

        public static RoutingElementTypeCollection GetCustomQuestionInputTypeList(Guid customQuestionId)
        {
            RoutingElementTypeCollection list = new RoutingElementTypeCollection();
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetCustomQuestionInputTypes(DbUtils.Conn(), customQuestionId))
            {
                while (dr.Read())
                {
                    RoutingElementType item = new RoutingElementType();
                    // Inputs reuse the routing element model: the question type goes into
                    // RoutingTypeId and the input id into RoutingElementTypeId.
                    item.RoutingTypeId = DbUtils.ToGuid(dr["CustomQuestionTypeId"]);
                    item.RoutingElementTypeId = DbUtils.ToGuid(dr["InputTypeId"]);
                    item.Description = dr["InputTypeDescription"].ToString();
                    item.ElementLimit = DbUtils.ToInt(dr["ElementLimit"]);
                    item.Required = DbUtils.ToBool(dr["Required"]);
                    item.IsKeyValue = DbUtils.ToBool(dr["IsKeyValue"]);
                    list.Add(item);
                }
            }

            return list;
        }

        public static List<CustomQuestionOutput> GetCustomQuestionOutputTypeList(Guid customQuestionId)
        {
            var list = new List<CustomQuestionOutput>();
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetCustomQuestionOutputTypes(DbUtils.Conn(), customQuestionId))
            {
                while (dr.Read())
                {
                    var item = new CustomQuestionOutput();
                    item.RoutingTypeId = DbUtils.ToGuid(dr["CustomQuestionTypeId"]);
                    item.RoutingElementTypeId = DbUtils.ToGuid(dr["OutputId"]);
                    // The Name column becomes Description on the output model.
                    item.Description = dr["Name"].ToString();
                    item.OutputType = (CustomQuestionOutputType)DbUtils.ToInt(dr["OutputType"]);
                    list.Add(item);
                }
            }

            return list;
        }
    }
}
