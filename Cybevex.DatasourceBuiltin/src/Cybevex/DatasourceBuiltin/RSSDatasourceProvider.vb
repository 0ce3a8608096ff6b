' Presents an RSS feed as a read-only table. The connection string is the feed URL; GetXml
' downloads it over HTTP with credentials chosen from the username and the authentication flag.
' GetData turns each item element into one row of the fixed seven-column schema from BuildSchema
' and ignores the query, object type and criteria arguments. GetData, GetDataReader and
' TestConnection each fetch the feed afresh, and writes are refused through CanInsert, CanUpdate
' and Update.
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Web
Imports Cybevex.Model
Imports Cybevex.Datasource

Namespace Cybevex.DatasourceBuiltin
    Public Class RSSDatasourceProvider
        Inherits DatasourceProvider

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

        Public Overrides Function GetData(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal username As String, ByVal password As String, windowsAuthentication As Boolean) As DataTable
            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim xmlNodes As XmlNodeList
            Dim xmlNode As XmlNode
            ' Clearing the resolver stops LoadXml from fetching external DTDs or entities named in
            ' the feed.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(GetXml(connectionString, username, password, windowsAuthentication))
            Dim namespaceMgr = New XmlNamespaceManager(xmlDoc.NameTable)
            ' Registers the Dublin Core prefix so that dc:creator can stand in for a missing
            ' author element.
            namespaceMgr.AddNamespace("dc", "http://purl.org/dc/elements/1.1/")

            Dim dt As DataTable
            dt = Me.BuildSchema
            ' BeginLoadData suspends notifications, index upkeep and constraint checks until
            ' EndLoadData below.
            dt.BeginLoadData()
            ' "//item" finds item elements at any depth in the document; item elements in an XML
            ' namespace are not matched by this unprefixed path.
            xmlNodes = xmlDoc.SelectNodes("//item")
            For Each x As XmlNode In xmlNodes
                ' Each item adds one row. A missing child element leaves its column DBNull, and
                ' when an item has several elements of the same name, such as multiple category
                ' entries, only the first is taken.
                dt.Rows.Add(dt.NewRow)
                With dt.Rows(dt.Rows.Count - 1)
                    xmlNode = x.SelectSingleNode("title")
                    If Not xmlNode Is Nothing Then
                        .Item("title") = xmlNode.InnerText
                    End If
                    xmlNode = x.SelectSingleNode("pubDate")
                    If Not xmlNode Is Nothing Then
                        .Item("pubDate") = xmlNode.InnerText
                    End If
                    xmlNode = x.SelectSingleNode("guid")
                    If Not xmlNode Is Nothing Then
                        .Item("guid") = xmlNode.InnerText
                    End If
                    xmlNode = x.SelectSingleNode("author")
                    If Not xmlNode Is Nothing Then
                        .Item("author") = xmlNode.InnerText
                    Else
                        xmlNode = x.SelectSingleNode("dc:creator", namespaceMgr)
                        If Not xmlNode Is Nothing Then
                            .Item("author") = xmlNode.InnerText
                        End If
                    End If
                    xmlNode = x.SelectSingleNode("category")
                    If Not xmlNode Is Nothing Then
                        .Item("category") = xmlNode.InnerText
                    End If
                    xmlNode = x.SelectSingleNode("link")
                    If Not xmlNode Is Nothing Then
                        .Item("link") = xmlNode.InnerText
                    End If
                    xmlNode = x.SelectSingleNode("description")
                    If Not xmlNode Is Nothing Then
                        .Item("description") = xmlNode.InnerText
                    End If
                End With
            Next
            dt.EndLoadData()
            Return dt
        End Function

        Public Overrides Function GetDataReader(ByVal connectionString As String, ByVal query As String, ByVal objectType As Guid, ByVal criteria As DataFilter, ByVal username As String, ByVal password As String, windowsAuthentication As Boolean) As System.Data.IDataReader
            ' The whole feed is first loaded into a DataTable, and the reader then walks that
            ' table in memory.
            Return Me.GetData(connectionString, query, objectType, criteria, username, password, windowsAuthentication).CreateDataReader
        End Function


        Public Overrides Function GetSchema(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal username As String,
            ByVal password As String,
            windowsAuthentication As Boolean) As DataTable
            ' The schema is fixed, so no request is made.
            Return BuildSchema()
        End Function

        Public Overrides Function Update(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal data As DataTable,
            ByVal username As String,
            ByVal password As String,
            windowsAuthentication As Boolean) As Boolean
            Throw New NotSupportedException("Update is not supported on RSS feeds")
        End Function

        ''' <summary>
        ''' All seven columns are strings, so pubDate keeps the feed's text rather than being parsed
        ''' into a date.
        ''' </summary>
        Private Function BuildSchema() As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("title", GetType(String))
            dt.Columns.Add("pubDate", GetType(String))
            dt.Columns.Add("guid", GetType(String))
            dt.Columns.Add("author", GetType(String))
            dt.Columns.Add("category", GetType(String))
            dt.Columns.Add("link", GetType(String))
            dt.Columns.Add("description", GetType(String))
            Return dt
        End Function

        Public Overrides Function GetAvailableKeyFields(
            ByVal connectionString As String,
            ByVal query As String,
            ByVal objectType As Guid,
            ByVal criteria As DataFilter,
            ByVal username As String,
            ByVal password As String,
            windowsAuthentication As Boolean) As DataTable
            ' RSS items have no key fields, so an empty table is returned.
            Return New DataTable
        End Function

        ''' <summary>
        ''' Downloads the document at url and returns it as text, wrapping request failures in
        ''' CybevexDatasourceException.
        ''' </summary>
        Private Function GetXml(ByVal url As String, ByVal username As String, ByVal password As String, ByVal windowsAuthentication As Boolean) As String
            Dim domain As String = ""
            Dim req As HttpWebRequest
            Try
                ' A malformed URL, or one whose scheme does not produce an HttpWebRequest, fails
                ' in this assignment and is reported as an invalid url.
                req = System.Net.WebRequest.Create(url)
            Catch ex As Exception
                Throw New CybevexDatasourceException("Invalid url", ex)
            End Try

            ' A missing username clears the password too, so the Length checks below never meet a
            ' null.
            If username Is Nothing Then
                username = ""
                password = ""
            End If
            req.Method = "GET"
            Dim cache As CredentialCache
            'Set authentication credentials if necessary
            If windowsAuthentication And username.Length > 0 Then
                cache = New CredentialCache
                'Username may contain a domain - parse it if required
                If username.IndexOf("\") > -1 Then
                    domain = username.Substring(0, username.IndexOf("\"))
                    username = username.Substring(username.IndexOf("\") + 1)
                End If
                ' Registering NTLM, Kerberos and Negotiate lets the request answer whichever of
                ' these schemes the server asks for.
                cache.Add(New Uri(url), "NTLM", New System.Net.NetworkCredential(username, password, domain))
                cache.Add(New Uri(url), "Kerberos", New System.Net.NetworkCredential(username, password, domain))
                cache.Add(New Uri(url), "Negotiate", New System.Net.NetworkCredential(username, password, domain))
                req.Credentials = cache
            ElseIf Not windowsAuthentication And username.Length > 0 Then
                'If it is not windows authentication, it is a HTTP basic authentication (on a Windows web service)
                cache = New CredentialCache()
                cache.Add(New Uri(url), "Basic", New System.Net.NetworkCredential(username, password))
                req.Credentials = cache
            ElseIf windowsAuthentication Then
                ' Windows authentication without a username sends the credentials of the current
                ' security context.
                req.Credentials = CredentialCache.DefaultCredentials
            Else
                req.Credentials = Nothing
            End If

            Dim strResult As String
            Dim resp As HttpWebResponse = Nothing
            Try
                resp = req.GetResponse()
                Dim s As Stream = resp.GetResponseStream()
                ' StreamReader decodes as UTF-8 unless the stream starts with a byte order mark;
                ' the charset in the response headers is not consulted.
                Dim sr As StreamReader = New StreamReader(s)
                strResult = sr.ReadToEnd()
                s.Close()
            Catch ex As Exception
                Throw New CybevexDatasourceException("Unable to connect to RSS Feed", ex)
            Finally
                ' The response is closed whether the read succeeded or threw.
                If resp IsNot Nothing Then
                    resp.Close()
                End If
            End Try

            Return strResult
        End Function

        Public Overrides Function ObjectTypes() As DatasourceProvider.ObjectType()
            ' A single fixed object type is offered.
            Return {New DatasourceProvider.ObjectType(New Guid("F7394584-7DDE-4A7F-9DD0-E7CC3E8B2CD3"), "Method", False)}
        End Function

        Public Overrides Function TestConnection(
            ByVal connectionString As String,
            ByVal userName As String,
            ByVal password As String,
            windowsAuthentication As Boolean) As Boolean
            Dim blnReturn As Boolean = False

            ' Success only means the feed downloaded. A failure surfaces as the exception from
            ' GetXml rather than a False result, and the content is not checked for valid XML
            ' here.
            GetXml(connectionString, userName, password, windowsAuthentication)

            blnReturn = True

            Return blnReturn
        End Function

        Public Overrides Function ObjectList(
            ByVal connectionString As String,
            ByVal objectType As Guid,
            ByVal username As String,
            ByVal password As String,
            windowsAuthentication As Boolean,
            ByVal prefixText As String) As String()
            ' The list always holds the single name RSS, whatever prefix is given.
            Return New String() {"RSS"}
        End Function
    End Class

End Namespace
