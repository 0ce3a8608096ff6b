/*
 * Runs SQL Server stored procedures and parameterized SQL text through the ADO.NET provider
 * factory looked up by the invariant name "System.Data.SqlClient". Each call builds its own
 * connection and command, attaches the caller's SqlParameter objects, opens the connection and
 * executes, so no state is shared between calls. The scalar, DataTable and non-query methods
 * dispose the connection before returning. The reader methods instead pass the open connection to
 * the returned reader, so the caller must dispose that reader. Overloads without a timeout forward
 * fixed values in seconds: 60 for DataTable and 300 for non-query.
 */
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace Cybevex.SqlServerDal
{
    public static class SqlHelper
    {
        /// <summary>
        /// Returns the first column of the first row, null when the procedure returns no rows, or
        /// DBNull.Value when that cell is SQL NULL. The using block disposes the connection only
        /// after the value has been read, so the returned object does not depend on the connection
        /// staying open.
        /// </summary>
        public static object ExecuteScalar(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");

            using (DbConnection conn = factory.CreateConnection())
            {
                conn.ConnectionString = connectionString;
                DbCommand command = factory.CreateCommand();
                command.CommandText = procedure;
                command.Connection = conn;
                command.CommandType = CommandType.StoredProcedure;
                // There is no null check on parameterValues here, unlike in the reader methods.
                // Calling with no extra arguments passes an empty array and is fine, but an
                // explicit null would fail in this loop.
                foreach (var param in parameterValues)
                {
                    // Each SqlParameter is attached to this command's collection. ADO.NET rejects
                    // a parameter that another command's collection still holds, so callers should
                    // pass new instances for each call.
                    command.Parameters.Add(param);
                }
                conn.Open();

                return command.ExecuteScalar();
            }
        }

        /// <summary>
        /// The reader owns the connection. Reading stays possible until the caller disposes the
        /// reader, which also closes the connection through CloseConnection.
        /// </summary>
        public static DbDataReader ExecuteReader(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            DbConnection conn = factory.CreateConnection();
            conn.ConnectionString = connectionString;
            DbCommand command = factory.CreateCommand();
            command.CommandText = procedure;
            command.Connection = conn;
            command.CommandType = CommandType.StoredProcedure;
            if (parameterValues != null)
            {
                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
            }
            conn.Open();

            // Only execution is guarded. If ExecuteReader throws, no reader exists to close the
            // connection, so the catch disposes it before rethrowing.
            try
            {
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                conn.Dispose();
                throw;
            }
        }

        /// <summary>
        /// This is the same flow as ExecuteReader, but the sql string runs as a text batch. Values
        /// should go through parameterValues rather than being concatenated into sql.
        /// </summary>
        public static DbDataReader ExecuteReaderText(string connectionString, string sql, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            DbConnection conn = factory.CreateConnection();
            conn.ConnectionString = connectionString;
            DbCommand command = factory.CreateCommand();
            command.CommandText = sql;
            command.Connection = conn;
            command.CommandType = CommandType.Text;
            if (parameterValues != null)
            {
                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
            }
            conn.Open();

            try
            {
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                conn.Dispose();
                throw;
            }
        }

        /// <summary>
        /// Besides CloseConnection, SequentialAccess streams each row. The caller must read columns
        /// in ascending ordinal order, and a column cannot be read again after moving past it. This
        /// suits large binary or text values.
        /// </summary>
        public static DbDataReader ExecuteSequentialReader(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            DbConnection conn = factory.CreateConnection();
            conn.ConnectionString = connectionString;
            DbCommand command = factory.CreateCommand();
            command.CommandText = procedure;
            command.Connection = conn;
            command.CommandType = CommandType.StoredProcedure;
            if (parameterValues != null)
            {
                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
            }
            conn.Open();

            try
            {
                return command.ExecuteReader(CommandBehavior.SequentialAccess | CommandBehavior.CloseConnection);
            }
            catch
            {
                conn.Dispose();
                throw;
            }
        }

        /// <summary>
        /// timeout is CommandTimeout in seconds, and 0 means no limit. For example, passing 60
        /// aborts a procedure still running after one minute.
        /// </summary>
        public static DataTable ExecuteDatatable(string connectionString, string procedure, int timeout, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            DataTable result = new DataTable();

            using (DbConnection conn = factory.CreateConnection())
            {
                conn.ConnectionString = connectionString;
                DbCommand command = factory.CreateCommand();
                command.CommandText = procedure;
                command.Connection = conn;
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = timeout;

                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
                conn.Open();

                // Fill buffers every row of the first result set into result. Because the
                // connection is already open, the adapter leaves it open, and the explicit Close
                // after Fill ends the session before the using block disposes it.
                DbDataAdapter adapter = factory.CreateDataAdapter();
                adapter.SelectCommand = command;
                adapter.Fill(result); 
                conn.Close();
            }
            return result;
        }
        /// <summary>
        /// Forwards with a 60-second timeout.
        /// </summary>
        public static DataTable ExecuteDatatable(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            return ExecuteDatatable(connectionString, procedure, 60, parameterValues);
        }

        /// <summary>
        /// Forwards with a 300-second timeout, five times the DataTable default, for long-running
        /// procedures.
        /// </summary>
        public static void ExecuteNonQuery(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            ExecuteNonQuery(connectionString, procedure, 300, parameterValues);
        }

        public static void ExecuteNonQuery(string connectionString, string procedure, int timeout, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");

            using (DbConnection conn = factory.CreateConnection())
            {
                conn.ConnectionString = connectionString;
                DbCommand command = factory.CreateCommand();
                command.CommandText = procedure;
                command.Connection = conn;
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = timeout;

                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
                conn.Open();

                // The affected-row count returned here is discarded, so callers cannot tell
                // whether any rows changed.
                command.ExecuteNonQuery();
                conn.Close();
            }
        }

        /// <summary>
        /// Forwards the 300-second default to the timeout overload.
        /// </summary>
        public static async Task ExecuteNonQueryAsync(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            await ExecuteNonQueryAsync(connectionString, procedure, 300, parameterValues);
        }

        public static async Task ExecuteNonQueryAsync(string connectionString, string procedure, int timeout, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");

            using (DbConnection conn = factory.CreateConnection())
            {
                conn.ConnectionString = connectionString;
                DbCommand command = factory.CreateCommand();
                command.CommandText = procedure;
                command.Connection = conn;
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = timeout;

                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
                // The connection is opened and the command executed asynchronously. The using
                // block still disposes the connection after the awaited work, including when an
                // exception propagates.
                await conn.OpenAsync();

                await command.ExecuteNonQueryAsync();
                conn.Close();
            }
        }

        /// <summary>
        /// Runs a text command with the provider's default CommandTimeout because no timeout is
        /// set. parameterValues must not be null, since the loop does not check it.
        /// </summary>
        public static async Task ExecuteNonQueryTextAsync(string connectionString, string text, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");

            using (DbConnection conn = factory.CreateConnection())
            {
                conn.ConnectionString = connectionString;
                DbCommand command = factory.CreateCommand();
                command.CommandText = text;
                command.Connection = conn;
                command.CommandType = CommandType.Text;

                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
                await conn.OpenAsync();

                await command.ExecuteNonQueryAsync();
                conn.Close();
            }
        }

        /// <summary>
        /// This is the asynchronous counterpart of ExecuteSequentialReader. The caller must await
        /// the task and dispose the returned reader, and must read its columns in order.
        /// </summary>
        public static async Task<DbDataReader> ExecuteSequentialReaderAsync(string connectionString, string procedure, params SqlParameter[] parameterValues)
        {
            DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.SqlClient");
            DbConnection conn = factory.CreateConnection();
            conn.ConnectionString = connectionString;
            DbCommand command = factory.CreateCommand();
            command.CommandText = procedure;
            command.Connection = conn;
            command.CommandType = CommandType.StoredProcedure;
            // Unlike the non-query methods, this accepts a null parameter array and simply adds no
            // parameters.
            if (parameterValues != null)
            {
                foreach (var param in parameterValues)
                {
                    command.Parameters.Add(param);
                }
            }
            await conn.OpenAsync();

            // On success this connection is not disposed here; it closes only when the caller disposes the
            // returned reader, because of CloseConnection.
            try
            {
                var reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess | CommandBehavior.CloseConnection);
                return reader;
            }
            catch
            {
                // If execution fails, no reader has taken ownership of the connection, so it is
                // disposed here before the exception is rethrown.
                conn.Dispose();
                throw;
            }
        }
    }
}
