/*
 * Exception type for failures in the obsolete datasource provider layer, with one constructor
 * taking only a message and one that also keeps the underlying cause.
 */
using System;

namespace Cybevex.Datasource {

    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public class CybevexDatasourceException : Exception
    {
        public CybevexDatasourceException(string message)
            : base(message)
        {
            
        }

        public CybevexDatasourceException(string message, Exception innerException)
            : base(message, innerException)
        {

        }
    }
}
