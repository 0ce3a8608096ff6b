#Region "Imports"

Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data
Imports System.Web.HttpContext
Imports Cybevex.Datasource
Imports Cybevex.Model

#End Region

Namespace Cybevex.DatasourceBuiltin

    ''' <summary>
    ''' Serves data over OLE DB for two kinds of object, tables/views and stored procedures, each
    ''' identified by one of the GUID constants below. Every public member works the same way: it
    ''' writes the supplied credentials into its own copy of the connection string, opens its own
    ''' connection, and branches on objectType. Table queries are built as SQL text from a
    ''' DataFilter tree. Procedure calls bind parameters in the order that the database reports
    ''' them.
    ''' </summary>
    Public Class OleDBDatasourceProvider
        Inherits DatasourceProvider

        ''' <summary>
        ''' Identifies the table/view object kind. Every comparison lowercases both sides of the
        ''' GUID text, so the letter case of this constant does not matter.
        ''' </summary>
        Protected Const TABLE_GUID As String = "d3ca3c10-8cd3-49bb-962a-13f0b12359e2"

        ''' <summary>
        ''' Identifies the stored-procedure object kind. A Const with no access modifier in a class
        ''' is Private, so derived providers can only see TABLE_GUID.
        ''' </summary>
        Const PROC_GUID As String = "a47a1514-70ad-4684-a255-ebf5b07467d7"

        Public Overrides ReadOnly Property CanInsert() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' For a procedure this actually executes it and returns its rows, so the columns come from
        ''' a real result set. For a table or view it loads column definitions only, with no rows.
        ''' The criteria and windowsAuthentication arguments are not read here.
        ''' </summary>
        Public Overrides Function GetSchema(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As System.Data.DataTable
            Dim ds As DataTable = New DataTable

            ' The ByRef update only changes this method's ByVal copy of the string, so the
            ' caller's string is left as it was. Nothing is changed when username is empty.
            ReplaceCredentials(connectionString, False, username, password)

            ' Open the connection to execute the query
            Dim cnConn As OleDbConnection
            ' If opening fails, the error is logged and wrapped, and the query code below is never
            ' reached with an unopened connection.
            Try
                cnConn = New OleDbConnection(connectionString)
                cnConn.Open()
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Dim sqlCommand As String
            Dim sqlAdapter As OleDbDataAdapter
            Dim cmdCommand As OleDbCommand

            Try
                If objectType.ToString.ToLower = PROC_GUID.ToLower Then
                    ' Turns a call-style name into EXEC syntax by replacing each parenthesis with
                    ' a space. For example, "dbo.GetOrders(@Id)" becomes "EXEC dbo.GetOrders @Id
                    ' ".
                    sqlCommand = "EXEC " & query.Replace("(", " ").Replace(")", " ")
                    cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    sqlAdapter = New OleDbDataAdapter(cmdCommand)

                    ' Fill runs the procedure, so any side effects it has happen whenever a schema
                    ' is requested.
                    sqlAdapter.Fill(ds)
                    cnConn.Close()
                    Return ds
                Else
                    sqlCommand = "SELECT * FROM " & query
                    cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    sqlAdapter = New OleDbDataAdapter(cmdCommand)

                    ' FillSchema with SchemaType.Source reads column names, types and key
                    ' information without fetching rows. BuildSQL later checks those column types
                    ' to choose how each filter value is quoted.
                    sqlAdapter.FillSchema(ds, Data.SchemaType.Source)
                    cnConn.Close()
                    Return ds
                End If
            Catch ex As Exception
                ' The connection is closed before logging, so a failed query does not leave it
                ' open. The original error travels as the inner exception.
                cnConn.Close()
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to retrieve data source fields", ex)
            End Try

        End Function
        ''' <summary>
        ''' Procedures are called as StoredProcedure commands with positional parameters. Tables get
        ''' a SELECT whose WHERE clause comes from the criteria tree, typed against the table's
        ''' schema. Each branch fills a DataTable and closes the connection before returning.
        ''' </summary>
        Public Overrides Function GetData(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As System.Data.DataTable
            Dim ds As DataTable = New DataTable

            ReplaceCredentials(connectionString, False, username, password)

            ' Open the connection to execute the query
            Dim cnConn As OleDbConnection
            Try
                cnConn = New OleDbConnection(connectionString)
                cnConn.Open()
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Dim sqlCommand As String
            Dim sqlAdapter As OleDbDataAdapter
            Dim cmdCommand As OleDbCommand

            Try
                If objectType.ToString.ToLower = PROC_GUID.ToLower Then
                    ' trimAll False keeps any schema prefix and drops only the argument list. For
                    ' example, "dbo.GetOrders(@Id)" becomes "dbo.GetOrders".
                    sqlCommand = GetSpName(query, False)
                    cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    cmdCommand.CommandType = CommandType.StoredProcedure
                    ' GetAvailableKeyFields opens a separate connection to read the procedure's
                    ' parameter list. The order of its columns decides the order in which
                    ' parameters are added. The OLE DB provider binds parameters by position, not
                    ' by name.
                    ApplyParameters(cmdCommand, GetAvailableKeyFields(connectionString, query, objectType, criteria, username, password, windowsAuthentication), criteria)

                    sqlAdapter = New OleDbDataAdapter(cmdCommand)

                    sqlAdapter.Fill(ds)
                    cnConn.Close()
                    Return ds
                Else
                    ' GetSchema opens a second connection while cnConn is still open, only to
                    ' learn the column types that BuildSQL needs.
                    sqlCommand = BuildSQL(query, criteria, GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication))
                    cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    sqlAdapter = New OleDbDataAdapter(cmdCommand)

                    sqlAdapter.Fill(ds)
                    cnConn.Close()
                    Return ds
                End If
            Catch ex As Exception
                cnConn.Close()
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try

        End Function

        ''' <summary>
        ''' Returns an open reader instead of a filled table. Because of
        ''' CommandBehavior.CloseConnection, the connection stays open until the caller closes the
        ''' reader. Both branches build the command the same way GetData does.
        ''' </summary>
        Public Overrides Function GetDataReader(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As System.Data.IDataReader
            ReplaceCredentials(connectionString, False, username, password)

            ' Open the connection to execute the query
            Dim cnConn As OleDbConnection
            Try
                cnConn = New OleDbConnection(connectionString)
                cnConn.Open()
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                If objectType.ToString.ToLower = PROC_GUID.ToLower Then
                    Dim sqlCommand As String = GetSpName(query, False)

                    Dim cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    cmdCommand.CommandType = CommandType.StoredProcedure
                    ApplyParameters(cmdCommand, GetAvailableKeyFields(connectionString, query, objectType, criteria, username, password, windowsAuthentication), criteria)

                    ' The reader owns the connection from here, so this method must not close
                    ' cnConn on success.
                    Dim returnReader As OleDbDataReader =
                        cmdCommand.ExecuteReader(CommandBehavior.CloseConnection)

                    Return returnReader
                ElseIf objectType.ToString.ToLower = TABLE_GUID.ToLower Then
                    Dim sqlCommand As String = BuildSQL(query, criteria, GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication))

                    Dim cmdCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    Dim returnReader As OleDbDataReader =
                        cmdCommand.ExecuteReader(CommandBehavior.CloseConnection)

                    Return returnReader
                End If
                ' Reached only for an object type that matches neither GUID. Because it is inside
                ' the Try, the caller receives the outer "Unable to retrieve query data source"
                ' exception with this one as its inner exception.
                Throw New CybevexDatasourceException("Object Type doesn't support multiple rows")
            Catch ex As Exception
                cnConn.Close()
                LogEvent(ex.ToString, "1")
                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try

        End Function

        ''' <summary>
        ''' Only tables and views are written. Any other object type returns False without
        ''' contacting the database. Errors are logged and reported as False rather than thrown.
        ''' </summary>
        Public Overrides Function Update(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal data As DataTable, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As Boolean
            Dim dA As OleDbDataAdapter = New OleDbDataAdapter()

            If objectType.ToString.ToLower <> TABLE_GUID.ToLower Then
                Return False
            End If

            ' GetSchema is called before the credentials are written here, which works because
            ' GetSchema writes them into its own copy of the string.
            Dim sql As String = BuildSQL(query, criteria, GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication))

            ReplaceCredentials(connectionString, False, username, password)

            Dim cnConn As OleDbConnection = New OleDbConnection(connectionString)

            Try
                cnConn.Open()
                Dim cmdCommand = New OleDbCommand(sql, cnConn)
                dA.SelectCommand = cmdCommand
                ' Attaching the builder to the adapter lets it generate INSERT, UPDATE and DELETE
                ' commands from the SELECT text. That requires the selected table to expose a
                ' primary key or unique column.
                Dim cmdUpdate = New OleDbCommandBuilder()
                cmdUpdate.DataAdapter = dA
                ' Rows are sent according to their RowState: added rows are inserted, modified
                ' rows updated and deleted rows deleted. Unchanged rows are skipped.
                dA.Update(data)
                cnConn.Close()
                Return True
            Catch ex As Exception
                cnConn.Close()
                LogEvent(ex.ToString, "1")
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Adds a WHERE only when the filter tree produces text. For example, with query "Orders",
        ''' AllOf(Id = 5 on an Int32 column, Name Contains "ab"), the result is "SELECT * FROM
        ''' Orders WHERE (Id = 5 AND Name like '%ab%')".
        ''' </summary>
        Protected Function BuildSQL(ByVal query As String, ByVal criteria As DataFilter, ByVal fields As DataTable) As String
            Dim sqlWhere As String = ""
            If Not criteria Is Nothing Then
                sqlWhere = ApplyWhereClauseRecursive(criteria, fields)
                If Not String.IsNullOrEmpty(sqlWhere) Then
                    sqlWhere = " WHERE " & sqlWhere
                End If
            End If

            Return ("SELECT * FROM " & query & sqlWhere)
        End Function

        'Recursively checks for selected fields and adds SQL code
        Protected Function ApplyWhereClauseRecursive(ByVal criteria As DataFilter, ByVal fields As DataTable) As String
            ' Group nodes join their children's clauses, and comparison nodes emit "field operator
            ' value". A node that produces nothing returns "", and its parent skips it, so an
            ' empty group never emits "()".
            Dim result As String = ""

            Try
                If criteria.DataFilterType = ClauseType.AllOf Or criteria.DataFilterType = ClauseType.AnyOf Then
                    Dim innerResult As String = ""

                    For Each filter As DataFilter In criteria.SubFilters
                        Dim nextClause As String = ApplyWhereClauseRecursive(filter, fields)
                        If Not String.IsNullOrEmpty(nextClause) Then
                            If criteria.DataFilterType = ClauseType.AllOf Then
                                innerResult = innerResult & nextClause & " AND "
                            Else
                                ' Both separators are five characters long, " AND " and "  OR ",
                                ' which lets the trailing one be cut with a single Substring.
                                innerResult = innerResult & nextClause & "  OR "
                            End If
                        End If
                    Next

                    If innerResult.Length > 0 Then
                        ' Removes the last separator. For example, "A AND B AND " becomes "(A AND
                        ' B)".
                        result = "(" & innerResult.Substring(0, innerResult.Length - 5) & ")"
                    End If
                ElseIf criteria.DataFilterType = ClauseType.Comparison Then
                    ' A comparison whose value is Nothing contributes no condition.
                    If Not criteria.FieldValue Is Nothing Then
                        If fields.Columns.Contains(criteria.FieldName) Then
                            Dim column As DataColumn = fields.Columns(criteria.FieldName)
                            ' Only Int32 columns are emitted unquoted. Other numeric column types
                            ' fall through to the quoted branches below.
                            If column.DataType Is GetType(Int32) AndAlso IsNumeric(criteria.FieldValue) Then
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "", "%")
                            ElseIf column.DataType Is GetType(DateTime) AndAlso IsDate(criteria.FieldValue) Then
                                ' Overwrites the caller's filter value with invariant "yyyy-MM-dd
                                ' HH:mm:ss" text. Later reads of the same DataFilter see this
                                ' form.
                                criteria.FieldValue = CDate(criteria.FieldValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'", "%")
                            ElseIf criteria.FieldValue.ToString.IndexOf("%") > -1 Then
                                result = FixFieldName(criteria.FieldName) & " like '" & EscapeText(criteria.FieldValue) & "'"
                            Else
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'", "%")
                            End If
                        Else
                            ' The field is not in the schema, so the value's shape decides:
                            ' numeric is tested before date, so a string that is both is treated
                            ' as a number.
                            If IsNumeric(criteria.FieldValue) Then
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "", "%")
                            ElseIf IsDate(criteria.FieldValue) Then
                                criteria.FieldValue = CDate(criteria.FieldValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'", "%")
                            ElseIf criteria.FieldValue.ToString.IndexOf("%") > -1 Then
                                result = FixFieldName(criteria.FieldName) & " like '" & EscapeText(criteria.FieldValue) & "'"
                            Else
                                result = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'", "%")
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
                ' The bare Throw rethrows the same exception after logging, keeping its stack
                ' trace for GetData's handler.
                Throw
            End Try

            Return result
        End Function

        'Applies selected parameters to a command
        Private Sub ApplyParameters(ByRef command As OleDbCommand, ByVal paramsOrder As DataTable, ByVal criteria As DataFilter)
            Dim t As Type = GetType(DateTime)

            Try
                If Not criteria Is Nothing Then
                    For Each col As DataColumn In paramsOrder.Columns
                        'Fields needs to be in proper order!
                        Dim param As DataFilter = criteria.FindByFieldName(col.ColumnName)
                        If Not param Is Nothing Then
                            If Not param.FieldValue Is Nothing Then
                                ' DateTime parameters receive invariant "yyyy-MM-dd HH:mm:ss"
                                ' text, which is also written back into the filter. Every other
                                ' value is passed as it stands.
                                If col.DataType Is t AndAlso IsDate(param.FieldValue) Then
                                    param.FieldValue = CDate(param.FieldValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                                    command.Parameters.AddWithValue(col.ColumnName, param.FieldValue)
                                Else
                                    command.Parameters.AddWithValue(col.ColumnName, param.FieldValue)
                                End If
                            Else
                                command.Parameters.Add(New System.Data.OleDb.OleDbParameter With {.ParameterName = col.ColumnName})
                            End If
                        Else
                            ' A parameter without a matching filter is still added, with no value
                            ' set, so later parameters keep their positions.
                            command.Parameters.Add(New System.Data.OleDb.OleDbParameter With {.ParameterName = col.ColumnName})
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the command may run with only the
                ' parameters added so far.
                LogEvent(ex.ToString, "1")
            End Try
        End Sub

        ''' <summary>
        ''' Returns the operator and literal that follow the field name. The text patterns force a
        ''' single quote when none was given. For dates that are not numeric, whole days are
        ''' compared: Equals on a value at 14:30 on day D becomes "between 'D 00:00:00' and 'D+1
        ''' 00:00:00'".
        ''' </summary>
        Protected Function GetComparisonTypeSignVal(ByRef multiAnswer As DataFilter, Optional ByVal quoteSign As String = "", Optional ByVal wildcardSign As String = "%") As String
            Select Case multiAnswer.CompareType
                Case ComparisonType.BeginsWith
                    If quoteSign = "" Then
                        quoteSign = "'"
                    End If
                    ' BeginsWith puts the wildcard only after the value. For example, "ab" becomes
                    ' " like 'ab%'".
                    Return " like " & quoteSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.Contains
                    If quoteSign = "" Then
                        quoteSign = "'"
                    End If
                    Return " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.NotContain
                    If quoteSign = "" Then
                        quoteSign = "'"
                    End If
                    Return " not like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.EndsWith
                    If quoteSign = "" Then
                        quoteSign = "'"
                    End If
                    Return " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                Case ComparisonType.GreaterThan
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' "Greater than day D" is emitted as ">= the start of day D+1", so later
                        ' times on day D are excluded.
                        Return " >= " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        Return " > " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                    End If
                Case ComparisonType.GreaterThanOrEquals
                    Return " >= " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                Case ComparisonType.LessThan
                    Return " < " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                Case ComparisonType.LessThanOrEquals
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' "At most day D" is emitted as "< the start of day D+1", so every time on
                        ' day D is included.
                        Return " < " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        Return " <= " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                    End If
                Case ComparisonType.NotEqualTo
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' Excludes the whole calendar day of the value, from its midnight up to
                        ' the next midnight.
                        Return " not between " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign & " and " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        Return " <> " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                    End If
                Case Else
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' Equals and any comparison type not listed above fall here.
                        Return " between " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign & " and " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        Return " = " & quoteSign & FormatValue(multiAnswer.FieldValue, quoteSign) & quoteSign
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value stays inside its SQL literal. For example, "O'Brien"
        ''' becomes "O''Brien". Callers check FieldValue for Nothing before reaching this.
        ''' </summary>
        Protected Function EscapeText(ByVal value As String) As String
            Return value.ToString.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Unquoted values are normalised to invariant number text, and quoted values are only
        ''' escaped.
        ''' </summary>
        Private Function FormatValue(ByVal value As String, ByVal quoteSign As String) As String
            If quoteSign = "" Then
                Dim number As Decimal
                ' Parses with the current culture and then writes in the invariant culture. Under
                ' en-US, for example, "1,000" becomes "1000".
                If Decimal.TryParse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, number) Then
                    Return number.ToString(Globalization.CultureInfo.InvariantCulture)
                End If
                ' Used when the value does not parse as Decimal, for instance when it is beyond
                ' Decimal's range. "R" keeps a round-trippable double.
                Return CDbl(value).ToString("R", Globalization.CultureInfo.InvariantCulture)
            End If
            Return EscapeText(value)
        End Function

        ''' <summary>
        ''' When username is empty, the string is returned unchanged, even if a password was given.
        ''' </summary>
        Protected Sub ReplaceCredentials(ByRef connectionString As String, ByVal shortFormat As Boolean, ByVal username As String, ByVal password As String)
            If String.IsNullOrEmpty(username) Then Return

            ' A ";" inside a quoted value does not end the value.
            Dim items = System.Text.RegularExpressions.Regex.Split(connectionString, ";(?=(?:[^""]*""[^""]*"")*[^""]*$)")
            Dim foundUsername As Boolean = False
            Dim foundPassword As Boolean = False

            For index As Integer = 0 To items.Length - 1
                ' Keys are matched case-insensitively after trimming, and each matching entry is
                ' replaced whole. Both the long and short key spellings are handled.
                If items(index).Trim.ToLower.StartsWith("user id=") Then
                    items(index) = "User Id=" & QuoteValue(username)
                    foundUsername = True
                End If

                If items(index).Trim.ToLower.StartsWith("uid=") Then
                    items(index) = "UId=" & QuoteValue(username)
                    foundUsername = True
                End If

                If items(index).Trim.ToLower.StartsWith("password=") Then
                    items(index) = "Password=" & QuoteValue(password)
                    foundPassword = True
                End If

                If items(index).Trim.ToLower.StartsWith("pwd=") Then
                    items(index) = "Pwd=" & QuoteValue(password)
                    foundPassword = True
                End If
            Next

            If foundUsername = False Then
                ' ReDim Preserve with the old Length as the new upper bound adds exactly one slot.
                ReDim Preserve items(items.Length)
                ' shortFormat only chooses the key names for appended entries. Entries found in
                ' the string keep the spelling they were replaced with above.
                If shortFormat Then
                    items(items.Length - 1) = "UId=" & QuoteValue(username) & ";"
                Else
                    items(items.Length - 1) = "User Id=" & QuoteValue(username) & ";"
                End If

            End If

            If foundPassword = False Then
                ReDim Preserve items(items.Length)
                If shortFormat Then
                    items(items.Length - 1) = "Pwd=" & QuoteValue(password) & ";"
                Else
                    items(items.Length - 1) = "Password=" & QuoteValue(password) & ";"
                End If
            End If

            ' Rejoins the parts with ";" in their original order, with any added credentials at
            ' the end.
            connectionString = Join(items, ";")
        End Sub

        ''' <summary>
        ''' Values with none of ; " ' are returned as they are, including Nothing. For example,
        ''' a"b;c becomes "a""b;c".
        ''' </summary>
        Private Shared Function QuoteValue(ByVal value As String) As String
            ' A value holding ";" or a quote is put in double quotes, a quote in it doubled.
            Return If(value Is Nothing OrElse value.IndexOfAny({";"c, """"c, "'"c}) < 0, value, """" & value.Replace("""", """""") & """")
        End Function

        ''' <summary>
        ''' Names made only of letters, digits, "_" and "." pass through, so "dbo.Orders" stays
        ''' bare. Any other character brackets the whole name with "]" doubled: "Order Date" becomes
        ''' "[Order Date]" and "a]b" becomes "[a]]b]".
        ''' </summary>
        Protected Function FixFieldName(ByVal value As String) As String
            For Each c As Char In value
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c) Then
                    Return "[" & value.Replace("]", "]]") & "]"
                End If
            Next

            Return value
        End Function

        ''' <summary>
        ''' For a procedure, returns a table with no rows whose columns are its parameters in
        ''' declared order, typed DateTime, Int32 or String. ApplyParameters uses that order and
        ''' those types. For a table, returns the same schema as GetSchema.
        ''' </summary>
        Public Overrides Function GetAvailableKeyFields(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As Cybevex.Model.DataFilter, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As System.Data.DataTable
            If objectType.ToString.ToLower = PROC_GUID.ToLower Then
                Dim dt As DataTable = New DataTable()

                ReplaceCredentials(connectionString, False, username, password)

                ' Open the connection to execute the query
                Dim cnConn As OleDbConnection
                Try
                    cnConn = New OleDbConnection(connectionString)
                    cnConn.Open()
                Catch ex As Exception
                    Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
                End Try

                Try
                    ' The ? is a positional placeholder, so the "@Name" label below has no effect
                    ' on binding.
                    Dim sqlCommand As String = "SELECT Parameter_Name, DATA_TYPE FROM INFORMATION_SCHEMA.PARAMETERS WHERE SPECIFIC_NAME = ? ORDER BY ORDINAL_POSITION;"
                    Dim cmdCommand As OleDbCommand = New OleDbCommand(sqlCommand, cnConn)
                    cmdCommand.CommandTimeout = 60
                    cmdCommand.CommandType = CommandType.Text
                    ' trimAll True drops the schema prefix, because SPECIFIC_NAME holds the bare
                    ' routine name.
                    cmdCommand.Parameters.AddWithValue("@Name", GetSpName(query, True))
                    Dim sqlAdapter As OleDbDataAdapter = New OleDbDataAdapter(cmdCommand)

                    sqlAdapter.Fill(dt)
                    cnConn.Close()

                    Dim newColumn As DataColumn
                    Dim tmpType As Type
                    For Each row As DataRow In dt.Rows
                        ' Only "datetime" and "int" are mapped. Every other SQL type becomes
                        ' String.
                        Select Case row("DATA_TYPE").ToString()
                            Case "datetime"
                                tmpType = GetType(DateTime)
                            Case "int"
                                tmpType = GetType(Int32)
                            Case Else
                                tmpType = GetType(String)
                        End Select
                        ' Each parameter row becomes a column of the same table, added after the
                        ' two query columns.
                        newColumn = New DataColumn(row("Parameter_Name"), tmpType)
                        dt.Columns.Add(newColumn)
                    Next
                    ' Index 1 is removed before index 0, so that removing 0 first does not shift
                    ' the second query column into position 0.
                    dt.Columns.RemoveAt(1)
                    dt.Columns.RemoveAt(0)

                    Return dt
                Catch ex As Exception
                    cnConn.Close()
                    LogEvent(ex.ToString, "1")
                    Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
                End Try
            Else
                ' Tables and views have no parameters, so their columns serve as the key fields.
                Return GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication)
            End If

        End Function

        Public Overrides Function ObjectTypes() As Cybevex.Datasource.DatasourceProvider.ObjectType()
            ' An upper bound of 1 gives two slots, one for each object kind.
            Dim allTypes(1) As ObjectType

            allTypes(0) = New ObjectType(New Guid(TABLE_GUID), "Table/View", False)
            allTypes(1) = New ObjectType(New Guid(PROC_GUID), "Stored Procedure", False)
            Return allTypes
        End Function

        Public Overrides Function TestConnection(ByVal connectionString As String, ByVal userName As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As Boolean
            ReplaceCredentials(connectionString, False, userName, password)

            Dim cnConn As OleDbConnection = New OleDbConnection(connectionString)
            Dim boolResult As Boolean = False

            Try
                ' Success means only that Open did not throw. No query is run.
                cnConn.Open()
                boolResult = True
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
            Finally
                ' Close runs in both outcomes, and a failure is logged rather than thrown.
                cnConn.Close()
            End Try

            Return boolResult
        End Function

        ''' <summary>
        ''' Lists tables/views or procedures whose names start with prefixText, sorted by name. % or
        ''' _ in the prefix act as LIKE wildcards.
        ''' </summary>
        Public Overrides Function ObjectList(ByVal connectionString As String, ByVal objectType As Guid, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean, ByVal prefixText As String) As String()
            Dim objResult As New List(Of String)

            Dim objectColumn As String
            Dim dt As New DataTable

            ReplaceCredentials(connectionString, False, username, password)

            Dim cnConn As OleDbConnection = New OleDbConnection(connectionString)

            Dim sqlCommand As String

            Try
                cnConn.Open()
            Catch
                ' A connection that cannot be opened yields an empty array, with nothing logged.
                Return objResult.ToArray
            End Try

            If objectType.ToString.ToLower = PROC_GUID.ToLower Then
                ' The placeholder is joined with '%' on the server, so only prefix matches are
                ' returned.
                sqlCommand = "SELECT SPECIFIC_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_TYPE = 'PROCEDURE' AND SPECIFIC_NAME LIKE ? + '%' ORDER BY SPECIFIC_NAME;"
                objectColumn = "SPECIFIC_NAME"

            Else
                sqlCommand = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE ? + '%' ORDER BY TABLE_NAME;"
                objectColumn = "TABLE_NAME"
            End If
            Try
                Dim cmdCommand As OleDbCommand = New OleDbCommand(sqlCommand, cnConn)
                cmdCommand.CommandTimeout = 60
                cmdCommand.Parameters.AddWithValue("@Prefix", prefixText)
                Dim sqlAdapter As OleDbDataAdapter = New OleDbDataAdapter(cmdCommand)

                sqlAdapter.Fill(dt)
                cnConn.Close()

                For Each row As DataRow In dt.Rows
                    ' Names are collected only after Fill succeeds, so a query error leaves the
                    ' list empty.
                    objResult.Add(row.Item(objectColumn))
                Next
            Catch ex As Exception
                LogEvent(ex.ToString, "1")
                cnConn.Close()
            End Try

            Return objResult.ToArray
        End Function

        ''' <summary>
        ''' Procedures and any unknown kinds support only Equals, matching the exact values that
        ''' ApplyParameters binds. Tables use the base provider's list.
        ''' </summary>
        Public Overrides Function SuppportedFilterComparisions(ByVal objectType As System.Guid) As System.Collections.Generic.List(Of Cybevex.Model.ComparisonType)
            If objectType.ToString.ToLower <> TABLE_GUID.ToLower Then
                Dim result As New List(Of Cybevex.Model.ComparisonType)

                result.Add(ComparisonType.Equals)
                Return result
            Else
                Return MyBase.SuppportedFilterComparisions(objectType)
            End If
        End Function

        Protected Function GetSpName(ByVal query As String, ByVal trimAll As Boolean) As String
            Dim sproc As String
            If (query.Contains("(") And query.Contains(")")) Then
                sproc = query.Substring(0, query.IndexOf("("))
            Else
                sproc = query
            End If

            If trimAll Then
                If sproc.Contains(".") Then
                    Return sproc.Substring(sproc.LastIndexOf(".") + 1)
                Else
                    Return sproc
                End If
            Else
                Return sproc
            End If
        End Function

    End Class

End Namespace
