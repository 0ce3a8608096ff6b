Imports System.Data.Odbc
Imports Cybevex.Datasource
Imports Cybevex.Model

Namespace Cybevex.DatasourceBuiltin
    Public Class OdbcDatasourceProvider
        Inherits DatasourceProvider

        ''' <summary>
        ''' CanInsert and CanUpdate both report True because Update sends added, changed and deleted
        ''' rows back through commands that OdbcCommandBuilder generates.
        ''' </summary>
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
        ''' Runs the same SELECT as GetData but reads only column metadata, so callers get the field
        ''' list without pulling rows. Failures are wrapped in CybevexDatasourceException and thrown
        ''' rather than reported through a return value.
        ''' </summary>
        Public Overrides Function GetSchema(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As DataTable
            'select all data based on the selected table name
            Dim sql As String = "SELECT * FROM " & query
            ApplyWhereClause(sql, criteria)

            '1st create new datatable
            Dim dt As New DataTable
            Dim odbcconn As OdbcConnection
            Dim da As OdbcDataAdapter
            Dim cmd As OdbcCommand

            Try
                ' Here a malformed connection string, from either the credential builder or the
                ' connection constructor, is wrapped as "Invalid connection string". GetData,
                ' GetDataReader and Update let those errors through unwrapped.
                ReplaceCredentials(connectionString, username, password)
                'open connection
                odbcconn = New OdbcConnection(connectionString)
            Catch ex As Exception
                Throw New CybevexDatasourceException("Invalid connection string", ex)
            End Try

            Try
                'open connection
                odbcconn.Open()
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                cmd = New OdbcCommand(sql, odbcconn)
                ' CommandTimeout is in seconds, so a slow query is cancelled after one minute. The
                ' same value is used in GetData and GetDataReader.
                cmd.CommandTimeout = 60
                'because we are retrieving the table schema so we will set the datatable to . _source
                da = New OdbcDataAdapter(cmd)
                ' SchemaType.Source keeps the column names and types as the source reports them.
                ' It also adds any primary key the driver exposes, which GetAvailableKeyFields
                ' depends on.
                da.FillSchema(dt, SchemaType.Source)
                'close connection
                odbcconn.Close()
            Catch ex As Exception
                ' The connection is closed before logging and rethrowing, so a failed schema read
                ' does not keep the connection open.
                odbcconn.Close()

                DatasourceProvider.LogEvent(ex.ToString(), "1")
                Throw New CybevexDatasourceException("Unable to retrieve data source fields", ex)
            End Try

            'return table
            Return dt
        End Function

        Public Overrides Function GetData(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As DataTable
            Dim sql As String = "SELECT * FROM " & query
            ApplyWhereClause(sql, criteria)

            '1st create new datatable
            Dim dt As New DataTable
            Dim odbcconn As OdbcConnection
            Dim da As OdbcDataAdapter
            Dim cmd As OdbcCommand

            ' Unlike GetSchema, errors from building the connection string here reach the caller
            ' as they are, not wrapped.
            ReplaceCredentials(connectionString, username, password)
            'open connection
            odbcconn = New OdbcConnection(connectionString)

            Try
                'open connection
                odbcconn.Open()
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                cmd = New OdbcCommand(sql, odbcconn)
                cmd.CommandTimeout = 60
                da = New OdbcDataAdapter(cmd)
                ' Fill opens no connection of its own here because the connection is already open.
                ' Every row matching the filter is loaded into memory before the method returns.
                da.Fill(dt)
                'close connection
                odbcconn.Close()
            Catch ex As Exception
                odbcconn.Close()

                DatasourceProvider.LogEvent(ex.ToString(), "1")
                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try

            'return table
            Return dt
        End Function

        ''' <summary>
        ''' Unlike GetData, rows are streamed rather than buffered. The returned reader owns the
        ''' open connection, so the caller must close or dispose it to release that connection.
        ''' </summary>
        Public Overrides Function GetDataReader(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As IDataReader
            Dim sql As String = "SELECT * FROM " & query
            ApplyWhereClause(sql, criteria)

            Dim cmd As OdbcCommand
            Dim dataReader As OdbcDataReader

            ReplaceCredentials(connectionString, username, password)
            'open connection
            Dim odbcconn = New OdbcConnection(connectionString)

            Try
                'open connection
                odbcconn.Open()
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to open connection to data source", ex)
            End Try

            Try
                cmd = New OdbcCommand(sql, odbcconn)
                cmd.CommandTimeout = 60
                ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader.
                ' Closing the reader closes the connection, which is why the success path has no
                ' explicit Close.
                dataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Return dataReader
            Catch ex As Exception
                odbcconn.Close()
                DatasourceProvider.LogEvent(ex.ToString(), "1")

                Throw New CybevexDatasourceException("Unable to retrieve query data source", ex)
            End Try
        End Function

        ''' <summary>
        ''' Failures are logged and reported as False instead of being thrown. Callers must check
        ''' the return value to learn whether the changes reached the source.
        ''' </summary>
        Public Overrides Function Update(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, data As DataTable, username As String, password As String, windowsAuthentication As Boolean) As Boolean
            Dim sql As String = "SELECT * FROM " & query
            ApplyWhereClause(sql, criteria)

            Dim da As New OdbcDataAdapter

            ReplaceCredentials(connectionString, username, password)
            'open connection
            Dim authconn = New OdbcConnection(connectionString)

            Try
                authconn.Open()

                ' set the data adapter select command
                Dim updateCmd As New OdbcCommand(sql, authconn)
                ' The builder derives its INSERT, UPDATE and DELETE statements from this SELECT's
                ' columns. Generated update and delete commands need the selected table to expose
                ' a primary or unique key.
                da.SelectCommand = updateCmd

                'use a CommandBulder to generate the data adapter Insert Update and Delete commands
                'automatically
                Dim cb As New OdbcCommandBuilder
                cb.DataAdapter = da

                ' Each row's RowState selects the command that runs for it, and unchanged rows are
                ' skipped.
                da.Update(data)

                'close connection
                authconn.Close()
                Return True
            Catch ex As Exception
                authconn.Close()
                DatasourceProvider.LogEvent(ex.ToString(), "1")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The sql argument is passed ByRef and extended in place. A null filter, or a tree that
        ''' yields no conditions, leaves it unchanged with no WHERE keyword.
        ''' </summary>
        Private Sub ApplyWhereClause(ByRef sql As String, criteria As Cybevex.Model.DataFilter)
            Dim sqlWhere As String = ""
            'Determine which filter parameters have been set
            If criteria IsNot Nothing Then
                sqlWhere = ApplyWhereClauseRecursive(criteria)
                If Not String.IsNullOrEmpty(sqlWhere) Then
                    sqlWhere = " WHERE " & sqlWhere
                End If
            End If

            sql = sql & sqlWhere
        End Sub

        ''' <summary>
        ''' Builds SQL text for one filter node by walking the tree depth first. Grouping nodes wrap
        ''' their non-empty children in parentheses. Comparison nodes give one condition, and any
        ''' other clause type gives an empty string.
        ''' </summary>
        Private Function ApplyWhereClauseRecursive(ByVal criteria As Cybevex.Model.DataFilter) As String
            Dim filter As String = ""
            Try
                If criteria.DataFilterType = Model.ClauseType.AllOf Or criteria.DataFilterType = Model.ClauseType.AnyOf Then
                    Dim subFilter As String = ""

                    ' Children that produce no text are left out. A group whose children are all
                    ' empty returns "", which its parent then also skips.
                    For Each child In criteria.SubFilters
                        Dim childFilter As String = ApplyWhereClauseRecursive(child)

                        If Not String.IsNullOrEmpty(childFilter) Then
                            ' Apply AND or OR depending on clause type
                            If criteria.DataFilterType = Model.ClauseType.AllOf Then
                                ' " AND " and "  OR " (with two leading spaces) are both five
                                ' characters long, so one five-character trim later removes either
                                ' separator. For example, AllOf(A = 1, AnyOf(B = 2, C = 3))
                                ' becomes "(A = 1 AND (B = 2  OR C = 3))".
                                subFilter = subFilter & childFilter & " AND "
                            Else
                                subFilter = subFilter & childFilter & "  OR "
                            End If

                        End If
                    Next

                    'Remove the last AND from the sub-filters
                    If subFilter.Length > 0 Then
                        filter = "(" & subFilter.Substring(0, subFilter.Length - 5) & ")"
                    End If
                ElseIf criteria.DataFilterType = Model.ClauseType.Comparison Then
                    'Only apply condition if a filter value has been supplied
                    If criteria.FieldValue IsNot Nothing Then
                        ' The numeric test runs before the date test, so a value such as 42 is
                        ' compared unquoted even if it could parse as a date. Passing no quote
                        ' sign also makes the LIKE cases fall back to single quotes.
                        If IsNumeric(criteria.FieldValue) Then
                            filter = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, )
                        ElseIf IsDate(criteria.FieldValue) Then
                            ' This writes the value back onto the caller's DataFilter in invariant
                            ' "yyyy-MM-dd HH:mm:ss" form. That gives the SQL text a
                            ' culture-independent date, and the date checks in
                            ' GetComparisonTypeSignVal read the rewritten value.
                            criteria.FieldValue = CDate(criteria.FieldValue).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                            filter = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'")
                        ElseIf criteria.FieldValue.ToString.IndexOf("%") > -1 Then
                            filter = FixFieldName(criteria.FieldName) & " like '" & EscapeText(criteria.FieldValue) & "'"
                        Else
                            filter = FixFieldName(criteria.FieldName) & GetComparisonTypeSignVal(criteria, "'")
                        End If
                    End If

                End If
            Catch
                Throw
            End Try

            Return filter
        End Function

        ''' <summary>
        ''' Returns the operator and literal that follow the field name. Text operators always quote
        ''' their literal. The other operators quote only when the caller passes a quote sign, which
        ''' ApplyWhereClauseRecursive does for dates and text but not for numbers.
        ''' </summary>
        Private Function GetComparisonTypeSignVal(ByRef multiAnswer As Model.DataFilter, Optional ByVal quoteSign As String = "", Optional ByVal wildcardSign As String = "%") As String
            Dim result As String = ""

            Select Case multiAnswer.CompareType
                ' LIKE patterns wrap the escaped value in the wildcard. With value "it's",
                ' BeginsWith gives " like 'it''s%'" and Contains gives " like '%it''s%'".
                Case ComparisonType.BeginsWith
                    If quoteSign = "" Then quoteSign = "'"
                    result = " like " & quoteSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.Contains
                    If quoteSign = "" Then quoteSign = "'"
                    result = " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.NotContain
                    If quoteSign = "" Then quoteSign = "'"
                    result = " not like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign
                Case ComparisonType.EndsWith
                    If quoteSign = "" Then quoteSign = "'"
                    result = " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                Case ComparisonType.GreaterThan
                    ' For dates, the comparison works on whole days. GreaterThan becomes ">=
                    ' midnight of the next day", so the named day itself is excluded.
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        result = " >= " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        result = " > " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If
                Case ComparisonType.GreaterThanOrEquals
                    result = " >= " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                Case ComparisonType.LessThan
                    result = " < " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                Case ComparisonType.LessThanOrEquals
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' LessThanOrEquals on a date becomes "< midnight of the next day", so
                        ' every time on the named day is included.
                        result = " < " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        result = " <= " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If
                Case ComparisonType.NotEqualTo
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        ' NotEqualTo on a date excludes the whole day, from its midnight to the
                        ' next day's midnight.
                        result = " not between " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign & " and " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        result = " <> " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If
                Case Else
                    ' Equals, and any compare type not handled above, turns a date into a BETWEEN
                    ' covering the day from its midnight to the next midnight. A non-date gives a
                    ' plain "=", for example " = 'it''s'" or " = 5".
                    If Not IsNumeric(multiAnswer.FieldValue) AndAlso IsDate(multiAnswer.FieldValue) Then
                        result = " between " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign & " and " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        result = " = " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If
            End Select

            Return result
        End Function

        Private Function EscapeText(ByVal value As String) As String
            ' Doubling each single quote keeps an apostrophe inside the quoted SQL literal, for
            ' example it's becomes it''s.
            Return value.ToString().Replace("'", "''")
        End Function

        ''' <summary>
        ''' Runs only when a username is supplied. The uid and pwd keys are set, overwriting any
        ''' already in the string, and the rebuilt string is written back through ByRef. With no
        ''' username the string is used unchanged.
        ''' </summary>
        Private Sub ReplaceCredentials(ByRef connectionString As String, ByVal username As String, ByVal password As String)
            If Not String.IsNullOrEmpty(username) Then
                Dim builder As New OdbcConnectionStringBuilder(connectionString)
                builder("uid") = username
                builder("pwd") = password
                connectionString = builder.ConnectionString
            End If
        End Sub

        ''' <summary>
        ''' Names made only of letters, digits, underscore, dot and brackets pass through unchanged,
        ''' so "dbo.Orders" stays as it is. Any other character makes the whole name bracketed, with
        ''' "]" doubled: "Order Date" becomes "[Order Date]" and "a]b c" becomes "[a]]b c]".
        ''' </summary>
        Private Function FixFieldName(ByVal value As String) As String
            For Each c As Char In value
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c OrElse c = "["c OrElse c = "]"c) Then
                    Return "[" & value.Replace("]", "]]") & "]"
                End If
            Next

            Return value
        End Function

        ''' <summary>
        ''' Key fields come from GetSchema, whose FillSchema call fills the table's PrimaryKey and
        ''' column metadata from the source.
        ''' </summary>
        Public Overrides Function GetAvailableKeyFields(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As DataTable
            Return GetSchema(connectionString, query, objectType, criteria, username, password, windowsAuthentication)
        End Function

        Public Overrides Function ObjectTypes() As ObjectType()
            Dim Types(0) As ObjectType
            ' Exactly one object type is offered. Its fixed GUID identifies it in callers'
            ' objectType arguments.
            Types(0) = New ObjectType(New Guid("BF6143AD-B7D9-44A6-9D11-E9B23ABB65D0"), "Table/View", False)

            Return Types
        End Function

        ''' <summary>
        ''' Reports success only when Open completes. Any failure is logged and returns False
        ''' instead of throwing.
        ''' </summary>
        Public Overrides Function TestConnection(connectionString As String, userName As String, password As String, windowsAuthentication As Boolean) As Boolean
            ReplaceCredentials(connectionString, userName, password)
            Dim odbcconn = New OdbcConnection(connectionString)
            Dim result As Boolean = False
            Try
                odbcconn.Open()
                result = True
            Catch ex As Exception
                DatasourceProvider.LogEvent(ex.ToString(), "1")
            Finally
                ' The Finally block closes the connection on both paths, and closing a connection
                ' that never opened raises no error.
                odbcconn.Close()
            End Try

            Return result
        End Function

        Public Overrides Function ObjectList(connectionString As String, objectType As Guid, username As String, password As String, windowsAuthentication As Boolean, prefixText As String) As String()
            Return New String() {}
        End Function
    End Class
End Namespace
