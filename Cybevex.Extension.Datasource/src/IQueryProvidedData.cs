/*
 * Declares operations for querying data that is handed in as a string alongside the connection
 * string. It also reports the supported file types as one string and checks whether that data's
 * schema matches a named data object.
 */
using System.Data;
using System.Threading.Tasks;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Extension.Datasource
{
    public interface IQueryProvidedData
    {
        Task<DataTable> QueryDataAsync(string connectionString, string data,
            Query query, DataFilter criteria, DatasourceProperties properties);

        string SupportedFileTypes();

        bool SchemaMatches(string connectionString, string data,
            string dataObject, DatasourceProperties properties);
    }
}
