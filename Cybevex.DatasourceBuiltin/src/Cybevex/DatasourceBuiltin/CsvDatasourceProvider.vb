' Reads delimited or fixed-width text into a DataTable of string columns and then filters it with
' a DataFilter tree. The text comes either from the file named by the "csv" connection-string key
' or from text passed in. GetSchema builds the empty columns from the file's header row or from
' the "fields" key. SetParserOptions configures the TextFieldParser and returns the header and
' skip settings that FillDataTable uses to load rows. ApplyCriteria then turns the criteria into a
' DataView RowFilter through ApplyCriteriaRecursive and GetComparisonTypeSignVal. The provider is
' read-only: both capability flags are False and Update throws.
Imports Cybevex.Datasource
Imports System
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.IO

Namespace Cybevex.DatasourceBuiltin
    ''' <summary>
    ''' Provides access to CSV files as a datasource
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CsvDatasourceProvider
        Inherits DatasourceProvider
        Implements IQueryProvidedData

        ''' <summary>
        ''' Insert and update are both reported as unavailable, which matches Update always throwing
        ''' NotSupportedException.
        ''' </summary>
        Public Overrides ReadOnly Property CanInsert As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanUpdate As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function QueryData(ByVal connectionString As String, ByVal data As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As Cybevex.Model.DataFilter) As System.Data.DataTable Implements IQueryProvidedData.QueryData
            Dim hasHeaderRow As Boolean
            Dim skipHeaderRows As Integer
            Dim skipFooterRows As Integer

            Dim rtnValue As DataTable
            Try
                ' The passed text is encoded as UTF-8 into a memory stream so the parser reads it
                ' like a file; the column names still come from the connection string, not from
                ' this text.
                Dim csvData As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(New MemoryStream(Text.Encoding.UTF8.GetBytes(data)))

                ' The Guid is the one "File" object type listed by ObjectTypes; GetSchema does not
                ' use it or the empty credentials.
                rtnValue = GetSchema(connectionString, query, New Guid("BDE56208-AE96-495B-8D91-7F882FAF4679"), criteria, "", "", False)
                ' The schema is built first so the columns exist, and the parser must be
                ' configured before FillDataTable reads any record.
                SetParserOptions(csvData, connectionString, hasHeaderRow, skipHeaderRows, skipFooterRows)
                FillDataTable(csvData, rtnValue, hasHeaderRow, skipHeaderRows, skipFooterRows)
                ApplyCriteria(rtnValue, criteria)
            Catch ex As Exception
                ' Any failure, such as a record with more fields than the schema has columns,
                ' reaches the caller wrapped in CybevexDatasourceException.
                Throw New CybevexDatasourceException("Error querying CSV", ex)
            End Try

            Return rtnValue
        End Function

        Public Overrides Function GetData(connectionString As String, query As String, objectType As System.Guid, criteria As Cybevex.Model.DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
            Dim hasHeaderRow As Boolean
            Dim skipHeaderRows As Integer
            Dim skipFooterRows As Integer

            Dim rtnValue As DataTable

            Dim DSB As DbConnectionStringBuilder = New DbConnectionStringBuilder()
            DSB.ConnectionString = connectionString
            Dim csvData As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing
            Try
                ' The "csv" key holds the path of the file to read.
                csvData = New Microsoft.VisualBasic.FileIO.TextFieldParser(DSB("csv").ToString())

                rtnValue = GetSchema(connectionString, query, New Guid("BDE56208-AE96-495B-8D91-7F882FAF4679"), criteria, "", "", False)
                SetParserOptions(csvData, connectionString, hasHeaderRow, skipHeaderRows, skipFooterRows)
                FillDataTable(csvData, rtnValue, hasHeaderRow, skipHeaderRows, skipFooterRows)
                ApplyCriteria(rtnValue, criteria)
            Catch ex As Exception
                Throw New CybevexDatasourceException("Error querying CSV", ex)
            Finally
                ' The parser is closed whether loading succeeded or threw.
                If Not csvData Is Nothing Then
                    csvData.Close()
                    csvData.Dispose()
                End If
            End Try

            Return rtnValue
        End Function

        Public Overrides Function GetDataReader(connectionString As String, query As String, objectType As System.Guid, criteria As Cybevex.Model.DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.IDataReader
            Dim rtnValue As DataTable
            rtnValue = GetData(connectionString, query, objectType, criteria, username, password, windowsAuthentication)
            ' The whole file is loaded and filtered in memory before the reader is created over
            ' the resulting table.
            Return rtnValue.CreateDataReader()
        End Function

        ''' <summary>
        ''' Each field name becomes a String column; if no names are found the table has no columns.
        ''' </summary>
        Public Overrides Function GetSchema(connectionString As String, query As String, objectType As Guid, criteria As Cybevex.Model.DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
            Dim availableFields As List(Of String) = New List(Of String)
            Try
                GetCsvSchema(connectionString, availableFields)
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to retrieve CSV fields", ex)
            End Try

            Return ListToTable(availableFields)
        End Function

        ''' <summary>
        ''' Key fields are the same list as the schema columns.
        ''' </summary>
        Public Overrides Function GetAvailableKeyFields(connectionString As String, query As String, objectType As System.Guid, criteria As Cybevex.Model.DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
            Dim availableFields As List(Of String) = New List(Of String)
            Try
                GetCsvSchema(connectionString, availableFields)
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to retrieve CSV parameters", ex)
            End Try

            Return ListToTable(availableFields)
        End Function

        Public Overrides Function Update(connectionString As String, query As String, objectType As System.Guid, criteria As Cybevex.Model.DataFilter, data As System.Data.DataTable, username As String, password As String, windowsAuthentication As Boolean) As Boolean
            Throw New NotSupportedException("Update is not supported on CSV")
        End Function

        ''' <summary>
        ''' Fills availableFields in place, either from the file's header row or from the
        ''' comma-separated "fields" key.
        ''' </summary>
        Private Sub GetCsvSchema(connectionString As String, availableFields As List(Of String))

            Dim DSB As DbConnectionStringBuilder = New DbConnectionStringBuilder()
            DSB.ConnectionString = connectionString

            ' The header is read from the file only when hdr is "1" or "yes" (any case), no
            ' "fields" key overrides it, and a file path is given.
            If DSB.ContainsKey("hdr") AndAlso ((DSB("hdr").ToString() = "1") Or DSB("hdr").ToString().ToLower() = "yes") AndAlso Not DSB.ContainsKey("fields") AndAlso DSB.ContainsKey("csv") Then
                Dim csvData As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing
                ' Errors opening or reading the file are swallowed, leaving the list empty;
                ' TestConnection reports an empty list as failure.
                Try
                    csvData = New Microsoft.VisualBasic.FileIO.TextFieldParser(DSB("csv").ToString())

                    Dim skipHeaderRows As Integer
                    Dim skipFooterRows As Integer
                    SetParserOptions(csvData, connectionString, True, skipHeaderRows, skipFooterRows)
                    ' Rows before the header are skipped, so the header is read at row index
                    ' skipHeaderRows, the same row FillDataTable treats as the header.
                    For i As Integer = 0 To skipHeaderRows - 1
                        csvData.ReadLine()
                    Next
                    availableFields.AddRange(csvData.ReadFields())

                Catch ex As Exception
                Finally
                    If csvData IsNot Nothing Then
                        csvData.Close()
                    End If
                End Try
            Else
                ' Names are split on commas exactly as written, so surrounding spaces stay part of
                ' each name.
                Dim fieldList As String = DSB("fields")
                If fieldList IsNot Nothing Then
                    availableFields.AddRange(Split(fieldList, ","))
                End If
            End If
        End Sub

        Public Function SchemaMatches(connectionString As String, data As String, dataObject As String) As Boolean Implements IQueryProvidedData.SchemaMatches
            Dim availableFields As List(Of String) = New List(Of String)

            Try
                Dim csvData As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(New MemoryStream(Text.Encoding.UTF8.GetBytes(data)))

                GetCsvSchema(connectionString, availableFields)
                Dim hasHeaderRow As Boolean
                Dim skipHeaderRows As Integer
                Dim skipFooterRows As Integer
                SetParserOptions(csvData, connectionString, hasHeaderRow, skipHeaderRows, skipFooterRows)
                ' Empty data never matches.
                If Not csvData.EndOfData Then
                    For i As Integer = 0 To skipHeaderRows - 1
                        csvData.ReadLine()
                    Next
                    Dim fields() As String = csvData.ReadFields()
                    ' Only the number of fields in the first record after the skipped rows is
                    ' compared; names are not checked.
                    If fields.Length = availableFields.Count Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                Throw New CybevexDatasourceException("Error querying CSV", ex)
            End Try
        End Function

        Private Function ListToTable(fields As List(Of String)) As DataTable
            Dim rtnValue As DataTable

            rtnValue = New DataTable()
            ' All columns are String, so RowFilter comparisons on them compare text.
            For Each fieldName In fields
                rtnValue.Columns.Add(New DataColumn(fieldName, GetType(System.String)))
            Next

            Return rtnValue
        End Function

        Private Sub FillDataTable(ByVal csvData As Microsoft.VisualBasic.FileIO.TextFieldParser, data As DataTable, hasHeaderRow As Boolean, skipHeaderRows As Integer, skipFooterRows As Integer)
            ' BeginLoadData suspends notifications and constraint checks until EndLoadData.
            data.BeginLoadData()
            Dim currentRow As Integer
            While Not csvData.EndOfData
                Dim nextRecord() As String = csvData.ReadFields()

                ' And binds tighter than Or here. With skipHeaderRows = 2 and a header, rows 0 to
                ' 2 are dropped and rows from 3 on are kept. Without a header, rows 0 and 1 are
                ' dropped and rows from 2 on are kept.
                If currentRow = skipHeaderRows And Not hasHeaderRow Or currentRow > skipHeaderRows Then
                    Dim newDR As DataRow = data.NewRow()

                    ' Fields are placed by position: a short record leaves the remaining columns
                    ' null, and a record longer than the column count throws.
                    For i As Integer = 0 To nextRecord.Length - 1
                        newDR(i) = nextRecord(i)
                    Next

                    data.Rows.Add(newDR)
                End If

                currentRow += 1
            End While

            data.EndLoadData()
            ' Footer rows are removed from the end after loading; with 10 loaded rows and
            ' skipFooterRows = 2, rows 8 and 9 go.
            For i As Integer = 0 To skipFooterRows - 1
                data.Rows.RemoveAt(data.Rows.Count - 1)
            Next
        End Sub

        Public Overrides Function ObjectTypes() As DatasourceProvider.ObjectType()
            Dim holdObjects(0) As DatasourceProvider.ObjectType

            ' The provider exposes a single object type, and this Guid is the one the query
            ' methods pass to GetSchema.
            holdObjects(0) = New DatasourceProvider.ObjectType(New Guid("BDE56208-AE96-495B-8D91-7F882FAF4679"), "File", False)

            Return holdObjects
        End Function

        Public Overrides Function TestConnection(connectionString As String, userName As String, password As String, windowsAuthentication As Boolean) As Boolean
            Dim rtnValue As Boolean
            Dim availableFields As List(Of String) = New List(Of String)
            Try
                GetCsvSchema(connectionString, availableFields)
                ' A connection counts as valid only if at least one field name was found.
                rtnValue = availableFields.Count > 0

                ' When a "csv" path is present, the file must also exist; a "fields"-only
                ' connection passes on the field count alone.
                If rtnValue AndAlso connectionString.ToLower().Contains("csv=") Then
                    Dim DSB As DbConnectionStringBuilder = New DbConnectionStringBuilder()
                    DSB.ConnectionString = connectionString
                    Dim csvPath As String = DSB("csv").ToString()
                    If Not String.IsNullOrEmpty(csvPath) Then
                        rtnValue = File.Exists(csvPath)
                    End If
                End If
            Catch ex As Exception
                ' Any exception, including a malformed connection string, reports the connection
                ' as failed rather than throwing.
                rtnValue = False
            End Try

            Return rtnValue
        End Function

        Public Overrides Function ObjectList(connectionString As String, objectType As System.Guid, username As String, password As String, windowsAuthentication As Boolean, prefixText As String) As System.String()
            Return New String() {}
        End Function

        Public Sub ApplyCriteria(ByRef data As DataTable, criteria As Cybevex.Model.DataFilter)
            Dim filterString As String = ""
            Try
                Dim view As DataView
                ' With no criteria the table is returned unchanged.
                If Not criteria Is Nothing Then
                    view = New DataView(data)
                    filterString = ApplyCriteriaRecursive(criteria)
                    view.RowFilter = filterString
                    ' ToTable builds a new table, which is why data is ByRef. If the filter string
                    ' is empty, every row is kept. If building or applying the filter raises an
                    ' error, it reaches the caller.
                    data = view.ToTable
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Builds RowFilter text from the filter tree. Exceptions are swallowed, returning an empty
        ''' clause or whatever was built before the error.
        ''' </summary>
        Private Function ApplyCriteriaRecursive(criteria As Cybevex.Model.DataFilter) As String
            Dim clause As String = ""
            Dim transform As String = ""

            Try

                ' AllOf and AnyOf groups join their children's clauses; other clause types yield
                ' an empty string.
                If criteria.DataFilterType = Cybevex.Model.ClauseType.AllOf Or criteria.DataFilterType = Cybevex.Model.ClauseType.AnyOf Then
                    Dim mainClause As String = ""
                    For Each subCriteria As Cybevex.Model.DataFilter In criteria.SubFilters
                        transform = ApplyCriteriaRecursive(subCriteria)

                        ' Empty child clauses are skipped, so a group whose children are all empty
                        ' produces no clause at all.
                        If Not String.IsNullOrEmpty(transform) Then
                            If criteria.DataFilterType = Cybevex.Model.ClauseType.AllOf Then
                                mainClause &= transform & " AND "
                            Else
                                mainClause &= transform & "  OR "
                            End If
                        End If
                    Next

                    If mainClause.Length > 0 Then
                        ' Both separators are five characters (" AND " and "  OR "), so removing 5
                        ' drops the trailing one: children A and B under AllOf give "A AND B AND
                        ' ", which becomes "(A AND B)".
                        clause = "(" & mainClause.Substring(0, mainClause.Length - 5) & ")"
                    End If
                ElseIf criteria.DataFilterType = Cybevex.Model.ClauseType.Comparison Then
                    If criteria.FieldValue IsNot Nothing Then
                        ' A value containing % is used verbatim as a like pattern, and CompareType
                        ' is ignored.
                        If criteria.FieldValue.ToString().IndexOf("%") > -1 Then
                            clause = "[" & criteria.FieldName & "] like '" & EscapeText(criteria.FieldValue) & "'"
                        Else
                            ' Single quotes are passed, so every comparison value is written as a
                            ' quoted text literal.
                            clause = "([" & criteria.FieldName & "]" & GetComparisonTypeSignVal(criteria, "'") & ")"
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            Return clause
        End Function

        ''' <summary>
        ''' Returns the operator and quoted value to append after "[field]". The like cases fall
        ''' back to a single quote when none is given and wrap the value with wildcardSign as
        ''' needed.
        ''' </summary>
        Private Function GetComparisonTypeSignVal(ByRef multiAnswer As Cybevex.Model.DataFilter, Optional ByVal quoteSign As String = "", Optional ByVal wildcardSign As String = "%") As String
            Dim myExpr As String
            Select Case multiAnswer.CompareType

                Case Cybevex.Model.ComparisonType.BeginsWith
                    If quoteSign = "" Then quoteSign = "'"
                    myExpr = " like " & quoteSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign

                Case Cybevex.Model.ComparisonType.Contains
                    If quoteSign = "" Then quoteSign = "'"
                    myExpr = " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign

                Case Cybevex.Model.ComparisonType.NotContain
                    If quoteSign = "" Then quoteSign = "'"
                    myExpr = " not like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & wildcardSign & quoteSign

                Case Cybevex.Model.ComparisonType.EndsWith
                    If quoteSign = "" Then quoteSign = "'"
                    myExpr = " like " & quoteSign & wildcardSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                Case Cybevex.Model.ComparisonType.GreaterThan

                    ' A date value compares against the start of the following day, so "greater
                    ' than day D" means ">= D+1 00:00:00", which leaves out all of day D. IsDate
                    ' and CDate parse using the current culture, while the output uses the
                    ' invariant format.
                    If IsDate(multiAnswer.FieldValue) Then
                        myExpr = " >= " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        myExpr = " > " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If

                Case Cybevex.Model.ComparisonType.GreaterThanOrEquals
                    myExpr = " >= " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign

                Case Cybevex.Model.ComparisonType.LessThan
                    myExpr = " < " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign

                Case Cybevex.Model.ComparisonType.LessThanOrEquals

                    If IsDate(multiAnswer.FieldValue) Then
                        ' A date "less than or equal to day D" becomes "< D+1 00:00:00", so all of
                        ' day D is included.
                        myExpr = " < " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        myExpr = " <= " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If

                Case Cybevex.Model.ComparisonType.NotEqualTo

                    If IsDate(multiAnswer.FieldValue) Then
                        ' For a date, not-equal means outside the whole day: "< D 00:00:00 OR
                        ' [field] >= D+1 00:00:00". The field name is repeated, and the caller's
                        ' parentheses keep the OR grouped.
                        myExpr = " < " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign & " OR [" & multiAnswer.FieldName & "] >= " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        myExpr = " <> " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If

                ' Equality and any other comparison type end up here; a date matches the whole day
                ' D, from D 00:00:00 up to but not including D+1 00:00:00.
                Case Else

                    If IsDate(multiAnswer.FieldValue) Then
                        myExpr = " >= " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign & " AND [" & multiAnswer.FieldName & "] < " & quoteSign & EscapeText(CDate(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & quoteSign
                    Else
                        myExpr = " = " & quoteSign & EscapeText(multiAnswer.FieldValue) & quoteSign
                    End If

            End Select
            Return myExpr
        End Function

        ''' <summary>
        ''' Single quotes are doubled so the value stays inside a quoted RowFilter literal; for
        ''' example, it's becomes it''s.
        ''' </summary>
        Private Function EscapeText(value As String) As String
            Return value.ToString().Replace("'", "''")
        End Function

        Private Sub SetParserOptions(ByVal sourceFile As Microsoft.VisualBasic.FileIO.TextFieldParser, ByVal connectionString As String, ByRef hasHeaderRow As Boolean, ByRef skipHeaderRows As Integer, ByRef skipFooterRows As Integer)
            Dim DSB As DbConnectionStringBuilder = New DbConnectionStringBuilder()
            DSB.ConnectionString = connectionString

            ' The defaults are comma-delimited fields that may be enclosed in quotes.
            sourceFile.TextFieldType = FileIO.FieldType.Delimited
            sourceFile.SetDelimiters(",")
            sourceFile.HasFieldsEnclosedInQuotes = True

            skipHeaderRows = 0
            skipFooterRows = 0

            ' A "widths" list switches the parser to fixed-width fields; for example, "5,10,3"
            ' reads columns of 5, 10 and 3 characters.
            If DSB.ContainsKey("widths") Then
                Dim strWidths() As String = Split(DSB("widths"), ",")
                ' Each width string is converted to Integer implicitly, so a non-numeric entry
                ' throws.
                Dim widths(strWidths.Length - 1) As Integer
                For i As Integer = 0 To strWidths.Length - 1
                    widths(i) = strWidths(i)
                Next

                sourceFile.TextFieldType = FileIO.FieldType.FixedWidth
                sourceFile.SetFieldWidths(widths)
            End If

            ' A custom delimiter replaces the comma but only takes effect in delimited mode.
            If DSB.ContainsKey("delimiter") Then
                sourceFile.SetDelimiters(DSB("delimiter").ToString())
            End If

            If DSB.ContainsKey("hdr") AndAlso ((DSB("hdr").ToString() = "1") Or DSB("hdr").ToString().ToLower() = "yes") Then
                ' This is only ever set to True, so callers rely on their local variable starting
                ' as False.
                hasHeaderRow = True
            End If

            ' Non-numeric skip counts are ignored and stay at 0.
            If DSB.ContainsKey("skipheaderrows") AndAlso IsNumeric(DSB("skipheaderrows")) Then
                skipHeaderRows = DSB("skipheaderrows")
            End If

            If DSB.ContainsKey("skipfooterrows") AndAlso IsNumeric(DSB("skipfooterrows")) Then
                skipFooterRows = DSB("skipfooterrows")
            End If
        End Sub

        ''' <summary>
        ''' Returns the comma-separated file extensions this provider handles.
        ''' </summary>
        Public Function SupportedFileTypes() As String Implements IQueryProvidedData.SupportedFileTypes
            Return "csv,txt"
        End Function
    End Class
End Namespace
