/*
 * Contract for an obsolete provider that runs a query over data passed in as a string, reports
 * supported file types, and checks whether a schema matches.
 */
using System;
using System.Data;
using Cybevex.Model;

namespace Cybevex.Datasource
{
    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public interface IQueryProvidedData
    {
        DataTable QueryData(string connectionString, string data, string query, System.Guid objectType, DataFilter criteria);
        string SupportedFileTypes();
        bool SchemaMatches(string connectionString, string data, string dataObject);
    }
}
