' Exposes XML as read-only tabular data. An XSD, given inline or through an "xsd" key in the
' connection string, is read into a list of field paths, which become DataTable columns; an XPath
' query then selects the nodes that become rows. GetData reads the XML from the file under the
' "xml" key and caches the parsed document, while QueryData parses XML text passed in directly.
' Schema building must run before node selection, because it fills the namespace-to-prefix map
' that the XPath namespace manager is built from. Field paths join element names with "\" and
' attributes with ".", and FillInfo builds the same paths while walking nodes, which is how each
' value finds its column.
Imports Cybevex.Model
Imports Cybevex.Datasource
Imports System.Xml
Imports System.Data.Common
Imports System.IO
Imports System.Xml.Schema
Imports System.Runtime.Caching

Namespace Cybevex.DatasourceBuiltin
Public Class XmlDatasourceProvider
    Inherits XmlSchemaBase
    Implements IQueryProvidedData

    ''' <summary>
    ''' MemoryCache.Default is one process-wide cache, so every instance and every caller using the
    ''' same file path as key shares the parsed document.
    ''' </summary>
    Private m_Cache As ObjectCache = MemoryCache.Default
    ''' <summary>
    ''' Column name given to the field whose path equals the query itself, so the selected node's
    ''' own text gets a column; FillInfo fills it from the root of each selected node.
    ''' </summary>
    Private Const TEXTNODE As String = "text()"

    ''' <summary>
    ''' Both capabilities report false, matching Update, which always throws.
    ''' </summary>
    Public Overrides ReadOnly Property CanInsert() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanUpdate() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Works like GetData but parses the XML text in data on every call, with no cache and no lock
    ''' because the document is local. The schema comes from connectionString, and the rows come
    ''' from nodes selected by the XPath that ApplyCriteria builds from query and criteria.
    ''' </summary>
    Public Function QueryData(connectionString As String, data As String, query As String, objectType As Guid, criteria As DataFilter) As DataTable Implements IQueryProvidedData.QueryData
        Dim doc As XmlDocument = New XmlDocument()
        Dim namespaces As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim nodes As XmlNodeList

        Try
            ' With the resolver set to Nothing, LoadXml does not fetch external DTDs or entities.
            doc.XmlResolver = Nothing
            doc.LoadXml(PrepareData(connectionString, data))

            ' Must run before CreateNamespaceManager: it fills namespaces, and without those
            ' prefixes a prefixed XPath cannot be resolved.
            Dim schema = GetSchemaInternal(connectionString, query, namespaces)

            Dim nsMan = CreateNamespaceManager(doc.NameTable, namespaces)
            nodes = doc.SelectNodes(ApplyCriteria(query, criteria, False), nsMan)
            FillDataTable(nodes, schema, namespaces)
            Return schema
        Catch ex As System.Exception
            ' The failure is logged before being wrapped, so callers get a
            ' CybevexDatasourceException whose inner exception is the original.
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Throw New CybevexDatasourceException("Error querying XML", ex)
        End Try
    End Function

    ''' <summary>
    ''' The connection string must carry an "xml" key holding a file path, which is also the cache
    ''' key. On a miss the file is read, prepared, parsed and cached; later calls reuse that
    ''' document until it expires or the file changes.
    ''' </summary>
    Public Overrides Function GetData(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
        Dim connectionStringBuilder As New DbConnectionStringBuilder
        connectionStringBuilder.ConnectionString = connectionString

        Dim namespaces As New Dictionary(Of String, String)()
        Dim schema As DataTable

        Try
            Dim doc As XmlDocument
            Dim path As String = connectionStringBuilder.Item("xml")
            ' A missing entry yields Nothing and triggers a fresh load; the cast assumes only
            ' XmlDocument values are stored under file paths.
            doc = CType(m_Cache.Item(path), XmlDocument)

            If doc Is Nothing Then
                doc = New XmlDocument
                doc.XmlResolver = Nothing
                doc.LoadXml(PrepareData(connectionString, File.ReadAllText(path)))
                Dim policy As CacheItemPolicy = New CacheItemPolicy()
                ' The expiration is sliding, so every hit resets the one-minute timer, and a
                ' document read at least once a minute stays cached until the file changes.
                policy.SlidingExpiration = New TimeSpan(0, 1, 0)
                policy.ChangeMonitors.Add(New HostFileChangeMonitor(New List(Of String)() From {path}))
                m_Cache.Set(path, doc, policy)
            End If

            ' The schema is rebuilt on every call, and only the document is cached. The cached
            ' document and its name table are not thread-safe, so calls sharing it take turns.
            schema = GetSchemaInternal(connectionString, query, namespaces)
            ' Locking on the document itself means callers reading different files do not block
            ' each other.
            SyncLock doc
                Dim nsman As XmlNamespaceManager = CreateNamespaceManager(doc.NameTable, namespaces)

                Dim nodes As XmlNodeList = doc.SelectNodes(ApplyCriteria(query, criteria, False), nsman)
                FillDataTable(nodes, schema, namespaces)
            End SyncLock
            Return schema
        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Throw New CybevexDatasourceException("Error querying XML. See the EventLog table in the database for more information", ex)
        End Try
    End Function

    ''' <summary>
    ''' The whole table is built first, so the reader walks rows already held in memory rather than
    ''' streaming them.
    ''' </summary>
    Public Overrides Function GetDataReader(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.IDataReader
        Return GetData(connectionString, query, objectType, criteria, username, password, windowsAuthentication).CreateDataReader()
    End Function

    ''' <summary>
    ''' Criteria, object type and credentials are ignored; the columns depend only on the connection
    ''' string's schema and on the query.
    ''' </summary>
    Public Overrides Function GetSchema(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
        Return GetSchemaInternal(connectionString, query, New Dictionary(Of String, String)())
    End Function

    ''' <summary>
    ''' Returns an empty table whose columns are the fields under query. As a side effect it fills
    ''' namespaces with URI-to-prefix entries for the caller's XPath.
    ''' </summary>
    Private Function GetSchemaInternal(connectionString As String, query As String, namespaces As Dictionary(Of String, String)) As DataTable
        Dim availableFields As List(Of Talrarix.XmlHandling.XmlField) = New List(Of Talrarix.XmlHandling.XmlField)

        Try
            GetXmlSchema(connectionString, query, availableFields, New List(Of String), New List(Of String), namespaces)
        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Throw New CybevexDatasourceException("Unable to retrieve XML fields", ex)
        End Try

        Return ListToTable(availableFields)
    End Function

    ''' <summary>
    ''' Builds the same field list as GetSchemaInternal, but discards the namespaces and reports
    ''' errors with its own message.
    ''' </summary>
    Public Overrides Function GetAvailableKeyFields(connectionString As String, query As String, objectType As Guid, criteria As DataFilter, username As String, password As String, windowsAuthentication As Boolean) As System.Data.DataTable
        Dim availableFields As List(Of Talrarix.XmlHandling.XmlField) = New List(Of Talrarix.XmlHandling.XmlField)

        Try
            GetXmlSchema(connectionString, query, availableFields, New List(Of String), New List(Of String), New Dictionary(Of String, String))
        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Throw New CybevexDatasourceException("Unable to retrieve XML parameters", ex)
        End Try

        Return ListToTable(availableFields)
    End Function

    Public Overrides Function Update(connectionString As String, query As String, objectType As System.Guid, criteria As DataFilter, data As System.Data.DataTable, username As String, password As String, windowsAuthentication As Boolean) As Boolean
        Throw New NotSupportedException("Update is not supported on XML")
    End Function

    ''' <summary>
    ''' Fills availableFields with the schema's paths made relative to query. multiValueFields and
    ''' optionalFields are passed on to ParseElement, and every caller here passes a fresh list for
    ''' each.
    ''' </summary>
    Private Sub GetXmlSchema(connectionString As String, query As String, availableFields As List(Of Talrarix.XmlHandling.XmlField), multiValueFields As List(Of String), _
                                  optionalFields As List(Of String), ByVal namespaces As Dictionary(Of String, String))
        
        Dim inference As XmlSchemaInference = New XmlSchemaInference
        Dim schema As XmlSchema
        Dim schemaSet As XmlSchemaSet = New XmlSchemaSet()
        Dim defaultPrefix As String = Nothing

        'See if this is an xsd
        If connectionString.IndexOf("xsd=", StringComparison.InvariantCultureIgnoreCase) > -1 And _
            Not connectionString.Contains("xmlns:xsd=") Then
            Dim cnBuilder As DbConnectionStringBuilder = New DbConnectionStringBuilder
            cnBuilder.ConnectionString = connectionString

            If cnBuilder.ContainsKey("defaultPrefix") Then
                ' defaultPrefix gives a prefix to the schema's unprefixed default namespace, which
                ' XPath cannot address without one.
                defaultPrefix = CType(cnBuilder!defaultPrefix, String)
            End If

            ' XmlReader.Create takes the xsd value as a URI, so it can be a local path or a URL.
            Using reader = XmlReader.Create(cnBuilder.Item("xsd"))
                schema = XmlSchema.Read(reader, Nothing)
            End Using
        Else
            ' Otherwise the whole connection string is taken as the XSD text and read from its
            ' UTF-8 bytes.
            Dim stream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(connectionString))
            schema = XmlSchema.Read(stream, Nothing)
        End If

        schemaSet.Add(schema)
        ' Compiling resolves type references, so ParseElement can see each element's type.
        schemaSet.Compile()

        ' Predicates are stripped before the query is compared with field paths, since the schema
        ' paths carry none.
        query = CleanXpath(query)

        For Each s As XmlSchema In schemaSet.Schemas
            For Each ns As XmlQualifiedName In s.Namespaces.ToArray
                ' Collects each namespace declared with a prefix; an unprefixed declaration is
                ' kept only when defaultPrefix is set. The first prefix seen for a URI wins,
                ' because later ones fail the ContainsKey test.
                If Not String.IsNullOrEmpty(ns.Namespace) AndAlso (Not String.IsNullOrEmpty(defaultPrefix) _
                    Or Not String.IsNullOrEmpty(ns.Name)) _
                    AndAlso Not namespaces.ContainsKey(ns.Namespace) Then
                    If String.IsNullOrEmpty(ns.Name) Then
                        namespaces.Add(ns.Namespace, defaultPrefix)
                    Else
                        namespaces.Add(ns.Namespace, ns.Name)
                    End If
                End If
            Next
        Next

        ' Only top-level elements of the read schema are walked; ParseElement recurses and appends
        ' paths starting with each element's display name.
        For Each elem As XmlSchemaElement In schema.Elements.Values()
            ParseElement(schemaSet, elem, schema.TargetNamespace, availableFields, multiValueFields, GetNodeDisplayName(elem.QualifiedName, namespaces), namespaces, optionalFields)
        Next

        ' Drops a path when the path right after it is its child, so containers give way to
        ' leaves. Example: ["order", "order\line", "order\line\qty"] becomes ["order\line\qty"].
        ' Walking backwards keeps the indices valid after RemoveAt.
        For i As Integer = availableFields.Count - 2 To 0 Step -1
            If availableFields(i + 1).Name.StartsWith(availableFields(i).Name & "\") Then
                availableFields.RemoveAt(i)
            End If
        Next

        ' Makes each path relative to query and drops paths outside it. Example with query
        ' "order": "order" becomes text(), "order\qty" becomes "qty", "order.id" becomes ".id",
        ' and "customer\name" is removed. With "\\", every path is kept unchanged. Replace matches
        ' case-insensitively, while the StartsWith tests are case-sensitive.
        For i As Integer = availableFields.Count - 1 To 0 Step -1

            If availableFields(i).Name = query Then
                availableFields(i).Name = TEXTNODE
            ElseIf query = "\\" Or availableFields(i).Name.StartsWith(query & "\") Or availableFields(i).Name.StartsWith(query & ".") Then
                availableFields.Item(i).Name = Replace(availableFields(i).Name, query & "\", "", 1, 1, CompareMethod.Text)
                availableFields.Item(i).Name = Replace(availableFields(i).Name, query & ".", ".", 1, 1, CompareMethod.Text)
            Else
                availableFields.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates one column per distinct path; when two fields share a name, the first field's type
    ''' is kept.
    ''' </summary>
    Private Function ListToTable(fields As List(Of Talrarix.XmlHandling.XmlField)) As DataTable
        Dim schema As DataTable = New DataTable

        Dim node As Talrarix.XmlHandling.XmlField

        For Each node In fields
            If Not schema.Columns.Contains(node.Name) Then schema.Columns.Add(New DataColumn(node.Name, node.GetFieldType()))
        Next

        Return schema
    End Function

    ''' <summary>
    ''' Each selected node becomes one row. Nodes must be elements, or the cast throws. Zero nodes
    ''' take the second branch and add no rows.
    ''' </summary>
    Private Sub FillDataTable(xmlData As XmlNodeList, data As DataTable, namespaces As Dictionary(Of String, String))
        If xmlData.Count = 1 Then
            Dim newRow As DataRow = data.NewRow
            FillInfo(newRow, "", CType(xmlData(0), XmlElement), 0, namespaces)
            data.Rows.Add(newRow)
        Else
            Dim firstRow As DataRow = data.NewRow
            ' BeginLoadData suspends constraint checks and index upkeep while rows are added;
            ' EndLoadData restores them and can throw if a row breaks a constraint.
            data.BeginLoadData()

            For Each xmlElem As XmlElement In xmlData
                ' firstRow is never added to the table, so each clone starts from the column
                ' defaults.
                Dim thisRow As DataRow = CloneDataRow(firstRow)
                FillInfo(thisRow, "", xmlElem, 0, namespaces)
                data.Rows.Add(thisRow)
            Next

            data.EndLoadData()
        End If
    End Sub

    ''' <summary>
    ''' Walks one selected element and its descendants, builds for each the same path GetXmlSchema
    ''' produced, and writes values into matching columns; nodes without a column are skipped.
    ''' Example: in &lt;order id="7"&gt;&lt;qty&gt;2&lt;/qty&gt;&lt;/order&gt;, the root gets path
    ''' "", its attribute ".id", and the child "qty".
    ''' </summary>
    Private Sub FillInfo(currentRow As DataRow, parentPath As String, node As XmlElement, level As Integer, namespaces As Dictionary(Of String, String))
        Dim currentPath As String

        ' The selected element itself gets an empty path, which is why its attributes map to paths
        ' starting with a dot.
        If level = 0 Then
            currentPath = ""
        ElseIf parentPath.Length = 0 Then
            currentPath = GetNodeDisplayName(node.NamespaceURI, node.LocalName, namespaces)
        Else
            currentPath = String.Concat(parentPath, "\", GetNodeDisplayName(node.NamespaceURI, node.LocalName, namespaces))
        End If

        If currentPath = "" AndAlso currentRow.Table.Columns.Contains(TEXTNODE) Then
            'The first child is text node of the root
            If currentRow.Table.Columns(TEXTNODE).DataType = GetType(String) Then
                currentRow.Item(TEXTNODE) = node.InnerText
            Else

                ' Non-string columns get DBNull for empty text. Other text is assigned as a string
                ' and converted to the column type by the DataRow, which throws if the conversion
                ' fails.
                currentRow.Item(TEXTNODE) = IIf(String.IsNullOrEmpty(node.InnerText), DBNull.Value, node.InnerText)
            End If
        ElseIf currentRow.Table.Columns.Contains(currentPath) And (Not node.HasChildNodes OrElse node.FirstChild.NodeType = XmlNodeType.Text) Then
            'But prevent overwriting child node values
            If currentRow.Table.Columns(currentPath).DataType = GetType(String) Then
                currentRow.Item(currentPath) = node.InnerText
            Else
                currentRow.Item(currentPath) = IIf(String.IsNullOrEmpty(node.InnerText),
                            DBNull.Value, node.InnerText)
            End If
        End If

        Dim attribute As XmlAttribute
        For Each attribute In node.Attributes
            Dim attributePath = String.Concat(currentPath, ".", GetNodeDisplayName(attribute.NamespaceURI, attribute.LocalName, namespaces))

            If currentRow.Table.Columns.Contains(attributePath) Then
                If currentRow.Table.Columns(attributePath).DataType = GetType(String) Then
                    currentRow.Item(attributePath) = attribute.InnerText
                Else
                    currentRow.Item(attributePath) = IIf(String.IsNullOrEmpty(attribute.InnerText),
                                 DBNull.Value, attribute.InnerText)
                End If
            End If
        Next

        If node.HasChildNodes Then
            ' Only element children recurse; text under this node was already read through
            ' InnerText, and comments and processing instructions are ignored.
            For Each child As XmlNode In node.ChildNodes
                If TypeOf child Is XmlElement Then
                    FillInfo(currentRow, currentPath, CType(child, XmlElement), level + 1, namespaces)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The new row comes from the template's own table, so values copied by ordinal always line up
    ''' with the same columns.
    ''' </summary>
    Private Function CloneDataRow(templateRow As DataRow) As DataRow
        ' Clones a row without the attached event handlers
        Dim newRow As DataRow = templateRow.Table.NewRow()
        Dim column As DataColumn

        For Each column In templateRow.Table.Columns
            newRow.Item(column.Ordinal) = templateRow(column.Ordinal)
        Next

        Return newRow
    End Function

    ''' <summary>
    ''' Offers a single object type, named XPath.
    ''' </summary>
    Public Overrides Function ObjectTypes() As DatasourceProvider.ObjectType()
        Dim types(0) As DatasourceProvider.ObjectType
        types(0) = New DatasourceProvider.ObjectType(New Guid("{6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3}"), "XPath", False)
        Return types
    End Function

    ''' <summary>
    ''' Passes "\\" so that no path is filtered out by the query; the source counts as reachable
    ''' when its schema yields at least one field. Errors are logged and return false.
    ''' </summary>
    Public Overrides Function TestConnection(connectionString As String, userName As String, password As String, windowsAuthentication As Boolean) As Boolean
        Dim availableFields As List(Of Talrarix.XmlHandling.XmlField) = New List(Of Talrarix.XmlHandling.XmlField)

        Try
            'Loading the whole schema may not be the best test
            GetXmlSchema(connectionString, "\\", availableFields, New List(Of String), New List(Of String), New Dictionary(Of String, String))
            Return availableFields.Count > 0
        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Return False
        End Try
    End Function

    Private Function CleanXpath(query As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(query, "\[(.)*?\]", "")
    End Function

    ''' <summary>
    ''' Lists paths usable as queries: those starting with prefixText, excluding attribute paths
    ''' that contain ".". An empty prefixText keeps all of them. On error the failure is logged, and
    ''' whatever fields were gathered so far are returned instead of throwing.
    ''' </summary>
    Public Overrides Function ObjectList(connectionString As String, objectType As System.Guid, username As String, password As String, windowsAuthentication As Boolean, prefixText As String) As String()
        Dim availableFields As List(Of Talrarix.XmlHandling.XmlField) = New List(Of Talrarix.XmlHandling.XmlField)
        Dim query As String = "\\"

        Try
            'This should populate the first level nodes
            GetXmlSchema(connectionString, query, availableFields, New List(Of String), New List(Of String), New Dictionary(Of String, String))

            For i As Integer = availableFields.Count - 1 To 0 Step -1

                If Not availableFields(i).Name.StartsWith(prefixText) Then
                    availableFields.RemoveAt(i)
                ElseIf availableFields(i).Name.Contains(".") Then
                    availableFields.RemoveAt(i)
                End If
            Next

        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
        End Try

        Return availableFields.Select(Function(field) field.Name).ToArray()
    End Function

    ''' <summary>
    ''' Checks whether dataObject's XPath selects anything in the XML text. Prefixes come from the
    ''' root element's xmlns: declarations, not from a schema, so an unprefixed default namespace is
    ''' not registered.
    ''' </summary>
    Function SchemaMatches(connectionString As String, data As String, dataObject As String) As Boolean Implements IQueryProvidedData.SchemaMatches
        Dim doc As XmlDocument = New XmlDocument()

        Try
            doc.XmlResolver = Nothing
            doc.LoadXml(PrepareData(connectionString, data))

            Dim nsMan = GetNamespace(doc)
            Dim nodes = doc.SelectNodes(ApplyCriteria(dataObject, Nothing, False), nsMan)
            Return nodes.Count > 0
        Catch ex As System.Exception
            DatasourceProvider.LogEvent(ex.ToString(), CInt("1"))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new list on each call, so callers can change it without affecting other calls.
    ''' </summary>
    Public Overrides Function SuppportedFilterComparisions(objectType As Guid) As System.Collections.Generic.List(Of ComparisonType)
        Dim comparisonTypes As List(Of ComparisonType) = New List(Of ComparisonType)
        comparisonTypes.Add(ComparisonType.Contains)
        comparisonTypes.Add(ComparisonType.NotContain)
        comparisonTypes.Add(ComparisonType.Equals)
        comparisonTypes.Add(ComparisonType.NotEqualTo)
        comparisonTypes.Add(ComparisonType.GreaterThan)
        comparisonTypes.Add(ComparisonType.GreaterThanOrEquals)
        comparisonTypes.Add(ComparisonType.LessThan)
        comparisonTypes.Add(ComparisonType.LessThanOrEquals)
        Return comparisonTypes
    End Function

    ''' <summary>
    ''' Reads only the prefixed declarations on the document element; declarations on descendants
    ''' are ignored.
    ''' </summary>
    Private Function GetNamespace(ByVal responseXml As XmlDocument) As XmlNamespaceManager
        Dim ns As XmlNamespaceManager = New XmlNamespaceManager(responseXml.NameTable)

        For Each n As XmlAttribute In responseXml.DocumentElement.Attributes
            If n.Name.StartsWith("xmlns:") Then
                ns.AddNamespace(n.LocalName, n.Value)
            End If
        Next

        Return ns
    End Function


    Public Function SupportedFileTypes() As String Implements IQueryProvidedData.SupportedFileTypes
        Return "xml"
    End Function

    ''' <summary>
    ''' The dictionary is keyed by namespace URI with the prefix as value, so the two are swapped
    ''' when added to the manager.
    ''' </summary>
    Private Function CreateNamespaceManager(nametable As XmlNameTable, namespaces As Dictionary(Of String, String)) As XmlNamespaceManager
        Dim manager As XmlNamespaceManager = New XmlNamespaceManager(nametable)

        For Each key As String In namespaces.Keys
            manager.AddNamespace(namespaces.Item(key), key)
        Next

        Return manager
    End Function
End Class

''' <summary>
''' Describes one schema field by path name, XSD type name and form; GetFieldType turns the type
''' name into the .NET type used for its column.
''' </summary>
Public Class XmlField

    Sub New(fieldName As String, fieldType As String, formType As XmlSchemaForm)
        Name = fieldName
        Type = fieldType
        Form = formType
    End Sub

    Public Property Name() As String
    Public Property Type() As String
    Public Property Form() As XmlSchemaForm

    Public Const STRINGTYPE = "string"
    Public Const DATETYPE = "date"
    Public Const DATETIMETYPE = "datetime"
    Public Const FLOATTYPE = "float"
    Public Const DECIMALTYPE = "decimal"
    Public Const BYTETYPE = "byte"
    Public Const INTTYPE = "int"
    Public Const INTEGERTYPE = "integer"
    Public Const LONGTYPE = "long"
    Public Const NEGATIVEINTEGERTYPE = "negativeinteger"
    Public Const NONNEGATIVEINTEGERTYPE = "nonnegativeinteger"
    Public Const NONPOSITIVEINTEGERTYPE = "nonpositiveinteger"
    Public Const POSITIVEINTEGERTYPE = "positiveinteger"
    Public Const SHORTTYPE = "short"
    Public Const UNSIGNEDLONGTYPE = "unsignedlong"
    Public Const UNSIGNEDINTTYPE = "unsignedint"
    Public Const UNSIGNEDSHORTTYPE = "unsignedshort"
    Public Const UNSIGNEDBYTETYPE = "unsignedbyte"

    Public Function GetFieldType() As Type
        ' Lower-casing makes the match case-insensitive, so "unsignedLong" hits UNSIGNEDLONGTYPE;
        ' unknown names such as "boolean" fall through to String.
        Select Case Type.ToLower()
            Case STRINGTYPE
                Return GetType(String)
            ' unsignedLong exceeds Long, whose maximum is 9223372036854775807, and integer and its
            ' sign-restricted forms have no bound, so they are widened to Decimal.
            Case DECIMALTYPE, FLOATTYPE, UNSIGNEDLONGTYPE, INTEGERTYPE, NEGATIVEINTEGERTYPE,
                    NONNEGATIVEINTEGERTYPE, NONPOSITIVEINTEGERTYPE, POSITIVEINTEGERTYPE
                Return GetType(Decimal)
            Case UNSIGNEDBYTETYPE, UNSIGNEDSHORTTYPE, BYTETYPE, INTTYPE, SHORTTYPE
                Return GetType(Integer)
            ' unsignedInt reaches 4294967295, above Integer's maximum of 2147483647, so it is
            ' widened to Long.
            Case LONGTYPE, UNSIGNEDINTTYPE
                Return GetType(Long)
            ' Both date and datetime map to DateTime.
            Case DATETYPE
                Return GetType(DateTime)
            Case DATETIMETYPE
                Return GetType(DateTime)
            Case Else
                Return GetType(String)
        End Select

    End Function
End Class
End Namespace
