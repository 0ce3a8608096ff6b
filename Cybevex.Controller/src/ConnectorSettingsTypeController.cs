/*
 * Lists and registers connector settings types through the DataService singleton, mapping each
 * reader row to a Model.ConnectorSettingsType with its id, description and module id;
 * ConnectorSettingsElementTypeController walks this list to find an element by id.
 */
using System;
using System.Data.Common;
using Cybevex.Dal;

namespace Cybevex.Controller
{
    public class ConnectorSettingsTypeController
    {
        public static Model.ConnectorSettingsTypeCollection GetConnectorSettingsTypes()
        {
            Model.ConnectorSettingsTypeCollection returnValue = new Model.ConnectorSettingsTypeCollection();

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetConnectorSettingsTypes(
                DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    Model.ConnectorSettingsType connectorSetting = new Model.ConnectorSettingsType();
                    // The id is cast straight to Guid, so a DBNull id throws InvalidCastException;
                    // the text columns become empty strings when DBNull.
                    connectorSetting.ConnectorSettingsTypeId = (System.Guid)dr["ConnectorSettingsTypeId"];
                    connectorSetting.Description = dr["ConnectorSettingsDescription"].ToString();
                    connectorSetting.ModuleId = dr["ModuleId"].ToString();
                    returnValue.Add(connectorSetting);
                }
            }
            return returnValue;
        }

        public static void RegisterConnectorSettingsType(System.Guid id, string description, string moduleId)
        {
            // Only forwards to the data layer; no check for an existing id is made here.
            DataService.Instance().RegisterConnectorSettingsType(DbUtils.Conn(), 
                id, description, moduleId);
        }
    }

}
