/*
 * Signals data source failures, with one constructor that takes only a message and one that also
 * wraps an inner exception.
 */
using System;

namespace Cybevex.Extension.Datasource
{
    public class DatasourceException : Exception
    {
        public DatasourceException(string message) : base(message) { }
        public DatasourceException(string message, Exception innerException) : base(message, innerException) { }
    }
}
