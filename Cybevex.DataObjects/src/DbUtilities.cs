/*
 * Holds the shared plumbing every data object goes through. Field values live in FieldType
 * structs. The typed GetFieldValue methods read them and turn null, DBNull and conversion failures
 * into defaults instead of throwing; SetFieldValue writes them and truncates strings. For each
 * call, command execution opens a new connection from a cached connection string and asks the
 * DataMemberBase caller for its procedure name and parameters. It then either runs the procedure
 * and closes the connection, or hands back a reader that owns the connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    public static class DbUtilities
    {
        /// <summary>
        /// Cached connection string. Null makes Conn read configuration again on its next call.
        /// </summary>
        private static string m_Conn;

        public static void ClearCachedConnection()
        {
            m_Conn = null;
        }

        /// <summary>
        /// A Size of 0 means no truncation in the string getter and setter. A null Value leaves the
        /// struct's default null, which every getter treats like DBNull.
        /// </summary>
        internal static DataMemberBase.FieldType InstantiateField(string Name, SqlDbType DataType, int Size = 0, object Value = null)
        {
            DataMemberBase.FieldType Result;

            //This is a full initialization
            Result = new DataMemberBase.FieldType();
            Result.Name = Name;
            Result.Size = Size;
            Result.Type = DataType;
            if (Value != null) { Result.Value = Value; }

            return Result;
        }

        /// <summary>
        /// Returns Guid.Empty for null, DBNull, an unparsable string, a value of the wrong CLR type
        /// or any other field type, because the catch absorbs every exception.
        /// </summary>
        internal static Guid GetFieldValueGuid(DataMemberBase.FieldType Field)
        {
            try
            {
                if (Field.Value == DBNull.Value || Field.Value == null)
                {
                    return Guid.Empty;
                }

                switch(Field.Type)
                {
                    // Strings are parsed by the Guid constructor. Text that is not in a guid
                    // format throws FormatException and ends up as Guid.Empty.
                    case SqlDbType.NVarChar:
                        string tmpStr = Field.Value.ToString();
                        return new Guid(tmpStr);

                    case SqlDbType.UniqueIdentifier:
                        Guid tmpGuid = (Guid)Field.Value;
                        return tmpGuid;
                }

                throw new ArgumentOutOfRangeException("Type");
            }
            catch
            {
                return Guid.Empty;
            }
        }

        /// <summary>
        /// Handles Int fields only. A boxed bool is returned as is, and a boxed int gives true for
        /// any nonzero value. Anything else, including a long or a non-Int field, falls into the
        /// catch and gives false.
        /// </summary>
        internal static bool GetFieldValueBool(DataMemberBase.FieldType Field)
        {
            bool Result;

            try
            {
                if (Field.Value == DBNull.Value || Field.Value == null)
                {
                    return false;
                }

                switch (Field.Type)
                {
                    case SqlDbType.Int:
                        // Checked first because the slot is declared Int while SetFieldValue
                        // stores whatever the reader supplies, which may be a bool.
                        if (Field.Value is bool) { return (bool)Field.Value; }

                        if ((int)Field.Value == 0)
                        {
                            return false;
                        }
                        else
                        {
                            return true;
                        }
                }

                throw new ArgumentOutOfRangeException("Type");
            }
            catch
            {
                Result = false;
            }

            return Result;
        }

        /// <summary>
        /// Example: an Int field holding 5 gives 5. An NVarChar field holding "12" gives 12, while
        /// "abc" raises FormatException, which is caught to give 0.
        /// </summary>
        internal static int GetFieldValueInt(DataMemberBase.FieldType Field)
        {
            int Result;

            try
            {
                if (Field.Value == DBNull.Value || Field.Value == null)
                {
                    return 0;
                }

                switch (Field.Type)
                {
                    case SqlDbType.Int:
                        return (int)Field.Value;
                    case SqlDbType.NVarChar:
                        return Convert.ToInt32(Field.Value.ToString());
                }

                throw new ArgumentOutOfRangeException("Type");
            }
            catch
            {
                Result = 0;
            }

            return Result;
        }

        /// <summary>
        /// Unlike the other getters, null or DBNull yields null, and that check sits outside the
        /// try. Conversion failures also give null.
        /// </summary>
        internal static string GetFieldValueString(DataMemberBase.FieldType Field)
        {
            if (Field.Value == DBNull.Value || Field.Value == null)
            {
                return null;
            }

            try
            {
                switch (Field.Type)
                {
                    case SqlDbType.Int:
                        return Field.Value.ToString();
                    case SqlDbType.NVarChar:
                        // Size caps the returned length. Example: with Size 50, a 60-character
                        // value gives its first 50 characters, while Size 0 returns the full text.
                        if (Field.Size > 0)
                        {
                            if (Field.Value.ToString().Length > Field.Size)
                            {
                                return Field.Value.ToString().Substring(0, Field.Size);
                            }
                            return Field.Value.ToString();
                        }
                        return Field.Value.ToString();
                    case SqlDbType.DateTime:
                        return Field.Value.ToString();
                    case SqlDbType.UniqueIdentifier:
                        return Field.Value.ToString();
                }

                throw new ArgumentOutOfRangeException("Type");
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Null and DBNull give DateTime.FromOADate(0), the same OLE zero date that CreateParameter
        /// sends for DateTime.MinValue.
        /// </summary>
        internal static DateTime GetFieldValueDateTime(DataMemberBase.FieldType Field)
        {
            DateTime Result;

            try
            {
                if (Field.Value == DBNull.Value || Field.Value == null)
                {
                    Result = DateTime.FromOADate(0);
                    return Result;
                }

                switch (Field.Type)
                {
                    case SqlDbType.DateTime:
                        return (DateTime)Field.Value;
                    case SqlDbType.NVarChar:
                        return Convert.ToDateTime(Field.Value.ToString());
                }

                throw new ArgumentOutOfRangeException("Type");
            }
            catch
            {
                // A failed cast or parse, such as the text "tomorrow", gives DateTime.MinValue.
                Result = Field.Value == DBNull.Value ? DateTime.FromOADate(0) : DateTime.MinValue;
                return Result;
            }
        }

        /// <summary>
        /// Field is passed by ref because FieldType is a struct. Callers pass the array element
        /// itself, so the assignment lands in their array and not in a copy.
        /// </summary>
        internal static void SetFieldValue(ref DataMemberBase.FieldType Field, object Value)
        {
            switch (Field.Type)
            {
                case SqlDbType.NVarChar:
                    // NVarChar values are stored as strings, and null or DBNull becomes an empty
                    // string. A later read of such a field therefore returns "" rather than null.
                    if (Value != DBNull.Value && Value != null)
                    {
                        // Size counts characters. Size 0 means no limit, as in GetFieldValueString.
                        if (Field.Size > 0 && Value.ToString().Length > Field.Size && Field.Type != SqlDbType.NText)
                        {
                            Field.Value = Value.ToString().Substring(0, Field.Size);
                        }
                        else
                        {
                            Field.Value = Value.ToString();
                        }
                    }
                    else
                    {
                        Field.Value = "";
                    }
                    break;
                default:
                    // Other types keep the value unconverted, including DBNull, which the getters
                    // then map to their defaults.
                    Field.Value = Value;
                    break;
            }
        }

        /// <summary>
        /// The command gets a freshly opened connection, which the caller must close. If no
        /// connection could be opened, the command carries a null Connection. An exception while
        /// building the command is swallowed and null is returned.
        /// </summary>
        internal static SqlCommand RequestSPCommand(string StoredProcedure, DataMemberBase.SPType Index)
        {
            try
            {
                var cmd = new SqlCommand(StoredProcedure, RequestConnection());
                cmd.CommandType = CommandType.StoredProcedure;
                return cmd;
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Opens a new connection on every call from the cached string. Any failure, such as an
        /// unreachable server or missing configuration, gives null instead of an exception.
        /// </summary>
        internal static SqlConnection RequestConnection()
        {
            try
            {
                SqlConnection Result = new SqlConnection();

                Result.ConnectionString = Conn();
                Result.Open();
                return Result;
            }
            catch
            {
            }

            return null;
        }

        internal static string Conn()
        {
            if (m_Conn == null)
            {
                // Reads the "DefaultConnection" entry from the IConfigurationRoot that the service
                // locator resolves. The result stays cached until ClearCachedConnection runs, so
                // configuration changes are not seen before then.
                m_Conn = Microsoft.Extensions.Configuration.ConfigurationExtensions.GetConnectionString(Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<Microsoft.Extensions.Configuration.IConfigurationRoot>(), "DefaultConnection");
            }
            return m_Conn;
        }

        /// <summary>
        /// NewID is both input and output. A nonzero value on entry is kept unchanged, while zero
        /// asks for the ID to be taken from the command's output parameters after execution.
        /// </summary>
        internal static void ExecuteUpdateProcedure(DataMemberBase Caller, DataMemberBase.SPType Index, ref int NewID)
        {
            using (SqlCommand Command = RequestSPCommand(Caller.SPName(Index), Index))
            {
                try
                {
                    Caller.SetParameters(Command.Parameters, Index);
                    Command.ExecuteNonQuery();

                    // If the current implementation did not specify a standard output parameter
                    // for the ID then it is likely that the member is being updated, but in which
                    // case the ID should not have changed anyway (though this allows for the possibility).
                    if (NewID == 0)
                    {
                        for (int I = 0;I < Command.Parameters.Count;I++)
                        {
                            SqlParameter P = Command.Parameters[I];

                            // Takes the first non-input parameter whose name contains "id" in any
                            // case and whose value is a positive int. Example: an @NewID output
                            // returning 42 sets NewID to 42, while an @RoleGuid output is skipped
                            // because its value is not an int.
                            if (P.Direction != ParameterDirection.Input
                                && P.ParameterName.IndexOf("id", StringComparison.OrdinalIgnoreCase) > -1
                                && P.Value is int
                                && (int)P.Value > 0)
                            {
                                NewID = (int)P.Value;
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    // Closes the connection even when SetParameters or the procedure throws; the
                    // exception still propagates to the caller.
                    Command.Connection?.Close();
                }
            }
        }

        internal static void ExecuteUpdateProcedure(DataMemberBase Caller, DataMemberBase.SPType Index)
        {
            using (SqlCommand Command = RequestSPCommand(Caller.SPName(Index), Index))
            {
                try
                {
                    Caller.SetParameters(Command.Parameters, Index);
                    Command.ExecuteNonQuery();
                }
                finally
                {
                    Command.Connection?.Close();
                }
            }
        }

        internal static SqlDataReader ExecuteRecordsetProcedure(DataMemberBase Caller, DataMemberBase.SPType Index)
        {
            SqlCommand Command = null;
            SqlDataReader Result = null;

            try
            {
                Command = RequestSPCommand(Caller.SPName(Index), Index);
                Caller.SetParameters(Command.Parameters, Index);
                // CloseConnection makes the connection close when the returned reader is closed,
                // so the caller owns both and should dispose the reader.
                Result = Command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                // On failure the command and its connection are disposed and null is returned, so
                // callers must expect a null reader.
                if (Command != null)
                {
                    Command.Connection?.Dispose();
                    Command.Dispose();
                }
            }

            return Result;
        }

        /// <summary>
        /// A Size of -1 leaves the provider's default size, and a null Value leaves the parameter's
        /// Value unset.
        /// </summary>
        internal static SqlParameter CreateParameter(string Name, SqlDbType DataType, ParameterDirection Direction, int Size = -1, object Value = null)
        {
            SqlParameter Result = new SqlParameter();

            Result.ParameterName = Name;
            Result.SqlDbType = DataType;
            Result.Direction = Direction;

            if (Size >= 0)
            {
                Result.Size = Size;
            }

            if (Value != null)
            {
                Result.Value = Value;
            }

            // Default to nulls in some situations, e.g. if we wouldn't want to look up an ID by setting
            // a value to Guid.Empty.
            if (DataType == SqlDbType.UniqueIdentifier && Value is Guid && ((Guid)Value) == Guid.Empty)
            {
                Result.Value = DBNull.Value;
            }
            else
                // An unset date is passed as the OLE zero date
                if (DataType == SqlDbType.DateTime && Value is DateTime && ((DateTime)Value) == DateTime.MinValue)
                {
                    Result.Value = new DateTime(1899, 12, 30);
                }

            return Result;
        }
    }
}
