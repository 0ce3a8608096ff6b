Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports System.Xml
Imports Newtonsoft.Json
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model

''' <summary>
''' Serves a stored template document over WebDAV, keyed by a GUID string in id, so that a client
''' can open, lock and save it in place. GET/HEAD stream the template's binary and PUT replaces it,
''' both through TemplateEditController. PROPFIND answers only creationdate and getlastmodified,
''' taken from the same record. LOCK returns a lock whose token is derived from id, so every lock on
''' one document gets the same token, and the class keeps no lock state between calls. COPY, DELETE,
''' MKCOL, MOVE and PROPPATCH report success without doing anything, POST answers 404, and UNLOCK
''' answers 204.
''' </summary>
Public Class DocumentWebDAVController
    Inherits ApiController

    <AcceptVerbs("PROPPATCH")>
    Public Function PropPatch() As IHttpActionResult
        Return Ok()
    End Function

    <AcceptVerbs("COPY")>
    Public Function Copy() As IHttpActionResult
        Return Ok()
    End Function

    Public Function Delete(ByVal id As String,
              ByVal filename As String) As IHttpActionResult
        Return Ok()
    End Function

    <AcceptVerbs("MKCOL")>
    Public Function MkCol() As IHttpActionResult
        Return Ok()
    End Function

    <AcceptVerbs("MOVE")>
    Public Function Move() As IHttpActionResult
        Return Ok()
    End Function

    ''' <summary>
    ''' Advertises WebDAV class 1 and 2 and the verb list; Get repeats these same headers, so a
    ''' change to one list leaves the other out of step.
    ''' </summary>
    Public Function Options() As IHttpActionResult
        HttpContext.Current.Response.AppendHeader("DAV", "1, 2")
        HttpContext.Current.Response.AppendHeader("Public", "COPY, DELETE, GET, HEAD, LOCK, MKCOL, MOVE, OPTIONS, PROPFIND, PROPPATCH, PUT, UNLOCK")
        HttpContext.Current.Response.AppendHeader("Allow", "COPY, DELETE, GET, HEAD, LOCK, MKCOL, MOVE, OPTIONS, PROPFIND, PROPPATCH, PUT, UNLOCK")
        HttpContext.Current.Response.AppendHeader("Accept-Ranges", "bytes")
        HttpContext.Current.Response.AppendHeader("MS-Author-Via", "DAV")
        Return Ok()
    End Function

    Public Function Post(ByVal id As String,
              ByVal filename As String) As IHttpActionResult
        Return NotFound()
    End Function

    <AcceptVerbs("UNLOCK")>
    Public Function Unlock() As HttpResponseMessage
        ' Nothing is released, because Lock stores no lock that would need removing.
        Return New HttpResponseMessage(HttpStatusCode.NoContent)
    End Function

    <AcceptVerbs("GET", "HEAD")>
    Public Async Function [Get](ByVal id As String,
        ByVal filename As String) As Task(Of HttpResponseMessage)
        Dim template As TemplateEdit = Nothing
        Dim templateId As Guid

        ' An empty id leaves template as Nothing and falls through to 404, while a non-empty id
        ' that is not a GUID makes New Guid throw.
        If Not String.IsNullOrEmpty(id) Then
            templateId = New Guid(id)
            template = TemplateEditController.GetTemplateEdit(templateId)
        End If

        If template IsNot Nothing Then
            ' The ETag is DateModified in RFC 1123 form, so it changes only when PUT stamps a new
            ' date; two saves within the same second produce the same tag.
            Dim templateAttr As String = CType(template.DateModified, DateTime).ToString("r")

            ' Headers go straight onto the ASP.NET response rather than the returned message;
            ' Content-Type comes from the requested filename's extension, not from the stored
            ' format.
            HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)
            HttpContext.Current.Response.AppendHeader("Content-Type", Cybevex.Common.Functions.GetFileContentType(Cybevex.Common.Functions.SafeGetExtension(filename)))
            HttpContext.Current.Response.AppendHeader("Last-Modified", CType(template.DateModified, DateTime).ToString("r"))
            HttpContext.Current.Response.AppendHeader("ETag", templateAttr)
            HttpContext.Current.Response.AppendHeader("DAV", "1, 2")
            HttpContext.Current.Response.AppendHeader("Public", "COPY, DELETE, GET, HEAD, LOCK, MKCOL, MOVE, OPTIONS, PROPFIND, PROPPATCH, PUT, UNLOCK")
            HttpContext.Current.Response.AppendHeader("Allow", "COPY, DELETE, GET, HEAD, LOCK, MKCOL, MOVE, OPTIONS, PROPFIND, PROPPATCH, PUT, UNLOCK")
            HttpContext.Current.Response.AppendHeader("Accept-Ranges", "bytes")
            HttpContext.Current.Response.AppendHeader("MS-Author-Via", "DAV")

            ' Only the first If-None-Match value is compared, as an exact string, against the
            ' unquoted date tag; a match returns 304 with no body.
            If Request.Headers.Contains("If-None-Match") AndAlso
                Request.Headers.GetValues("If-None-Match").FirstOrDefault() = templateAttr Then
                Return New HttpResponseMessage(HttpStatusCode.NotModified)
            Else
                ' The binary is written directly to the output stream, and the returned message
                ' carries no content; a HEAD request runs this same write.
                Await TemplateEditController.GetBinaryAsync(templateId, HttpContext.Current.Response.OutputStream)
                Return New HttpResponseMessage(HttpStatusCode.OK)
            End If
        End If
        Return New HttpResponseMessage(HttpStatusCode.NotFound)
    End Function

    <AcceptVerbs("PROPFIND")>
    Public Async Function PropFind(ByVal id As String,
        ByVal filename As String) As Task(Of HttpResponseMessage)
        Dim requestContent As String = ""
        Using contentStream As Stream = Await Request.Content.ReadAsStreamAsync()
            Using inStream As StreamReader = New StreamReader(contentStream)
                requestContent = inStream.ReadToEnd()
            End Using
        End Using

        ' With an empty body no XML is parsed, and the reply is a bare 200 instead of a
        ' multistatus.
        If Not String.IsNullOrEmpty(requestContent) Then
            Dim xmlDoc = New XmlDocument()
            ' Clearing the resolver stops DTDs or external entities named in the client's XML from
            ' being fetched.
            xmlDoc.XmlResolver = Nothing
            Dim xmlReply = New XmlDocument()
            Dim nsmgr = New XmlNamespaceManager(xmlReply.NameTable)
            Dim template As TemplateEdit = Nothing

            ' id must parse as a GUID here or this throws; a missing template leaves Nothing, so
            ' every requested property lands in the 404 block.
            template = TemplateEditController.GetTemplateEdit(New Guid(id))

            nsmgr.AddNamespace("d", "DAV:")
            nsmgr.AddNamespace("Office", "urn:schemas-microsoft-com:office:office")

            xmlDoc.LoadXml(requestContent)

            Dim replyPropNode = xmlReply.CreateElement("prop", "DAV:")
            Dim replyMissingPropNode = xmlReply.CreateElement("prop", "DAV:")
            ' When there is no d:propfind/d:prop (for example an allprop request), an empty
            ' element is iterated and both propstat blocks come back empty. If creationdate,
            ' getlastmodified and displayname are asked for and the template exists, the first two
            ' go to the 200 block and displayname goes to the 404 block.
            For Each propNode As XmlNode In If(xmlDoc.SelectSingleNode("d:propfind/d:prop", nsmgr), xmlDoc.CreateElement("prop", "DAV:")).ChildNodes
                If TypeOf propNode Is XmlElement Then
                    Dim propElement As XmlElement = DirectCast(propNode, XmlElement)
                    ' The deep import keeps the requested element's name and namespace; InnerText
                    ' then overwrites any child content.
                    Dim replyNode = xmlReply.ImportNode(propNode, True)
                    If template IsNot Nothing AndAlso
                    propElement.LocalName = "creationdate" AndAlso
                         propElement.NamespaceURI = nsmgr.LookupNamespace("d") Then
                        ' The "u" format gives yyyy-MM-dd HH:mm:ssZ and does not convert the
                        ' value's time zone.
                        replyNode.InnerText = template.DateCreated.ToString("u")
                        replyPropNode.AppendChild(replyNode)
                    ElseIf template IsNot Nothing AndAlso
                  propElement.LocalName = "getlastmodified" AndAlso
                  propElement.NamespaceURI = nsmgr.LookupNamespace("d") Then
                        replyNode.InnerText = template.DateModified.ToString("r")
                        replyPropNode.AppendChild(replyNode)
                    Else
                        replyMissingPropNode.AppendChild(replyNode)
                    End If
                End If
            Next

            ' Both propstat blocks are always emitted, even when one holds no properties.
            Dim replyProp200 = xmlReply.CreateElement("propstat", "DAV:")
            Dim replyStatus200 = xmlReply.CreateElement("status", "DAV:")
            Dim replyProp404 = xmlReply.CreateElement("propstat", "DAV:")
            Dim replyStatus404 = xmlReply.CreateElement("status", "DAV:")

            replyStatus200.InnerText = "HTTP/1.1 200 OK"
            replyStatus404.InnerText = "HTTP/1.1 404 Not Found"

            replyProp200.AppendChild(replyStatus200)
            replyProp404.AppendChild(replyStatus404)

            replyProp200.AppendChild(replyPropNode)
            replyProp404.AppendChild(replyMissingPropNode)

            Dim replyMultistatus = xmlReply.CreateElement("multistatus", "DAV:")
            Dim replyResponse = xmlReply.CreateElement("response", "DAV:")
            Dim replyHref = xmlReply.CreateElement("href", "DAV:")
            ' A single response element is built for the request URL; Depth is not consulted.
            replyHref.InnerText = HttpContext.Current.Request.Url.AbsoluteUri
            replyResponse.AppendChild(replyHref)

            replyResponse.AppendChild(replyProp200)
            replyResponse.AppendChild(replyProp404)

            replyMultistatus.AppendChild(replyResponse)
            xmlReply.AppendChild(replyMultistatus)

            ' 207 Multi-Status is built from its number through a cast to HttpStatusCode.
            Return New HttpResponseMessage(CType(207, HttpStatusCode)) With {
                .Content = New StringContent(xmlReply.OuterXml, System.Text.Encoding.UTF8, "text/xml")
            }
        Else
            Return New HttpResponseMessage(HttpStatusCode.OK)
        End If
    End Function

    <AcceptVerbs("PUT")>
    Public Async Function Put(ByVal id As String,
              ByVal filename As String) As Task(Of IHttpActionResult)
        ' A non-GUID id throws; an unknown template returns 200 without storing anything, so the
        ' client sees the save succeed.
        Dim templateEdit = TemplateEditController.GetTemplateEdit(New Guid(id))
        If templateEdit Is Nothing Then Return Ok()


        Dim fileByte As Byte()

        ' A JSON body must hold the bytes as a base64 string, which Json.NET deserializes into
        ' Byte().
        If Request.Content.Headers.ContentType.MediaType.Contains("json") Then
            Dim jsonData As String = Await Request.Content.ReadAsStringAsync()
            fileByte = JsonConvert.DeserializeObject(Of Byte())(jsonData)
        Else
            fileByte = Await Request.Content.ReadAsByteArrayAsync()
        End If

        ' The format type is re-derived from the filename extension on every save, so saving under
        ' another extension changes it.
        templateEdit.TemplateFormatType = FormatType.GetID(Functions.SafeGetExtension(filename))
        ' The new DateModified also changes the ETag and Last-Modified that Get returns.
        templateEdit.DateModified = DateTime.UtcNow
        ' Metadata is written before the binary, so if UpdateBinary fails, the record carries the
        ' new date over the old content.
        TemplateEditController.Update(templateEdit)
        TemplateEditController.UpdateBinary(New Guid(id), fileByte)

        Return Ok()
    End Function

    <AcceptVerbs("LOCK")>
    Public Async Function Lock(ByVal id As String) As Task(Of HttpResponseMessage)
        Dim response = Request.CreateResponse(HttpStatusCode.OK)
        Dim requestContent As String = ""

        ' A request carrying an If header is treated as a refresh: it returns 200 with the same
        ' one-hour timeout and no body, without checking the token.
        If Request.Headers.Contains("If") Then
            response.Headers.Add("Timeout", "Second-3600")
            Return response
        End If

        Using contentStream As Stream = Await Request.Content.ReadAsStreamAsync()
            Using inStream As StreamReader = New StreamReader(contentStream)
                requestContent = inStream.ReadToEnd()
            End Using
        End Using

        ' An empty body yields a plain 200 with no Lock-Token header and no lockdiscovery body.
        If Not String.IsNullOrEmpty(requestContent) Then
            Dim xmlDoc = New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            Dim nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)

            xmlDoc.LoadXml(requestContent)

            nsmgr.AddNamespace("d", "DAV:")

            ' The owner is read only from d:owner/d:href; an owner given as plain text leaves
            ' ownerName empty.
            Dim ownerNode = xmlDoc.SelectSingleNode("d:lockinfo/d:owner/d:href", nsmgr)
            Dim ownerName = ""
            If ownerNode IsNot Nothing Then
                ownerName = ownerNode.InnerText
            End If

            ' The token is "opaquelocktoken:" plus id, so every lock on a document gets the same
            ' token. Owner and URL pass through SecurityElement.Escape so their text cannot break
            ' the XML, and the 3600-second timeout matches the refresh branch.
            Dim lockToken As String = "<?xml version=""1.0"" encoding=""utf-8""?>" +
                                      "<d:prop xmlns:d=""DAV:"">" +
                                      "<d:lockdiscovery>" +
                                      "<d:activelock>" +
                                      "<d:locktype><d:write /></d:locktype>" +
                                      "<d:lockscope><d:exclusive /></d:lockscope>" +
                                      "<d:depth>Infinity</d:depth>" +
                                      "<d:locktoken><d:href>opaquelocktoken:" + id.ToString + "</d:href></d:locktoken>" +
                                      "<d:timeout>Second-3600</d:timeout>" +
                                      "<d:owner>" + System.Security.SecurityElement.Escape(ownerName) + "</d:owner>" +
                                      "<d:lockroot><d:href>" + System.Security.SecurityElement.Escape(HttpContext.Current.Request.Url.AbsoluteUri) + "</d:href></d:lockroot>" +
                                      "</d:activelock>" +
                                      "</d:lockdiscovery>" +
                                      "</d:prop>"
            ' The Lock-Token header repeats the body's token in angle brackets, which the client
            ' echoes back in later If headers.
            response.Headers.Add("Lock-Token", "<opaquelocktoken:" + id.ToString + ">")

            response.Content = New StringContent(lockToken, System.Text.Encoding.UTF8, "text/xml")
        End If

        Return response
    End Function
End Class
