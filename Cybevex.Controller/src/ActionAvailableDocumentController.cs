using System;
using System.Collections.Generic;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Static helpers only; each call opens its own connection through DbUtils.Conn().
    /// </summary>
    public class ActionAvailableDocumentController
    {
        /// <summary>
        /// Register a document as accessible in this action. A logic item should call this for each document that may be selected by the user.
        /// </summary>
        /// <param name="actionTypeId">ID of the action type.</param>
        /// <param name="id">Document ID</param>
        /// <param name="name">Document name</param>
        /// <param name="format">Format that the document is intended to output as</param>
        public static void RegisterActionDocument(Guid actionTypeId, Guid id, string name, OutputType format)
        {
            DataService.Instance().RegisterActionAvailableDocument(DbUtils.Conn(), actionTypeId, id, name, (int)format);
        }

        /// <summary>
        /// Get the list of documents available in the specified action type
        /// </summary>
        /// <param name="actionTypeId">ID of the action type.</param>
        public static List<ActionAvailableDocument> GetActionDocuments(Guid actionTypeId)
        {
            var returnValue = new List<ActionAvailableDocument>();

            // The reader is disposed when the loop ends, so every row is copied into a new object
            // first. An action type with no registered documents yields an empty list, never null.
            using (var dr = DataService.Instance().GetActionAvailableDocuments(DbUtils.Conn(), actionTypeId))
            {
                while (dr.Read())
                {
                    var available = new ActionAvailableDocument();
                    available.DocumentGuid = (Guid)dr["ActionDocumentGuid"];
                    available.Name = dr["Name"].ToString();
                    // The stored column is cast straight to the enum, so it must come back as a
                    // boxed int; RegisterActionDocument writes it as (int)format to keep that
                    // round trip valid.
                    available.Format = (OutputType)dr["OutputType"];
                    returnValue.Add(available);
                }
            }

            return returnValue;
        }
    }
}
