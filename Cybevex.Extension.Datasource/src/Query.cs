/*
 * Carries the query text, the object type Guid and the selected schema fields for a connector
 * call.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.Extension.Datasource
{
    public class Query
    {
        public string DataObjectQuery { get; set; }
        public Guid ObjectType { get; set; }
        public IList<SchemaField> SelectedSchemaFields { get; set; }
    }
}
