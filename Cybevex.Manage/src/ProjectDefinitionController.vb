Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Xml
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Upgrade.Packaging
Imports System.Text.RegularExpressions

<DesignPermissions>
Public Class ProjectDefinitionController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns the stored project definition XML after three checks, in this order: a missing
    ''' project gives 404; a project in another business unit gives 403; a project that is not a
    ''' fragment, in a folder the caller cannot edit, gives 403.
    ''' </summary>
    Public Function [Get](id As Guid, Optional upgradeXtf As Boolean = False) As ProjectDefinitionResponse
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        Dim definitionResponse = New ProjectDefinitionResponse()

        Dim prj = Controller.ProjectController.GetProject(id)
        If prj Is Nothing Then
            Throw New Web.Http.HttpResponseException(HttpStatusCode.NotFound)
        End If

        If prj.BusinessUnitGuid <> businessUnitGuid Then
            Throw New Web.Http.HttpResponseException(HttpStatusCode.Forbidden)
        End If


        ' Fragments skip the folder edit check; only the business unit check above applies to
        ' them.
        If Not prj.IsProjectFragment AndAlso Not ContentFolderController.UserCanEdit(prj.FolderGuid, UserGuid(HttpContext.Current.User)) Then
            Throw New Web.Http.HttpResponseException(HttpStatusCode.Forbidden)
        End If

        ' The definition is read with the tenant key of the caller's business unit, so it must be
        ' the unit already checked against the project.
        Dim Key = BusinessUnitController.GetTenantKey(businessUnitGuid)
        definitionResponse.Xml = Controller.ProjectController.GetProjectDefinition(id, Key)

        If upgradeXtf Then
            ' When asked, the definition is passed through UpgradeXtf. It is given a lookup that
            ' loads data objects by guid.
            definitionResponse.Xml = UpgradePackage.UpgradeXtf(definitionResponse.Xml, _
                        Function(dataObjectGuid As Guid) Cybevex.Controller.DataObjectController.GetDataObject(dataObjectGuid))
        End If

        Return definitionResponse

    End Function

    ''' <summary>
    ''' Creates or updates a project from posted definition XML. It saves the project record,
    ''' definition and translation, then copies or refreshes document binaries, and finally updates
    ''' document styles if any Word document was touched.
    ''' </summary>
    Public Function [Post](<System.Web.Http.FromBody()> ByVal updateRequest As ProjectDefinitionRequest) As HttpResponseMessage
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        Dim newProject = New Project()
        Dim xmlDoc = New System.Xml.XmlDocument()

        Dim projectGuid = updateRequest.ProjectGuid
        Dim existingProject = Controller.ProjectController.GetProject(projectGuid)

        ' AndAlso binds tighter than OrElse. The request is refused if an existing project belongs
        ' to another unit, or if the caller cannot edit the folder. That folder is the request's
        ' folder for a new project or a fragment, and the existing project's folder otherwise.
        If Not existingProject Is Nothing AndAlso existingProject.BusinessUnitGuid <> businessUnitGuid _
            OrElse Not Controller.ContentFolderController.UserCanEdit(If(existingProject Is Nothing OrElse existingProject.IsProjectFragment, updateRequest.FolderGuid, existingProject.FolderGuid), UserGuid(HttpContext.Current.User)) Then
            Throw New Web.Http.HttpResponseException(HttpStatusCode.Forbidden)
        End If

        Dim xtfString = updateRequest.Xml
        'Even though the entity type is HTML it has to be XML (hex entities match XML not HTML)
        'Setting &#10 (crlf) has to equal &#13;&#10; so that it's writting correctly through the API.
        'Also the server saves &#10; in the response, this leads to loss of data with scenarios like setting the XML.
        'Check done here will also cover questions Propagate XTF.
        If xtfString.IndexOf("&#10;", StringComparison.Ordinal) > -1 Then
            ' The negative lookbehind turns only lone line-feed entities into CR+LF pairs. For
            ' example, "a&#10;b&#13;&#10;c" becomes "a&#13;&#10;b&#13;&#10;c", so pairs already
            ' present are not doubled.
            xtfString = Regex.Replace(xtfString, "(?<!&#13;)&#10;", "&#13;&#10;")
        End If
        If xtfString.IndexOf("&#xA;", StringComparison.Ordinal) > -1 Then
            ' The same rule for the hex form: a lone "&#xA;" becomes "&#xD;&#xA;", and an existing
            ' "&#xD;&#xA;" is left as is.
            xtfString = Regex.Replace(xtfString, "(?<!&#xD;)&#xA;", "&#xD;&#xA;")
        End If

        ' Raw line feeds in the text force a reparse and rewrite. Without any, the XML is only
        ' loaded for reading and xtfString is stored unchanged.
        If xtfString.IndexOf(ControlChars.Lf) > -1 Then

            ' Each bare LF becomes CRLF; an LF already preceded by CR is kept as is.
            xtfString = Regex.Replace(xtfString, "(?<!\r)\n", vbCrLf)

            Using sr = New StringReader(xtfString)
                Using xtr = New System.Xml.XmlTextReader(sr)
                    ' DTDs are ignored and the resolver is cleared, so loading fetches no external
                    ' resources.
                    xtr.DtdProcessing = System.Xml.DtdProcessing.Ignore
                    xtr.XmlResolver = Nothing
                    ' Normalization is off so the reader keeps the CRLF sequences written above
                    ' rather than normalizing them.
                    xtr.Normalization = False
                    xmlDoc.Load(xtr)
                End Using
            End Using
            Dim xmlSettings As XmlWriterSettings = New XmlWriterSettings() With {
                .Encoding = System.Text.Encoding.UTF8,
                .OmitXmlDeclaration = True,
                .CloseOutput = False
            }

            Using stringWriter As New StringWriter()
                Using xmlWriter As XmlWriter = XmlWriter.Create(stringWriter, xmlSettings)
                    xmlDoc.WriteTo(xmlWriter)
                End Using
                ' The saved definition becomes this re-serialized text without an XML declaration,
                ' not the posted string.
                xtfString = stringWriter.GetStringBuilder().ToString()
            End Using
        Else
            Using sr = New StringReader(xtfString)
                ' No line feeds to preserve here, so the shared reader settings are used.
                Using xtr = System.Xml.XmlReader.Create(sr, XmlSettingsHelper.CreateSecureXmlReaderSettings())
                    xmlDoc.Load(xtr)
                End Using
            End Using
        End If
        newProject.BusinessUnitGuid = businessUnitGuid
        ' The root must have HeaderInfo/Name and a numeric HeaderInfo/TemplateTypeId. A missing
        ' node makes SelectSingleNode return Nothing and throw on InnerText, and non-numeric text
        ' makes CInt throw.
        newProject.Name = xmlDoc.DocumentElement.SelectSingleNode("HeaderInfo/Name").InnerText
        newProject.ProjectGuid = projectGuid
        newProject.ProjectTypeId = CInt(xmlDoc.DocumentElement.SelectSingleNode("HeaderInfo/TemplateTypeId").InnerText)

        ' The request's folder is used only for a new project; an existing project keeps its
        ' folder.
        If existingProject Is Nothing Then
            newProject.FolderGuid = updateRequest.FolderGuid
        Else
            newProject.FolderGuid = existingProject.FolderGuid
        End If

        Dim Key = BusinessUnitController.GetTenantKey(businessUnitGuid)
        ' The project record is saved before its definition and translation are written under the
        ' same guid. existingProject is Nothing for a new project.
        Controller.ProjectController.Update(existingProject, newProject, UserGuid(HttpContext.Current.User), updateRequest.IsNewVersion, Nothing)
        Controller.ProjectController.UpdateProjectDefinition(projectGuid, xtfString, Key)
        Controller.ProjectController.UpdateProjectTranslation(projectGuid, xmlDoc)

        Dim updateDocumentStyles = False
        'Add / update  binaries (if passed into the request)
        If updateRequest.OriginalProjectGuid <> Guid.Empty Then
            Dim originalProject = Controller.ProjectController.GetProject(updateRequest.OriginalProjectGuid)
            ' A missing original project is not refused here; only one owned by another business
            ' unit is.
            If originalProject IsNot Nothing AndAlso originalProject.BusinessUnitGuid <> businessUnitGuid Then
                Throw New Web.Http.HttpResponseException(HttpStatusCode.Forbidden)
            End If
            Dim existingDocuments As List(Of DocumentBinary) = Controller.ProjectController.GetBinaries(updateRequest.OriginalProjectGuid)
            For Each doc In updateRequest.Documents
                ' First throws if a posted document has no binary in the original project, so
                ' every posted document must exist there.
                Dim existingDoc = existingDocuments.First(Function(e) e.DocumentGuid = doc.DocumentGuid)
                ' Or keeps the flag True once any Word binary, docx or docm document is seen;
                ' other formats leave it unchanged.
                updateDocumentStyles = updateDocumentStyles _
                    Or (existingDoc.FormatType = TemplateFormatType.WordBinary Or existingDoc.FormatType = TemplateFormatType.WordDocx _
                        Or existingDoc.FormatType = TemplateFormatType.WordDocm)
                Controller.ProjectController.UpdateBinary(projectGuid, existingDoc.DocumentGuid, existingDoc.Document, existingDoc.FormatType)
            Next
        End If

        ' The posted document list is given so binaries outside it can be removed; this runs after
        ' the copy above.
        Controller.ProjectController.RemoveOrphanedBinaries(projectGuid, updateRequest.Documents)

        'Update any template edit modified files
        For i = 0 To updateRequest.Documents.Length - 1
            ' Only documents carrying a template edit guid are refreshed from that edit, and the
            ' same Word-format test decides whether styles need updating.
            If updateRequest.Documents(i).TemplateEditGuid.HasValue Then
                updateDocumentStyles = updateDocumentStyles _
                    Or (updateRequest.Documents(i).FormatType = TemplateFormatType.WordBinary Or updateRequest.Documents(i).FormatType = TemplateFormatType.WordDocx _
                        Or updateRequest.Documents(i).FormatType = TemplateFormatType.WordDocm)

                Controller.ProjectController.UpdateBinaryFromEdit(projectGuid,
                    updateRequest.Documents(i).DocumentGuid, updateRequest.Documents(i).TemplateEditGuid.Value, updateRequest.Documents(i).FormatType)
            End If
        Next

        ' Styles are updated once, after all binaries for the project are written.
        If updateDocumentStyles Then
            updateRequest = Nothing
            Controller.ProjectController.UpdateDocumentStyles(projectGuid)
        End If

        Return New HttpResponseMessage(HttpStatusCode.OK)

    End Function


End Class
