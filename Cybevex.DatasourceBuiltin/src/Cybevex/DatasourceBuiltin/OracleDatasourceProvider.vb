' Reads schemas, rows and object lists from an Oracle database, treating each object as either a
' table or view or a stored function. Metadata work (schemas, argument lists, object lists) goes
' through OLE DB connections, while GetData runs queries and function calls through
' System.Data.OracleClient after removing the OLE DB provider keyword from the connection string.
' For functions, GetAvailableKeyFields and GetAvailableOutputKeyFields read argument names and
' types from SYS.USER_ARGUMENTS into columns, and each rebuilds the shared m_ParameterTypes map.
' ApplyParameters reads that map, so each ApplyParameters call must follow the lookup for the same
' direction. Failures are logged and rethrown as CybevexDatasourceException, except in ObjectList,
' which returns whatever names it collected.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.text.RegularExpressions
Imports Cybevex.Model
Imports Cybevex.Datasource

Namespace Cybevex.DatasourceBuiltin
    ''' <summary>
    ''' Offers two object types, tables/views and functions, and each method that receives an object
    ''' type branches on whether it equals the function GUID.
    ''' </summary>
    Public Class OracleDatasourceProvider
        Inherits OleDBDatasourceProvider

        ''' <summary>
        ''' Identifies the function object type. Methods compare it with Guid.ToString after
        ''' lowercasing both, since Guid.ToString gives lowercase hex without braces, so a Guid
        ''' built from this text matches regardless of the case it was written in.
        ''' </summary>
        Private Const FUNCTION_GUID As String = "865FEE04-2F31-4FCB-A2DC-C52DFF167D9B"
        ''' <summary>
        ''' Maps argument name to OracleType for the argument list read most recently.
        ''' GetAvailableKeyFields fills it with IN arguments and GetAvailableOutputKeyFields
        ''' replaces it with OUT arguments, so its content depends on which of the two ran last.
        ''' </summary>
        Private m_ParameterTypes As Dictionary(Of String, OracleType)

        ''' <summary>
        ''' The function GUID returned here is the value every function branch in this class tests
        ''' for.
        ''' </summary>
        Public Overrides Function ObjectTypes() As DatasourceProvider.ObjectType()
            Return {New DatasourceProvider.ObjectType(New Guid(TABLE_GUID), "Table/View", False),
                New DatasourceProvider.ObjectType(New Guid(FUNCTION_GUID), "Function", False)}
        End Function

        ''' <summary>
        ''' Get the schema for an Oracle data source
        ''' </summary>
        Public Overrides Function GetSchema(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal username As String,
            ByVal password As String,
            ByVal windowsAuthentication As Boolean) As DataTable
            Dim dt As New DataTable
            Dim sql As String
            Dim cmd As OleDbCommand
            Dim conn As OleDbConnection
            Dim da As OleDbDataAdapter

            ReplaceCredentials(connectionString, False, username, password)

            Try
                conn = New OleDbConnection(connectionString)
                conn.Open()
            Catch ex As Exception
                LogEvent(ex.ToString, CInt("1"))
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                ' For a function, the schema is its OUT arguments, one column per argument, with
                ' the unnamed return value as the column ReturnValue; no SELECT is issued in that
                ' case.
                If objectType.ToString.ToLower = FUNCTION_GUID.ToLower Then
                    ' Get from the function's output arguments
                    dt = GetAvailableOutputKeyFields(connectionString, query)
                    conn.Close()
                    Return dt
                End If

                ' The object name passes through Oracle's DBMS_ASSERT.QUALIFIED_SQL_NAME before it
                ' is placed in the SELECT, so text that is not a valid qualified SQL name raises
                ' an error and ends in the catch below.
                sql = "SELECT * FROM " & GetQualifiedName(conn, query)
                cmd = New OleDbCommand(sql, conn)
                cmd.CommandTimeout = 60
                da = New OleDbDataAdapter(cmd)
                ' FillSchema with SchemaType.Source reads column names, types and key information
                ' without loading any rows.
                da.FillSchema(dt, SchemaType.Source)

                conn.Close()
                Return dt
            Catch ex As Exception
                ' The Return paths above are skipped after an exception, so the connection is
                ' closed here as well before the error is wrapped.
                conn.Close()
                LogEvent(ex.ToString, CInt("1"))
                Throw New CybevexDatasourceException("Unable to retrieve data source fields", ex)
            End Try
        End Function

        ''' <summary>
        ''' Get the data from an Oracle data source
        ''' </summary>
        Public Overrides Function GetData(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal username As String,
            ByVal password As String,
            ByVal windowsAuthentication As Boolean) As DataTable
            Dim oracleConnectionString As String
            Dim dt As New DataTable
            Dim sql As String
            Dim command As OracleCommand
            Dim conn As OracleConnection
            Dim da As OracleDataAdapter

            ReplaceCredentials(connectionString, False, username, password)

            Try
                oracleConnectionString = connectionString
                ' OracleConnection does not accept the OLE DB Provider keyword, so this exact
                ' provider entry is removed; any other Provider value is left in the string
                ' unchanged.
                If connectionString.Contains("Provider=OraOLEDB.Oracle.1") Then
                    oracleConnectionString = connectionString.Replace("Provider=OraOLEDB.Oracle.1", "")
                End If

                conn = New OracleConnection(oracleConnectionString)
                conn.Open()
            Catch ex As Exception
                LogEvent(ex.ToString, CInt("1"))
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                ' Function branch: the function is called as a stored procedure and its return
                ' value becomes a one-row, one-column table named ReturnValue.
                If objectType.ToString.ToLower = FUNCTION_GUID.ToLower Then
                    ' Execute STP
                    sql = GetSpName(query, False)
                    ' Run the stored procedure
                    command = New OracleCommand(sql, conn)
                    command.CommandTimeout = 60
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.Clear()

                    ' The order matters. GetAvailableKeyFields is evaluated before the first
                    ' ApplyParameters call, leaving the IN argument types in m_ParameterTypes.
                    ' GetAvailableOutputKeyFields, evaluated as the second call's argument, then
                    ' replaces them with the OUT types that call needs. Each lookup opens its own
                    ' OLE DB connection.
                    ApplyParameters(command, GetAvailableKeyFields(connectionString, query, objectType, criteria, username, password, windowsAuthentication), criteria, ParameterDirection.Input)
                    ApplyParameters(command, GetAvailableOutputKeyFields(connectionString, query), criteria, ParameterDirection.ReturnValue)

                    da = New OracleDataAdapter(command)
                    command.ExecuteNonQuery()
                    dt.Columns.Add("ReturnValue")
                    Dim drRow As DataRow = dt.NewRow()
                    ' A parameter named ReturnValue exists only when USER_ARGUMENTS listed an OUT
                    ' row with no argument name; otherwise this lookup throws and the catch below
                    ' wraps the error.
                    drRow("ReturnValue") = command.Parameters("ReturnValue").Value
                    dt.Rows.Add(drRow)
                    conn.Close()
                    Return dt
                End If

                ' BuildSQL receives the query, the criteria and the column schema from GetSchema,
                ' which opens a separate OLE DB connection of its own.
                sql = BuildSQL(query, criteria, GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication))

                command = New OracleCommand(sql, conn)
                command.CommandTimeout = 60
                da = New OracleDataAdapter(command)
                da.Fill(dt)
                conn.Close()
                Return dt
            Catch ex As Exception
                conn.Close()
                LogEvent(ex.ToString, CInt("1"))
                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try
        End Function

        ''' <summary>
        ''' Gets just the IN parameters
        ''' </summary>
        Public Overrides Function GetAvailableKeyFields(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal username As String,
            ByVal password As String,
            ByVal windowsAuthentication As Boolean) As DataTable
            Dim dt As DataTable
            Dim cmd As OleDbCommand
            Dim conn As OleDbConnection
            Dim da As OleDbDataAdapter
            Dim sql As String
            Dim ex As Exception

            ' Only functions have key fields of their own; for tables and views the full column
            ' schema from GetSchema is returned instead.
            If objectType.ToString.ToLower = FUNCTION_GUID.ToLower Then
                dt = New DataTable

                ReplaceCredentials(connectionString, False, username, password)

                Try
                    conn = New OleDbConnection(connectionString)
                    conn.Open()
                Catch ex
                    Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
                End Try

                Try
                    Dim dataType As Type
                    Dim spParamType As OracleType
                    Dim paramName As String

                    ' The map is reset on every call, so entries from an earlier lookup never mix
                    ' with these.
                    m_ParameterTypes = New Dictionary(Of String, OracleType)
                    ' IN_OUT = 'IN' leaves out OUT and IN/OUT arguments. The object name is bound
                    ' as a positional OLE DB parameter, so the parameter name given below plays no
                    ' part in matching.
                    sql = "SELECT ARGUMENT_NAME, DATA_TYPE FROM SYS.USER_ARGUMENTS WHERE IN_OUT = 'IN' AND OBJECT_NAME = ?"
                    cmd = New OleDbCommand(sql, conn)
                    cmd.CommandTimeout = 60
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("Name", GetSpName(query, True))

                    da = New OleDbDataAdapter(cmd)
                    da.Fill(dt)
                    conn.Close()

                    For Each dr As DataRow In dt.Rows
                        ' Oracle type names map to column and parameter types: DATE to
                        ' Date/DateTime, INT to Integer/Int32, NUMBER to Decimal/Number, and
                        ' anything else, such as VARCHAR2, to String/VarChar.
                        Select Case dr("DATA_TYPE").ToString.ToLower
                            Case "date"
                                dataType = GetType(Date)
                                spParamType = OracleType.DateTime
                            Case "int"
                                dataType = GetType(Integer)
                                spParamType = OracleType.Int32
                            Case "number"
                                dataType = GetType(Decimal)
                                spParamType = OracleType.Number
                            Case Else
                                dataType = GetType(String)
                                spParamType = OracleType.VarChar
                        End Select

                        ' Each argument row adds a column named after the argument. A repeated
                        ' argument name would make both this Add and the dictionary Add throw.
                        dt.Columns.Add(New DataColumn(dr(0), dataType))
                        paramName = dr(0)
                        m_ParameterTypes.Add(paramName, spParamType)
                    Next

                    ' Index 1 is removed before index 0 so that 0 still points at ARGUMENT_NAME.
                    ' Afterwards only the argument columns remain, in the order the query returned
                    ' the rows, and ApplyParameters adds parameters in that order. The rows stay
                    ' in the table but hold no values.
                    dt.Columns.RemoveAt(1)
                    dt.Columns.RemoveAt(0)

                    Return dt
                Catch ex
                    conn.Close()

                    LogEvent(ex.ToString, CInt("1"))
                    Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
                End Try
            Else
                Return GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication)
            End If
        End Function

        ''' <summary>
        ''' Returns the OUT arguments of the function named by query as typed columns. It reads the
        ''' same view as GetAvailableKeyFields but with IN_OUT = 'OUT', and uses the connection
        ''' string exactly as given.
        ''' </summary>
        Public Function GetAvailableOutputKeyFields(
            ByVal connectionString As String,
            ByVal query As String) As DataTable
            Dim dt As New DataTable
            Dim cmd As OleDbCommand
            Dim conn As OleDbConnection
            Dim da As OleDbDataAdapter
            Dim sql As String
            Dim ex As Exception

            Try
                conn = New OleDbConnection(connectionString)
                conn.Open()
            Catch ex
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                Dim dataType As Type
                Dim spParamType As OracleType
                Dim paramName As String

                m_ParameterTypes = New Dictionary(Of String, OracleType)
                sql = "SELECT ARGUMENT_NAME, DATA_TYPE FROM SYS.USER_ARGUMENTS WHERE IN_OUT = 'OUT' AND OBJECT_NAME = ?"
                cmd = New OleDbCommand(sql, conn)
                cmd.CommandTimeout = 60
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("Name", GetSpName(query, True))

                da = New OleDbDataAdapter(cmd)
                da.Fill(dt)
                conn.Close()

                For Each dr As DataRow In dt.Rows
                    Select Case dr("DATA_TYPE").ToString.ToLower
                        Case "date"
                            dataType = GetType(Date)
                            spParamType = OracleType.DateTime
                        Case "int"
                            dataType = GetType(Integer)
                            spParamType = OracleType.Int32
                        Case "number"
                            dataType = GetType(Decimal)
                            spParamType = OracleType.Number
                        Case Else
                            dataType = GetType(String)
                            spParamType = OracleType.VarChar
                    End Select

                    ' A function's return value appears in USER_ARGUMENTS as an OUT row without a
                    ' name and becomes the column ReturnValue, the name GetData reads after
                    ' execution. For example, a function returning VARCHAR2 with no OUT arguments
                    ' yields one String column ReturnValue mapped to VarChar.
                    If dr("ARGUMENT_NAME").Equals(DBNull.Value) Then
                        dt.Columns.Add(New DataColumn("ReturnValue", dataType))
                        paramName = "ReturnValue"
                    Else
                        dt.Columns.Add(New DataColumn(dr(0), dataType))
                        paramName = dr(0)
                    End If
                    m_ParameterTypes.Add(paramName, spParamType)
                Next

                dt.Columns.RemoveAt(1)
                dt.Columns.RemoveAt(0)

                Return dt
            Catch ex
                conn.Close()

                LogEvent(ex.ToString, CInt("1"))
                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns the name as DBMS_ASSERT.QUALIFIED_SQL_NAME hands it back, on the caller's
        ''' already open connection. A null name is sent as an empty string, and surrounding spaces
        ''' are trimmed first.
        ''' </summary>
        Private Shared Function GetQualifiedName(ByVal conn As OleDbConnection, ByVal name As String) As String
            Using cmd As New OleDbCommand("SELECT SYS.DBMS_ASSERT.QUALIFIED_SQL_NAME(?) FROM DUAL", conn)
                cmd.CommandTimeout = 60
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("Name", If(name, String.Empty).Trim())
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' Adds one parameter per column of paramsOrder, in column order, typed from
        ''' m_ParameterTypes. It must therefore run right after the lookup that produced both the
        ''' table and the map.
        ''' </summary>
        Private Sub ApplyParameters(ByRef command As OracleCommand, ByVal paramsOrder As DataTable, ByVal criteria As DataFilter, ByVal paramsType As ParameterDirection)
            Dim dtType As Type = GetType(Date)

            Try
                For Each col As DataColumn In paramsOrder.Columns
                    ' Return-value parameters carry no value. VarChar ones get a size of 4000,
                    ' since a string output needs a buffer size while the numeric and date types
                    ' do not.
                    If paramsType = ParameterDirection.ReturnValue Then
                        If m_ParameterTypes.Item(col.ColumnName).Equals(OracleType.VarChar) Then
                            command.Parameters.Add(New OracleParameter(col.ColumnName, m_ParameterTypes.Item(col.ColumnName), 4000)).Direction = ParameterDirection.ReturnValue
                        Else
                            command.Parameters.Add(New OracleParameter(col.ColumnName, m_ParameterTypes.Item(col.ColumnName))).Direction = ParameterDirection.ReturnValue
                        End If
                    ElseIf paramsType = ParameterDirection.Input Then
                        ' With no criteria at all, no input parameters are added.
                        If Not criteria Is Nothing Then
                            Dim DF As Cybevex.Model.DataFilter = criteria.FindByFieldName(col.ColumnName)

                            If Not DF Is Nothing Then
                                If Not DF.FieldValue Is Nothing Then
                                    ' For a Date column, a filter value that IsDate accepts is
                                    ' parsed with the current thread culture. Any other value,
                                    ' including a date string that IsDate rejects, is passed as
                                    ' given and left for the provider to type.
                                    If col.DataType Is dtType AndAlso IsDate(DF.FieldValue) Then
                                        command.Parameters.AddWithValue(col.ColumnName, Date.Parse(DF.FieldValue, System.Threading.Thread.CurrentThread.CurrentCulture))
                                    Else
                                        command.Parameters.AddWithValue(col.ColumnName, DF.FieldValue)
                                    End If
                                Else
                                    ' A filter without a value, like a missing filter for this
                                    ' argument, adds a typed parameter that carries no value.
                                    command.Parameters.Add(New OracleParameter(col.ColumnName, m_ParameterTypes.Item(col.ColumnName)))
                                End If
                            Else
                                command.Parameters.Add(New OracleParameter(col.ColumnName, m_ParameterTypes.Item(col.ColumnName)))
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the command keeps the parameters added
                ' before the failure, for example when a column name is missing from
                ' m_ParameterTypes.
                LogEvent(ex.ToString, CInt("1"))
            End Try
        End Sub

        Public Overrides Function ObjectList(
            ByVal connectionString As String,
            ByVal objectType As Guid,
            ByVal username As String,
            ByVal password As String,
            ByVal windowsAuthentication As Boolean,
            ByVal prefixText As String) As String()
            Dim sql As String
            Dim ignoredColumn As String
            Dim list As List(Of String) = New List(Of String)
            Dim dt As DataTable = New DataTable
            Dim da As OleDbDataAdapter

            ReplaceCredentials(connectionString, False, username, password)

            Dim conn As OleDbConnection = New OleDbConnection(connectionString)
            Try
                conn.Open()
            Catch ex As Exception
                ' If the database cannot be reached, the method returns an empty list rather than
                ' throwing.
                Return list.ToArray
            End Try

            If objectType.ToString.ToLower = FUNCTION_GUID.ToLower Then
                ' Matching uses LIKE ? || '%', so the prefix "EMP" matches both EMP and EMPLOYEES,
                ' and the names come back sorted. ignoredColumn names the column read back into
                ' the list.
                sql = "SELECT OBJECT_NAME FROM SYS.USER_PROCEDURES WHERE OBJECT_TYPE = 'FUNCTION' AND OBJECT_NAME LIKE ? || '%' ORDER BY OBJECT_NAME"
                ignoredColumn = "OBJECT_NAME"
            Else
                ' Only tables and views owned by the connected user are listed.
                sql = "SELECT TABLE_NAME FROM SYS.USER_CATALOG WHERE TABLE_TYPE IN ('TABLE', 'VIEW') AND TABLE_NAME LIKE ? || '%' ORDER BY TABLE_NAME"
                ignoredColumn = "TABLE_NAME"
            End If

            Try
                Dim cmd As OleDbCommand = New OleDbCommand(sql, conn)
                cmd.CommandTimeout = 60
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@Prefix", prefixText)
                da = New OleDbDataAdapter(cmd)
                da.Fill(dt)
                ' If the query or the conversion loop fails, the error is logged and the names
                ' gathered so far are returned.
                conn.Close()
                For Each dr As DataRow In dt.Rows
                    list.Add(dr(ignoredColumn))
                Next
            Catch ex As Exception
                LogEvent(ex.ToString, CInt("1"))
                conn.Close()
            End Try

            Return list.ToArray
        End Function

    End Class

End Namespace
