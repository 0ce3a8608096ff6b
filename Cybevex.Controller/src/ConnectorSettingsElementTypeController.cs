/*
 * Reads and writes per-business-unit values of connector setting elements through the DataService
 * singleton, turning each reader row into a Model.ConnectorSettingsElementType. Both list queries
 * pass their rows to FillSettings, which takes the plain ElementValue column when it is not DBNull
 * and otherwise decrypts EncryptedElementValue using the tenant key passed through
 * Security.AppDecrypt. UpdateGlobalElementTypeValue does the reverse on write, sending either
 * plain text or encrypted bytes. The single-element lookup walks every settings type and every
 * element in each, running one query per type. The older overloads only forward to the newer ones.
 */
using System;
using System.Data.Common;
using Cybevex.Dal;
using Talrarix.Encryption;

namespace Cybevex.Controller
{
    public class ConnectorSettingsElementTypeController
    {
        [Obsolete("From an Extension use properties.GetGlobalSettingsValue, otherwise for multi-tenant use GetConnectorSettingsElementTypes(Guid, Guid, null)")]
        public static Model.ConnectorSettingsElementTypeCollection GetConnectorSettingsElementTypes(
            System.Guid connectorSettingsTypeId)
        {
            return GetConnectorSettingsElementTypes(Guid.Empty, connectorSettingsTypeId);
        }

        [Obsolete("From an Extension use properties.GetGlobalSettingsValue, otherwise use GetConnectorSettingsElementTypes(Guid, Guid, null)")]
        public static Model.ConnectorSettingsElementTypeCollection GetConnectorSettingsElementTypes(System.Guid businessUnitGuid, Guid connectorSettingsTypeId)
        {
            // With a null tenant key, rows holding a plain ElementValue load normally, but any row
            // whose EncryptedElementValue is longer than one byte sends null through
            // Security.AppDecrypt in FillSettings.
            return GetConnectorSettingsElementTypes(businessUnitGuid, connectorSettingsTypeId, null);
        }

        public static Model.ConnectorSettingsElementTypeCollection GetConnectorSettingsElementTypes(System.Guid businessUnitGuid, Guid connectorSettingsTypeId, byte[] tenantKey)
        {
            // A query with no rows gives an empty collection, never null.
            Model.ConnectorSettingsElementTypeCollection returnValue = new Model.ConnectorSettingsElementTypeCollection();

            // The using block disposes the reader when the loop ends, and also when FillSettings
            // throws partway, in which case no partial collection is returned.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetConnectorSettingsElementTypes(
                DbUtils.Conn(), businessUnitGuid, connectorSettingsTypeId))
            {
                while (dr.Read())
                {
                    Model.ConnectorSettingsElementType elementSetting = new Model.ConnectorSettingsElementType();
                    FillSettings(elementSetting, dr, tenantKey);
                    returnValue.Add(elementSetting);
                }
            }

            return returnValue;
        }

        public static Model.ConnectorSettingsElementTypeCollection GetConnectorSettingsElementTypesByElement(
            System.Guid businessUnitGuid, System.Guid attributeId, byte[] tenantKey)
        {
            Model.ConnectorSettingsElementTypeCollection returnValue = new Model.ConnectorSettingsElementTypeCollection();

            // Rows come from a query keyed by attribute id instead of settings type, but each is
            // filled exactly as in GetConnectorSettingsElementTypes, including decryption.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetConnectorSettingsElementTypesByElement(
                DbUtils.Conn(), businessUnitGuid, attributeId))
            {
                while (dr.Read())
                {
                    Model.ConnectorSettingsElementType elementSetting = new Model.ConnectorSettingsElementType();
                    FillSettings(elementSetting, dr, tenantKey);
                    returnValue.Add(elementSetting);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Stores a value either as plain text or as encrypted bytes, never both; the unused one is
        /// passed as null.
        /// </summary>
        /// <summary>
        /// One setting looked up by its own id across all settings types; null when none has it.
        /// </summary>
        public static Model.ConnectorSettingsElementType GetConnectorSettingsElement(System.Guid businessUnitGuid, System.Guid connectorSettingsElementTypeId, byte[] tenantKey)
        {
            // Loads the full type list and then runs one element query per type, decrypting every
            // element on the way, until the id is found; if the same id appeared under several
            // types, the first type in list order wins.
            foreach (Model.ConnectorSettingsType settingsType in ConnectorSettingsTypeController.GetConnectorSettingsTypes())
            {
                foreach (Model.ConnectorSettingsElementType element in GetConnectorSettingsElementTypes(businessUnitGuid, settingsType.ConnectorSettingsTypeId, tenantKey))
                {
                    if (element.ConnectorSettingsElementTypeId == connectorSettingsElementTypeId)
                    {
                        return element;
                    }
                }
            }

            return null;
        }

        public static void UpdateGlobalElementTypeValue(System.Guid businessUnitGuid, System.Guid connectorSettingsElementTypeId, string elementValue, byte[] tenantKey, bool encrypt)
        {
            string encryptedElementValue = null;
            byte[] encryptedElementValueBytes = null;

            // A null or empty elementValue sends null for both the text and the bytes arguments;
            // otherwise exactly one of them is set, chosen by encrypt.
            if (!string.IsNullOrEmpty(elementValue))
            {
                if (encrypt)
                {
                    // The key is the tenant key after Security.AppDecrypt, the same derivation
                    // FillSettings uses on read, so a value written with one tenantKey must be
                    // read with the same one.
                    encryptedElementValueBytes = Security.Encrypt(elementValue, Security.AppDecrypt(tenantKey));
                }
                else
                {
                    encryptedElementValue = elementValue;
                }
            }

            DataService.Instance().UpdateConnectorSettingsElementTypeValue(DbUtils.Conn(), businessUnitGuid,
                connectorSettingsElementTypeId, encryptedElementValue, encryptedElementValueBytes);
        }

        [Obsolete("From an Extension override GetAvailableGlobalSettings, otherwise use RegisterConnectorSettingsElementType(Guid, Guid, string, bool, int, string, bool)")]
        public static void RegisterConnectorSettingsElementType(System.Guid connectorSettingsElementTypeId,
            System.Guid connectorSettingsTypeId, string description, bool obfuscate, int sortOrder, string elementValue)
        {
            // Registers with encrypt set to false.
            RegisterConnectorSettingsElementType(connectorSettingsElementTypeId, connectorSettingsTypeId, description, obfuscate, sortOrder, elementValue, false);
        }

        public static void RegisterConnectorSettingsElementType(System.Guid connectorSettingsElementTypeId,
            System.Guid connectorSettingsTypeId, string description, bool obfuscate, int sortOrder, string elementValue, bool encrypt)
        {
            // elementValue goes to the data layer as given; no encryption is applied in this
            // method even when encrypt is true.
            DataService.Instance().RegisterConnectorSettingsElementType(DbUtils.Conn(),
                connectorSettingsElementTypeId, connectorSettingsTypeId, description, obfuscate, sortOrder, elementValue, encrypt);
        }

        private static void FillSettings(Model.ConnectorSettingsElementType 
            routingGlobalElementTypeInfo, DbDataReader dr, byte[] tenantKey)
        {
            // The id is cast straight to Guid, so a DBNull id throws InvalidCastException, while
            // ConnectorSettingsTypeId goes through DbUtils.ToGuid.
            routingGlobalElementTypeInfo.ConnectorSettingsElementTypeId =
                (System.Guid)dr["ConnectorSettingsElementTypeId"];
            routingGlobalElementTypeInfo.ConnectorSettingsTypeId =
                DbUtils.ToGuid(dr["ConnectorSettingsTypeId"]);
            routingGlobalElementTypeInfo.Description = dr["DescriptionDefault"].ToString();
            routingGlobalElementTypeInfo.Encrypt = DbUtils.ToBool(dr["Encrypt"]);
            routingGlobalElementTypeInfo.ObfuscateDisplay = DbUtils.ToBool(dr["Obfuscate"]);
            
            // Plain text wins: when ElementValue is set the encrypted column is not read, and when
            // both are DBNull the model's ElementValue keeps its default.
            if (dr["ElementValue"] != DBNull.Value)
            {
                routingGlobalElementTypeInfo.ElementValue = dr["ElementValue"].ToString();
            }
            else if (dr["EncryptedElementValue"] != DBNull.Value)
            {
                byte[] elementValue = (byte[])dr["EncryptedElementValue"];
                // Arrays of zero or one byte are not decrypted and leave ElementValue unset, so a
                // one-byte stored value reads as no value.
                if (elementValue.Length > 1)
                {
                    routingGlobalElementTypeInfo.ElementValue =
                        Security.Decrypt(elementValue, Security.AppDecrypt(tenantKey));
                }
            }
        }
    }
}
